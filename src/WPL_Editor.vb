Imports GTA
Imports System.Collections.ObjectModel
Imports System.Windows.Forms

''' <summary>
''' Editor state: the placed objects and the lists kept index-aligned with OBJECTS, the selection,
''' the settings that WPL_INIFile loads (starting at loadAll's defaults) and the editor keys. Its
''' loops run from Main's Tick.
''' </summary>
Module WPL_Editor

    ' Objects placed in this session, and the lists parallel to them (see WPL_Object.addObject).
    Public OBJECTS As New Collection(Of GTA.Object)
    Public OBJ_POS As New Collection(Of Vector3)
    ' The same list as the mouse rotation cache, so wheel rotation continues from it.
    Public OBJ_ROTATION As Collection(Of Vector3) = WPL_Mouse.temp_rotation
    Public START_POS As New Collection(Of Vector3)
    Public START_ROT As New Collection(Of Vector3)
    Public TEMP_HEAD As New Collection(Of Single)
    Public MODELS As New Collection(Of String)
    Public COLORS As New Collection(Of Drawing.Color)
    Public INTERIORS As New Collection(Of String)
    Public INTERIOR_OFFSETS As New Collection(Of Vector3)
    Public LOADED_OFFSETS As New Collection(Of GTAVector.GTAVector3)
    Public LOADED_OBJECTS As New Collection(Of String)

    ' Selection: SELECTED is the current object, SELECTED_OBJECTS the group, BLIPS parallel to it.
    Public SELECTED As Integer = 0
    Public SELECTED_OBJECTS As New Collection(Of Integer)
    Public BLIPS As New Collection(Of Blip)
    Public TEMP_BLIP As Blip
    Public TEMP_OBJ As GTA.Object

    Public EDIT_ACTIVATE As Boolean = False
    Public EDITED_POS As Vector3
    Public LAST_ADDED_POSITION As Vector3
    Public NEW_POINT As Boolean = False
    Public NEW_POS_TO_GROUND As Boolean = False
    Public EDITING_ADD_NEW As Boolean = False
    Public STARTED_MOVE As Boolean = False
    Public THROWN As Boolean = False
    Public SAFE_REMOVE As Boolean = True
    Public OBJ_MODEL As String = ""
    Public obj_hash As Integer = 0
    Public CURRENT_AUTHOR As String = "unknown"

    ' Brush: W with KEY_NEW_POINT scatters BRUSH_DENSITY objects within BRUSH_SIZE.
    Public BRUSH_ON As Boolean = True
    Public BRUSH_SIZE As Single = 20
    Public BRUSH_DENSITY As Integer = 3
    Public MOUSE_SPEED_AUTO As Boolean = True
    Public MOUSE_SPEED As Single = 10

    ' Settings read by WPL_INIFile.loadAll, at its defaults.
    Public ROTATION_ANGLE As Single = 30
    Public PLACEMENT_DISTANCE As Single = 5
    Public HEIGHT_MOVE As Single = 0.5
    Public CAM_TO_GROUND_DISTANCE As Single = 100
    Public PUSH_POWER As Single = 2
    Public DRAW_SPHERE As Boolean = True
    Public SELECTION_PRECISION As Single = 0.3
    Public AUTO_SAVE_EVERY As Integer = 1
    Public UPDATE_GTADAT As Boolean = False
    Public WPL_EXPORT As Boolean = True
    Public EXPORT_PATH As String = "\pc\data\maps\"
    Public DISABLE_RADAR As Boolean = False
    Public PLAY_RADIO As Boolean = False
    Public DISABLE_INTERIOR As Boolean = False
    Public SHOW_INFO_TIPS As Boolean = True

    ' Editor keys, named in the [COMMANDS] section of wpledit.ini.
    Public Const KEY_ACTIVATE_EDITOR As Keys = Keys.F5
    Public Const KEY_ACTIVATE_MENU As Keys = Keys.F4
    Public Const KEY_CLEAR_ALL_OBJECTS As Keys = Keys.F8
    Public Const KEY_DELETE_OBJECT As Keys = Keys.Delete
    Public Const KEY_ACTIVATE_PHYSICS As Keys = Keys.P
    Public Const KEY_NEW_POINT As Keys = Keys.G
    Public Const KEY_BRUSH As Keys = Keys.V
    Public Const KEY_MOVE_ROTATE_MODIFIER As Keys = Keys.Insert
    Public Const KEY_ROTATION_MODIFIER_X As Keys = Keys.X
    Public Const KEY_ROTATION_MODIFIER_Y As Keys = Keys.LShiftKey

    ''' <summary>
    ''' 0 switches editing on or off; 1 switches it off, so that editRefresh then hands the camera
    ''' and the player back.
    ''' </summary>
    Public Sub toggleEditing(ByVal val As Integer)
        If val = 0 Then
            EDIT_ACTIVATE = Not EDIT_ACTIVATE
            debugThis("EDIT MODE " & If(EDIT_ACTIVATE, "ON", "OFF"))
        Else
            EDIT_ACTIVATE = False
        End If
    End Sub

    ''' <summary>
    ''' Every frame. While editing, the player stays frozen and hidden, and CAM_EDIT_POS follows
    ''' the Tab free-move toggle. In free-move mode the editor camera turns with the mouse and flies
    ''' with W, S, A and D at MOVE_SPEED. The camera's field of view follows fov and zoom.
    ''' </summary>
    Public Sub editorActivateLoop()
        If Not EDIT_ACTIVATE Then
            CAM_EDIT_POS = False
            Return
        End If
        Game.LocalPlayer.Character.FreezePosition = True
        Game.LocalPlayer.Character.Visible = False
        Game.LocalPlayer.CanControlCharacter = False
        CAM_EDIT_POS = MOVE_EDIT_TOGGLE

        If Not Game.Exists(WEB_CAM) Then Return
        WEB_CAM.FOV = If(ZOOM > 0, FOV / ZOOM, FOV)
        If Not CAM_EDIT_POS Then Return

        ' One unit of mouse movement turns the camera by 100 degrees.
        Dim mouse As Drawing.PointF = Game.Mouse.Movement
        WEB_CAM.Rotation = New Vector3(WEB_CAM.Rotation.X - mouse.Y * 100, 0, WEB_CAM.Rotation.Z - mouse.X * 100)
        Dim heading As Single = WEB_CAM.Rotation.Z
        If Game.isKeyPressed(Keys.W) Then WEB_CAM.Position += WEB_CAM.Direction * MOVE_SPEED
        If Game.isKeyPressed(Keys.S) Then WEB_CAM.Position -= WEB_CAM.Direction * MOVE_SPEED
        If Game.isKeyPressed(Keys.A) Then WEB_CAM.Position += Helper.HeadingToDirection(heading + 90) * MOVE_SPEED
        If Game.isKeyPressed(Keys.D) Then WEB_CAM.Position += Helper.HeadingToDirection(heading - 90) * MOVE_SPEED
    End Sub

    ''' <summary>
    ''' Every frame, while editing and while SELECTED is an object: wheel selection and T grounding.
    ''' </summary>
    Public Sub selectionAndPlacement()
        If Not EDIT_ACTIVATE Or OBJECTS.Count <= SELECTED Then Return
        WPL_Commands.watchSelectObjectKey()
        WPL_Commands.watchPlaceToGroundKey()
    End Sub

    ''' <summary>
    ''' Deletes every editor object and blip and empties the editor lists. True (the clear key)
    ''' says so on screen.
    ''' </summary>
    Public Sub clearAll(ByVal flag As Boolean)
        For Each o As GTA.Object In OBJECTS
            If Game.Exists(o) Then o.Delete()
        Next
        For Each b As Blip In BLIPS
            If Game.Exists(b) Then b.Delete()
        Next
        If Game.Exists(TEMP_BLIP) Then TEMP_BLIP.Delete()
        WPL_InOut.clearStructures()
        TEMP_HEAD.Clear()
        BLIPS.Clear()
        LOADED_OFFSETS.Clear()
        SELECTED = 0
        If flag Then debugThis("ALL OBJECTS CLEARED")
    End Sub

    ''' <summary>
    ''' Deletes object i and removes index i from every list parallel to OBJECTS. The group
    ''' selection is cleared, as its indices shift, and SELECTED stays in range.
    ''' </summary>
    Public Sub removeAllAtPos(ByVal i As Integer)
        If i < 0 Or i >= OBJECTS.Count Then Return
        If Game.Exists(OBJECTS(i)) Then OBJECTS(i).Delete()
        MODELS.RemoveAt(i)
        OBJECTS.RemoveAt(i)
        OBJ_POS.RemoveAt(i)
        COLORS.RemoveAt(i)
        START_POS.RemoveAt(i)
        START_ROT.RemoveAt(i)
        If TEMP_HEAD.Count > i Then TEMP_HEAD.RemoveAt(i)
        If OBJ_ROTATION.Count > i Then OBJ_ROTATION.RemoveAt(i)
        If INTERIORS.Count > i Then INTERIORS.RemoveAt(i)
        If INTERIOR_OFFSETS.Count > i Then INTERIOR_OFFSETS.RemoveAt(i)
        If LOADED_OFFSETS.Count > i Then LOADED_OFFSETS.RemoveAt(i)
        If WPL_InOut.inst.Count > i Then WPL_InOut.inst.RemoveAt(i)

        For Each b As Blip In BLIPS
            If Game.Exists(b) Then b.Delete()
        Next
        BLIPS.Clear()
        SELECTED_OBJECTS.Clear()
        If SELECTED >= OBJECTS.Count Then SELECTED = Math.Max(OBJECTS.Count - 1, 0)
        debugThis("OBJECT REMOVED")
    End Sub

    ''' <summary>Console obj_z: the height step of Q with the wheel.</summary>
    Public Sub setHeightOffset(ByVal e As ParameterCollection)
        setFromParameter(e, HEIGHT_MOVE, "Height offset")
    End Sub

    ''' <summary>Console obj_roll: the angle of one wheel step of rotation.</summary>
    Public Sub setRotationAngle(ByVal e As ParameterCollection)
        setFromParameter(e, ROTATION_ANGLE, "Rotation angle")
    End Sub

    ''' <summary>Console dist: the distance between objects placed while the button is held.</summary>
    Public Sub setPlacementDistance(ByVal e As ParameterCollection)
        setFromParameter(e, PLACEMENT_DISTANCE, "Placement distance")
    End Sub

    ''' <summary>Like zoomx and setCamFOV: a numeric first parameter sets the value, other input leaves it.</summary>
    Private Sub setFromParameter(ByVal e As ParameterCollection, ByRef value As Single, ByVal name As String)
        If e.Count > 0 AndAlso IsNumeric(e(0)) Then
            value = Single.Parse(e(0))
            Game.Console.Print(name & " set to : " & value)
        End If
    End Sub

End Module
