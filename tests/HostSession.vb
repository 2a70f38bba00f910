Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Runs the program as users do: the host runner as its own process under Mono, in a fresh copy
''' of the stand-in game folder with the tool's scripts laid in, fed input lines. Several runs of
''' one session share the folder, as restarts of the game do.
''' </summary>
Public Class HostSession
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wpl-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs", "game"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        CopyFolder(Path.Combine(root, "stubs", "game"), Folder)
        CopyFolder(Path.Combine(root, "src", "scripts"), Path.Combine(Folder, "scripts"))
    End Sub

    ''' <summary>Starts the game, feeds the lines and gives everything it printed.</summary>
    Public Function Run(ByVal ParamArray lines As String()) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WPLHost.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = Folder}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("WPL_GAME_FOLDER") = Folder
        Using p As Process = Process.Start(start)
            p.StandardInput.Write(String.Join(vbLf, lines) & vbLf)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>A file of the game folder, by its path in the game's own (backslash) form.</summary>
    Public Function FilePath(ByVal name As String) As String
        Return Path.Combine(Folder, name.TrimStart("\"c).Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Private Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
        Next
        For Each d As String In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub
End Class

''' <summary>Reading what the program printed.</summary>
Public Module Printed
    Public Function Lines(ByVal output As String) As String()
        Return output.Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function Count(ByVal output As String, ByVal text As String) As Integer
        Return (output.Length - output.Replace(text, "").Length) \ text.Length
    End Function

    ''' <summary>Each text appears in the output after the one before it.</summary>
    Public Sub AssertInOrder(ByVal output As String, ByVal ParamArray texts As String())
        Dim at As Integer = 0
        For Each t As String In texts
            Dim found As Integer = output.IndexOf(t, at, StringComparison.Ordinal)
            Xunit.Assert.True(found >= 0, "missing in order: " & t)
            at = found + t.Length
        Next
    End Sub
End Module
