' Holds shared editor state plus the mouse handling that moves and turns the selected item.
' mouseMovementAndStuff does nothing unless editing is active and the camera is not being edited,
' and it returns early when the selected object or car no longer exists. Horizontal mouse motion
' becomes sideways steps and vertical motion becomes forward or backward steps relative to the
' camera heading, both added to EDITED_POS. The mouse wheel then rotates the selected object,
' starting from its cached entry in temp_rotation, or turns the selected parked car's heading.
' updateSelectedAngles refreshes that cache and logs position and orientation.
Imports GTA
Imports GTA.Helper
Imports GTA.Native
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms

Module WPL_Mouse

#Region "variables"
    Public IS_ROT_COMPLETE As Boolean = True

    Public ROT_AS_QUAT As Boolean = True

    ''' <summary>
    ''' Both collections are indexed in step with OBJECTS; temp_rotation holds the rotation that
    ''' wheel edits build on.
    ''' </summary>
    Public MODEL_DIMENSIONS As New Collection(Of Vector3)
    Public temp_rotation As New Collection(Of Vector3)


    '============== Mouse speeds when updating positions ==============
    '=== Only use mouse speed when doing an action with the mouse ====
    Public PAUSE_ON_MENU As Boolean = False
    ''' <summary>
    ''' Scales camera height above ground when MOUSE_SPEED is set automatically; higher values lower
    ''' MOUSE_SPEED faster.
    ''' </summary>
    Public MAIN_MOUSE_SPEED As Single = 1.0F

    Public FILE_EXTENSION As String = ""

    Public XBOX360 As Boolean = False
    Public PS3 As Boolean = False

