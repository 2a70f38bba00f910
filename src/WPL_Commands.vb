' Polls keys and mouse buttons to drive an in-game object editor, acting on shared state held
' elsewhere: the OBJECTS list, its parallel lists (OBJ_POS, START_POS, START_ROT, COLORS,
' TEMP_HEAD), the SELECTED index, the SELECTED_OBJECTS set and the EDITED_POS cursor.
' watchPlacementKey finds EDITED_POS by stepping along the camera's view until it reaches the
' ground. watchAddObjectKey places objects at that point, watchMoveKey and watchZMoveKey drag the
' selected object, and watchPhysicsKey switches physics, freezing, lights and doors. Drags use
' STARTED_MOVE and a START_POS/START_ROT snapshot taken on their first call, so multi-selections
' move by the total offset. Each sub acts on the keys held when it runs, so a held key repeats its
' effect on every call unless a latch flag stops it.
Option Explicit On
Option Strict Off
Option Infer Off

Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports System.Collections.ObjectModel

Module WPL_Commands

    ''' <summary>
    ''' Set to True while Y is held in watchMoveKey; nothing in this module clears it.
    ''' </summary>
    Public IS_KEY_Y_DOWN As Boolean = False
    ''' <summary>
    ''' Set while T is held in watchPlaceToGroundKey and cleared only after both T and Y are
    ''' released.
    ''' </summary>
    Public IS_KEY_T_DOWN As Boolean = False

    ''' <summary>
    ''' The light state last sent with SET_OBJECT_LIGHTS; it flips on each handled press of L.
    ''' </summary>
    Public LIGHTS_ON As Boolean = False
    ''' <summary>
    ''' Latch for the L key: set when a press is handled and cleared only on a call where L is up,
    ''' so holding L toggles the lights once.
    ''' </summary>
    Public LIGHTS_SWITCH As Boolean = False

    ''' <summary>
    ''' Ground Z found by the placement probe. Brush growth scales with the camera's height above
    ''' it: camera Z 150 over ground 50 adds (150-50)/100 = 1.0 per wheel notch.
    ''' </summary>
    Public LAST_KNOWN_GROUND_POS As Single = 0.0F

    ''' <summary>
    ''' While T is held outside camera-edit mode, passes SELECTED and then each multi-selected index
    ''' to groundObject, on every call for as long as T stays down.
    ''' </summary>
    Public Sub watchPlaceToGroundKey()
        If Not CAM_EDIT_POS Then
            If Game.isKeyPressed(Keys.T) Then
                groundObject(SELECTED)

                ' Holding Y with T limits the action to SELECTED alone.
                If SELECTED_OBJECTS.Count > 0 And Not Game.isKeyPressed(Keys.Y) Then

                    For Each _idx As Integer In SELECTED_OBJECTS

                        groundObject(_idx)

                    Next
                End If

                IS_KEY_T_DOWN = True
            Else
                ' The flag is reset only when neither key is held.
                If Not Game.isKeyPressed(Keys.Y) And Not Game.isKeyPressed(Keys.T) Then
                    If IS_KEY_T_DOWN Then

                        IS_KEY_T_DOWN = False

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While Y is held without KEY_NEW_POINT, moves SELECTED to EDITED_POS as updated by
    ''' mouseMovementAndStuff. On release it clears the drag flags and, for an object that was just
    ''' added, stores its final position in OBJ_POS.
    ''' </summary>
    Public Sub watchMoveKey()
        If Game.isKeyPressed(Keys.Y) And Not Game.isKeyPressed(KEY_NEW_POINT) Then


            ' THROWN is set by a middle-click in watchPhysicsKey and blocks dragging until Y is
            ' released, which resets it.
            If Not THROWN Then
                If OBJECTS.Count > SELECTED Then
                    If Not Game.Exists(OBJECTS.Item(SELECTED)) Then Return

                    ' Keeps TEMP_HEAD in step with the object's current heading.
                    If TEMP_HEAD.Item(SELECTED) <> OBJECTS.Item(SELECTED).Heading Then

                        TEMP_HEAD.Item(SELECTED) = OBJECTS.Item(SELECTED).Heading
                    End If

                    ' Freezes the object so its physics does not move it while its position is
                    ' being set directly.
                    If OBJECTS.Count > SELECTED Then OBJECTS.Item(SELECTED).FreezePosition = True
                    mouseMovementAndStuff()

                    OBJECTS.Item(SELECTED).Position = EDITED_POS


                    ' Snapshot on the first call of a drag only. Later calls measure from it: a
                    ' start of (10,0,0) and EDITED_POS of (12,1,0) give an offset of (2,1,0) for
                    ' the group, not a per-call step.
                    If Not STARTED_MOVE Then

                        For Each _idx As Integer In SELECTED_OBJECTS
                            If Game.Exists(OBJECTS.Item(_idx)) Then
                                START_POS.Item(_idx) = OBJECTS.Item(_idx).Position
                                START_ROT.Item(_idx) = OBJECTS.Item(_idx).Rotation
                            End If
                        Next

                    End If

                    STARTED_MOVE = True
                    ' START_POS and START_ROT must have the same length as OBJECTS so the same
                    ' index is valid in all three.
                    If START_POS.Count = START_ROT.Count And START_POS.Count = OBJECTS.Count And SELECTED_OBJECTS.Count > 0 Then
                        ' Offsets are passed on only when SELECTED belongs to a multi-selection of
                        ' at least two objects.
                        If SELECTED_OBJECTS.Count > 1 And SELECTED_OBJECTS.Contains(SELECTED) Then

                            moveSelected(WPL_Object.moveType.OffsetValue, EDITED_POS - START_POS.Item(SELECTED), OBJECTS.Item(SELECTED).Rotation - START_ROT.Item(SELECTED))

                        End If

                    End If

                    debugThis(EDITED_POS.ToString & " : " & OBJECTS.Item(SELECTED).Rotation.ToString, "")

                End If
            End If

            IS_KEY_Y_DOWN = True

        Else
            ' Releasing Y ends the drag, so the next press takes a fresh snapshot.
            STARTED_MOVE = False
            THROWN = False
            ' While a new point is being placed, OBJ_POS is left as it is.
            If NEW_POINT Then Return
            If OBJECTS.Count = 0 Then Return
            If Not Game.Exists(OBJECTS.Item(SELECTED)) Then Return
            If EDITING_ADD_NEW Then OBJ_POS.Item(SELECTED) = EDITED_POS
            If EDITING_ADD_NEW Then EDITING_ADD_NEW = False

        End If
    End Sub

    ''' <summary>
    ''' While Q is held, each wheel notch moves EDITED_POS by HEIGHT_MOVE: wheel down raises it and
    ''' wheel up lowers it. Unless KEY_NEW_POINT is held, the SELECTED object and OBJ_POS move with
    ''' it; otherwise only the placement cursor moves.
    ''' </summary>
    Public Sub watchZMoveKey()
        If Game.isKeyPressed(Keys.Q) Then

            If OBJECTS.Count = 0 Then Return
            If Not EDIT_ACTIVATE Then Return
            checkExistance(SELECTED)

            ' Uses the same snapshot rule and the same STARTED_MOVE flag as watchMoveKey, so a
            ' drag begun with Y keeps its starting point.
            If Not STARTED_MOVE Then

                For Each _idx As Integer In SELECTED_OBJECTS
                    If Game.Exists(OBJECTS.Item(_idx)) Then
                        START_POS.Item(_idx) = OBJECTS.Item(_idx).Position
                        START_ROT.Item(_idx) = OBJECTS.Item(_idx).Rotation
                    End If
                Next

            End If

            STARTED_MOVE = True

            If getMouseWheel() < 0 Then

                If Game.Exists(OBJECTS.Item(SELECTED)) Then

                    EDITED_POS += New Vector3(0, 0, HEIGHT_MOVE)
                    If Not Game.isKeyPressed(KEY_NEW_POINT) Then

                        OBJECTS.Item(SELECTED).Position += New Vector3(0, 0, HEIGHT_MOVE)
                        OBJ_POS.Item(SELECTED) = OBJECTS.Item(SELECTED).Position

                        ' Offset is current minus start: with HEIGHT_MOVE 0.5, three notches down
                        ' give (0,0,1.5) for every selected object.
                        If START_POS.Count = START_ROT.Count And START_POS.Count = OBJECTS.Count And SELECTED_OBJECTS.Count > 0 Then
                            Game.Console.Print("MOVIN MULTI & ")
                            If SELECTED_OBJECTS.Count > 1 And SELECTED_OBJECTS.Contains(SELECTED) Then

                                moveSelected(WPL_Object.moveType.OffsetValue, OBJECTS.Item(SELECTED).Position - START_POS.Item(SELECTED), OBJECTS.Item(SELECTED).Rotation - START_ROT.Item(SELECTED))

                            End If
                        End If

                    End If

                End If


            ElseIf getMouseWheel() > 0 Then


                If Game.Exists(OBJECTS.Item(SELECTED)) Then

                    EDITED_POS -= New Vector3(0, 0, HEIGHT_MOVE)
                    If Not Game.isKeyPressed(KEY_NEW_POINT) Then
                        OBJECTS.Item(SELECTED).Position -= New Vector3(0, 0, HEIGHT_MOVE)
                        OBJ_POS.Item(SELECTED) = OBJECTS.Item(SELECTED).Position

                        If START_POS.Count = START_ROT.Count And START_POS.Count = OBJECTS.Count And SELECTED_OBJECTS.Count > 0 Then
                            Game.Console.Print("MOVIN MULTI & ")
                            If SELECTED_OBJECTS.Count > 1 And SELECTED_OBJECTS.Contains(SELECTED) Then
                                moveSelected(WPL_Object.moveType.OffsetValue, OBJECTS.Item(SELECTED).Position - START_POS.Item(SELECTED), OBJECTS.Item(SELECTED).Rotation - START_ROT.Item(SELECTED))

                            End If
                        End If

                    End If

                End If

            End If
        Else
            ' STARTED_MOVE is cleared only when Y is also up, so a Y drag in progress keeps its
            ' snapshot.
            If Not Game.isKeyPressed(Keys.Q) AndAlso Not Game.isKeyPressed(Keys.Y) Then
                STARTED_MOVE = False

            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks several independent keys in one call and acts on SELECTED, or on the selection where
    ''' it has more than one member. COLORS records the result: blue for physics enabled, red for
    ''' frozen, green for unfrozen.
    ''' </summary>
    Public Sub watchPhysicsKey()
        If CAM_EDIT_POS Then Exit Sub
        If Not EDIT_ACTIVATE Then Return

        ' Stops when SELECTED is not a valid index into OBJECTS.
        If OBJECTS.Count <= SELECTED Then Return

        Dim ObjMass As Pointer

        ' Middle mouse throws: a selection gets a force along the camera direction through
        ' moveSelected. A lone object gets PUSH_POWER divided by camera distance, so PUSH_POWER 20
        ' at 10 units away gives twice the camera direction.
        If Game.Mouse.isButtonDown(MouseButtons.Middle) Then
            If Not Game.Exists(OBJECTS.Item(SELECTED)) Then Return
            THROWN = True
            If SELECTED_OBJECTS.Count > 0 Then
                moveSelected(WPL_Object.moveType.byForce, Game.CurrentCamera.Direction * 1.0F, Nothing)
            Else
                Dim _vec As Vector3 = Game.CurrentCamera.Direction * (PUSH_POWER / Game.CurrentCamera.Position.DistanceTo(OBJECTS.Item(SELECTED).Position))

                ObjMass = New Pointer(GetType(Single))
                [Function].Call("GET_OBJECT_MASS", OBJECTS.Item(SELECTED), ObjMass)


                Game.DisplayText("MASS: " & ObjMass.Value)
                ' A reported mass of exactly 1 counts as too light: no force is applied and only a
                ' message is logged.
                If ObjMass.Value <> 1 Then
                    ' With KEY_NEW_POINT held, the force points from the object toward EDITED_POS.
                    ' The vector is scaled to length PUSH_POWER and then divided by 10, so
                    ' PUSH_POWER 20 gives a pull of 2.
                    If Game.isKeyPressed(KEY_NEW_POINT) Then

                        _vec = OBJECTS.Item(SELECTED).Position - EDITED_POS
                        _vec *= PUSH_POWER / EDITED_POS.DistanceTo(OBJECTS.Item(SELECTED).Position)

                        OBJECTS.Item(SELECTED).ApplyForce(-_vec / 10)

                    Else

                        OBJECTS.Item(SELECTED).ApplyForce(Game.CurrentCamera.Direction / 100 + _vec)
                    End If

                    ' After the push, the object is made dynamic, collidable and unfrozen so the
                    ' force can move it.
                    [Function].Call("SET_OBJECT_DYNAMIC", OBJECTS.Item(SELECTED), True)


                    COLORS.Item(SELECTED) = Drawing.Color.Blue
                    OBJECTS.Item(SELECTED).Collision = True
                    OBJECTS.Item(SELECTED).FreezePosition = False
                    [Function].Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", OBJECTS.Item(SELECTED), True)

                Else

                    debugThis("OBJECT DOESNT HAVE ENOUGH MASS.", "")

                End If
            End If
        End If

        If Game.isKeyPressed(KEY_ACTIVATE_PHYSICS) Then


            If OBJECTS.Count > SELECTED Then


                ' Selections of more than one object are handed to selectionDynamic.
                If SELECTED_OBJECTS.Count > 1 Then
                    selectionDynamic()

                Else



                    ObjMass = New Pointer(GetType(Single))
                    [Function].Call("GET_OBJECT_MASS", OBJECTS.Item(SELECTED), ObjMass)

                    Game.DisplayText([Function].Call(Of Boolean)("DOES_OBJECT_HAVE_PHYSICS", OBJECTS.Item(SELECTED)))
                    If ObjMass.Value <> 1 Then

                        OBJECTS.Item(SELECTED).FreezePosition = False
                        OBJECTS.Item(SELECTED).Collision = True


                        OBJ_POS.Item(SELECTED) = OBJECTS.Item(SELECTED).Position
                        ' A small upward force starts the physics simulation.
                        OBJECTS.Item(SELECTED).ApplyForce(New Vector3(0, 0, 0.2))
                        [Function].Call("SET_OBJECT_DYNAMIC", OBJECTS.Item(SELECTED), True)
                        [Function].Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", OBJECTS.Item(SELECTED), True)

                        debugThis("OBJECT PHYSICS ACTIVATED", "")



                        COLORS.Item(SELECTED) = Drawing.Color.Blue

                    Else
                        OBJECTS.Item(SELECTED).Collision = True
                        debugThis("OBJECT DOESNT HAVE ENOUGH MASS.", "")

                    End If
                End If
            End If
        End If


        ' F freezes through both the FreezePosition property and the native call, and turns off
        ' activation on unfreeze.
        If Game.isKeyPressed(Keys.F) Then
            If OBJECTS.Count > SELECTED Then
                OBJECTS.Item(SELECTED).Collision = True


                [Function].Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", OBJECTS.Item(SELECTED), 0)
                OBJECTS.Item(SELECTED).FreezePosition = True
                [Function].Call("FREEZE_OBJECT_POSITION", OBJECTS.Item(SELECTED), True)

                debugThis("STATIC", "")
                COLORS.Item(SELECTED) = Drawing.Color.Red

                ' The rest of a multi-selection is frozen by selectionFrozen.
                If SELECTED_OBJECTS.Count > 1 Then
                    selectionFrozen()
                End If

            End If
        End If

        If Game.isKeyPressed(Keys.L) Then
            If OBJECTS.Count > SELECTED Then
                ' Only the first call of a held L press toggles the lights.
                If Not LIGHTS_SWITCH Then

                    LIGHTS_ON = Not LIGHTS_ON


                    debugThis("LIGHTS ON " & LIGHTS_ON, "")
                    LIGHTS_SWITCH = True
                    ' When a selection exists, only its members get the new light state; SELECTED
                    ' is changed only if it belongs to the selection.
                    If SELECTED_OBJECTS.Count > 0 Then

                        For Each _idx As Integer In SELECTED_OBJECTS
                            [Function].Call("SET_OBJECT_LIGHTS", OBJECTS(_idx), LIGHTS_ON)
                        Next

                    Else
                        [Function].Call("SET_OBJECT_LIGHTS", OBJECTS.Item(SELECTED), LIGHTS_ON)

                    End If

                End If
            End If
        Else
            LIGHTS_SWITCH = False

        End If

        If Game.isKeyPressed(Keys.K) Then
            If OBJECTS.Count > SELECTED Then

                ' Passes the model hash and the stored OBJ_POS coordinates, not the object's live
                ' position.
                [Function].Call("SET_STATE_OF_CLOSEST_DOOR_OF_TYPE", OBJECTS.Item(SELECTED).Model.Hash, OBJ_POS.Item(SELECTED).X, OBJ_POS.Item(SELECTED).Y, OBJ_POS.Item(SELECTED).Z, False, 0.0F)
                debugThis("DOOR UNLOCKED", "")

            End If
        End If

        ' U makes the object collidable, dynamic and unfrozen, and tags it green.
        If Game.isKeyPressed(Keys.U) Then
            If OBJECTS.Count > SELECTED Then


                OBJECTS.Item(SELECTED).Collision = True


                [Function].Call("SET_OBJECT_DYNAMIC", OBJECTS.Item(SELECTED), True)
                COLORS.Item(SELECTED) = Drawing.Color.Green


                [Function].Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", OBJECTS.Item(SELECTED), True)
                OBJECTS.Item(SELECTED).FreezePosition = False

                If SELECTED_OBJECTS.Count > 1 Then
                    selectionUnFrozen()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Steps SELECTED with the mouse wheel, kept between 0 and OBJECTS.Count - 1, and moves
    ''' TEMP_BLIP to the newly selected object. It is skipped while KEY_NEW_POINT, Y or Q is held,
    ''' because those use the wheel for other actions.
    ''' </summary>
    Public Sub watchSelectObjectKey()

        If Not CAM_EDIT_POS And Not Game.isKeyPressed(KEY_NEW_POINT) And Not Game.isKeyPressed(Keys.Y) And Not Game.isKeyPressed(Keys.Q) Then
            If WPL_HUD.MENU_ON Then Exit Sub
            If Not Game.Exists(OBJECTS.Item(SELECTED)) Then Return

            If getMouseWheel() < 0 Then
                If SELECTED + 1 < OBJECTS.Count Then
                    SELECTED += 1
                End If

                ' The blip is rebuilt even when SELECTED is already at a bound and did not change.
                If Game.Exists(WPL_Editor.TEMP_BLIP) Then WPL_Editor.TEMP_BLIP.Delete()
                If Game.Exists(OBJECTS.Item(SELECTED)) Then
                    WPL_Editor.TEMP_BLIP = OBJECTS.Item(SELECTED).AttachBlip()
                End If
            End If

            If getMouseWheel() > 0 Then

                If SELECTED - 1 >= 0 Then
                    SELECTED -= 1
                End If

                If Game.Exists(WPL_Editor.TEMP_BLIP) Then WPL_Editor.TEMP_BLIP.Delete()
                If Game.Exists(OBJECTS.Item(SELECTED)) Then
                    WPL_Editor.TEMP_BLIP = OBJECTS.Item(SELECTED).AttachBlip()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' While in placement mode, a left click adds an OBJ_MODEL object at EDITED_POS. MOUSE_DOWN
    ''' makes a held button place once, except that another object is placed whenever EDITED_POS is
    ''' at least PLACEMENT_DISTANCE from LAST_ADDED_POSITION.
    ''' </summary>
    Public Sub watchAddObjectKey()
        If NEW_POINT Then
            If Game.Mouse.isButtonDown(MouseButtons.Left) Then
                If Not WPL_HUD.MOUSE_DOWN Or LAST_ADDED_POSITION.DistanceTo(EDITED_POS) >= PLACEMENT_DISTANCE Then
                    WPL_HUD.MOUSE_DOWN = True

                    ' Holding E gives the new object a random yaw from 0 to 359 degrees.
                    If Game.isKeyPressed(Keys.E) Then

                        addObject(New GTAVector.GTAVector3(EDITED_POS.X, EDITED_POS.Y, EDITED_POS.Z), Quaternion.FromRotation(New Vector3(0, 0, getRandomIntegerInRange(0, 359))), Game.GenerateHash(OBJ_MODEL), OBJ_MODEL)
                    Else

                        addObject(New GTAVector.GTAVector3(EDITED_POS.X, EDITED_POS.Y, EDITED_POS.Z), Nothing, Game.GenerateHash(OBJ_MODEL), OBJ_MODEL)
                    End If

                    ' Brush mode scatters BRUSH_DENSITY more copies around EDITED_POS. The largest
                    ' model extent of the SELECTED object sets the smallest scatter distance.
                    If Game.isKeyPressed(Keys.W) And BRUSH_ON Then

                        Dim _counter As Integer = 0
                        Dim _objDimensionMax As Single = OBJECTS.Item(SELECTED).Model.GetDimensions.X

                        If _objDimensionMax < OBJECTS.Item(SELECTED).Model.GetDimensions.Y Then _objDimensionMax = OBJECTS.Item(SELECTED).Model.GetDimensions.Y
                        If _objDimensionMax < OBJECTS.Item(SELECTED).Model.GetDimensions.Z Then _objDimensionMax = OBJECTS.Item(SELECTED).Model.GetDimensions.Z

                        Dim _xPos As Single = 0
                        Dim _yPos As Single = 0
                        Dim _zPos As Single = 0
                        Dim _coord As Vector3

                        Dim _direction As Vector3

                        Dim _randomDistance As Single

                        Dim _rand As Vector3

                        Dim _newRot As Vector3

                        _newRot = New Vector3(0, 0, 0)
                        Dim _finRot As Quaternion

                        Dim _positions As Collection(Of Vector3) = New Collection(Of Vector3)

                        While _counter < BRUSH_DENSITY


                            _xPos = 0
                            _yPos = 0
                            _zPos = 0


                            ' Each axis gets a random sign and a magnitude from 0.01 to 1, or 0
                            ' when the integer draw is 0. The direction is not normalised, so
                            ' (0.5,-0.3,0) times a distance of 8 gives an offset of (4,-2.4,0).
                            _rand = New Vector3(getRandomIntegerInRange(-50, 50), getRandomIntegerInRange(-50, 50), getRandomIntegerInRange(-50, 50))
                            If _rand.X > 0 Then
                                _xPos = getRandomFloatInRange(0.01, 1)
                            End If
                            If _rand.X < 0 Then
                                _xPos = getRandomFloatInRange(-0.01, -1)
                            End If

                            If _rand.Y > 0 Then
                                _yPos = getRandomFloatInRange(0.01, 1)
                            End If
                            If _rand.Y < 0 Then
                                _yPos = getRandomFloatInRange(-0.01, -1)
                            End If

                            If _rand.Z > 0 Then
                                _zPos = getRandomFloatInRange(0.01, 1)
                            End If
                            If _rand.Z < 0 Then
                                _zPos = getRandomFloatInRange(-0.01, -1)
                            End If

                            ' Distance runs from the largest extent up to half the brush size:
                            ' extent 2 and BRUSH_SIZE 20 give draws between 2 and 10.
                            _randomDistance = getRandomIntegerInRange(_objDimensionMax, BRUSH_SIZE / 2)

                            _direction = New Vector3(_xPos, _yPos, _zPos)

                            _coord = EDITED_POS + (_direction * _randomDistance)

                            ' Snapping to the ground makes the random Z mostly irrelevant to where
                            ' the copy lands.
                            _coord = _coord.ToGround()

                            ' Each scattered copy gets its own random yaw.
                            If Game.isKeyPressed(Keys.W) Then
                                _newRot = New Vector3(0, 0, getRandomIntegerInRange(0, 359))
                                _finRot = Quaternion.FromRotation(_newRot)

                                addObject(New GTAVector.GTAVector3(_coord.X, _coord.Y, _coord.Z), _finRot, Game.GenerateHash(OBJ_MODEL), OBJ_MODEL)
                            Else

                                addObject(New GTAVector.GTAVector3(_coord.X, _coord.Y, _coord.Z), Nothing, Game.GenerateHash(OBJ_MODEL), OBJ_MODEL)
                            End If

                            _counter += 1
                        End While
                    End If

                End If
            Else
                ' Releasing the button re-arms single placement.
                WPL_HUD.MOUSE_DOWN = False

            End If
        End If
    End Sub

    ''' <summary>
    ''' Holding KEY_NEW_POINT enters placement mode. The first call sets NEW_POINT and probes for
    ''' the ground along WEB_CAM's direction. Later calls refine EDITED_POS with
    ''' mouseMovementAndStuff and draw a checkpoint marker there. Wheel notches with LControl or
    ''' LMenu change the brush size or density.
    ''' </summary>
    Public Sub watchPlacementKey()

        If CAM_EDIT_POS And EDIT_ACTIVATE Then

            ' Runs even when editing is off, because it comes before the EDIT_ACTIVATE check.
            [Function].Call("FORCE_NO_CAM_PAUSE", 1)

        End If

        If Not EDIT_ACTIVATE Then Return

        If Not CAM_EDIT_POS Then
            Dim _size As Single
            If Game.isKeyPressed(KEY_NEW_POINT) Then

                _size = 0.5
                If getMouseWheel() < 0 Then

                    If Game.isKeyPressed(Keys.LControlKey) Then
                        ' Growth scales with camera height, so brushes widen faster when the
                        ' camera is high above the ground.
                        BRUSH_SIZE += (Game.CurrentCamera.Position.Z - LAST_KNOWN_GROUND_POS) / 100

                    End If

                    If Game.isKeyPressed(Keys.LMenu) Then
                        BRUSH_DENSITY += 1
                    End If

                    If Game.isKeyPressed(Keys.W) Then
                        debugThis("Setting brush: size " & BRUSH_SIZE & " density: " & BRUSH_DENSITY, "")
                    End If

                ElseIf getMouseWheel() > 0 Then
                    If Game.isKeyPressed(Keys.LControlKey) Then
                        ' Size shrinks by 1 only while it is above 1, so this path never takes it
                        ' to 0 or below.
                        If BRUSH_SIZE - 1 > 0 Then
                            BRUSH_SIZE -= 1
                        End If

                    End If

                    If Game.isKeyPressed(Keys.LMenu) Then
                        ' Density shrinks only while it is above 2, so this path never takes it
                        ' below 2.
                        If BRUSH_DENSITY - 1 > 1 Then
                            BRUSH_DENSITY -= 1
                        End If
                    End If

                    If Game.isKeyPressed(Keys.W) Then
                        debugThis("Setting brush: size " & BRUSH_SIZE & " density: " & BRUSH_DENSITY, "")
                    End If

                End If
                ' The ground probe runs once per press of KEY_NEW_POINT.
                If Not NEW_POINT Then

                    NEW_POINT = True

                    If Game.Exists(WEB_CAM) Then
                        If WEB_CAM.isActive Then
                            Dim _distance As Single = 0.0F

                            Dim _tempFinalPos As Vector3
                            Dim _waterHeight As Pointer = New Pointer(GetType(Single))
                            [Function].Call("GET_WATER_HEIGHT", Game.CurrentCamera.Position.X, Game.CurrentCamera.Position.Y, Game.CurrentCamera.Position.Z, _waterHeight)
                            ' The water height is only reported; it does not change the probe.
                            If _waterHeight.Value <> 0 Then
                                debugThis("MOVE CAMERA ABOVE THE GROUND " & _waterHeight.Value & " - " & Game.CurrentCamera.Position.ToGround.Z, "")
                            End If

                            ' Steps along the view by one tenth of the camera's height above
                            ' ground. A sample within 1 unit of the ground is accepted at once if
                            ' the camera is more than 10 units up; otherwise it must be within
                            ' height/10. Camera 30 up: step 3. Camera 5 up: step 0.5 and tolerance
                            ' 0.5.
                            While Not _distance >= CAM_TO_GROUND_DISTANCE

                                _tempFinalPos = WEB_CAM.Position + (WEB_CAM.Direction * _distance)

                                Dim _difference As Single = Game.CurrentCamera.Position.Z - Game.CurrentCamera.Position.ToGround.Z
                                ' With the camera at or below ground level, the sub returns with
                                ' NEW_POINT already set, so this press gets no probe or marker.
                                If _difference <= 0 Then Return

                                Dim _step As Single = _difference / 10

                                If _tempFinalPos.DistanceTo(_tempFinalPos.ToGround) < 1.0F And _difference > 0 Then

                                    If _difference > 10.0F Then
                                        EDITED_POS = _tempFinalPos.ToGround()
                                        debugThis("GROUND POSITION AT " & _distance & " METERS " & _difference, "")
                                        Exit While
                                    Else
                                        If _tempFinalPos.DistanceTo(_tempFinalPos.ToGround) < _difference / 10.0F Then


                                            EDITED_POS = _tempFinalPos.ToGround()
                                            debugThis("GROUND PRECISE POSITION AT " & _distance & " METERS " & _difference, "")
                                            Exit While
                                        End If
                                    End If
                                End If
                                _distance += _step
                            End While

                            ' If no sample matched within CAM_TO_GROUND_DISTANCE, EDITED_POS keeps
                            ' its previous value and that Z is recorded.
                            LAST_KNOWN_GROUND_POS = EDITED_POS.Z

                        End If
                    Else
                        ' Without WEB_CAM, placement starts at the player's position.
                        EDITED_POS = Game.LocalPlayer.Character.Position

                    End If

                End If

                If Game.Exists(WEB_CAM) Then
                    If WEB_CAM.isActive Then
                        ' The marker scales with distance: 40 units away gives size 4 instead of
                        ' the default 0.5.
                        _size = WEB_CAM.Position.DistanceTo(EDITED_POS)
                        _size = _size / 10
                    End If
                End If

                If NEW_POINT Then
                    mouseMovementAndStuff()
                End If

                ' NEW_POS_TO_GROUND keeps the cursor on the ground after mouse movement.
                If NEW_POS_TO_GROUND Then
                    EDITED_POS = EDITED_POS.ToGround()

                End If
                [Function].Call("DRAW_CHECKPOINT", EDITED_POS.X, EDITED_POS.Y, EDITED_POS.Z, _size, 200, 30, 255)

                ' The green marker shows the brush radius while W is held in brush mode.
                If BRUSH_ON And Game.isKeyPressed(Keys.W) Then
                    [Function].Call("DRAW_CHECKPOINT", EDITED_POS.X, EDITED_POS.Y, EDITED_POS.Z, BRUSH_SIZE, 0, 255, 0)

                End If

            Else
                ' Releasing KEY_NEW_POINT ends placement, so the next press probes again.
                NEW_POINT = False

            End If

            checkExistance(SELECTED)

            If OBJECTS.Count > SELECTED Then

                If Not Game.Exists(OBJECTS.Item(SELECTED)) Then Return

            End If

        End If

    End Sub

End Module
