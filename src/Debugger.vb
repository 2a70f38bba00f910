' Registers a "bug" console command that appends one line per call (author, timestamp, message) to
' debug.txt in the scripts\placement\debugger folder, creating the folder first when it is
' missing.
Imports GTA
Imports System.IO

Public Class Debugger : Inherits Script

    Sub New()
        BindConsoleCommand("bug", AddressOf writebug)
    End Sub


    Public Sub writebug(ByVal e As ParameterCollection)
        If e.Count = 0 Then Exit Sub

        'check if folder exists
        If Not Directory.Exists(Game.InstallFolder & "\scripts\placement\debugger\") Then
            Directory.CreateDirectory(Game.InstallFolder & "\scripts\placement\debugger\")
        End If

        Dim time_ As String = DateTime.Now.ToString("yyyy:MM:dd:HH:mm:ss")
        Dim msg As String = ""

        If e.Count > 1 Then
            ' Joining starts at index 1, so the first parameter is left out of the message, and a
            ' single parameter writes an empty message.
            For i As Integer = 1 To e.Count - 1
                msg &= " " & e(i)
            Next
        End If

        File.AppendAllLines(Game.InstallFolder & "\scripts\placement\debugger\debug.txt", {CURRENT_AUTHOR & ", " & time_ & ", " & msg})

        Game.Console.Print("Bug successfully written to debugger folder")
    End Sub

End Class
