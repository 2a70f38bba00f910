' Stand-in for the game's script-hook API: a real INI file ([SECTION] lines, NAME=value lines).
' Saving writes every key read or set, so keys that were not set are kept.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public Class SettingsFile
        Implements IDisposable

        Private ReadOnly path As String
        Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal filePath As String)
            path = filePath
        End Sub

        ''' <summary>Opens the file without reading it: Load reads it, and a missing file gives empty settings.</summary>
        Public Shared Function Open(ByVal filePath As String) As SettingsFile
            Return New SettingsFile(filePath)
        End Function

        Public Sub Load()
            sections.Clear()
            If Not File.Exists(path) Then Return
            Dim section As String = ""
            For Each raw As String In File.ReadAllLines(path)
                Dim line As String = raw.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim at As Integer = line.IndexOf("="c)
                    Table(section)(line.Substring(0, at).Trim()) = line.Substring(at + 1).Trim()
                End If
            Next
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In sections
                lines.Add("[" & section.Key & "]")
                For Each entry As KeyValuePair(Of String, String) In section.Value
                    lines.Add(entry.Key & "=" & entry.Value)
                Next
            Next
            File.WriteAllLines(path, lines)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Sub SetValue(ByVal name As String, ByVal section As String, ByVal value As Object)
            Table(section)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal section As String, ByVal defaultValue As String) As String
            If sections.ContainsKey(section) AndAlso sections(section).ContainsKey(name) Then Return sections(section)(name)
            Return defaultValue
        End Function

        Public Function GetValueFloat(ByVal name As String, ByVal section As String, ByVal defaultValue As Single) As Single
            Dim value As Single
            If Single.TryParse(GetValueString(name, section, ""), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueInteger(ByVal name As String, ByVal section As String, ByVal defaultValue As Integer) As Integer
            Dim value As Integer
            If Integer.TryParse(GetValueString(name, section, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueBool(ByVal name As String, ByVal section As String, ByVal defaultValue As Boolean) As Boolean
            Dim value As Boolean
            If Boolean.TryParse(GetValueString(name, section, ""), value) Then Return value
            Return defaultValue
        End Function

        Public Function GetValueKey(ByVal name As String, ByVal section As String, ByVal defaultValue As Keys) As Keys
            Dim value As Keys
            If [Enum].TryParse(GetValueString(name, section, ""), True, value) Then Return value
            Return defaultValue
        End Function

        Private Function Table(ByVal section As String) As Dictionary(Of String, String)
            If Not sections.ContainsKey(section) Then sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return sections(section)
        End Function
    End Class

End Namespace
