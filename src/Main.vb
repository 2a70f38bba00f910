' Drives an in-game map placement editor. The constructor binds console commands and loads
' settings, the key handler turns single key presses into toggles, selection changes, saves and
' loads, and the tick handler runs held-key actions, autosave, delayed object loading and the
' editor loops. Most state lives in shared fields of WPL_Editor, WPL_InOut, WPL_Cam and WPL_HUD,
' which every handler reads and writes. saveFile walks OBJECTS, MODELS, INTERIOR_OFFSETS,
' INTERIORS and inst with a single counter, so those lists must stay index-aligned. When F2 is
' pressed while objects exist, the load is deferred: each tick calls askBeforeDestruction until Y
' or N is held.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing
Imports MemBiter
Imports System.IO


Public Class Main
    Inherits Script



    Public PLR_SPEED As Single = 0
    Public SELECTED_COUNT As Integer = 1
    ''' <summary>
    ''' Latch for findClosestObjectAtPos. It makes the search run once per press of N and is reset
    ''' when N is released.
    ''' </summary>
    Dim SEARCH_DONE As Boolean = False
    Public PAUSED As Boolean = False
    ''' <summary>
    ''' Set by F2 when a load would discard placed objects. While it is true, each tick runs the Y/N
    ''' confirmation, and that confirmation clears the flag.
    ''' </summary>
    Public DESTROY_SESSION As Boolean = False
    ''' <summary>
    ''' Radio station index. The key handler keeps it between 0 and 16.
    ''' </summary>
    Public RADIO_INDEX As Integer = 0

    ''' <summary>
    ''' Timer value before which B cannot fire another bullet. Tick sets it to now plus bulletDelay
    ''' after each shot.
    ''' </summary>
    Dim lastBulletTime As Integer = 0
    Dim bulletDelay As Integer = 200



    ''' <summary>
    ''' Binds console commands, loads HUD folders and INI settings, stops this script from being
    ''' paused, and loads world placements only when SEARCH_AREA_ONLY is set after the INI load.
    ''' </summary>
    Sub New()


        'register audio, otherwise it will not run
        [Function].Call("REGISTER_SCRIPT_WITH_AUDIO", True)
        BindConsoleCommand("model", AddressOf WPL_Object.setModel)
        BindConsoleCommand("file", AddressOf WPL_InOut.setFilename)
        BindConsoleCommand("folder", AddressOf WPL_InOut.setFolder)
        BindConsoleCommand("root", AddressOf WPL_InOut.setRootFolder)
        BindConsoleCommand("zoom", AddressOf WPL_Cam.zoomx)
        BindConsoleCommand("fov", AddressOf WPL_Cam.setCamFOV)
        BindConsoleCommand("rot", AddressOf WPL_Cam.setCamRotation)
        BindConsoleCommand("offset", AddressOf WPL_Cam.setCamOffset)
        BindConsoleCommand("obj_z", AddressOf WPL_Editor.setHeightOffset)
        BindConsoleCommand("obj_roll", AddressOf WPL_Editor.setRotationAngle)
        BindConsoleCommand("dist", AddressOf WPL_Editor.setPlacementDistance)
        BindConsoleCommand("tel", AddressOf teleport)
        BindConsoleCommand("move", AddressOf setMouseSpeed)
        BindConsoleCommand("rebuild", AddressOf rebuild)
        BindConsoleCommand("filter", AddressOf filter)
        BindConsoleCommand("update", AddressOf WPL_InOut.updateGTADat)
        BindConsoleCommand("author", AddressOf setAuthorship)
        BindConsoleCommand("showb", AddressOf WPL_BLOK.ShowBlock)
        BindConsoleCommand("hideb", AddressOf WPL_BLOK.hideAllBlocks)
        BindConsoleCommand("removeb", AddressOf WPL_BLOK.removeBlock)
        BindConsoleCommand("shadow", AddressOf getShadow)
        BindConsoleCommand("draw", AddressOf setDrawCheck)

        WPL_HUD.loadFolders()
        WPL_INIFile.loadAll("wpledit")

        [Function].Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)
        If WPL_InOut.SEARCH_AREA_ONLY = True Then
            Game.Console.Print("LOADING WORLD PLACEMENT")
            WPL_InOut.loadWorldPlacements()
        End If
    End Sub

    ''' <summary>
    ''' Console "draw" takes no arguments. Each call flips the sphere-drawing flag.
    ''' </summary>
    Sub setDrawCheck(ByVal args As ParameterCollection)

        WPL_Editor.DRAW_SPHERE = Not WPL_Editor.DRAW_SPHERE
    End Sub


    ''' <summary>
    ''' Prints a shadow model name, but only when given exactly two arguments. Any other count does
    ''' nothing.
    ''' </summary>
    Sub getShadow(ByVal args As ParameterCollection)
        If args.Count <> 2 Then Exit Sub
        Game.Console.Print(WPL_InOut.getShadowModelName(args(0), args(1)))

    End Sub
    ''' <summary>
    ''' Ends the phone scripts by name, attaches a script to an object and forces a weather value
    ''' through native calls.
    ''' </summary>
    Sub disablePhone()
        [Function].Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphonemain")
        [Function].Call("TERMINATE_ALL_SCRIPTS_WITH_THIS_NAME", "spcellphone")
        [Function].Call("ALLOCATE_SCRIPT_TO_OBJECT", "pool_table", 2.7247946E+9F, 100, 50.0, -1)
        [Function].Call("FORCE_WEATHER_NOW", 2)

    End Sub
    ''' <summary>
    ''' The author given here is written into the BLOK line that saveFile builds. With no argument,
    ''' the current author is kept.
    ''' </summary>
    Sub setAuthorship(ByVal args As ParameterCollection)

        If args.Count > 0 Then
            WPL_Editor.CURRENT_AUTHOR = args(0)
            Common.debugThis("Welcome : " & WPL_Editor.CURRENT_AUTHOR)
        End If
    End Sub

    ''' <summary>
    ''' Finds MLOs, flags the BLOK database for init, and deletes world.dat so the search that
    ''' follows starts without the old database. The search is passed one position argument string.
    ''' </summary>
    Sub rebuild(ByVal args As ParameterCollection)

        WPL_InOut.findMLO()
        WPL_InOut.INIT_BLOK_DATABASE = True
        If File.Exists(Game.InstallFolder & "\scripts\placement\world.dat") Then File.Delete(Game.InstallFolder & "\scripts\placement\world.dat")
        WPL_InOut.searchNow(New ParameterCollection({"pos 100000000000000000000"}))

    End Sub

    ''' <summary>
    ''' Rebuilds the object picker from .ide files. The lists and menu position are reset before the
    ''' argument check, so "filter" with no or blank text just empties the menu.
    ''' </summary>
    Sub filter(ByVal args As ParameterCollection)
        WPL_Editor.LOADED_OBJECTS.Clear()
        WPL_HUD.menu.Clear()

        WPL_HUD.MENU_DEPTH = 2
        WPL_HUD.MENU_ID = 0
        WPL_HUD.SEL_ITEM = 0

        If args.Count = 0 Then Exit Sub
        If args(0).Trim() = "" Then Exit Sub

        'walks down all files from the root
        Dim filePaths As String() = Directory.GetFiles(Game.InstallFolder & "\pc\data\maps\" & WPL_InOut.ROOT_FOLDER, "*.ide", SearchOption.AllDirectories)
        Game.Console.Print("FOUND : " & filePaths.Length & " matches")
        For Each f As String In filePaths
            Dim lines As String() = File.ReadAllLines(f)

            For Each line As String In lines
                ' The first comma field of an .ide line is the model or section name, and that
                ' field is what gets matched, ignoring case.
                Dim args_line As String() = line.Split(","c)
                If args_line.Length > 0 Then
                    If args_line(0).ToLower().Contains(args(0).ToLower()) Then
                        ' This prints before the section-header check, so matching section names
                        ' such as objs also show in the console.
                        Game.Console.Print(args_line(0))
                        If args_line(0).ToLower() <> "2dfx" And args_line(0).ToLower() <> "txdp" And args_line(0).ToLower() <> "objs" Then
                            ' Each name is added only once. LOADED_OBJECTS holds every match, but
                            ' the menu holds at most 11 entries: once 11 exist, each further match
                            ' overwrites the text of the last entry.
                            If Not WPL_Editor.LOADED_OBJECTS.Contains(args_line(0)) Then
                                WPL_Editor.LOADED_OBJECTS.Add(args_line(0))
                                If WPL_HUD.menu.Count < 11 Then WPL_HUD.menu.Add(New DrawString)
                                WPL_HUD.menu(WPL_HUD.menu.Count - 1).Text = Convert.ToString(args_line(0))
                            End If
                        End If
                    End If
                End If

            Next
        Next
        ' With no matches the menu gets a single EMPTY entry so it still shows something.
        If WPL_Editor.LOADED_OBJECTS.Count = 0 Then
            WPL_HUD.menu.Add(New DrawString)
            WPL_HUD.menu(0).Text = "EMPTY"
        End If
    End Sub

    ''' <summary>
    ''' Only a numeric first argument is taken. VB converts the string to the MOVE_SPEED type when
    ''' assigning it.
    ''' </summary>
    Sub setMouseSpeed(ByVal args As ParameterCollection)
        If args.Count = 0 Then Exit Sub

        If IsNumeric(args(0)) Then
            WPL_Cam.MOVE_SPEED = args(0)
            Common.debugThis("Setting mouse speed to " & args(0))
        End If
    End Sub

    ''' <summary>
    ''' Only stores the ground point under the camera as the player spawn. The player is not moved
    ''' here.
    ''' </summary>
    Sub teleport(ByVal args As ParameterCollection)
        WPL_Cam.PLAYER_POS = Game.CurrentCamera.Position.ToGround()
        Common.debugThis("setting player spawn position")
    End Sub
    ''' <summary>
    ''' Runs each tick in edit mode. While N is held, the first tick attaches a blip to every object
    ''' of the current model within 1000 units of the camera. After that it hides the player
    ''' character unless Space is held.
    ''' </summary>
    Sub findClosestObjectAtPos()
        If Game.isKeyPressed(Keys.N) Then
            If SEARCH_DONE = False Then
                SEARCH_DONE = True
                Game.DisplayText("SEARCHING 1")
                For Each obj As GTA.Object In World.GetAllObjects(WPL_Editor.OBJ_MODEL)
                    If obj.Position.DistanceTo(Game.CurrentCamera.Position) < 1000 Then
                        obj.AttachBlip()
                        Game.DisplayText("SEARCHING")
                    End If

                Next

            End If
        Else
            SEARCH_DONE = False
        End If
        If Game.isKeyPressed(Keys.Space) Then Exit Sub
        Player.Character.Visible = False

    End Sub

    ''' <summary>
    ''' Applies the current EDIT_ACTIVATE state. Off closes the menu, turns off the editor camera if
    ''' it exists and is active, and gives control back to the player. On hides the player and
    ''' switches to the editor camera.
    ''' </summary>
    Sub editRefresh()
        If WPL_Editor.EDIT_ACTIVATE = False Then
            WPL_HUD.MENU_ON = False
            If Game.Exists(WPL_Cam.WEB_CAM) Then
                If WPL_Cam.WEB_CAM.isActive Then WPL_Cam.toggleCamera(0)
            End If
            Player.Character.FreezePosition = False
            Player.CanControlCharacter = True
        Else

            Player.Character.Visible = False
            WPL_Cam.toggleCamera(1)

        End If
    End Sub

    Sub saveInterior()

    End Sub


    ''' <summary>
    ''' Writes the session as a text placement file and an _int.txt interior file, updates the inst
    ''' records, then calls the binary WPL writer if enabled and always calls the plain IPL writer.
    ''' </summary>
    Sub saveFile()
        'delete existing file
        If File.Exists(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME) Then
            File.Delete(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME)
        End If
        If File.Exists(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME & "_int.txt") Then
            File.Delete(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME & "_int.txt")
        End If


        'prepare IPL
        Dim ix As Integer = 0

        ' HH is the 24-hour clock.
        Dim timestamp As String = DateTime.Now.ToString("yyyy:MM:dd:HH:mm:ss")


        ' The eight corner values become a bounding rectangle of all existing objects on X and Y,
        ' later written as the session's BLOK area.
        Dim blokString As String = ""
        Dim tlx As Single = 0.0 'top-left X
        Dim tly As Single = 0.0 'top-left Y
        Dim trx As Single = 0.0 'top-right X
        Dim [trY] As Single = 0.0 'top-right Y
        Dim blx As Single = 0.0 'bottom-left X
        Dim bly As Single = 0.0 'bottom-left Y
        Dim brx As Single = 0.0 'bottom-right X
        Dim bry As Single = 0.0 'bottom-right Y
        Dim seeded As Boolean = False

        Game.Console.Print("XX1")
        ' Sections follow the pattern: "inst", one line per object, "end", then "blok", a
        ' signature line, the area line, one line per saved block, and "end".
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {"inst"})
        ' ix advances for every list entry, including objects that no longer exist. This keeps
        ' MODELS(ix), INTERIOR_OFFSETS(ix) and inst(ix) aligned with OBJECTS(ix).
        For Each o As GTA.Object In WPL_Editor.OBJECTS
            If Game.Exists(o) Then
                'get object rotation
                Dim x As New Pointer(GetType(Single))
                Dim y As New Pointer(GetType(Single))
                Dim z As New Pointer(GetType(Single))
                Dim w As New Pointer(GetType(Single))
                [Function].Call("GET_OBJECT_QUATERNION", o, x, y, z, w)
                File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {WPL_Editor.MODELS(ix) & "," & o.Position.X & "," & o.Position.Y & "," & o.Position.Z & "," & -x.Value & "," & -y.Value & "," & -z.Value & "," & w.Value})

                ' An interior line is written only when INTERIOR_OFFSETS has an entry at this
                ' index and that entry is set. The offset, not the world position, goes into that
                ' line.
                If ix <= WPL_Editor.INTERIOR_OFFSETS.Count - 1 Then
                    If WPL_Editor.INTERIOR_OFFSETS(ix) <> Nothing Then
                        Dim intFile As String = WPL_INIFile.getInteriorFile(WPL_Editor.INTERIORS(ix))
                        File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME & "_int.txt", {"#MUST BE PLACED IN IDE FILE : " & intFile})
                        File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME & "_int.txt", {"#BELOW: " & WPL_Editor.INTERIORS(ix)})
                        File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME & "_int.txt", {WPL_Editor.MODELS(ix) & "," & WPL_Editor.INTERIOR_OFFSETS(ix).X & "," & WPL_Editor.INTERIOR_OFFSETS(ix).Y & "," & WPL_Editor.INTERIOR_OFFSETS(ix).Z & "," & x.Value & "," & y.Value & "," & z.Value & "," & w.Value & ", 0, 384,"})

                    End If
                End If

                'Write BLOK area too if it's the first object in list that still exists.
                If Not seeded Then
                    seeded = True
                    tlx = o.Position.X
                    tly = o.Position.Y
                    trx = o.Position.X
                    [trY] = o.Position.Y
                    blx = o.Position.X
                    bly = o.Position.Y
                    brx = o.Position.X
                    bry = o.Position.Y
                End If
                ' Top-left is (min X, min Y), bottom-left (min X, max Y), top-right (max X, max
                ' Y), bottom-right (max X, min Y). For objects at (10,20) and (30,5): tl=(10,5),
                ' bl=(10,20), tr=(30,20), br=(30,5). If no object exists, every corner stays 0.
                If o.Position.X < tlx Then tlx = o.Position.X
                If o.Position.Y < tly Then tly = o.Position.Y
                If o.Position.X < blx Then blx = o.Position.X
                If o.Position.Y > bly Then bly = o.Position.Y
                If o.Position.X > trx Then trx = o.Position.X
                If o.Position.Y > [trY] Then [trY] = o.Position.Y
                If o.Position.X > brx Then brx = o.Position.X
                If o.Position.Y < bry Then bry = o.Position.Y


                Common.debugThis("Successfully exported to " & WPL_InOut.FILE_NAME)
                ' The inst record at the same index receives the position and negated rotation
                ' just written, for the WPL and IPL writers that run after the loop.
                WPL_InOut.inst(ix).PositionX = o.Position.X
                WPL_InOut.inst(ix).PositionY = o.Position.Y
                WPL_InOut.inst(ix).PositionZ = o.Position.Z

                WPL_InOut.inst(ix).RotationX = -x.Value
                WPL_InOut.inst(ix).RotationY = -y.Value
                WPL_InOut.inst(ix).RotationZ = -z.Value
                WPL_InOut.inst(ix).RotationW = w
                WPL_InOut.inst(ix).Hash = o.Model.Hash

            End If
            ix += 1
        Next

        ' The corners are written in the order tl, bl, tr, br, each as X then Y, after the author
        ' and the timestamp taken when the save began.
        blokString = blokString & "unknown, " & WPL_Editor.CURRENT_AUTHOR & ", " & timestamp & ", 7, 0, unknown, " & tlx & ", " & tly & ", " & blx & ", " & bly & ", " & trx & ", " & [trY] & ", " & brx & ", " & bry

        Game.Console.Print("BLOK COUNT: " & WPL_InOut.BLOCKS.Count)
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {"end"})

        'BLOK save
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {"blok"})
        ' A header line with BLOK_SIGNATURE comes before the session area line and the stored
        ' blocks.
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {WPL_InOut.BLOK_SIGNATURE & ", 128, 0, unknown"})
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {blokString})
        For Each b As WPL_InOut.BLOK In WPL_InOut.BLOCKS
            IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {b.Signature & ", 7, 0, unknown, " & b.X1 & ", " & b.Y1 & ", " & b.X2 & ", " & b.Y2 & ", " & b.X3 & ", " & b.Y3 & ", " & b.X4 & ", " & b.Y4})

        Next
        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\" & WPL_InOut.FILE_NAME, {"end"})

        WPL_InOut.wplHeader.header = 3
        ' instCount is taken from the inst list, not from the objects that still exist.
        WPL_InOut.wplHeader.instCount = WPL_InOut.inst.Count

        Game.Console.Print("XX4")
        If WPL_Editor.WPL_EXPORT = True Then WPL_InOut.WriteBinaryWPL()
        Game.Console.Print("XX5")
        WPL_InOut.writePlainIPL()

    End Sub

    ''' <summary>
    ''' Needs exactly two selected objects. Position and rotation of the first are saved before
    ''' being overwritten, then given to the second. OBJ_POS is updated for both so stored positions
    ''' match the world.
    ''' </summary>
    Sub swapPositions()
        If WPL_Editor.SELECTED_OBJECTS.Count = 2 Then
            Dim oldPos As Vector3 = WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(0)).Position
            Dim oldRot As Vector3 = WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(0)).Rotation

            WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(0)).Position = WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(1)).Position
            WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(0)).Rotation = WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(1)).Rotation
            WPL_Editor.OBJ_POS(WPL_Editor.SELECTED_OBJECTS(0)) = WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(1)).Position

            WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(1)).Position = oldPos
            WPL_Editor.OBJECTS(WPL_Editor.SELECTED_OBJECTS(1)).Rotation = oldRot
            WPL_Editor.OBJ_POS(WPL_Editor.SELECTED_OBJECTS(1)) = oldPos

            Common.debugThis("SUCCESFULLY SWAPPED TWO OBJECTS PLACEMENTS")
        End If
    End Sub

    ''' <summary>
    ''' Picks the object nearest to the view ray. Each object is checked against 20 points, 0 to 19
    ''' units along the camera direction. A point counts when it lies within SELECTION_PRECISION
    ''' plus the object's largest dimension, and the closest counting distance under 100 wins.
    ''' </summary>
    Sub shootRay()
        If WPL_Editor.OBJECTS.Count > 0 Then
            Dim index As Integer = 0
            Dim distanceclosest As Single = 100.0
            Dim foundIndex As Integer = 0
            Dim height As Single
            For Each o As GTA.Object In WPL_Editor.OBJECTS
                ' If SELECTION_PRECISION were 1 and an object's largest side 4, a point 3 units
                ' away would count (3 < 5) and become the candidate if closer than any earlier
                ' one.
                For mult As Single = 0.0 To 19.0 '20 steps long is good enough for me
                    Dim current As Vector3 = Game.CurrentCamera.Direction * mult
                    Dim current_point As Vector3 = Game.CurrentCamera.Position + current
                    height = o.Model.GetDimensions().X 'sets the height of the object
                    If o.Model.GetDimensions().Y > height Then height = o.Model.GetDimensions().Y
                    If o.Model.GetDimensions().Z > height Then height = o.Model.GetDimensions().Z
                    'Now the distance check
                    If o.Position.DistanceTo(current_point) < WPL_Editor.SELECTION_PRECISION + height Then
                        Common.debugThis(WPL_Editor.MODELS(index) & " : " & WPL_Editor.OBJECTS(index).Position.ToString())
                        If o.Position.DistanceTo(current_point) < distanceclosest Then
                            distanceclosest = o.Position.DistanceTo(current_point)
                            foundIndex = index
                        End If
                    End If
                Next


                index += 1
            Next
            ' foundIndex starts at 0, so when no point counts, SELECTED becomes 0.
            WPL_Editor.SELECTED = foundIndex
        End If

    End Sub

    ''' <summary>
    ''' Called every tick while DESTROY_SESSION is set, so the prompt repeats until Y or N is held.
    ''' Y blocks autosave, clears the session and loads the text placement file. Either key ends the
    ''' prompt.
    ''' </summary>
    Sub askBeforeDestruction()
        Common.debugThis("Loading new file will clear current session. Press Y or N to confirm.")
        If Game.isKeyPressed(Keys.Y) Then
            WPL_InOut.PREVENT_AUTO_SAVE = True
            WPL_Editor.clearAll(False)
            Common.debugThis("Session destroyed. Loading file...")
            WPL_InOut.loadTextPL()
            DESTROY_SESSION = False

        ElseIf Game.isKeyPressed(Keys.N) Then
            Common.debugThis("We didn't delete anything. Keep modding.")
            DESTROY_SESSION = False

        End If


    End Sub

    ''' <summary>
    ''' Handles one key press at a time. The PREVENT_AUTO_SAVE check below splits the keys: those
    ''' above it still work while a load is in progress, and those after it are ignored until the
    ''' flag is cleared.
    ''' </summary>
    Private Sub Main_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyDown


        'play radio
        If WPL_Editor.EDIT_ACTIVATE = False Then
            If e.Key = Keys.None Then
                RADIO_INDEX += 1
                If RADIO_INDEX >= 16 Then RADIO_INDEX = 16
                [Function].Call("RETUNE_RADIO_TO_STATION_INDEX", RADIO_INDEX)

            ElseIf e.Key = Keys.Tab Then
                RADIO_INDEX -= 1
                If RADIO_INDEX <= 0 Then RADIO_INDEX = 0
                [Function].Call("RETUNE_RADIO_TO_STATION_INDEX", RADIO_INDEX)


            End If

        End If

        ' With objects placed, the load waits for the Y/N confirmation in Tick. With none, it
        ' clears and loads at once.
        If e.Key = Keys.F2 Then
            If WPL_Editor.OBJECTS.Count > 0 Then
                DESTROY_SESSION = True
            Else
                WPL_InOut.PREVENT_AUTO_SAVE = True
                WPL_Editor.clearAll(False)
                WPL_InOut.loadTextPL()
            End If
        End If

        ' Clears every object, then switches editing through toggleEditing(1) and applies the new
        ' state to camera and player.
        If e.Key = WPL_Editor.KEY_CLEAR_ALL_OBJECTS Then
            WPL_Editor.clearAll(True)
            WPL_Editor.toggleEditing(1)
            editRefresh()
        End If

        If e.Key = Keys.D3 Then 'create area around where BLOK file should be generated
            WPL_BLOK.defineBLOKArea()
        End If

        ' Applies IPL_STATE to the collision and visibility of every found item within 50 units of
        ' its position, then flips the state between 0 and 1 so the next press does the opposite.
        If e.Key = Keys.PageUp Then
            If WPL_InOut.FOUND_WPL_ITEMS.Count > 0 Then


                For Each o As WPL_InOut.Instance In WPL_InOut.FOUND_WPL_ITEMS
                    Game.Console.Print(o.Hash & " : " & WPL_InOut.IPL_STATE)
                    Functions.setCollision(o.PositionX, o.PositionY, o.PositionZ, 50.0, o.Hash, WPL_InOut.IPL_STATE)
                    Functions.setVisibility(o.PositionX, o.PositionY, o.PositionZ, 50.0, o.Hash, WPL_InOut.IPL_STATE)
                Next
                If WPL_InOut.IPL_STATE = 1 Then
                    WPL_InOut.IPL_STATE = 0
                Else
                    WPL_InOut.IPL_STATE = 1
                End If
                Common.debugThis("Restoring defaults for " & WPL_InOut.FOUND_WPL_ITEMS.Count & " items. ")
            End If

        End If
        ' Each mode toggle empties the found items so results from the previous mode are not
        ' reused.
        If e.Key = Keys.F11 Then
            WPL_InOut.FOUND_WPL_ITEMS.Clear()
            WPL_InOut.GRAB_ONLY = Not WPL_InOut.GRAB_ONLY
            If WPL_InOut.GRAB_ONLY Then
                Common.debugThis("PICK MODELS ONLY")
            Else

                Common.debugThis("PICK POSITION AND MODEL")
            End If
        End If

        If e.Key = Keys.F10 Then
            WPL_InOut.FOUND_WPL_ITEMS.Clear()
            ' Hide mode and grab mode are not meant to run together, so turning hide on or off
            ' also turns grab off.
            WPL_InOut.HIDE_ONLY = Not WPL_InOut.HIDE_ONLY
            WPL_InOut.GRAB_ONLY = False
            If WPL_InOut.HIDE_ONLY Then
                Common.debugThis("PICK AND HIDE ON")
            Else

                Common.debugThis("PICK AND HIDE OFF")
            End If
        End If

        If e.Key = Keys.F12 Then
            WPL_InOut.FOUND_WPL_ITEMS.Clear()
            WPL_InOut.searchNow(New ParameterCollection({"pos"}))
        End If

        If WPL_InOut.PREVENT_AUTO_SAVE Then
            Common.debugThis("LOADING : " & WPL_InOut.FILE_NAME & ". PLEASE WAIT...")
            Exit Sub
        End If
        ' Copies the selected object's model into the current model so the next added object uses
        ' it.
        If e.Key = Keys.C Then
            If WPL_Editor.OBJECTS.Count > WPL_Editor.SELECTED Then
                WPL_Object.setModel(New ParameterCollection({WPL_Editor.MODELS(WPL_Editor.SELECTED)}))
            End If
        End If

        If e.Key = Keys.D Then
            If Not WPL_Cam.CAM_EDIT_POS And (WPL_Editor.EDIT_ACTIVATE) Then

                WPL_Editor.NEW_POS_TO_GROUND = Not WPL_Editor.NEW_POS_TO_GROUND
                Common.debugThis("POINT TO GROUND: " & WPL_Editor.NEW_POS_TO_GROUND)

            End If
        End If

        If e.Key = Keys.I Then
            If Not WPL_Cam.CAM_EDIT_POS And (WPL_Editor.EDIT_ACTIVATE) Then


                swapPositions()


            End If

        End If
        If e.Key = Keys.O And WPL_Editor.EDIT_ACTIVATE Then
            shootRay()
        End If

        ' A right click both selects by ray and, in hide or grab mode, runs a new position search.
        If e.isMouseButton Then
            If e.MouseButton = MouseButtons.Right Then shootRay()
            If WPL_InOut.HIDE_ONLY Or WPL_InOut.GRAB_ONLY Then
                WPL_InOut.FOUND_WPL_ITEMS.Clear()
                WPL_InOut.searchNow(New ParameterCollection({"pos"}))
            End If

        End If

        'pause everything
        If e.Key = Keys.Pause Then
            PAUSED = Not PAUSED
            If PAUSED Then
                Common.debugThis("GAME SIMULATION PAUSED")
                Game.Pause()
            Else
                Game.Unpause()
                Common.debugThis("GAME SIMULATION UNPAUSED")
            End If
        End If

        'select/deselect all or each object. if shift then select all, else select every object individualy. 
        If e.Key = Keys.Space Then
            If WPL_Editor.EDIT_ACTIVATE Then
                ' Brush select, with R and W held: the selection is replaced by every object whose
                ' stored position lies within half of BRUSH_SIZE from EDITED_POS. With BRUSH_SIZE
                ' 10, that is objects within 5 units.
                If Game.isKeyPressed(Keys.R) And Game.isKeyPressed(Keys.W) Then
                    clearSelection()
                    Dim counter As Integer = 0
                    For Each o As Vector3 In WPL_Editor.OBJ_POS
                        If WPL_Editor.EDITED_POS.DistanceTo(o) < WPL_Editor.BRUSH_SIZE / 2 Then
                            WPL_Editor.SELECTED_OBJECTS.Add(counter)

                            Dim bl As Blip = WPL_Editor.OBJECTS(counter).AttachBlip
                            bl.Color = 0
                            WPL_Editor.BLIPS.Add(bl)


                        End If
                        counter += 1
                    Next
                    Dim msg As String = "SELECTED " & WPL_Editor.SELECTED_OBJECTS.Count & " OBJECT"
                    If WPL_Editor.SELECTED_OBJECTS.Count > 1 Then msg &= "S"
                    Common.debugThis(msg)
                Else

                    Dim deselected As Boolean = False
                    ' index keeps the old SELECTED because Shift resets SELECTED to 0. With
                    ' SELECTED 3, five objects and Shift held, the loop runs 0 to 7, and the Count
                    ' check limits it to 0 to 4. Without Shift it toggles only the selected
                    ' object.
                    Dim index As Integer = WPL_Editor.SELECTED
                    Dim range As Integer = 1
                    If e.Shift Then
                        WPL_Editor.SELECTED = 0
                        range = WPL_Editor.OBJECTS.Count
                    ElseIf e.Control Then 'Clears selection in-case something went wrong
                        clearSelection()

                        Exit Sub
                    End If
                    For i As Integer = WPL_Editor.SELECTED To index + range - 1
                        If WPL_Editor.OBJECTS.Count > i Then
                            ' Each index in range is toggled. Unselected objects are added with a
                            ' blip, and selected ones lose theirs. BLIPS is kept parallel to
                            ' SELECTED_OBJECTS, so both use the same position.
                            If Not WPL_Editor.SELECTED_OBJECTS.Contains(i) And Not deselected Then
                                WPL_Editor.SELECTED_OBJECTS.Add(i)
                                Dim bl As Blip = WPL_Editor.OBJECTS(i).AttachBlip
                                bl.Icon = 52
                                bl.Color = 0
                                WPL_Editor.BLIPS.Add(bl)

                            ElseIf WPL_Editor.SELECTED_OBJECTS.Contains(i) Then
                                Dim blIndex As Integer = WPL_Editor.SELECTED_OBJECTS.IndexOf(i)

                                If Game.Exists(WPL_Editor.BLIPS(blIndex)) Then WPL_Editor.BLIPS(blIndex).Delete()
                                WPL_Editor.BLIPS.RemoveAt(blIndex)
                                WPL_Editor.SELECTED_OBJECTS.Remove(i)
                            End If
                        End If
                    Next
                    If deselected Then
                        Common.debugThis("DESELECTED " & WPL_Editor.SELECTED_OBJECTS.Count & " OBJECT(s)")
                    Else
                        Dim msg As String = "SELECTED " & WPL_Editor.SELECTED_OBJECTS.Count & " OBJECT"
                        If WPL_Editor.SELECTED_OBJECTS.Count > 1 Then msg &= "S"

                        Common.debugThis(msg)
                    End If
                End If
            End If
        End If

        ' Toggles the editor, reloads the INI settings, then applies the new state to camera and
        ' player.
        If e.Key = WPL_Editor.KEY_ACTIVATE_EDITOR Then
            WPL_Editor.toggleEditing(0)
            WPL_INIFile.loadAll("wpledit")
            editRefresh()
        End If

        'MOVE CAMERA AROUND ON TAB
        If e.Key = Keys.Tab Then
            WPL_Cam.MOVE_EDIT_TOGGLE = Not WPL_Cam.MOVE_EDIT_TOGGLE
            If WPL_Cam.MOVE_EDIT_TOGGLE Then
                Common.debugThis("SWITCH TO FREE MOVE MODE")
            End If
            If WPL_Cam.MOVE_EDIT_TOGGLE = False Then Common.debugThis("SWITCHED TO EDIT MODE")
            ' Outside the editor, switching to edit mode with Tab also turns the editor on.
            If WPL_Editor.EDIT_ACTIVATE = False Then WPL_Editor.EDIT_ACTIVATE = Not WPL_Cam.MOVE_EDIT_TOGGLE
        End If
        ' The menu key is read as held state rather than from e.Key, so any key event while it is
        ' held toggles the menu. Opening it skips the rest of this handler.
        If Game.isKeyPressed(WPL_Editor.KEY_ACTIVATE_MENU) Then
            If WPL_Editor.EDIT_ACTIVATE Then
                WPL_HUD.MENU_ON = Not WPL_HUD.MENU_ON
                If WPL_HUD.MENU_ON Then Exit Sub

            End If
        End If
        If e.Key = Keys.M Then
            WPL_Object.preloadModels()
            Common.debugThis("models loaded: " & WPL_Object.ARE_ALL_MODELS_LOADED)
        End If

        'keep the camera clipped into one place for interiors
        If e.Key = Keys.F7 Then
            If WPL_Editor.EDIT_ACTIVATE Then [Function].Call("ENABLE_CAM_COLLISION", Game.CurrentCamera, True)

        End If


        ' Keys below need at least one placed object, including H and J, which add objects.
        If WPL_Editor.OBJECTS.Count = 0 Then Exit Sub
        If e.Key = Keys.H Then WPL_Object.addObject(Nothing, Nothing, 0, "")
        If e.Key = Keys.J Then 'add a duplicate
            If WPL_Editor.OBJECTS.Count > WPL_Editor.SELECTED Then
                ' J duplicates by making the selected object's model current before adding.
                WPL_Editor.OBJ_MODEL = WPL_Editor.MODELS(WPL_Editor.SELECTED)
                WPL_Object.addObject(Nothing, Nothing, 0, "")


            End If
        End If


        If e.Key = Keys.F6 Then
            ' Autosave is blocked during the manual save. Afterwards, the next autosave is held
            ' off until 5000 timer units from now.
            WPL_InOut.PREVENT_AUTO_SAVE = True
            saveFile()
            If WPL_Editor.UPDATE_GTADAT Then WPL_InOut.updateGTADat()
            WPL_InOut.LAST_SAVE_TIME = Common.getTimerA + 5000
            WPL_InOut.PREVENT_AUTO_SAVE = False
        End If


        If e.Key = WPL_Editor.KEY_DELETE_OBJECT Then
            WPL_Editor.removeAllAtPos(WPL_Editor.SELECTED)
        End If


        If e.Key = Keys.Z Then
            If Game.Exists(WPL_Editor.OBJECTS(WPL_Editor.SELECTED)) Then WPL_Cam.teleportCamToObject(WPL_Editor.OBJECTS(WPL_Editor.SELECTED).Position)
        End If
        ' Add and Subtract step SELECTED within the object list and move the temporary blip to the
        ' newly selected object.
        If e.Key = Keys.Add Then
            If WPL_Editor.SELECTED + 1 < WPL_Editor.OBJECTS.Count Then WPL_Editor.SELECTED = WPL_Editor.SELECTED + 1
            If Game.Exists(WPL_Editor.TEMP_BLIP) Then WPL_Editor.TEMP_BLIP.Delete()
            If Game.Exists(WPL_Editor.OBJECTS(WPL_Editor.SELECTED)) Then WPL_Editor.TEMP_BLIP = WPL_Editor.OBJECTS(WPL_Editor.SELECTED).AttachBlip
        End If

        If e.Key = Keys.Subtract Then
            If WPL_Editor.SELECTED - 1 >= 0 Then WPL_Editor.SELECTED = WPL_Editor.SELECTED - 1
            If Game.Exists(WPL_Editor.TEMP_BLIP) Then WPL_Editor.TEMP_BLIP.Delete()
            If Game.Exists(WPL_Editor.OBJECTS(WPL_Editor.SELECTED)) Then WPL_Editor.TEMP_BLIP = WPL_Editor.OBJECTS(WPL_Editor.SELECTED).AttachBlip
        End If

    End Sub

    ''' <summary>
    ''' Deletes the blip at each selection position, then empties both lists together so they stay
    ''' the same length.
    ''' </summary>
    Sub clearSelection()
        Dim index As Integer = 0
        For Each i As Integer In WPL_Editor.SELECTED_OBJECTS
            If Game.Exists(WPL_Editor.BLIPS(index)) Then WPL_Editor.BLIPS(index).Delete()

            index += 1
        Next
        WPL_Editor.BLIPS.Clear()
        WPL_Editor.SELECTED_OBJECTS.Clear()

    End Sub

    ''' <summary>
    ''' Runs every script tick: held-key actions, the destroy prompt, autosave, delayed loading,
    ''' then the editor loop, key watchers and selection. The object check below can end a tick
    ''' before the editor code runs.
    ''' </summary>
    Private Sub Main_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick

        ' Fires at most once per bulletDelay of timer units while B is held. The target is
        ' EDITED_POS, or the selected object unless R is held, or 100 units along the view when
        ' the right button is down.
        If Game.isKeyPressed(Keys.B) And lastBulletTime < Common.getTimerA() Then
            lastBulletTime = Common.getTimerA() + bulletDelay
            Dim pos As Vector3 = Game.CurrentCamera.Position
            Dim dest As Vector3 = WPL_Editor.EDITED_POS
            If WPL_Editor.OBJECTS.Count > WPL_Editor.SELECTED And Not Game.isKeyPressed(Keys.R) Then
                If Game.Exists(WPL_Editor.OBJECTS(WPL_Editor.SELECTED)) Then dest = WPL_Editor.OBJECTS(WPL_Editor.SELECTED).Position
            End If

            If Game.Mouse.isButtonDown(MouseButtons.Right) Then
                dest = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 100
            End If

            [Function].Call("FIRE_SINGLE_BULLET", pos.X, pos.Y, pos.Z, dest.X, dest.Y, dest.Z, 15000)
            Common.debugThis("BAM BAM!")
            DrawHUD.playSound("MINI_GUN_STEREO_SHOT", 2)
        End If
        If DESTROY_SESSION Then askBeforeDestruction()
        If WPL_Editor.EDIT_ACTIVATE Then
            findClosestObjectAtPos()
            If Game.Mouse.isButtonDown(MouseButtons.Right) Then
                [Function].Call("DRAW_RECT", 0.5, 0.5, 0.01, 0.01, 200, 20, 100, 100)

            End If
        End If

        'autosave fun
        If WPL_Editor.AUTO_SAVE_EVERY > 0 And Not WPL_InOut.PREVENT_AUTO_SAVE Then
            If Common.getTimerA() >= WPL_InOut.LAST_SAVE_TIME And WPL_Editor.OBJECTS.Count > 0 And WPL_Editor.EDIT_ACTIVATE Then
                WPL_InOut.LAST_SAVE_TIME = Common.getTimerA() + WPL_Editor.AUTO_SAVE_EVERY * 60000
                If WPL_InOut.FILE_NAME = "_TEMP_PLACMENT" Then
                    If WPL_Editor.EDIT_ACTIVATE Then saveFile()
                Else
                    saveFile()
                End If
                Common.debugThis("AUTOSAVING...")
            End If
        End If

        'Load objects on a delayed pace
        If WPL_Object.LOADING_OBJ.Count > 0 Then WPL_Object.loadObjectsDelayed()
        ' If the selected object no longer exists, the tick stops here, so the editor loops and
        ' watchers below do not run until the session is cleared.
        If WPL_Editor.OBJECTS.Count > WPL_Editor.SELECTED Then
            If Not Game.Exists(WPL_Editor.OBJECTS(WPL_Editor.SELECTED)) Then
                Common.debugThis("This shouldnt happen. Please clear session.")
                Exit Sub
            End If
        End If

        'crucial.
        WPL_Editor.editorActivateLoop()
        WPL_Commands.watchAddObjectKey()
        WPL_Commands.watchPlacementKey()
        WPL_Commands.watchPhysicsKey()
        WPL_Commands.watchZMoveKey()
        WPL_Commands.watchMoveKey()

        WPL_Editor.selectionAndPlacement()

        If WPL_Editor.EDIT_ACTIVATE Then
            ' With R or Y held and the camera not in position edit, the cursor position is checked
            ' against the current BLOK area, converted to the GTAVector3 type the check takes.
            If Not WPL_Cam.CAM_EDIT_POS And (Game.isKeyPressed(Keys.R) Or Game.isKeyPressed(Keys.Y)) Then
                If WPL_InOut.BLOCKS.Count > 0 Then
                    Dim v3 As New GTAVector3(WPL_Editor.EDITED_POS.X, WPL_Editor.EDITED_POS.Y, WPL_Editor.EDITED_POS.Z)
                    WPL_BLOK.checkBLOKArea(WPL_InOut.BLOCKS(WPL_BLOK.BLOK_CURRENT), v3)

                End If
            End If
        End If

    End Sub


End Class
