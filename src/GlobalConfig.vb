''' <summary>
''' Keeps application-wide settings as section/key/value strings in app.ini under the local
''' application data folder, creating that folder on construction. The constructor either loads an
''' existing file or writes an empty one. Every setter updates the nested dictionary and then
''' rewrites the whole file, so memory and disk stay in step. Section and key lookups use the
''' default comparer and are therefore case-sensitive.
''' </summary>
Public Class GlobalConfig
    Private ReadOnly _filePath As String
    Private ReadOnly _data As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly _basePath As String


    Public ReadOnly Property BasePath As String
        Get
            Return _basePath
        End Get
    End Property

    Public Sub New()
        _basePath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FlexVoiceKeyer")
        If Not IO.Directory.Exists(_basePath) Then IO.Directory.CreateDirectory(_basePath)
        _filePath = IO.Path.Combine(_basePath, "app.ini")
        If IO.File.Exists(_filePath) Then
            Load()
        Else
            Save()
        End If
    End Sub

    Public Function GetValue(section As String, key As String, Optional defaultValue As String = "") As String
        ' Both levels must exist; a missing section or key returns defaultValue instead of
        ' throwing.
        If _data.ContainsKey(section) AndAlso _data(section).ContainsKey(key) Then
            Return _data(section)(key)
        End If
        Return defaultValue
    End Function

    Public Sub SetValue(section As String, key As String, value As String)
        If Not _data.ContainsKey(section) Then _data(section) = New Dictionary(Of String, String)
        _data(section)(key) = value
        Save()
    End Sub

    Private Sub Load()
        _data.Clear()
        Dim currentSection As String = Nothing

        For Each line As String In IO.File.ReadAllLines(_filePath)
            Dim trimmed = line.Trim()

            ' Lines before any section, and lines with neither brackets nor '=', are dropped, so
            ' they vanish on the next Save.
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                currentSection = trimmed.Substring(1, trimmed.Length - 2)
                If Not _data.ContainsKey(currentSection) Then _data(currentSection) = New Dictionary(Of String, String)
            ElseIf trimmed.Contains("=") AndAlso currentSection IsNot Nothing Then
                ' At most two parts keeps later '=' in the value: "a=b=c" gives key "a" and value
                ' "b=c". A repeated key overwrites the earlier one.
                Dim parts = trimmed.Split(New Char() {"="c}, 2)
                Dim key = parts(0).Trim()
                Dim value = parts(1).Trim()
                _data(currentSection)(key) = value
            End If
        Next
    End Sub


    Private Sub Save()
        Using writer As New IO.StreamWriter(_filePath, False)
            For Each sectionEntry In _data
                writer.WriteLine("[" & sectionEntry.Key & "]")
                For Each kvp In sectionEntry.Value
                    writer.WriteLine(kvp.Key & "=" & kvp.Value)
                Next
                writer.WriteLine()
            Next
        End Using
    End Sub

    Public Function GetBoolean(section As String, key As String, Optional defaultValue As Boolean = False) As Boolean
        ' The default goes in as "True" or "False", so a missing key parses back to defaultValue.
        ' TryParse ignores case, and any other text also falls back.
        Dim value = GetValue(section, key, defaultValue.ToString())
        Dim result As Boolean
        If Boolean.TryParse(value, result) Then Return result
        Return defaultValue
    End Function

    Public Sub SetBoolean(section As String, key As String, value As Boolean)
        SetValue(section, key, value.ToString())
    End Sub


End Class
