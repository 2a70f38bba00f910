' Queues world objects (model hash, name, position, quaternion and three extra integers) and
' spawns them one per call. Each spawn is recorded in a set of shared parallel lists (OBJECTS,
' OBJ_POS, MODELS, COLORS, START_POS, START_ROT, TEMP_HEAD, OBJ_ROTATION, INTERIORS,
' INTERIOR_OFFSETS), so one index means the same object in every list. preloadModels requests the
' queued models, loadObjectsDelayed feeds the queue item at CURRENT_DELAYED_ID to addObject, and
' addObject calls addToInterior to append the interior entries. checkExistance removes a vanished
' object from every list at once, and the selection routines freeze, unfreeze, push or move each
' selected index. groundObject tilts one object to follow the terrain.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports WPL_tool.Common
Public Module WPL_Object

    ''' <summary>
    ''' One queued spawn request, read by loadObjectsDelayed. ObjectHash decides whether addObject
    ''' creates by hash or by name.
    ''' </summary>
    Public Class ToLoadItem
        Public ObjectHash As Integer = 0
        Public ObjectName As String = ""
        Public ObjectPosition As GTAVector.GTAVector3 = Nothing
        Public ObjectRotation As Quaternion = New Quaternion
        Public Unknown1 As Integer = 384
        Public Unknown2 As Integer = -1
        Public Unknown3 As Integer = -1
        Public LODIndex As Integer = -1
        ''' <summary>
        ''' Argument order puts the LOD index before Unknown2 and Unknown3, unlike the field order,
        ''' so callers must pass them positionally in that order.
        ''' </summary>
        Public Sub New(Hash As Integer, Name As String, Position As GTAVector.GTAVector3, Rotation As Quaternion, nUnknown1 As Integer, nLodIndex As Integer, nUnknown2 As Integer, nUnknown3 As Integer)
            ObjectHash = Hash
            ObjectName = Name
            ObjectPosition = Position
            ObjectRotation = Rotation
            Unknown1 = nUnknown1
            Unknown2 = nUnknown2
            Unknown3 = nUnknown3
            LODIndex = nLodIndex
        End Sub
    End Class
    ''' <summary>
    ''' Chooses how moveSelected combines its pos and rot. AddValue, SubtractValue and SetValue
    ''' change position only, OffsetValue rebuilds position and rotation from the stored start
    ''' values, and byForce applies physics forces instead of setting coordinates.
    ''' </summary>
    Public Enum moveType
        AddValue = 0
        SubtractValue = 1
        SetValue = 2
        OffsetValue = 3
        byForce = 4
    End Enum
    ''' <summary>
    ''' Spawn queue, consumed in insertion order by loadObjectsDelayed and emptied only by that
    ''' method's completion branch or by resetDelayedList.
    ''' </summary>
    Public LOADING_OBJ As New Collection(Of ToLoadItem)
    Public ARE_ALL_MODELS_LOADED As Boolean = False
    ''' <summary>
    ''' Index of the next queue item to spawn. It advances only after addObject reports success, so
    ''' a failed spawn is retried on the next call.
    ''' </summary>
    Public CURRENT_DELAYED_ID As Integer = 0
    Public TELEPORT_TO_IPL As Boolean = True

    ''' <summary>
    ''' Stores the first parameter as the current model name that addObject falls back to, and
    ''' requests that model by its generated hash so it can stream in before creation. An empty
    ''' parameter collection changes nothing.
    ''' </summary>
    Public Sub setModel(e As ParameterCollection)
        If e.Count > 0 Then
            OBJ_MODEL = e(0)
            Native.Function.Call("REQUEST_MODEL", Game.GenerateHash(e(0)))
            debugThis("SETTING MODEL TO : " & e(0), "")
            Game.Console.Print("SETTING MODEL TO : " & e(0))
        End If
    End Sub
    Public Sub viewPortToObjectRoom()
    End Sub


    ''' <summary>
    ''' The optional defaults match ToLoadItem's field defaults, so a caller giving only hash, name,
    ''' position and rotation gets 384, -1, -1, -1.
    ''' </summary>
    Public Sub addObjectToLoadList(Hash As Integer, ModelName As String, Position As GTAVector.GTAVector3, Rotation As Quaternion, Optional Unknown1 As Integer = 384, Optional LODIndex As Integer = -1, Optional Unknown2 As Integer = -1, Optional Unknown3 As Integer = -1)
        LOADING_OBJ.Add(New ToLoadItem(Hash, ModelName, Position, Rotation, Unknown1, LODIndex, Unknown2, Unknown3))
        Game.Console.Print("ADDING OBJECT TO LOAD LIST: " & ModelName)
    End Sub
    Public Sub preloadModels()
        ' True only when models are queued and every one of them has loaded.
        ARE_ALL_MODELS_LOADED = LOADING_OBJ.Count > 0
        For Each obj In LOADING_OBJ
            ' Any model not yet loaded is requested again and clears the flag, so repeated calls
            ' keep re-requesting until a pass finds every model loaded.
            If Not Native.Function.Call(Of Boolean)("HAS_MODEL_LOADED", obj.ObjectHash) Then
                Native.Function.Call("REQUEST_MODEL", obj.ObjectHash)
                ARE_ALL_MODELS_LOADED = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Index and queue are reset together; a leftover index from an earlier run would otherwise
    ''' skip the first items of a new queue.
    ''' </summary>
    Public Sub resetDelayedList()
        CURRENT_DELAYED_ID = 0
        LOADING_OBJ.Clear()
    End Sub
    ''' <summary>
    ''' Spawns at most one object per call. With three queued items, calls with index 0, 1 and 2
    ''' spawn them. The fourth call sees index 3 equal to the count, so it reports completion,
    ''' re-enables auto-save and clears the queue. After that the empty check returns early until
    ''' resetDelayedList zeroes the index.
    ''' </summary>
    Public Sub loadObjectsDelayed()
        If DELAY_DELAYED_LOADING Then Return
        ' Set before the empty-queue check, so any call while loading isn't delayed blocks
        ' auto-save; only the completion branch lifts the block.
        PREVENT_AUTO_SAVE = True
        If LOADING_OBJ.Count = 0 Then Return
        If LOADING_OBJ.Count > CURRENT_DELAYED_ID Then
            If addObject(LOADING_OBJ(CURRENT_DELAYED_ID).ObjectPosition, LOADING_OBJ(CURRENT_DELAYED_ID).ObjectRotation, LOADING_OBJ(CURRENT_DELAYED_ID).ObjectHash, LOADING_OBJ(CURRENT_DELAYED_ID).ObjectName) Then
                If CURRENT_DELAYED_ID + 1 <= LOADING_OBJ.Count Then
                    Game.Console.Print("DELAYED LOADING : " & CURRENT_DELAYED_ID & " : " & LOADING_OBJ(CURRENT_DELAYED_ID).ObjectName)
                    CURRENT_DELAYED_ID += 1
                End If
            End If
        ElseIf LOADING_OBJ.Count = CURRENT_DELAYED_ID Then
            Game.Console.Print("DELAYED LOADING OF " & LOADED_OBJECTS.Count & " COMPLETE")
            ' Pushes the next auto-save 5000 timer units past now, so saving doesn't start right
            ' after the last spawn.
            LAST_SAVE_TIME = getTimerA() + 5000
            PREVENT_AUTO_SAVE = False
            debugThis("LOADING COMPLETE...", "")
            LOADING_OBJ.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Appends the interior entries for TEMP_OBJ to INTERIORS and INTERIOR_OFFSETS. It does nothing
    ''' when DISABLE_INTERIOR is set. It appends "WORLD" with a zero offset when viewport 2 has no
    ''' room. Inside a room it appends only if the interior name resolves, so it depends on TEMP_OBJ
    ''' still being set by addObject.
    ''' </summary>
    Public Sub addToInterior()
        If DISABLE_INTERIOR Then Return
        Dim RoomKey As Integer
        Dim interiorplace As Integer
        Dim ActualInteriorAddress As Integer
        Dim interiorNameHash As Integer
        Dim ActualInteriorName As String

        Dim RoomKeyPtr As New Native.Pointer(GetType(Integer))
        Dim ActualInteriorPTR As New Native.Pointer(GetType(Integer))

        ' The room key is taken from the pointer argument; -1 there means the viewport isn't in a
        ' room.
        RoomKey = Native.Function.Call(Of Integer)("GET_KEY_FOR_VIEWPORT_IN_ROOM", 2, RoomKeyPtr)
        interiorplace = RoomKeyPtr.Value
        Game.Console.Print(RoomKeyPtr.Value)
        If interiorplace <> -1 Then
            Game.Console.Print("IMPORTANT: To add objects to interiors you must export data to IDE or MLO+.")
            Native.Function.Call("ADD_OBJECT_TO_INTERIOR_ROOM_BY_KEY", TEMP_OBJ, interiorplace)
            Native.Function.Call("GET_INTERIOR_AT_COORDS", TEMP_OBJ.Position.X, TEMP_OBJ.Position.Y, TEMP_OBJ.Position.Z, ActualInteriorPTR)
            ' The interior handle written to the pointer is turned into a memory address, and the
            ' name hash is read at the InteriorHash field of that structure.
            ActualInteriorAddress = getInteriorAddress(ActualInteriorPTR.Value)
            interiorNameHash = MemBiter.Functions.GetInt(InteriorStruct.InteriorHash, ActualInteriorAddress)
            ActualInteriorName = MLOHashToString(interiorNameHash)
            If ActualInteriorName <> "" Then
                Game.Console.Print("INTERIOR NAME: : " & ActualInteriorName)

                debugThis("You are placing objects to " & ActualInteriorName, "")
                ' Offset and name are appended as a pair so the two lists stay the same length.
                INTERIOR_OFFSETS.Add(getInteriorOffset(ActualInteriorPTR.Value, TEMP_OBJ.Position))
                INTERIORS.Add(ActualInteriorName)

            End If
        Else
            INTERIOR_OFFSETS.Add(New Vector3)
            INTERIORS.Add("WORLD")
        End If

    End Sub

    ''' <summary>
    ''' Creates one object and registers it; it returns True only if the object exists afterwards.
    ''' With a position and hash 0 it creates by OBJ_MODEL at that position. With neither it creates
    ''' at EDITED_POS, by obj_hash when OBJ_MODEL is empty. With both it creates by hash. With a
    ''' hash but no position, no branch creates anything.
    ''' </summary>
    Public Function addObject(Optional Position As GTAVector.GTAVector3 = Nothing, Optional Rotation As Quaternion = Nothing, Optional modelHash As Integer = 0, Optional Name As String = "") As Boolean
        Dim retVal As Boolean = False
        If Name = "" Then Name = OBJ_MODEL
        If Position IsNot Nothing And modelHash = 0 Then
            TEMP_OBJ = GTA.World.CreateObject(OBJ_MODEL, New Vector3(Position.X, Position.Y, Position.Z))
        ElseIf Position Is Nothing And modelHash = 0 Then
            If OBJ_MODEL = "" Then
                TEMP_OBJ = World.CreateObject(obj_hash, EDITED_POS)
            Else
                TEMP_OBJ = World.CreateObject(OBJ_MODEL, EDITED_POS)
            End If
            If Game.Exists(TEMP_OBJ) Then TEMP_OBJ.Position = EDITED_POS
        ElseIf Position IsNot Nothing And modelHash <> 0 Then
            ' Only a warning: creation still goes ahead by hash when the name doesn't hash to
            ' modelHash.
            If Game.GenerateHash(Name) <> modelHash Then
                Game.Console.Print("ERROR: SHADOW COPY IS MISSING")
            End If
            TEMP_OBJ = GTA.World.CreateObject(modelHash, New Vector3(Position.X, Position.Y, Position.Z))
            If Game.Exists(TEMP_OBJ) Then
                TEMP_OBJ.Position = New Vector3(Position.X, Position.Y, Position.Z)
            End If
        End If

        printDebugMsg("TRYING TO CREATE MODEL: " & Name & " : " & modelHash)
        ' On success every shared list gets exactly one entry, so the new object's index equals
        ' its position in OBJECTS, and SELECTED moves to it.
        If Game.Exists(TEMP_OBJ) Then
            If Position IsNot Nothing Then
                LOADED_OFFSETS.Add(New GTAVector.GTAVector3(Position.X, Position.Y, Position.Z))
            Else
                LOADED_OFFSETS.Add(New GTAVector.GTAVector3(TEMP_OBJ.Position.X, TEMP_OBJ.Position.Y, TEMP_OBJ.Position.Z))
            End If
            ' MODELS gets OBJ_MODEL for name-based creation and Name for hash-based creation. Name
            ' already fell back to OBJ_MODEL above, so the raw hash is stored only when both are
            ' empty.
            If modelHash = 0 Then MODELS.Add(OBJ_MODEL)
            If Name <> "" And modelHash <> 0 Then MODELS.Add(Name)
            If Name = "" And modelHash <> 0 Then MODELS.Add(modelHash)
            If Name = "" Then Name = OBJ_MODEL
            TEMP_OBJ.Visible = True
            LAST_ADDED_POSITION = TEMP_OBJ.Position
            ' With no rotation given, the object copies the rotation of the currently selected
            ' object. This must run before SELECTED is moved to the new object further down.
            If Rotation = Nothing Then
                If OBJECTS.Count > SELECTED Then
                    TEMP_OBJ.Rotation = OBJECTS(SELECTED).Rotation
                End If
            ElseIf Rotation <> Nothing Then
                Native.Function.Call("SET_OBJECT_QUATERNION", TEMP_OBJ, Rotation.X, Rotation.Y, Rotation.Z, Rotation.W)
            End If
            OBJ_POS.Add(TEMP_OBJ.Position)
            OBJ_ROTATION.Add(TEMP_OBJ.Rotation)
            OBJECTS.Add(TEMP_OBJ)
            COLORS.Add(Drawing.Color.Red)
            START_POS.Add(TEMP_OBJ.Position)
            START_ROT.Add(TEMP_OBJ.Rotation)
            TEMP_HEAD.Add(TEMP_OBJ.Heading)
            SELECTED = OBJECTS.Count - 1
            ' Position is replaced by the spawned position so the instance record below describes
            ' where the object really ended up.
            Position = New GTAVector.GTAVector3(TEMP_OBJ.Position.X, TEMP_OBJ.Position.Y, TEMP_OBJ.Position.Z)
            ' Runs while TEMP_OBJ still points at the new object, because addToInterior reads it
            ' and TEMP_OBJ is cleared before returning.
            addToInterior()
            TEMP_OBJ.Collision = True
            ' The object is spawned frozen with deferred physics off; selectionDynamic is what
            ' later releases it.
            Native.Function.Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", TEMP_OBJ, 0)
            TEMP_OBJ.FreezePosition = True
            Native.Function.Call("FREEZE_OBJECT_POSITION", TEMP_OBJ, 1)

            ' Only one helper blip exists; it moves to the newest object.
            If Game.Exists(TEMP_BLIP) Then TEMP_BLIP.Delete()
            If Game.Exists(TEMP_OBJ) Then TEMP_BLIP = TEMP_OBJ.AttachBlip()

            ' An instance record is added only when inst is exactly one entry behind OBJECTS, so
            ' an object already described there isn't added twice; the string values match
            ' ToLoadItem's defaults.
            If inst.Count = OBJECTS.Count - 1 Then
                inst.Add(fillInstance(modelHash, Position.X, Position.Y, Position.Z, Rotation.X, Rotation.Y, Rotation.Z, Rotation.W, "384", "-1", "-1", "-1"))
            End If
            retVal = True
        End If
        ' TEMP_OBJ is cleared on every path, so callers learn the outcome only from the return
        ' value.
        TEMP_OBJ = Nothing
        Return retVal
    End Function
    ''' <summary>
    ''' Returns True if the object at ID still exists. Out-of-range IDs return False with no change.
    ''' A vanished object is removed from every shared list, the multi-selection is cleared and
    ''' SELECTED steps back by one. With 5 objects and SELECTED 3, losing any object leaves 4
    ''' entries and SELECTED 2; with SELECTED 0 it stays 0.
    ''' </summary>
    Public Function checkExistance(ID As Integer) As Boolean
        If OBJECTS.Count > ID Then
            If Game.Exists(OBJECTS(ID)) Then
                Return True
            Else
                MODELS.RemoveAt(ID)
                OBJECTS.RemoveAt(ID)
                OBJ_POS.RemoveAt(ID)
                COLORS.RemoveAt(ID)
                ' These lists are removed from only when long enough, so a shorter list doesn't
                ' throw.
                If TEMP_HEAD.Count > ID Then TEMP_HEAD.RemoveAt(ID)
                START_POS.RemoveAt(ID)
                START_ROT.RemoveAt(ID)
                If OBJ_ROTATION.Count > ID Then OBJ_ROTATION.RemoveAt(ID)

                SELECTED_OBJECTS.Clear()
                If INTERIORS.Count > ID Then INTERIORS.RemoveAt(ID)
                If INTERIOR_OFFSETS.Count > ID Then INTERIOR_OFFSETS.RemoveAt(ID)
                If SELECTED - 1 >= 0 And SELECTED - 1 < OBJ_POS.Count Then
                    SELECTED -= 1
                Else
                    SELECTED = 0
                End If
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Like the other selection routines, this acts only when more than one object is selected and
    ''' there are no more selection entries than objects. Indexes past OBJ_POS are skipped. Unfrozen
    ''' objects turn green.
    ''' </summary>
    Public Sub selectionUnFrozen()
        If SELECTED_OBJECTS.Count <= 1 Then Return
        If SELECTED_OBJECTS.Count > OBJ_POS.Count Then Return
        ' The currently selected object must also exist, even though the loop works on
        ' SELECTED_OBJECTS.
        If Not Game.Exists(OBJECTS(SELECTED)) Then Return
        For Each selID In SELECTED_OBJECTS
            If OBJ_POS.Count > selID Then
                If Game.Exists(OBJECTS(selID)) Then
                    OBJECTS(selID).FreezePosition = False
                    OBJECTS(selID).Collision = True
                    Native.Function.Call("FREEZE_OBJECT_POSITION", OBJECTS(selID), False)
                    debugThis("UNFROZEN", "")
                    COLORS(selID) = Drawing.Color.Green
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Freezes and sets each selected object non-dynamic. It marks them red, the same colour
    ''' addObject gives a newly spawned frozen object.
    ''' </summary>
    Public Sub selectionFrozen()
        If SELECTED_OBJECTS.Count <= 1 Then Return
        If SELECTED_OBJECTS.Count > OBJ_POS.Count Then Return
        If Not Game.Exists(OBJECTS(SELECTED)) Then Return
        For Each selID In SELECTED_OBJECTS
            If OBJ_POS.Count > selID Then
                If Game.Exists(OBJECTS(selID)) Then
                    OBJECTS(selID).FreezePosition = True
                    OBJECTS(selID).Collision = True

                    Native.Function.Call("FREEZE_OBJECT_POSITION", OBJECTS(selID), 1)
                    Native.Function.Call("SET_OBJECT_DYNAMIC", OBJECTS(selID), False)
                    debugThis("FROZEN", "")
                    COLORS(selID) = Drawing.Color.Red
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Releases physics for each selected object, skipping any whose reported mass is exactly 1. It
    ''' records the current position, unfreezes the object, marks it blue and nudges it upward by
    ''' 0.2 on Z so the simulation starts moving it. Existence isn't checked here.
    ''' </summary>
    Public Sub selectionDynamic()
        If SELECTED_OBJECTS.Count <= 1 Then Return
        If SELECTED_OBJECTS.Count > OBJ_POS.Count Then Return
        For Each selID In SELECTED_OBJECTS
            If OBJ_POS.Count > selID Then
                Dim b As New Native.Pointer(GetType(Single))
                Native.Function.Call("GET_OBJECT_MASS", OBJECTS(selID), b)
                If b.Value <> 1 Then
                    OBJ_POS(selID) = OBJECTS(selID).Position
                    OBJECTS(selID).Collision = True
                    Native.Function.Call("SET_OBJECT_DYNAMIC", OBJECTS(selID), True)
                    Native.Function.Call("SET_ACTIVATE_OBJECT_PHYSICS_AS_SOON_AS_IT_IS_UNFROZEN", OBJECTS(selID), True)
                    OBJECTS(selID).FreezePosition = False
                    debugThis("OBJECT PHYSICS UNFROZEN", "")
                    COLORS(selID) = Drawing.Color.Blue
                    OBJECTS(selID).ApplyForce((New Vector3(0, 0, 0.2)))
                End If
            End If
        Next
    End Sub
    Public Sub moveSelected(moveT As moveType, pos As Vector3, rot As Vector3)
        If SELECTED_OBJECTS.Count <= 1 Then Return
        If SELECTED_OBJECTS.Count > OBJ_POS.Count Then Return
        For Each selID In SELECTED_OBJECTS
            If OBJ_POS.Count > selID Then
                If Game.Exists(OBJECTS(selID)) Then
                    If moveT = moveType.AddValue Then
                        OBJECTS(selID).Position += pos
                    End If
                    If moveT = moveType.SubtractValue Then
                        OBJECTS(selID).Position -= pos
                    End If
                    If moveT = moveType.SetValue Then
                        OBJECTS(selID).Position = pos

                    End If
                    If moveT = moveType.OffsetValue Then
                        ' Offsets are applied to the stored start values, not the current ones, so
                        ' repeated calls with a growing offset don't accumulate.
                        OBJECTS(selID).Position = START_POS(selID) + pos
                        OBJECTS(selID).Rotation = START_ROT(selID) + rot
                        OBJ_POS(selID) = OBJECTS(selID).Position
                        ' Holding T drops each object to the ground with collision off, storing
                        ' its heading first because groundObject samples the terrain along
                        ' TEMP_HEAD.
                        If Game.isKeyPressed(Keys.T) Then
                            OBJECTS(selID).Collision = False
                            TEMP_HEAD(selID) = OBJECTS(selID).Heading
                            groundObject(selID)
                        End If

                    End If
                    If moveT = moveType.byForce Then
                        Dim push As Vector3
                        ' The push follows the camera direction scaled by PUSH_POWER over the
                        ' camera distance, so farther objects get a weaker push: PUSH_POWER 10 at
                        ' distance 5 gives a factor of 2.
                        push = Game.CurrentCamera.Direction * (PUSH_POWER / Game.CurrentCamera.Position.DistanceTo(OBJECTS(selID).Position))
                        Dim b As New Native.Pointer(GetType(Single))
                        Native.Function.Call("GET_OBJECT_MASS", OBJECTS(selID), b)
                        If b.Value <> 1 Then
                            If Game.isKeyPressed(KEY_NEW_POINT) Then
                                ' Holding KEY_NEW_POINT pulls toward EDITED_POS instead. The
                                ' offset has length d and is scaled by PUSH_POWER/d, then negated
                                ' and divided by 10, so the pull always has length PUSH_POWER/10:
                                ' for PUSH_POWER 8 at any distance that is 0.8.
                                push = OBJECTS(selID).Position - EDITED_POS
                                push *= (PUSH_POWER / EDITED_POS.DistanceTo(OBJECTS(selID).Position))
                                OBJECTS(selID).ApplyForce((-(push) / 10))
                            Else
                                OBJECTS(selID).ApplyForce(pos / 100 + push)
                            End If
                        End If
                    End If
                Else
                    Game.Console.Print("DOES NOT EXIST")
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Snaps the object to the ground, then tilts it to match the terrain. Ground heights are
    ''' sampled half a width left and right (heading ±90) and back and forward (heading -180 and
    ''' heading). For each pair it builds a right triangle and gets an angle in degrees. The
    ''' left/right pair sets the Y rotation, the back/forward pair sets X, and Z is kept.
    ''' </summary>
    Public Sub groundObject(id As Integer)
        Dim l As Single
        Dim yaw2 As Single
        Dim pitch2 As Single
        Dim pitchFront As Single
        Dim pitchTop As Single
        Dim pitchR As Single
        OBJECTS(id).Collision = False
        OBJ_POS(id) = OBJECTS(id).Position
        OBJECTS(id).Position = OBJ_POS(id).ToGround()
        Dim width As Single = 0
        Dim PitchFL As Vector3
        Dim PitchFR As Vector3
        Dim PitchBL As Vector3
        Dim PitchBR As Vector3
        Dim yawL As Vector3
        Dim yawR As Vector3
        Dim yL As Single
        Dim yR As Single
        Dim yL2 As Single
        Dim yR2 As Single

        ' The sampling width is the smallest model dimension, capped at 1.5. Dimensions (2.0, 0.8,
        ' 3.0) give 0.8, so samples lie 0.4 from the centre.
        Dim [dim] As Vector3 = OBJECTS(id).Model.GetDimensions
        width = 1.5
        If [dim].X < width Then width = [dim].X
        If [dim].Y < width Then width = [dim].Y
        If [dim].Z < width Then width = [dim].Z
        PitchFL = (OBJ_POS(id) + Helper.HeadingToDirection(TEMP_HEAD(id) - 90) * width / 2).ToGround()
        PitchFR = (OBJ_POS(id) + Helper.HeadingToDirection(TEMP_HEAD(id) + 90) * width / 2).ToGround()
        yawL = New Vector3(PitchFL.X, PitchFL.Y, PitchFR.Z)
        PitchBL = (OBJ_POS(id) + Helper.HeadingToDirection(TEMP_HEAD(id) - 180) * width / 2).ToGround()
        PitchBR = (OBJ_POS(id) + Helper.HeadingToDirection(TEMP_HEAD(id)) * width / 2).ToGround()
        yawR = New Vector3(PitchBL.X, PitchBL.Y, PitchBR.Z)
        yL2 = 1
        yR2 = 1
        ' Each pair is reordered so the first point is the lower one. The sign multiplier flips to
        ' -1 when a swap happens, which keeps the tilt direction, and the corner point is rebuilt
        ' from the new order.
        If PitchFR.Z < PitchFL.Z Then
            Dim temp As Vector3 = PitchFL
            PitchFL = PitchFR
            PitchFR = temp
            yawL = New Vector3(PitchFL.X, PitchFL.Y, PitchFR.Z)
            yL2 = -1
        End If
        If PitchBR.Z < PitchBL.Z Then
            Dim temp As Vector3 = PitchBL
            PitchBL = PitchBR
            PitchBR = temp
            yawR = New Vector3(PitchBL.X, PitchBL.Y, PitchBR.Z)
            yR2 = -1
        End If

        ' Markers are drawn at the samples: the lower point of each pair in red, the higher in
        ' green.
        Native.Function.Call("DRAW_CHECKPOINT", PitchFL.X, PitchFL.Y, PitchFL.Z, 0.1, 200, 0, 0)
        Native.Function.Call("DRAW_CHECKPOINT", PitchFR.X, PitchFR.Y, PitchFR.Z, 0.1, 0, 255, 0)
        Native.Function.Call("DRAW_CHECKPOINT", PitchBL.X, PitchBL.Y, PitchBL.Z, 0.1, 200, 0, 0)
        Native.Function.Call("DRAW_CHECKPOINT", PitchBR.X, PitchBR.Y, PitchBR.Z, 0.1, 0, 255, 0)
        ' For each triangle, the lower point to the corner is the vertical leg, the lower point to
        ' the higher one is the slope, and the higher point to the corner is the horizontal leg.
        ' The corner shares the lower point's X,Y and the higher point's Z.
        pitchR = PitchFL.DistanceTo(yawL)
        pitchFront = PitchFL.DistanceTo(PitchFR)
        pitchTop = PitchFR.DistanceTo(yawL)
        yaw2 = PitchBL.DistanceTo(yawR)
        pitch2 = PitchBL.DistanceTo(PitchBR)
        l = PitchBR.DistanceTo(yawR)
        ' Rad2Deg turns the radians result into degrees for Rotation.
        yL = (((getAngleBetweenAB(pitchR, pitchFront, pitchTop)))) * Rad2Deg
        yR = (((getAngleBetweenAB(yaw2, pitch2, l))) * Rad2Deg)
        ' Collision was off while the object was moved so it wouldn't be pushed by the ground. It
        ' is restored afterwards, and OBJ_POS is refreshed to the grounded position.
        OBJECTS(id).Rotation = New Vector3((yR * yR2), (yL * yL2), OBJECTS(id).Rotation.Z)
        OBJECTS(id).Collision = True
        OBJ_POS(id) = OBJECTS(id).Position
    End Sub
    ''' <summary>
    ''' Applies the quaternion only when the object exists; otherwise the call does nothing.
    ''' </summary>
    Public Sub setQuaternion(g As GTA.Object, quat As Quaternion)
        If Game.Exists(g) Then
            g.RotationQuaternion = quat
        End If
    End Sub
End Module
