' Shows help tips loaded from helper.dat one at a time while the editor is active, and only after
' the user has been idle for 15 seconds. init reads the tip and section arrays and passes them to
' replaceKeyNamesWithKeyCodes, which rewrites KEY_ and INI_ placeholders with values from
' wpledit.ini and only then sets IS_HELP_LOADED. The tick handler records mouse activity in
' LAST_TIME_USER_INPUT and the key handler records key presses. shuffleText uses HELP_LAST_TIME to
' space tips 15 seconds apart and restarts and reloads the list when it runs out. The info command
' jumps to a chosen tip.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

Public Class ScriptInfo : Inherits Script


#Region "Variables"
    Public CURRENT_HELP As Integer = 0
    Private helpStrings() As WPL_Dictionary.Item
    Private helpSections() As WPL_Dictionary.InfoSection
    ''' <summary>
    ''' Timer value after which the next tip may be shown; zero clears the wait.
    ''' </summary>
    Public HELP_LAST_TIME As Integer = 0
    Public IS_HELP_LOADED As Boolean = False
    Public RELOAD_COUNT As Integer = 0
    Public LAST_TIME_USER_INPUT As Integer = 0

#End Region

    Sub New()
        init() 'setting up basics

        BindConsoleCommand("info", AddressOf showHelpMessage)
    End Sub

    Public Sub showHelpMessage(ByVal e As ParameterCollection)
        If e.Count = 1 Then
            Dim tipIndex As Integer
            If Integer.TryParse(e(0), tipIndex) Then
                ' Accepts 0 to Length - 2, so with five tips only 0 to 3 are taken and anything
                ' else is ignored. Clearing both timestamps lets the chosen tip appear on the next
                ' idle check instead of waiting.
                If helpStrings IsNot Nothing AndAlso tipIndex + 1 < helpStrings.Length And tipIndex >= 0 Then
                    CURRENT_HELP = tipIndex
                    HELP_LAST_TIME = 0
                    LAST_TIME_USER_INPUT = 0
                End If
            End If
        Else
            Game.Console.Print("Current info id is : " & CURRENT_HELP)
        End If
    End Sub

    Public Sub init()
        IS_HELP_LOADED = False
        CURRENT_HELP = 0
        HELP_LAST_TIME = 0


        WPL_Dictionary.readBinary(Game.InstallFolder & "\scripts\placement\helper.dat", -1, helpStrings, helpSections)

        If helpStrings IsNot Nothing Then
            replaceKeyNamesWithKeyCodes()
        Else
            ' Leaving IS_HELP_LOADED False keeps shuffleText away from the missing array.
            IS_HELP_LOADED = False
        End If

        RELOAD_COUNT = 0
    End Sub

    Public Sub replaceKeyNamesWithKeyCodes()
        Dim TempSet As SettingsFile = SettingsFile.Open(Game.InstallFolder & "\scripts\wpledit.ini")
        TempSet.Load()

        If helpStrings.Length > 0 Then
            Dim c As Integer = 0
            For Each item As WPL_Dictionary.Item In helpStrings
                Dim TempString As String = WPL_Dictionary.BytesToString(item.Name)

                ' Returning here leaves IS_HELP_LOADED False, so no tips are shown, while entries
                ' before this one keep their rewritten text.
                If TempString Is Nothing Then Exit Sub

                If TempString.Contains("KEY_") Or TempString.Contains("INI_") Then
                    Dim TempArray() As String = WPL_Dictionary.BytesToString(item.Name).Split(" "c)
                    Dim specialString As String = ""
                    ' Each word is appended before it is examined, so the Replace calls below
                    ' rewrite the placeholder in the text gathered so far, including any earlier
                    ' copy of it. Every word also gains a trailing space.
                    For Each part As String In TempArray
                        specialString &= part & " "
                        If part.Contains("KEY_") Then
                            part = part.Trim
                            part = part.Replace(",", "")
                            part = part.Replace(".", "")
                            part = part.Replace("!", "")
                            part = part.Replace("?", "")

                            ' The lookup uses the name without the KEY_ prefix in the COMMANDS
                            ' section, with Keys.Back as the fallback. A missing entry, or one set
                            ' to Back, leaves the placeholder as written. If KEY_SAVE maps to F5,
                            ' "Press KEY_SAVE, now" becomes "Press F5, now".
                            Dim keyName As Keys = TempSet.GetValueKey(part.Replace("KEY_", ""), "COMMANDS", Keys.Back)
                            If keyName.ToString <> "Back" Then
                                If specialString.Contains(part) Then
                                    specialString = specialString.Replace(part, keyName.ToString)
                                End If
                            End If
                        ElseIf part.Contains("INI_") Then
                            part = part.Trim
                            part = part.Replace(",", "")
                            part = part.Replace(".", "")
                            part = part.Replace("!", "")
                            part = part.Replace("?", "")

                            ' INI_CAMERA_SPEED splits into INI, CAMERA and SPEED, so CAMERA is the
                            ' section and SPEED the key. An empty or missing value puts "default"
                            ' in the text.
                            Dim parts() As String = part.Split("_"c)
                            If parts.Length > 1 Then
                                Dim iniValue As String = TempSet.GetValueString(part.Replace("INI_" & parts(1) & "_", ""), parts(1), "")
                                If iniValue.ToString <> "" Then
                                    If specialString.Contains(part) Then
                                        specialString = specialString.Replace(part, iniValue)
                                    End If
                                Else
                                    If specialString.Contains(part) Then
                                        specialString = specialString.Replace(part, "default")
                                    End If
                                End If
                            End If

                        End If
                    Next
                    ' item is only read; the new text is written back through c, which advances
                    ' for every entry to stay in step with the loop.
                    helpStrings(c).Name = WPL_Dictionary.UnicodeStringToBytes(specialString)
                End If
                c += 1
            Next
        End If

        IS_HELP_LOADED = True
    End Sub

    Public Sub shuffleText()
        If SHOW_INFO_TIPS = False Then Exit Sub
        If IS_HELP_LOADED = False Then Exit Sub

        If HELP_LAST_TIME < getTimerA() Then
            ' The entry at the last index is not displayed: when CURRENT_HELP reaches it, the list
            ' restarts at 0 and is reloaded. With three tips, 0 and 1 are shown 15 seconds apart,
            ' then init runs.
            If CURRENT_HELP + 1 < helpStrings.Length Then
                HELP_LAST_TIME = getTimerA() + 15000
                showInfo(WPL_Dictionary.BytesToString(helpStrings(CURRENT_HELP).Name), False, 10000, "")
                CURRENT_HELP += 1
            Else
                RELOAD_COUNT = 1
                CURRENT_HELP = 0
            End If
        End If


        'this part is because it sometimes miss undefined memory addresses after more than 500 elements have passed and the game starts to crash
        If RELOAD_COUNT = 1 Then
            RELOAD_COUNT = 0
            init()
        End If


    End Sub

    Private Sub HelpData_KeyDown(sender As Object, e As GTA.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Keys.Enter Then
            ' Enter clears the wait so the next tip comes on the next idle check; like PageDown,
            ' it does not count as user input.
            HELP_LAST_TIME = 0
        ElseIf e.Key = Keys.PageDown Then
            init()
        Else
            ' Any other key postpones tips by another 15 seconds.
            LAST_TIME_USER_INPUT = getTimerA()
        End If
    End Sub

    Private Sub HelpData_Tick(sender As Object, e As System.EventArgs) Handles Me.Tick

        ' Tips and idle tracking run only while editing is active.
        If EDIT_ACTIVATE = False Then Exit Sub

        'check for any mouse movement, keyboard pressed and mouse wheel scroll
        If Game.Mouse.isButtonDown(MouseButtons.Left) Or Game.Mouse.isButtonDown(MouseButtons.Right) Or Game.Mouse.isButtonDown(MouseButtons.Middle) Then
            LAST_TIME_USER_INPUT = getTimerA()
        End If
        If Game.Mouse.Movement.X <> 0 Or Game.Mouse.Movement.Y <> 0 Then
            LAST_TIME_USER_INPUT = getTimerA()
        End If

        'serve new info only after 15 seconds from the last content creator's action
        If LAST_TIME_USER_INPUT < getTimerA() - 15000 Then
            shuffleText()
        End If

    End Sub
End Class
