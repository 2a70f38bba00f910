' Runs a free-moving editor camera, WEB_CAM, and the console commands that tune it. toggleCamera
' creates the camera on first use and records the player's ground position in PLAYER_POS and
' EDITED_POS. deactivateCam later puts the character back at PLAYER_POS, visible and unfrozen. The
' command handlers store FOV, ZOOM, CAMERA_POS, ROTATION and OFFSET in public fields for use
' elsewhere. Rotation and offset are also applied to the camera at once when it exists.
Imports GTA
Imports System.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports WPL_tool.WPL_InOut
Imports WPL_tool.WPL_Editor
Imports WPL_tool.Common
Imports WPL_tool.WPL_Object
Module WPL_Cam
    Public ROTATION, OFFSET As Vector3
    Public WEB_CAM As Camera
    Public CAM_EDIT_POS As Boolean
    Dim camPos As GTA.Vector3
    Public CAMERA_POS As Integer
    Public ZOOM As Single, FOV As Single = 50
    Public PLAYER_POS As GTA.Vector3
    Public MOVE_EDIT_TOGGLE As Boolean
    Public ROLL As Single
    Public MOVE_SPEED As Single = 1


    Public Sub deactivateCam()
        ' A missing camera is created first so that there is one to deactivate; the player is then
        ' restored.
        If Game.Exists(WEB_CAM) = False Then
            WEB_CAM = New Camera
        End If
        If Game.Exists(WEB_CAM) Then
            Game.LocalPlayer.Character.Position = PLAYER_POS
            Game.LocalPlayer.Character.FreezePosition = False
            Game.LocalPlayer.Character.Visible = True
            WEB_CAM.Deactivate()
        End If


    End Sub

    Public Sub activateCam()
        If Game.Exists(WEB_CAM) = False Then
            WEB_CAM = New Camera
        End If

        If Game.Exists(WEB_CAM) Then

            WEB_CAM.Activate()

        End If


    End Sub

    Public Sub setCamera(ByVal e As GTA.ParameterCollection)
        Dim cp As Integer = 0
        If (e.Count > 0) Then
            ' A non-integer argument leaves CAMERA_POS unchanged and prints nothing.
            If Not Integer.TryParse(e(0), cp) Then Exit Sub
            CAMERA_POS = cp


            debugThis("SETTING CAM TO " & e(0), "")
        End If
    End Sub

    Public Sub teleportCamToObject(ByVal pos As Vector3)
        If Game.Exists(WEB_CAM) = True Then
            If WEB_CAM.isActive Then
                ' The camera is placed 3 units along +Y and 3 up, looking back at the target. For
                ' pos (100,200,10) that gives position (100,203,13) and direction (0,-3,-3).
                WEB_CAM.Position = pos + New Vector3(0, 3, 3)
                WEB_CAM.Direction = pos - WEB_CAM.Position
                viewPortToObjectRoom()
            End If
        End If

    End Sub


    Public Sub setCamFOV(ByVal e As GTA.ParameterCollection)
        If (e.Count > 0) Then
            If IsNumeric(e(0)) Then
                ' FOV is printed even when the argument is not numeric and the value stays
                ' unchanged.
                FOV = Single.Parse(e(0))
            End If
            Game.Console.Print("FOV set to : " & FOV)
        End If

    End Sub

    ''' <summary>
    ''' Three numeric parameters turn the editor camera to that rotation.
    ''' </summary>
    Public Sub setCamRotation(ByVal e As GTA.ParameterCollection)
        If e.Count = 3 AndAlso IsNumeric(e(0)) AndAlso IsNumeric(e(1)) AndAlso IsNumeric(e(2)) Then
            ROTATION = New Vector3(Single.Parse(e(0)), Single.Parse(e(1)), Single.Parse(e(2)))
            If Game.Exists(WEB_CAM) Then WEB_CAM.Rotation = ROTATION
        End If
    End Sub

    ''' <summary>
    ''' Three numeric parameters move the editor camera by that offset.
    ''' </summary>
    Public Sub setCamOffset(ByVal e As GTA.ParameterCollection)
        If e.Count = 3 AndAlso IsNumeric(e(0)) AndAlso IsNumeric(e(1)) AndAlso IsNumeric(e(2)) Then
            OFFSET = New Vector3(Single.Parse(e(0)), Single.Parse(e(1)), Single.Parse(e(2)))
            If Game.Exists(WEB_CAM) Then WEB_CAM.Position += OFFSET
        End If
    End Sub

    Public Sub zoomx(ByVal e As GTA.ParameterCollection)
        If (e.Count > 0) AndAlso IsNumeric(e(0)) Then
            ZOOM = Single.Parse(e(0))
        End If
    End Sub

    Public Sub toggleCamera(Optional ByVal val As Integer = 0)

        If Game.Exists(WEB_CAM) = False Then

            PLAYER_POS = Game.LocalPlayer.Character.Position.ToGround

            WEB_CAM = New Camera
            WEB_CAM.Rotation = ROTATION
            WEB_CAM.Position = Game.CurrentCamera.Position
            WEB_CAM.Rotation = Game.CurrentCamera.Rotation
            EDITED_POS = PLAYER_POS
        End If

        ' Or evaluates both sides. An active camera is always deactivated, and val = 0 deactivates
        ' an inactive one too, so only a nonzero val on an inactive camera activates it.
        If WEB_CAM.isActive = True Or val = 0 Then

            deactivateCam()

        ElseIf WEB_CAM.isActive = False Or val = 1 Then

            ' When SELECTED equals the object count, the camera first snaps to the game camera.
            ' Otherwise it reopens where it was left.
            If OBJECTS.Count = SELECTED Then
                WEB_CAM.Position = Game.CurrentCamera.Position
                WEB_CAM.Rotation = Game.CurrentCamera.Rotation
            End If

            activateCam()

        End If

    End Sub

End Module
