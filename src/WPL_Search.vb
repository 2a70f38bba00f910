' Reads one binary WPL placement file in order: a 68-byte header with record counts, then the INST
' array of 48-byte records, a garage array that is skipped, and the parked-car array of 56-byte
' records. In block-database mode (INIT_BLOK_DATABASE) it grows a bounding BLOK around every
' record and appends that area to world.dat and BLOCKS. Otherwise it picks records by hash,
' distance or the current block, then logs, hides or queues them through module-wide state such as
' FOUND_WPL_ITEMS, WPL_DATA and WPL_Object. SEARCH_STATE is raised for the run, and
' WPL_FILE_SEARCH_COMPLETE is set before the match count is returned.
Imports System.Collections.ObjectModel
Imports GTA
Imports MemBiter

Module WPL_Search
    ''' <summary>
    ''' When True, the Z and W rotation parts of each matched INST record are rewritten before the
    ''' record is stored.
    ''' </summary>
    Public DEBUG_ON As Boolean = False
    ''' <summary>
    ''' Margin added outward on every side of a block when it is written to world.dat; with 200, a
    ''' corner at X1 = 100 is written as -100.
    ''' </summary>
    Public BLOK_DATABASE_RESIZE_FIX As Single = 200.0
    ''' <summary>
    ''' Returns the number of matched INST and parked-car records together, or 0 at once when the
    ''' file does not exist; Position left as Nothing changes both filters below.
    ''' </summary>
    Function searchWPL(ByVal filename As String, ByVal hash As Integer, Optional ByVal Position As Vector3 = Nothing, Optional ByVal Distance As Single = 50.0, Optional ByVal inBLOK As Boolean = False) As Integer
        ' Reset to False before each of the two normal returns.
        SEARCH_STATE = True
        Dim b_replacement_list As System.IO.StreamWriter
        If Not System.IO.File.Exists(filename) Then
            Game.Console.Print("WPL file " & filename & " does not exists")
            SEARCH_STATE = False
            Return 0
        End If
        LOADED_CARS.Clear()
        Dim WPL_NEW_ITEMS As New Collection(Of Instance)
        Dim PARKEDCARS_IN_FILE As New Collection(Of WPL_ParkedCars.ParkedCars)
        Dim FILENAME_CLEAN_final As String
        Dim FILENAME_CLEAN As String
        Dim debug_distance As Single = 0.0
        ' Strips the folder and then the extension, so "...\maps\foo.wpl" gives "foo"; the name
        ' must contain a dot or Substring gets a negative length.
        FILENAME_CLEAN = filename.Substring(filename.LastIndexOf("\") + 1)
        FILENAME_CLEAN_final = FILENAME_CLEAN.Substring(0, FILENAME_CLEAN.LastIndexOf("."))
        Dim DEBUG_MODELNAME As String = ""

        ' All-zero placeholder; initBLOK seeds it from the first record read, so the zeros never
        ' enter the bounds.
        Dim BLOK_tmp As BLOK = New BLOK(0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, "")
        ' Index of the INST record being read, passed to getShadowModelName; in database mode it
        ' also counts parked cars so that only the very first record seeds the block.
        Dim counter As Integer = 0
        Dim WPL_CURRENT As String = ""
        ' The replacement list is opened and later closed under the same SHADOW_COPY test, and
        ' written only while it is False.
        If SHADOW_COPY = False Then
            b_replacement_list = System.IO.File.AppendText(Game.InstallFolder & "\scripts\placement\txt.txt")
        End If
        ' Collects IPL text lines for INST records that did not match, for the _edited.ipl export.
        Dim WPL_TEMP_ITEM As New Collection(Of String)
        ' The file is opened for reading only and shared, so it may be read-only or open elsewhere.
        Dim fs As System.IO.FileStream = System.IO.File.Open(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        Try
            Dim br As New System.IO.BinaryReader(fs)
            Try
                ' Header layout: four Int32 counts with one unused field between them (20 bytes),
                ' then 48 skipped bytes, so the INST array starts at offset 68.
                wplHeader.header = br.ReadInt32()
                wplHeader.instCount = br.ReadInt32()
                br.ReadBytes(4)
                wplHeader.garageCount = br.ReadInt32()
                wplHeader.ParkedCars = br.ReadInt32()
                br.ReadBytes(48) ' this skips the "0"s (not used?)
                If SEARCH_WPL_SECTION = WPLSections.Inst Or INIT_BLOK_DATABASE = True Then ' distance value check only on INST section
                    ' Each INST record is 12 four-byte fields, 48 bytes; with instCount = 2 the
                    ' loop stops at offset 68 + 96 = 164.
                    While br.BaseStream.Position < 68 + 48 * wplHeader.instCount ' first section of binary wpl is INST array
                        Dim rowstmp As New Instance
                        rowstmp.PositionX = br.ReadSingle()
                        rowstmp.PositionY = br.ReadSingle()
                        rowstmp.PositionZ = br.ReadSingle()
                        ' fixes common export problems 
                        rowstmp.RotationX = Math.Round(-br.ReadSingle(), OUTPUT_DECIMAL_DIGITS) ' the quaternion array has to be inverted (they have to read just like WPL_EDIT saves them to file) 
                        rowstmp.RotationY = Math.Round(-br.ReadSingle(), OUTPUT_DECIMAL_DIGITS)
                        rowstmp.RotationZ = Math.Round(-br.ReadSingle(), OUTPUT_DECIMAL_DIGITS)
                        rowstmp.RotationW = Math.Round(br.ReadSingle(), OUTPUT_DECIMAL_DIGITS)
                        rowstmp.Hash = br.ReadInt32()
                        rowstmp.Unknown1 = br.ReadInt32()
                        rowstmp.LOD_Index = br.ReadInt32()
                        rowstmp.Unknown2 = br.ReadInt32()
                        rowstmp.Unknown3 = br.ReadInt32()
                        ' Decimal copy of the position used for the distance and block-area tests
                        ' and for the text output.
                        Dim TMP_INST_VECTOR3 As New GTAVector.GTAVector3(CType(rowstmp.PositionX, Decimal), CType(rowstmp.PositionY, Decimal), CType(rowstmp.PositionZ, Decimal))
                        Dim SEARCH_VALID As Boolean = False
                        ' Database mode applies no filter: every record widens the block, and
                        ' SEARCH_VALID stays False.
                        If INIT_BLOK_DATABASE Then
                            ' Only the first record seeds the block; resizeBLOK then widens it for
                            ' every record, the first included.
                            If counter = 0 Then
                                initBLOK(rowstmp, BLOK_tmp)
                            End If
                            BLOK_tmp = resizeBLOK(rowstmp, BLOK_tmp)
                        Else


                            ' A hash match is only the starting value; the distance or block test
                            ' below can still set SEARCH_VALID but never clears it, so a record
                            ' matches by hash or by place.
                            If rowstmp.Hash = hash Then
                                SEARCH_VALID = True ' check to be done on hash
                            Else
                                SEARCH_VALID = False
                            End If

                            ' Without a position, a far-off point (20000, 20000, 20000) is
                            ' substituted so that the distance test rarely passes. The assignment
                            ' changes the parameter itself, so the parked-car section later sees a
                            ' position too.
                            If Position = Nothing Then
                                Position = New Vector3(20000.0F, 20000.0F, 20000.0F)
                            End If
                            Dim distanceFromCurrentPosition As Single = TMP_INST_VECTOR3.distanceTo(Position)
                            ' In block mode the area of BLOCKS(BLOK_CURRENT) replaces the Distance
                            ' radius.
                            If inBLOK Then
                                If checkBLOKArea(BLOCKS.Item(BLOK_CURRENT), TMP_INST_VECTOR3) Then SEARCH_VALID = True
                            Else
                                If distanceFromCurrentPosition <= Distance Then
                                    SEARCH_VALID = True
                                End If
                            End If
                        End If
                        ' Non-matching records are kept as IPL text: model name, Unknown1,
                        ' position, rotation, LOD index, Unknown2, Unknown3.
                        If SEARCH_VALID = False And COPY_EDITED_WPL Then
                            Dim SHADOW_MODELNAME As String = getShadowModelName(FILENAME_CLEAN_final, counter)
                            ' The "aaaa" result is replaced by the numeric hash, so every line
                            ' still names a model.
                            If SHADOW_MODELNAME = "aaaa" Then
                                SHADOW_MODELNAME = CStr(rowstmp.Hash)
                            End If
                            WPL_TEMP_ITEM.Add(SHADOW_MODELNAME & ", " & CStr(rowstmp.Unknown1) & ", " & CStr(rowstmp.PositionX) & ", " & CStr(rowstmp.PositionY) & ", " & CStr(rowstmp.PositionZ) & ", " & CStr(rowstmp.RotationX) & ", " & CStr(rowstmp.RotationY) & ", " & CStr(rowstmp.RotationZ) & ", " & CStr(rowstmp.RotationW) & ", " & CStr(rowstmp.LOD_Index) & ", " & CStr(rowstmp.Unknown2) & ", " & CStr(rowstmp.Unknown3))
                        End If

                        If SEARCH_VALID = True Then
                            If DEBUG_ON = True Then
                                ' Works on absolute values, so the original signs of Z and W are
                                ' lost. Example: Z = 0.8, W = 0.7 gives a difference of 0.1, so
                                ' the first branch sets W = 0.8 and Z = -0.7.
                                Dim decRW As Decimal = CType(rowstmp.RotationW, Decimal)
                                Dim decRZ As Decimal = CType(rowstmp.RotationZ, Decimal)
                                If decRZ < 0 Then decRZ = decRZ * -1
                                If decRW < 0 Then decRW = decRW * -1
                                If decRZ - decRW <= 0.2 And decRZ - decRW > 0.0 Then ' fix bad set angles (bug?)
                                    Dim tmp1 As Decimal = decRW * -1
                                    decRW = decRZ
                                    decRZ = tmp1
                                    Game.Console.Print("updated rot b")
                                ElseIf decRZ - decRW > 0.2 And decRZ - decRW < 0.3 Then ' fix bad set angles (bug?)
                                    Game.Console.Print("updated rot a")
                                    decRW = decRW * -1 * 5
                                ElseIf decRZ - decRW > 0.7 Then ' fix bad set angles (bug?)
                                    Game.Console.Print("updated rot g")
                                    decRW = decRW * -1 * 5
                                ElseIf decRW - decRZ > 0.5 - 0.0001 Then ' fix bad set angles (bug?)
                                    decRW = decRW * -1
                                    decRZ = 0.0
                                ElseIf decRW - decRZ < 0.5 - 0.0001 And decRW - decRZ > 0 Then ' fix bad set angles (bug?)
                                    decRZ = -(CType(decRZ, Double) - 0.2)
                                    decRW = CType(decRW, Double) + 0.2
                                End If
                                rowstmp.RotationW = CType(decRW, Double)
                                rowstmp.RotationZ = CType(decRZ, Double)
                            End If
                            ' FOUND_WPL_ITEMS is not cleared here, so matches add up across calls.
                            FOUND_WPL_ITEMS.Add(rowstmp)
                            WPL_NEW_ITEMS.Add(rowstmp)
                            Dim TMP_INST_RESULTS_QUATERNIONS_ORIGINAL As New GTAVector.GTAQuaternion(CType(rowstmp.RotationX, Decimal), CType(rowstmp.RotationY, Decimal), CType(rowstmp.RotationZ, Decimal), CType(rowstmp.RotationW, Decimal))
                            ' Shadow copy: a numeric model name counts as no name, and nothing is
                            ' done for it. HIDE_ONLY is tested before GRAB_ONLY, so it wins when
                            ' both are set. The last branch hides the original within radius 1.0,
                            ' turns its collision off and queues a new object with the same
                            ' rotation.
                            If SHADOW_COPY Then ' writes shadow copy of non editing item  
                                DEBUG_MODELNAME = getShadowModelName(FILENAME_CLEAN_final, counter)
                                If DEBUG_MODELNAME <> "" Then
                                    If IsNumeric(DEBUG_MODELNAME) Then
                                        DEBUG_MODELNAME = ""
                                    End If
                                    If DEBUG_MODELNAME <> "" And HIDE_ONLY = True Then
                                        Functions.setVisibility(CSng(rowstmp.PositionX), CSng(rowstmp.PositionY), CSng(rowstmp.PositionZ), 1.0, rowstmp.Hash, 0)
                                        Functions.setCollision(CSng(rowstmp.PositionX), CSng(rowstmp.PositionY), CSng(rowstmp.PositionZ), 1.0, rowstmp.Hash, 0)
                                    ElseIf DEBUG_MODELNAME <> "" And GRAB_ONLY = True Then
                                        WPL_Object.setModel(New ParameterCollection({"" & DEBUG_MODELNAME}))
                                        If WPL_EDIT_MODE = EditMode.Update Then
                                            ' Marks the last entry of WPL_DATA.Objects as edited.
                                            WPL_DATA.EditedObjects.Add(WPL_DATA.Objects.Count - 1)
                                        End If
                                    ElseIf DEBUG_MODELNAME <> "" And HIDE_ONLY = False Then
                                        Functions.setVisibility(CSng(rowstmp.PositionX), CSng(rowstmp.PositionY), CSng(rowstmp.PositionZ), 1.0, rowstmp.Hash, 0)
                                        Functions.setCollision(CSng(rowstmp.PositionX), CSng(rowstmp.PositionY), CSng(rowstmp.PositionZ), 1.0, rowstmp.Hash, 0)
                                        WPL_Object.addObjectToLoadList(rowstmp.Hash, DEBUG_MODELNAME, TMP_INST_VECTOR3, New GTAVector.GTAQuaternion(TMP_INST_RESULTS_QUATERNIONS_ORIGINAL.X, TMP_INST_RESULTS_QUATERNIONS_ORIGINAL.Y, TMP_INST_RESULTS_QUATERNIONS_ORIGINAL.Z, TMP_INST_RESULTS_QUATERNIONS_ORIGINAL.W), rowstmp.Unknown1, rowstmp.LOD_Index, rowstmp.Unknown2, CInt(rowstmp.Unknown3))
                                    End If

                                End If
                            End If
                            ' Each match gives two lines in the replacement list: a "#" comment
                            ' with file, model name and distance from the search position, then
                            ' hash, position and rotation.
                            If SHADOW_COPY = False And INIT_BLOK_DATABASE = False Then
                                b_replacement_list.WriteLine("# " & FILENAME_CLEAN_final & ", " & getShadowModelName(FILENAME_CLEAN_final, counter) & " :  # from searchpos: " & CStr(TMP_INST_VECTOR3.distanceTo(Position)) & "m")
                            End If
                            If SHADOW_COPY = False And INIT_BLOK_DATABASE = False Then
                                b_replacement_list.WriteLine(CStr(rowstmp.Hash) & ", " & CStr(TMP_INST_VECTOR3.X) & "," & CStr(TMP_INST_VECTOR3.Y) & "," & CStr(TMP_INST_VECTOR3.Z) & ", " & CStr(rowstmp.RotationX) & ", " & CStr(rowstmp.RotationY) & ", " & CStr(rowstmp.RotationZ) & ", " & CStr(rowstmp.RotationW))
                            End If
                            WPL_CURRENT = FILENAME_CLEAN_final
                            ' Despite its name, this counts the matches and becomes the return
                            ' value.
                            debug_distance = debug_distance + 1.0
                        End If
                        counter = counter + 1
                    End While
                End If
                If SEARCH_WPL_SECTION = WPLSections.ParkedCars Or INIT_BLOK_DATABASE Then ' code for parked car
                    ' Skips the INST array and the 48-byte garage records; with instCount = 10 and
                    ' garageCount = 2 the parked cars start at 68 + 480 + 96 = 644.
                    br.BaseStream.Position = 68 + 48 * wplHeader.instCount + 48 * wplHeader.garageCount ' go to Parked CARS data in wpl file
                    ' Each parked-car record is six Singles and eight four-byte integers, 56
                    ' bytes.
                    While (br.BaseStream.Position < 68 + 48 * wplHeader.instCount + 48 * wplHeader.garageCount + 56 * wplHeader.ParkedCars)
                        Dim tmpParked As New WPL_ParkedCars.ParkedCars
                        tmpParked.PositionX = br.ReadSingle()
                        tmpParked.PositionY = br.ReadSingle()
                        tmpParked.PositionZ = br.ReadSingle()
                        tmpParked.RotationX = br.ReadSingle()
                        tmpParked.RotationY = br.ReadSingle()
                        tmpParked.RotationZ = br.ReadSingle()
                        tmpParked.Hash = br.ReadInt32()
                        tmpParked.Unknown1 = br.ReadInt32()
                        tmpParked.Unknown2 = br.ReadInt32()
                        tmpParked.Unknown3 = br.ReadInt32()
                        tmpParked.Unknown4 = br.ReadInt32()
                        tmpParked.Unknown5 = br.ReadUInt32()
                        tmpParked.Unknown6 = br.ReadInt32()
                        tmpParked.Unknown7 = br.ReadInt32()
                        Dim parkedPosition As Vector3 = New Vector3(tmpParked.PositionX, tmpParked.PositionY, tmpParked.PositionZ)

                        Dim SEARCH_VALID As Boolean = False
                        ' With a position, a car matches only within 5 units and the hash is
                        ' ignored; the hash is used only when no position is set, and 0 means no
                        ' hash.
                        If Position <> Nothing Then
                            If parkedPosition.DistanceTo(Position) < 5.0F Then
                                SEARCH_VALID = True
                            End If
                        ElseIf hash <> 0 Then
                            If hash = tmpParked.Hash Then SEARCH_VALID = True
                        End If
                        ' In Update mode every car is appended, so Cars.Count - 1 at the edit
                        ' below is the index of this car.
                        If WPL_EDIT_MODE = EditMode.Update Then
                            WPL_DATA.Cars.Add(tmpParked)
                        End If
                        If INIT_BLOK_DATABASE Then
                            ' counter counts the records read so far, so it is zero here only
                            ' for the first car of a file with no INST records.
                            If counter = 0 Then
                                initBLOK(tmpParked, BLOK_tmp)
                            End If
                            BLOK_tmp = resizeBLOK(tmpParked, BLOK_tmp)
                            counter = counter + 1
                        End If
                        If SEARCH_VALID Then
                            PARKEDCARS_IN_FILE.Add(tmpParked)
                        End If
                        If SEARCH_VALID Then
                            debug_distance = debug_distance + 1.0
                            ' parked cars code
                            Dim modelName As String = getRealCarName(tmpParked.Hash)
                            ' Cars whose hash getRealCarName does not know are logged as
                            ' "RandomCar".
                            If modelName = "CARNOTFOUND" Then
                                modelName = "RandomCar"
                            End If
                            If INIT_BLOK_DATABASE = False And SHADOW_COPY = False Then
                                b_replacement_list.WriteLine("# " & FILENAME_CLEAN_final & " contains " & modelName & " hash " & CStr(tmpParked.Hash) & " : " & CStr(parkedPosition.X) & "," & CStr(parkedPosition.Y) & "," & CStr(parkedPosition.Z) & " # Distance from search position: " & CStr(parkedPosition.DistanceTo(Position)))
                            End If
                            If WPL_EDIT_MODE = EditMode.Update Then
                                WPL_DATA.EditedCars.Add(WPL_DATA.Cars.Count - 1)
                            End If
                            debugThis("Found parked car : " & modelName & " : " & CStr(tmpParked.Hash), "", False)
                        End If
                    End While
                End If
            Finally
                ' Closing the reader also closes fs; the outer fs.Close then has no further
                ' effect.
                br.Close() 'end binaryreader
            End Try
        Finally
            fs.Close()
            If SHADOW_COPY = False Then
                b_replacement_list.Close()
            End If
        End Try
        ' The export is written only when some INST records did not match and at least one record
        ' did. Any existing file is deleted first, so each call rewrites it and does not append to
        ' it.
        If COPY_EDITED_WPL = True And GRAB_ONLY = False Then
            If WPL_TEMP_ITEM.Count > 0 And debug_distance > 0.0 Then
                If IO.File.Exists(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl") Then
                    IO.File.Delete(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl")
                End If
                ' Only shadow copies get the comment and "inst" header; the "end" line is always
                ' written.
                If SHADOW_COPY = True Then
                    IO.File.AppendAllLines(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl", {"# SHADOW COPY OF NON-SELECTED INST OBJECTS"})
                End If
                If SHADOW_COPY = True Then
                    IO.File.AppendAllLines(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl", {"inst"})
                End If
                IO.File.AppendAllLines(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl", WPL_TEMP_ITEM)
                IO.File.AppendAllLines(Game.InstallFolder & EXPORT_PATH & FILENAME_CLEAN_final & "_edited.ipl", {"end"})
            End If
        End If
        ' Corner signs show the order: corner 1 is low X and low Y, 2 low X and high Y, 3 high X
        ' and high Y, 4 high X and low Y. Each is pushed outward by the margin, while BLOCKS
        ' receives the block without the margin.
        If INIT_BLOK_DATABASE = True Then
            Dim BLOK_RESIZE As Single = BLOK_DATABASE_RESIZE_FIX
            System.IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\world.dat", {FILENAME_CLEAN_final & ", " & CStr((BLOK_tmp.X1 - (BLOK_RESIZE))) & ", " & CStr((BLOK_tmp.Y1 - (BLOK_RESIZE))) & " , " & CStr(BLOK_tmp.X2 - (BLOK_RESIZE)) & ", " & CStr(BLOK_tmp.Y2 + (BLOK_RESIZE)) & ", " & CStr(BLOK_tmp.X3 + (BLOK_RESIZE)) & ", " & CStr(BLOK_tmp.Y3 + (BLOK_RESIZE)) & ", " & CStr(BLOK_tmp.X4 + (BLOK_RESIZE)) & ", " & CStr(BLOK_tmp.Y4 - (BLOK_RESIZE))})
            BLOCKS.Add(BLOK_tmp)
            WPL_USED.Add(FILENAME_CLEAN_final)
        End If
        If SHADOW_COPY Then BLOK_SIGNATURE = "unknown, unknown, unknown"
        ' The message needs both a match here and a non-empty object load list.
        If debug_distance > 0.0 And WPL_Object.LOADING_OBJ.Count > 0 Then
            Game.DisplayText("You are editing: " & WPL_CURRENT)
        End If
        SEARCH_STATE = False
        WPL_FILE_SEARCH_COMPLETE = True
        Return CInt(debug_distance)
    End Function
End Module
