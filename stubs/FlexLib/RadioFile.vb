' Stand-in for the network the radios live on: a plain text file, named by the environment
' variable FLEX_RADIOS_FILE, that the user edits while the program runs (see stubs/radios.txt).
'   radio serial=S model=M ip=127.0.0.1 [remote=yes] [bound=ClientID] [transmitting=yes]
'   client id=ClientID handle=N
'   slice handle=N freq=MHz dax=Channel [tx=yes]
' Client and slice lines belong to the radio line above them.
Imports System.IO
Imports System.Net

Friend NotInheritable Class RadioFile
    Private Sub New()
    End Sub

    Private Shared ReadOnly _radios As New Dictionary(Of String, Radio)
    Private Shared _lastWrite As DateTime = DateTime.MinValue

    Friend Shared Event RemoteRadiosChanged()

    ''' <summary>The local or the remote (SmartLink) radios of the file, read again when it changed.</summary>
    Friend Shared Function Radios(remote As Boolean) As List(Of Radio)
        SyncLock _radios
            Reload()
            Return _radios.Values.Where(Function(r) r.IsWan = remote).ToList()
        End SyncLock
    End Function

    ''' <summary>Called under the lock of Radios.</summary>
    Private Shared Sub Reload()
        Dim path = Environment.GetEnvironmentVariable("FLEX_RADIOS_FILE")
        Dim stamp = If(Not String.IsNullOrEmpty(path) AndAlso File.Exists(path), File.GetLastWriteTimeUtc(path), DateTime.MaxValue)
        If stamp = _lastWrite Then Return
        Dim lines As String()
        Try
            lines = If(stamp = DateTime.MaxValue, New String() {}, File.ReadAllLines(path))
        Catch ex As IOException
            Return ' Being written just now: read on the next round.
        End Try
        _lastWrite = stamp
        Apply(Parse(lines))
    End Sub

    Private Class Entry
        Public Fields As Dictionary(Of String, String)
        Public Clients As New List(Of Dictionary(Of String, String))
        Public Slices As New List(Of Dictionary(Of String, String))
    End Class

    Private Shared Function Parse(lines As IEnumerable(Of String)) As List(Of Entry)
        Dim entries As New List(Of Entry)
        For Each line In lines
            Dim words = line.Trim().Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words(0).StartsWith("#") Then Continue For
            Dim fields = words.Skip(1).Where(Function(w) w.Contains("=")).ToDictionary(
                Function(w) w.Substring(0, w.IndexOf("="c)).ToLowerInvariant(), Function(w) w.Substring(w.IndexOf("="c) + 1))
            Select Case words(0).ToLowerInvariant()
                Case "radio"
                    If fields.ContainsKey("serial") Then entries.Add(New Entry With {.Fields = fields})
                Case "client"
                    If entries.Count > 0 Then entries.Last().Clients.Add(fields)
                Case "slice"
                    If entries.Count > 0 Then entries.Last().Slices.Add(fields)
            End Select
        Next
        Return entries
    End Function

    Private Shared Function Field(fields As Dictionary(Of String, String), name As String, Optional defaultValue As String = "") As String
        Dim value As String = Nothing
        Return If(fields.TryGetValue(name, value), value, defaultValue)
    End Function

    Private Shared Function Flag(fields As Dictionary(Of String, String), name As String) As Boolean
        Return Field(fields, name).Equals("yes", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub Apply(entries As List(Of Entry))
        Dim remoteChanged = False
        For Each gone In _radios.Values.Where(Function(r) Not entries.Any(Function(e) e.Fields("serial") = r.Serial)).ToList()
            _radios.Remove(gone.Serial)
            gone.Drop()
            remoteChanged = remoteChanged OrElse gone.IsWan
        Next

        For Each entry In entries
            Dim serial = entry.Fields("serial")
            Dim radio As Radio = Nothing
            Dim isNew = Not _radios.TryGetValue(serial, radio)
            If isNew Then
                radio = New Radio With {.Serial = serial, .IsWan = Flag(entry.Fields, "remote")}
                _radios(serial) = radio
            End If
            radio.Model = Field(entry.Fields, "model", "FLEX")
            radio.IP = IPAddress.Parse(Field(entry.Fields, "ip", "127.0.0.1"))
            radio.BoundClientID = Field(entry.Fields, "bound")

            SyncLock radio.GuiClients
                radio.GuiClients.Clear()
                For Each c In entry.Clients
                    radio.GuiClients.Add(New GUIClient With {.ClientID = Field(c, "id"), .ClientHandle = CUInt(Val(Field(c, "handle", "0")))})
                Next
            End SyncLock

            Dim added As New List(Of Slice)
            Dim changed As New List(Of KeyValuePair(Of Slice, String))
            SyncLock radio.SliceList
                radio.SliceList.RemoveRange(Math.Min(entry.Slices.Count, radio.SliceList.Count), Math.Max(0, radio.SliceList.Count - entry.Slices.Count))
                For i = 0 To entry.Slices.Count - 1
                    Dim fields = entry.Slices(i)
                    Dim freq = Double.Parse(Field(fields, "freq", "14.2"), Globalization.CultureInfo.InvariantCulture)
                    Dim dax = CInt(Val(Field(fields, "dax", "0")))
                    If i >= radio.SliceList.Count Then
                        radio.SliceList.Add(New Slice With {.Freq = freq, .DAXChannel = dax})
                        added.Add(radio.SliceList(i))
                    End If
                    Dim s = radio.SliceList(i)
                    s.ClientHandle = CUInt(Val(Field(fields, "handle", "0")))
                    s.IsTransmitSlice = Flag(fields, "tx")
                    If s.Freq <> freq Then changed.Add(New KeyValuePair(Of Slice, String)(s, NameOf(Slice.Freq)))
                    If s.DAXChannel <> dax Then changed.Add(New KeyValuePair(Of Slice, String)(s, NameOf(Slice.DAXChannel)))
                    s.Freq = freq
                    s.DAXChannel = dax
                Next
            End SyncLock

            If Not isNew Then radio.ReportSlices(added)
            If radio.Connected Then changed.ForEach(Sub(c) c.Key.Report(c.Value))
            radio.SetOperatorTransmitting(Flag(entry.Fields, "transmitting"))
            remoteChanged = remoteChanged OrElse (isNew AndAlso radio.IsWan)
        Next
        If remoteChanged Then RaiseEvent RemoteRadiosChanged()
    End Sub
End Class
