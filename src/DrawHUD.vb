' Draws a timed, fading message bar near the bottom of the screen, a fixed label box, and an
' optional menu. showInfo sets the message, restores its opacity, and sets FADE_TIMER to the
' current TIMERA value plus a delay. Each call to drawHud after that compares TIMERA against that
' deadline. Past the deadline, DECAY lowers the text and background alpha step by step until the
' text is invisible, and then IS_DRAW_COMPLETE is set. drawMenu reads the MENU_ON, menu and
' MENU_ID fields of WPL_HUD to lay out and highlight its buttons.
Imports GTA
Imports System.Drawing
Module DrawHUD

    Public FADE_TIMER As Integer = 0
    Public IS_DRAW_COMPLETE As Boolean = False
    Public DECAY As Boolean = False

    ''' <summary>
    ''' Alpha is reset to 200 for both colours so that a new message is fully visible even if the
    ''' previous one had faded to zero.
    ''' </summary>
    Sub showInfo(ByVal info As String, Optional ByVal noSound As Boolean = False, Optional ByVal Delay As Integer = 500, Optional ByVal sound As String = "")
        HUD.Text = info
        HUD.ForeColor = Color.FromArgb(200, HUD.ForeColor.R, HUD.ForeColor.G, HUD.ForeColor.B)
        HUD.BackColor = Color.FromArgb(200, HUD.BackColor.R, HUD.BackColor.G, HUD.BackColor.B)

        FADE_TIMER = (getTimerA() + Delay)
        IS_DRAW_COMPLETE = False
        DECAY = False
        If noSound = False Then
            playSound(sound, 2)
        End If

    End Sub

    ''' <summary>
    ''' A SoundIndex of -1 is replaced with 0. When no sound name is given,
    ''' HEADLAMP_SWITCH_OFF_END_WRAPPER is played, from the current vehicle if the player sits in
    ''' one, otherwise as a frontend sound.
    ''' </summary>
    Sub playSound(Optional ByVal sound As String = "", Optional ByVal SoundIndex As Integer = -1)
        If SoundIndex = -1 Then
            SoundIndex = 0
        End If
        If SoundIndex <> -1 Then
            If sound = "" Then
                If Game.LocalPlayer.Character.isSittingInVehicle() Then
                    Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, "HEADLAMP_SWITCH_OFF_END_WRAPPER", Game.LocalPlayer.Character.CurrentVehicle)
                Else
                    Native.Function.Call("PLAY_SOUND_FRONTEND", SoundIndex, "HEADLAMP_SWITCH_OFF_END_WRAPPER")
                End If
            Else
                If Game.LocalPlayer.Character.isSittingInVehicle() Then
                    Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, sound, Game.LocalPlayer.Character.CurrentVehicle)
                Else
                    Native.Function.Call("PLAY_SOUND_FRONTEND", SoundIndex, sound)
                End If
            End If
        End If
    End Sub

    Sub drawHud()


        HUD.PositionY = CType((Game.Resolution.Height - (Game.Resolution.Height / 7)), Integer)
        HUD.PositionX = CType(Game.Resolution.Width / 2, Integer)
        HUD.Background = True
        HUD.SetEdge = False
        HUD.CentreText = True

        Dim point As Vector2 = DrawString.ScreenPositionToScreenPercent(CType(Game.Resolution.Width / 2, Integer), CType(Game.Resolution.Height / 1.3, Integer))
        HUD.TextScaleHeight = (point.Y / 2)
        HUD.TextScaleWidth = (point.X / 2)
        ' A tilde in the text is taken to mean a second line, so two lines are reserved.
        If HUD.Text.Contains("~") Then
            HUD.LineCount = 2
        Else
            HUD.LineCount = 1
        End If
        HUD.WrapText = False
        HUD.Font = 0
        ' Before the deadline passes, the background is held at alpha 155. On the call that finds
        ' FADE_TIMER behind TIMERA, DECAY is set, and the fade below starts in that same call.
        If Not IS_DRAW_COMPLETE And Not DECAY Then
            HUD.BackColor = Color.FromArgb(155, HUD.BackColor.R, HUD.BackColor.G, HUD.BackColor.B)
            If FADE_TIMER < getTimerA() And Not DECAY Then
                DECAY = True
            End If
        End If

        If DECAY Then
            If HUD.ForeColor.A > 0 Then
                IS_DRAW_COMPLETE = False
                ' The text fades by 5 and the background by 10 per call. For example, text at
                ' alpha 200 needs 40 calls to reach 0, while a background at 155 reaches 0 after
                ' 16 calls because of the clamp.
                Dim foreAlpha As Integer = (HUD.ForeColor.A - 5)
                Dim backAlpha As Integer = (HUD.BackColor.A - 10)
                If foreAlpha < 0 Then
                    foreAlpha = 0
                End If
                If backAlpha < 0 Then
                    backAlpha = 0
                End If
                ' Once the text is invisible, the background is forced to 0 as well, so no empty
                ' box is left.
                If foreAlpha = 0 Then
                    backAlpha = 0
                End If
                HUD.BackColor = Color.FromArgb(backAlpha, HUD.BackColor.R, HUD.BackColor.G, HUD.BackColor.B)
                HUD.ForeColor = Color.FromArgb(foreAlpha, HUD.ForeColor.R, HUD.ForeColor.G, HUD.ForeColor.B)
                HUD.DrawText()


            Else
                ' This branch runs when the text alpha is already 0. It marks the message complete
                ' and stops decay, so later calls change no alpha until showInfo runs again.
                If DECAY Then
                    IS_DRAW_COMPLETE = True
                End If
                DECAY = False
            End If
        End If
        HUD.DrawText()

        drawMenu()

        'drawing secondary stuff now
        'drawing variable text
        HUD2.BackColor = Color.FromArgb(200, 20, 20, 20)
        HUD2.ForeColor = Color.White
        HUD2.PositionY = 175
        HUD2.PositionX = CType(Game.Resolution.Width / 2, Integer)
        HUD2.Background = True
        HUD2.SetEdge = True
        HUD2.CentreText = False
        With HUD2
            .Rectangle = New System.Drawing.Rectangle(0, 0, 240, 50)

        End With
        point = DrawString.ScreenPositionToScreenPercent(CType(Game.Resolution.Width / 5, Integer), CType(Game.Resolution.Height / 4, Integer))
        HUD2.TextScaleHeight = (point.Y)
        HUD2.TextScaleWidth = (point.X)
        HUD2.Font = 0
        If HUD2.Text = "" Then
            HUD2.Text = " "
        End If

        ' The label is set to a fixed string on each call, so any earlier HUD2 text is replaced.
        HUD2.Text = "WPL tool"
        HUD2.DrawText()

    End Sub

    Sub drawMenu()
        If (Not WPL_HUD.MENU_ON) Then Return
        Dim i As Integer = 0
        ' The button whose position equals MENU_ID is drawn in inverted colours to mark the
        ' selection.
        For Each button As DrawString In WPL_HUD.menu
            If (i = WPL_HUD.MENU_ID) Then
                button.BackColor = Color.Beige
                button.ForeColor = Color.Black
            Else
                button.ForeColor = Color.White
                button.BackColor = Color.Black
            End If

            i += 1
            button.PositionX = CType(Game.Resolution.Width - (Game.Resolution.Width / 2), Integer)
            button.Background = True
            With button
                .Rectangle = New System.Drawing.Rectangle(0, 0, 240, 50)

            End With
            button.SetEdge = False
            button.CentreText = False
            Dim point = DrawString.ScreenPositionToScreenPercent(CType(Game.Resolution.Width / 3, Integer), CType(Game.Resolution.Height / 2.5, Integer))
            button.TextScaleHeight = (point.Y / 1.5)
            button.TextScaleWidth = (point.X / 1.5)
            button.Font = 0
            ' Because i is incremented first, the first button sits at 236 pixels and each
            ' following one is 56 pixels lower, for example 292 for the second.
            button.PositionY = (180 + (56 * i))
            button.DrawText()
        Next

    End Sub

End Module