#End Region


    Public Sub updateSelectedAngles(ByVal id As Integer)
        If OBJECTS.Count > id Then
            If Game.Exists(OBJECTS.Item(id)) = False Then Exit Sub

            ' The collection must already have an entry at id, because the indexer only replaces
            ' existing entries.
            temp_rotation(id) = OBJECTS(id).Rotation

            ' While the new-point key is held, EDITED_POS keeps its current value.
            If Game.IsKeyPressed(KEY_NEW_POINT) = False Then
                EDITED_POS = OBJECTS(id).Position
            End If


            If ROT_AS_QUAT = True Then
                debugThis(EDITED_POS.ToString & " : " & getObjectQuaternionNew(OBJECTS(id)).ToString, "", True)
            Else
                debugThis(EDITED_POS.ToString & " : " & quaternionToDegreeVector3(getObjectQuaternion(OBJECTS(id))).ToString, "", True)
            End If


        End If
    End Sub

    Public Sub mouseMovementAndStuff()

        If EDIT_ACTIVATE = False Then Exit Sub
        If CAM_EDIT_POS Then Exit Sub

        If Not (Game.IsKeyPressed(KEY_NEW_POINT)) And SEARCH_WPL_SECTION = WPLSections.Inst Then
            If OBJ_POS.Count > SELECTED Then
                If Game.Exists(OBJECTS(SELECTED)) = False Then
                    ' The selected object no longer exists. It is removed only when SAFE_REMOVE is
                    ' set, and either way no movement is applied this call.
                    If SAFE_REMOVE Then
                        removeAllAtPos(SELECTED)
                    End If
                    Game.Console.Print("REMOVING DAMAGED OBJECT")
                    Exit Sub 'do not start any new mouse movement until this damaged object has been deleted
                End If
            End If
            'do same for vehicles
        ElseIf Not (Game.IsKeyPressed(KEY_NEW_POINT)) And SEARCH_WPL_SECTION = WPLSections.ParkedCars Then
            If VEHICLES.Count > SELECTED Then
                If Game.Exists(VEHICLES(SELECTED)) = False Then
                    debugThis("SHOULD REMOVE THIS CAR!", "", False)
                    Exit Sub
                End If
            End If

        End If


        Dim mouse As PointF
        Dim mouseSpeed As Single = 10.0
        Dim orient As Single


        ' A distance below 1 is replaced by the larger of the model's Y and X extents once the
        ' model is in memory; until then it stays as it is and is retried on later calls.
        If PLACEMENT_DISTANCE < 1.0 Then 'set up a  new placement distance
            Dim sm As New Model(OBJ_MODEL)
            If sm.isInMemory Then
                PLACEMENT_DISTANCE = sm.GetDimensions.Y
                If PLACEMENT_DISTANCE < sm.GetDimensions.X Then
                    PLACEMENT_DISTANCE = sm.GetDimensions.X
                End If
            End If
        End If


        mouse = Game.Mouse.Movement 'get mouse movement
        orient = Game.CurrentCamera.Heading
        Dim movementVector As Vector3 = HeadingToDirection(orient)


        ' On the first pass after a selection, the angles are cached and EDITED_POS starts from
        ' the object's stored position with no movement added.
        If EDITING_ADD_NEW = False And OBJECTS.Count > SELECTED And Not NEW_POINT Then
            updateSelectedAngles(SELECTED)
            EDITING_ADD_NEW = True
            movementVector = New Vector3(0, 0, 0)

            If Not (NEW_POINT = True) And SEARCH_WPL_SECTION = WPLSections.Inst Then
                EDITED_POS = OBJ_POS(SELECTED) + movementVector
            ElseIf NEW_POINT = True And SEARCH_WPL_SECTION = WPLSections.Inst Then
                EDITED_POS += movementVector
            End If

        End If

        If MOUSE_SPEED_AUTO Then
            If NEW_POINT Then 'if is a new point to place
                ' Speed falls as the camera rises: 30 units above ground with MAIN_MOUSE_SPEED 1
                ' gives 70, while 120 units gives -20, which is raised to the floor of 5.
                MOUSE_SPEED = 100 - ((Game.CurrentCamera.Position.Z - EDITED_POS.ToGround.Z) * MAIN_MOUSE_SPEED)
            Else
                MOUSE_SPEED = 100 - ((Game.CurrentCamera.Position.Z - Game.CurrentCamera.Position.ToGround.Z) * MAIN_MOUSE_SPEED)
            End If

            If MOUSE_SPEED <= 5.0 Then MOUSE_SPEED = 5.0
        End If

        If mouse.X > 0.0 Then 'left
            movementVector = HeadingToDirection(orient - 90.0F)
            ' Dividing the direction by this value multiplies it by Abs(mouse.X) * 100 /
            ' MOUSE_SPEED. A movement of 0.05 at speed 50 scales the direction by 10, so faster
            ' mouse motion and a lower speed give longer steps.
            mouseSpeed = MOUSE_SPEED / (Abs(mouse.X) * 100.0F)
        ElseIf mouse.X < 0.0 Then 'right
            movementVector = HeadingToDirection(orient + 90.0F)
            mouseSpeed = MOUSE_SPEED / (Abs(mouse.X) * 100.0F)
        Else
            ' mouseSpeed keeps 10 here, so the division below never divides by zero when the mouse
            ' is still.
            movementVector = New Vector3(0, 0, 0)
        End If

        If Game.IsKeyPressed(KEY_MOVE_ROTATE_MODIFIER) Then 'move rotate only horizontal
            movementVector = New Vector3(movementVector.X, movementVector.Y, 0)
        End If

        movementVector /= mouseSpeed

        EDITED_POS += movementVector


        ' The reset stops the vertical axis from reusing the horizontal divisor, and a still mouse
        ' then divides by 10, not zero.
        mouseSpeed = 10.0
        If mouse.Y > 0.0 Then 'forward
            movementVector = HeadingToDirection(orient - 180.0F)
            If Game.IsKeyPressed(KEY_MOVE_ROTATE_MODIFIER) Then
                movementVector = Vector3.RelativeTop
            End If
            mouseSpeed = MOUSE_SPEED / (Abs(mouse.Y) * 100.0F)
        ElseIf mouse.Y < -0.0 Then 'backwards
            movementVector = HeadingToDirection(orient)
            If Game.IsKeyPressed(KEY_MOVE_ROTATE_MODIFIER) Then
                movementVector = Vector3.RelativeBottom
            End If
            mouseSpeed = MOUSE_SPEED / (Abs(mouse.Y) * 100.0F)
        Else
            movementVector = New Vector3(0, 0, 0)
        End If

        If Game.IsKeyPressed(KEY_MOVE_ROTATE_MODIFIER) Then 'move rotate only horizontal
            ' With the modifier held, only the negated height part survives, so vertical mouse
            ' motion lifts or lowers the point instead of moving it along the ground.
            movementVector = New Vector3(0, 0, -movementVector.Z)
        End If

        movementVector /= mouseSpeed

        EDITED_POS += movementVector

        ' Wheel rotation is skipped while either the brush key or the new-point key is held.
        If Not (Game.IsKeyPressed(KEY_BRUSH)) And Not (Game.IsKeyPressed(KEY_NEW_POINT)) Then
            Dim selfHeading As Single = 0.0
            Dim selfRotation As New Vector3

            If SEARCH_WPL_SECTION = WPLSections.Inst And OBJECTS.Count > SELECTED Then
                selfHeading = OBJECTS(SELECTED).Heading
                selfRotation = temp_rotation(SELECTED)
            ElseIf SEARCH_WPL_SECTION = WPLSections.ParkedCars And VEHICLES.Count > SELECTED Then
                selfHeading = VEHICLES(SELECTED).Heading
                selfRotation = VEHICLES(SELECTED).Rotation
            End If


            If getMouseWheel() < 0 Then  'subtract
                Dim rotate_Up_ As New Vector3(0, 0, ROTATION_ANGLE)

                If Game.IsKeyPressed(KEY_ROTATION_MODIFIER_Y) Then
                    rotate_Up_ = New Vector3(0, ROTATION_ANGLE, 0)
                ElseIf Game.IsKeyPressed(KEY_ROTATION_MODIFIER_X) Then
                    rotate_Up_ = New Vector3(ROTATION_ANGLE, 0, 0)
                    ' Reaching 180 or beyond on X replaces the step: at X 170 with a 15 degree
                    ' angle, the step becomes 5, giving 175.
                    If selfRotation.X + ROTATION_ANGLE >= 180.0F Then
                        rotate_Up_ = New Vector3(selfRotation.X + ROTATION_ANGLE - 180.0F, 0, 0)
                    End If
                End If

                selfRotation += rotate_Up_


                ' A heading past 360 wraps to ROTATION_ANGLE itself, so 350 plus 15 gives 15.
                If selfHeading + ROTATION_ANGLE > 360.0F Then
                    selfHeading = ROTATION_ANGLE
                Else
                    selfHeading += ROTATION_ANGLE
                End If

                IS_ROT_COMPLETE = False

            ElseIf getMouseWheel() > 0 Then 'add
                Dim rotate_Up_2 As New Vector3(0, 0, ROTATION_ANGLE)

                If Game.IsKeyPressed(KEY_ROTATION_MODIFIER_Y) Then
                    rotate_Up_2 = New Vector3(0, ROTATION_ANGLE, 0)
                    ' Mirrors the X clamp at the low end: Y -170 with a 15 degree angle gives a
                    ' step of 5, so Y becomes -175.
                    If selfRotation.Y - ROTATION_ANGLE <= -180.0F Then
                        rotate_Up_2 = New Vector3(0, -180.0F - selfRotation.Y + ROTATION_ANGLE, 0)
                    End If
                ElseIf Game.IsKeyPressed(KEY_ROTATION_MODIFIER_X) Then
                    rotate_Up_2 = New Vector3(ROTATION_ANGLE, 0, 0)
                    If selfRotation.X - ROTATION_ANGLE <= -180.0F Then
                        rotate_Up_2 = New Vector3(-180.0F - selfRotation.X + ROTATION_ANGLE, 0, 0)
                    End If
                End If

                selfRotation -= rotate_Up_2

                ' A heading below 0 becomes 360 minus ROTATION_ANGLE, so 10 - 15 gives 345.
                If selfHeading - ROTATION_ANGLE < 0.0F Then
                    selfHeading = 360.0F - ROTATION_ANGLE
                Else
                    selfHeading -= ROTATION_ANGLE
                End If

                IS_ROT_COMPLETE = False 'we started to rotate
            Else
                IS_ROT_COMPLETE = True
            End If


            If SEARCH_WPL_SECTION = WPLSections.Inst And OBJECTS.Count > SELECTED Then
                If IS_ROT_COMPLETE = False Then 'some rotation
                    If Game.Exists(OBJECTS(SELECTED)) Then


                        ' The cache keeps the new rotation so the next wheel step builds on it
                        ' rather than on the live rotation. TEMP_HEAD takes the heading read
                        ' before the native call applies the rotation.
                        temp_rotation(SELECTED) = selfRotation
                        TEMP_HEAD(SELECTED) = OBJECTS(SELECTED).Heading

                        [Function].Call("SET_OBJECT_ROTATION", OBJECTS(SELECTED), selfRotation.X, selfRotation.Y, selfRotation.Z)

                        IS_ROT_COMPLETE = True
                    Else
                        IS_ROT_COMPLETE = True
                    End If

                End If
            End If

            If SEARCH_WPL_SECTION = WPLSections.ParkedCars And VEHICLES.Count > SELECTED Then
                If Game.Exists(VEHICLES(SELECTED)) And SEARCH_WPL_SECTION = WPLSections.ParkedCars Then

                    ' Parked cars turn only by heading, so the X and Y wheel modifiers do not
                    ' affect them.
                    VEHICLES(SELECTED).Heading = selfHeading

                    IS_ROT_COMPLETE = WPL_Dictionary.DICTIONARY_TEXT
                Else
                    IS_ROT_COMPLETE = True
                End If
            End If

        Else
            IS_ROT_COMPLETE = True
        End If
    End Sub


End Module
