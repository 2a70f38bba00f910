' The host runner: stands in for the game's script host. It starts the scripts in the game folder,
' then reads input lines from standard input (see README.md) and runs frames, keys, mouse and
' console commands. Console lines, screen text changes and world events go to standard output.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports GTA

Module Program

    Sub Main()
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Environment.CurrentDirectory = Game.InstallFolder
        ' Only these five scripts start, in this order, unlike ScriptHookDotNet, which loads the
        ' scripts it finds in the game's scripts folder.
        Start(Function() New WPL_tool.Main())
        Start(Function() New WPL_tool.Debugger())
        Start(Function() New WPL_tool.ScriptInfo())
        Start(Function() New WPL_tool.WPL_Graphics())
        Start(Function() New WPL_tool.WPL_SearchControl())

        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Run(line.Trim())
            line = Console.ReadLine()
        End While
    End Sub

    ''' <summary>A script whose constructor throws is reported and not started.</summary>
    Private Sub Start(ByVal create As Func(Of Script))
        Dim before As Integer = Engine.Scripts.Count
        Try
            create()
        Catch ex As Exception
            Engine.Out("error starting script: " & ex.ToString())
            Engine.Scripts.RemoveRange(before, Engine.Scripts.Count - before)
        End Try
    End Sub

    Private Sub Run(ByVal line As String)
        If line = "" OrElse line.StartsWith("#") Then Return
        Dim words As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim args As String() = words.Skip(1).ToArray()
        Select Case words(0)
            Case "tick"
                For i As Integer = 1 To If(args.Length > 0, Integer.Parse(args(0)), 1)
                    Engine.RunFrame()
                Next
            Case "key"
                Press(args(0), Engine.FrameKeys)
            Case "hold"
                Press(args(0), Engine.HeldKeys)
            Case "release"
                For Each k As Keys In ParseKeys(args(0))
                    Engine.HeldKeys.Remove(k)
                Next
            Case "mouse"
                Engine.MouseMove = New PointF(Number(args(0)), Number(args(1)))
            Case "wheel"
                Engine.Wheel = Integer.Parse(args(0))
            Case "click"
                Click(args(0), Engine.FrameButtons)
            Case "down"
                Click(args(0), Engine.HeldButtons)
            Case "up"
                Engine.HeldButtons.Remove(ParseButton(args(0)))
            Case "camera"
                Game.CurrentCamera.Position = New Vector3(Number(args(0)), Number(args(1)), Number(args(2)))
                If args.Length >= 5 Then Game.CurrentCamera.Rotation = New Vector3(Number(args(3)), 0, Number(args(4)))
            Case "interior"
                Engine.Interiors.Add(New KeyValuePair(Of String, Vector3)(args(0), New Vector3(Number(args(1)), Number(args(2)), Number(args(3)))))
            Case "player"
                Engine.LocalPlayer.Character.Position = New Vector3(Number(args(0)), Number(args(1)), Number(args(2)))
            Case Else
                Dim target As Script = Engine.Scripts.LastOrDefault(Function(s) s.Commands.ContainsKey(words(0)))
                If target Is Nothing Then
                    Engine.Out("unknown command: " & words(0))
                Else
                    target.RunCommand(words(0), New ParameterCollection(args))
                End If
        End Select
    End Sub

    ''' <summary>The key (with its modifiers) reads as held in the given set, and every script's KeyDown runs.</summary>
    Private Sub Press(ByVal name As String, ByVal held As HashSet(Of Keys))
        Dim keys As List(Of Keys) = ParseKeys(name)
        For Each k As Keys In keys
            held.Add(k)
        Next
        Dim e As New GTA.KeyEventArgs(keys.Last(), keys.Contains(Windows.Forms.Keys.ShiftKey), keys.Contains(Windows.Forms.Keys.ControlKey), MouseButtons.None)
        For Each s As Script In Engine.Scripts.ToArray()
            s.RunKeyDown(e)
        Next
    End Sub

    Private Sub Click(ByVal name As String, ByVal held As HashSet(Of MouseButtons))
        Dim button As MouseButtons = ParseButton(name)
        held.Add(button)
        Dim key As Keys = If(button = MouseButtons.Left, Keys.LButton, If(button = MouseButtons.Right, Keys.RButton, Keys.MButton))
        Dim e As New GTA.KeyEventArgs(key, False, False, button)
        For Each s As Script In Engine.Scripts.ToArray()
            s.RunKeyDown(e)
        Next
    End Sub

    ''' <summary>"Shift+Space" gives the modifier keys (left and generic) and then the key.</summary>
    Private Function ParseKeys(ByVal name As String) As List(Of Keys)
        Dim result As New List(Of Keys)
        For Each part As String In name.Split("+"c)
            Select Case part.ToLowerInvariant()
                Case "shift" : result.AddRange({Keys.ShiftKey, Keys.LShiftKey})
                Case "control", "ctrl" : result.AddRange({Keys.ControlKey, Keys.LControlKey})
                Case "alt" : result.AddRange({Keys.Menu, Keys.LMenu})
                Case Else : result.Add(CType([Enum].Parse(GetType(Keys), part, True), Keys))
            End Select
        Next
        Return result
    End Function

    Private Function ParseButton(ByVal name As String) As MouseButtons
        Return CType([Enum].Parse(GetType(MouseButtons), name, True), MouseButtons)
    End Function

    Private Function Number(ByVal text As String) As Single
        Return Single.Parse(text, CultureInfo.InvariantCulture)
    End Function

End Module
