Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

''' <summary>
''' An INI file read and written as plain text: "[section]" lines, "key=value" lines below them.
''' Keys and sections match without regard to case. A missing file or key gives the default.
''' Writing keeps every other line, and creates the file, its folder and the section when needed.
''' </summary>
Public Class CustomIniFile
    Private fileName As String

    Public Sub New(fileName As String)
        Me.fileName = fileName
    End Sub

    ''' <summary>
    ''' Sets key in section to value.
    ''' </summary>
    Public Sub WriteINI(key As String, section As String, value As String)
        Dim lines As List(Of String) = readLines()
        Dim insertAt As Integer = -1
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim sectionName As String = getSectionName(lines(i))
            If sectionName IsNot Nothing Then
                If inSection Then Exit For
                inSection = String.Equals(sectionName, section, StringComparison.OrdinalIgnoreCase)
                If inSection Then insertAt = i + 1
            ElseIf inSection Then
                If String.Equals(getKeyName(lines(i)), key, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = key & "=" & value
                    saveLines(lines)
                    Return
                End If
                ' New keys go after the section's last non-blank line.
                If lines(i).Trim() <> "" Then insertAt = i + 1
            End If
        Next
        If insertAt = -1 Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim() <> "" Then lines.Add("")
            lines.Add("[" & section & "]")
            insertAt = lines.Count
        End If
        lines.Insert(insertAt, key & "=" & value)
        saveLines(lines)
    End Sub

    Public Sub WriteINIBool(key As String, section As String, value As Boolean)
        WriteINI(key, section, If(value, "True", "False"))
    End Sub

    ''' <summary>
    ''' The value of key in section, or defaultValue when the file or key is missing. With
    ''' writeDefault, a missing key is written with defaultValue, so that a first run creates the
    ''' file with every setting it reads.
    ''' </summary>
    Public Function settingsGetString(key As String, section As String, defaultValue As String, writeDefault As Boolean) As String
        Dim value As String = readValue(key, section)
        If value Is Nothing Then
            If writeDefault Then WriteINI(key, section, defaultValue)
            Return defaultValue
        End If
        Return value
    End Function

    ''' <summary>
    ''' As settingsGetString; a value that is not a whole number also gives defaultValue.
    ''' </summary>
    Public Function settingsGetInt32(key As String, section As String, defaultValue As Integer, writeDefault As Boolean) As Integer
        Dim result As Integer
        If Integer.TryParse(settingsGetString(key, section, CStr(defaultValue), writeDefault), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' As settingsGetString. Numbers are read invariantly; a comma is read as the decimal point,
    ''' since CStr writes one under some cultures. A value that is no number gives defaultValue.
    ''' </summary>
    Public Function settingsGetDouble(key As String, section As String, defaultValue As Double, writeDefault As Boolean) As Double
        Dim text As String = settingsGetString(key, section, defaultValue.ToString(CultureInfo.InvariantCulture), writeDefault)
        Dim result As Double
        If Double.TryParse(text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' As settingsGetString, for the values WriteINIBool writes ("True"/"False"); anything else
    ''' gives defaultValue.
    ''' </summary>
    Public Function settingsGetBool(key As String, section As String, defaultValue As Boolean, writeDefault As Boolean) As Boolean
        Dim result As Boolean
        If Boolean.TryParse(settingsGetString(key, section, If(defaultValue, "True", "False"), writeDefault), result) Then
            Return result
        End If
        Return defaultValue
    End Function

    ' The value of key in section, or Nothing when the file, section or key is missing.
    Private Function readValue(key As String, section As String) As String
        Dim inSection As Boolean = False
        For Each line As String In readLines()
            Dim sectionName As String = getSectionName(line)
            If sectionName IsNot Nothing Then
                inSection = String.Equals(sectionName, section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso String.Equals(getKeyName(line), key, StringComparison.OrdinalIgnoreCase) Then
                Return line.Substring(line.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return Nothing
    End Function

    ' The section named by a "[section]" line, or Nothing for any other line.
    Private Shared Function getSectionName(line As String) As String
        Dim t As String = line.Trim()
        If t.StartsWith("[") AndAlso t.EndsWith("]") Then Return t.Substring(1, t.Length - 2).Trim()
        Return Nothing
    End Function

    ' The key of a "key=value" line, or Nothing for a comment or any other line.
    Private Shared Function getKeyName(line As String) As String
        Dim t As String = line.Trim()
        If t.StartsWith(";") OrElse t.StartsWith("#") OrElse t.IndexOf("="c) < 1 Then Return Nothing
        Return t.Substring(0, t.IndexOf("="c)).Trim()
    End Function

    Private Function readLines() As List(Of String)
        If Not File.Exists(fileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(fileName))
    End Function

    Private Sub saveLines(lines As List(Of String))
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
        If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        File.WriteAllLines(fileName, lines)
    End Sub
End Class
