''' <summary>
''' Holds one profile's settings in config.ini inside the given profile directory, matching section
''' and key names without regard to case. The constructor creates the directory if needed. When no
''' file exists it writes defaults with General, Radio, Audio and twenty slot sections, and then it
''' always loads the file into the nested dictionary. Typed getters read through GetValue and fall
''' back to their defaults on missing or unparsable text. Every setter goes through SetValue, which
''' rewrites the whole file. Slot helpers build section names from "Slot" plus the index.
''' </summary>
Public Class IniConfig
    Private ReadOnly _filePath As String
    Private ReadOnly _data As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _profilePath As String

    Public ReadOnly Property FilePath As String
        Get
            Return _filePath
        End Get
    End Property

    ' Pfad zum Profil (immer als Verzeichnisziel)
    Public ReadOnly Property ProfilePath As String
        Get
            Return _profilePath
        End Get
    End Property

    Public Sub New(profilePath As String)
        ' Null, empty or whitespace paths are rejected before any directory is touched.
        If String.IsNullOrWhiteSpace(profilePath) Then Throw New ArgumentException("profilePath is invalid")
        If Not IO.Directory.Exists(profilePath) Then IO.Directory.CreateDirectory(profilePath)
        _profilePath = profilePath
        _filePath = IO.Path.Combine(profilePath, "config.ini")
        ' Defaults are written to disk first and then read back by Load, so the dictionary is
        ' always filled from the file.
        If Not IO.File.Exists(_filePath) Then CreateDefaultIni()
        Load()
    End Sub

    Private Sub CreateDefaultIni()
        Using writer As New IO.StreamWriter(_filePath, False, System.Text.Encoding.UTF8)
            writer.WriteLine("[General]")
            writer.WriteLine("AutoConnect=False")
            writer.WriteLine()

            writer.WriteLine("[Radio]")
            writer.WriteLine("LastRadioSerial=")
            writer.WriteLine()

            writer.WriteLine("[Audio]")
            writer.WriteLine("RecordDevice=")
            writer.WriteLine("TxDevice=")
            writer.WriteLine()

            ' Slot 5 gets section [Slot5], Name "Slot 5" and File "slot5.wav". These are the same
            ' values GetSlotName and GetSlotFile return when an entry is missing.
            For i As Integer = 1 To 20
                writer.WriteLine("[Slot" & i & "]")
                writer.WriteLine("Name=Slot " & i)
                writer.WriteLine("File=slot" & i & ".wav")
                writer.WriteLine()
            Next
        End Using
    End Sub

    Private Sub Load()
        _data.Clear()
        Dim currentSection As String = Nothing

        For Each line As String In IO.File.ReadAllLines(_filePath)
            Dim trimmed = line.Trim()

            ' Blank lines and ';' comment lines are skipped. Save writes only the dictionary, so
            ' such comments disappear after the first write.
            If String.IsNullOrWhiteSpace(trimmed) Then Continue For
            If trimmed.StartsWith(";") Then Continue For

            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' Spaces inside the brackets are trimmed, so "[ Audio ]" maps to section "Audio".
                ' A header seen twice reuses the existing dictionary.
                currentSection = trimmed.Substring(1, trimmed.Length - 2).Trim()
                If Not _data.ContainsKey(currentSection) Then _data(currentSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Continue For
            End If

            If currentSection Is Nothing Then Continue For

            Dim eqPos = trimmed.IndexOf("="c)
            ' -1 means there is no '=' and 0 means an empty key; both lines are skipped.
            ' Everything after the first '=' is kept as the value.
            If eqPos <= 0 Then Continue For

            Dim key = trimmed.Substring(0, eqPos).Trim()
            Dim value = trimmed.Substring(eqPos + 1).Trim()
            _data(currentSection)(key) = value
        Next
    End Sub

    Public Sub Save()
        Using writer As New IO.StreamWriter(_filePath, False, System.Text.Encoding.UTF8)
            For Each section In _data.Keys
                writer.WriteLine("[" & section & "]")
                For Each key In _data(section).Keys
                    writer.WriteLine(key & "=" & _data(section)(key))
                Next
                writer.WriteLine()
            Next
        End Using
    End Sub

    Public Function GetValue(section As String, key As String, Optional defaultValue As String = "") As String
        ' A key that is present with an empty value, such as LastRadioSerial in the default file,
        ' returns "" rather than defaultValue.
        If _data.ContainsKey(section) AndAlso _data(section).ContainsKey(key) Then Return _data(section)(key)
        Return defaultValue
    End Function

    Public Function GetBoolean(section As String, key As String, Optional defaultValue As Boolean = False) As Boolean
        Dim value = GetValue(section, key, defaultValue.ToString())
        Dim result As Boolean
        If Boolean.TryParse(value, result) Then Return result
        Return defaultValue
    End Function

    Public Function GetInteger(section As String, key As String, Optional defaultValue As Integer = 0) As Integer
        Dim value = GetValue(section, key, defaultValue.ToString())
        Dim result As Integer
        ' Stored text such as "abc" or "" fails to parse and yields defaultValue.
        If Integer.TryParse(value, result) Then Return result
        Return defaultValue
    End Function

    Public Sub SetValue(section As String, key As String, value As String)
        If Not _data.ContainsKey(section) Then _data(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _data(section)(key) = value
        Save()
    End Sub

    Public Sub SetBoolean(section As String, key As String, value As Boolean)
        SetValue(section, key, value.ToString())
    End Sub

    Public Sub SetInteger(section As String, key As String, value As Integer)
        SetValue(section, key, value.ToString())
    End Sub

    Public Function GetSlotName(index As Integer) As String
        ' Index 3 reads key Name in section "Slot3" and falls back to "Slot 3". Indexes outside 1
        ' to 20 only ever get this default unless they have been set.
        Return GetValue("Slot" & index, "Name", "Slot " & index)
    End Function

    Public Sub SetSlotName(index As Integer, name As String)
        SetValue("Slot" & index, "Name", name)
    End Sub

    Public Function GetSlotFile(index As Integer) As String
        Return GetValue("Slot" & index, "File", "slot" & index & ".wav")
    End Function

End Class
