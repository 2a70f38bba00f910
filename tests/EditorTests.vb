Imports System.IO
Imports System.Linq
Imports Xunit

''' <summary>
''' The editor as users drive it: switching it on and off, free-move flight, the camera and
''' editor settings typed into the console, the pause, preload, collision and radio keys, the
''' screen and the help tips.
''' </summary>
Public Class EditorTests

    ''' <summary>Hold the ground-point key and click: places the current model where the camera looks.</summary>
    Private Shared ReadOnly Place As String() = {"hold G", "tick 2", "click left", "tick 2", "release G", "tick 1"}

    ''' <summary>Joins input lines and arrays of input lines into one script.</summary>
    Private Shared Function Script(ByVal ParamArray parts As Object()) As String()
        ' Flattens the parts in order: a string array is spliced in element by element and any
        ' other part is converted with CStr, so a reusable sequence such as Place can sit between
        ' single commands and the host receives one flat script.
        Dim result As New List(Of String)
        For Each p As Object In parts
            If TypeOf p Is String() Then result.AddRange(DirectCast(p, String())) Else result.Add(CStr(p))
        Next
        Return result.ToArray()
    End Function

    Private Shared Function Placement(ByVal game As HostSession, ByVal name As String) As String
        ' Reads the saved placement file with that name from the session's scripts\placement
        ' folder, so tests can check what a save wrote.
        Return File.ReadAllText(game.FilePath("scripts\placement\" & name))
    End Function

    <Fact>
    Public Sub EditorKeyTakesCameraAndPlayerAndClearAllGivesThemBack()
        Dim game As New HostSession()

        ' F5 is pressed three times (on, off, on), a bench is placed in the third editing spell,
        ' and F8 then clears everything while the editor is still on.
        Dim output As String = game.Run(Script("tick 1", "key F5", "tick 1", "key F5", "tick 1",
            "key F5", "tick 1", "model bm_bench", "camera 100 90 20 -45 0", Place, "key F8", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' Keeps only the player, scripted-camera, banner and deletion lines, in their printed
        ' order, so the comparison below checks the sequence and not just presence.
        Dim events As String() = output.Split(ControlChars.Lf).Where(Function(l) l.StartsWith("world: player") OrElse l.Contains("scripted camera") OrElse l.Contains("EDIT MODE") OrElse l.StartsWith("world: deleted")).ToArray()
        Dim onLines As String() = {"world: player hidden", "world: scripted camera on at (0, -4, 2)", "world: player frozen", "screen: EDIT MODE ON"}
        Dim offLines As String() = {"world: player unfrozen", "world: player shown", "world: scripted camera off", "screen: EDIT MODE OFF"}
        ' Expected order: on, off, on, then the bench deleted at the spot Place put it, then only
        ' the first three off lines. F8 restores player and camera but prints no EDIT MODE OFF
        ' banner.
        Dim expected As String() = onLines.Concat(offLines).Concat(onLines).Concat({"world: deleted bm_bench at (100, 109.799, 0)"}).Concat(offLines.Take(3)).ToArray()
        Assert.Equal(expected, events)
    End Sub

    <Fact>
    Public Sub TabFreeMoveTurnsAndFliesTheCameraAndKeepsTheEditKeysIdle()
        Dim game As New HostSession()

        ' Free move: the mouse turns the camera to look along +X, A flies 3 along +Y, D (which
        ' flies 1 back) must not toggle point-to-ground; back in edit mode D does.
        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0", "tick 1",
            "key Tab", "tick 1", "mouse 0.9 0", "tick 1", "hold A", "tick 3", "release A", "key D", "tick 1",
            "key Tab", "tick 1", "key D", "tick 1", Place))

        Assert.DoesNotContain("error", output)
        ' Tab must announce the switch into free move.
        Assert.Contains("screen: SWITCH TO FREE MOVE MODE", output)
        Assert.Contains("screen: POINT TO GROUND: True", output)
        ' D was pressed twice, once in free move and once in edit mode. Only the edit-mode press
        ' may flip point-to-ground, so True appears and False never does.
        Assert.DoesNotContain("POINT TO GROUND: False", output)
        ' Worked trace: the camera starts at (100, 90) looking along +Y. The mouse turns it to
        ' look along +X, A held three ticks flies it to y 93, and D flies it back to 92. The
        ' ground point is then 19.799 ahead along +X, giving (119.799, 92, 0).
        Assert.Contains("world: created bm_bench at (119.799, 92, 0)", output)
    End Sub

    <Fact>
    Public Sub SwapKeyActsOnlyInEditModeNotInFreeMove()
        Dim game As New HostSession()

        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0", Place,
            "model cj_cone", "camera 110 90 20 -45 0", Place, "key Shift+Space", "tick 1",
            "key Tab", "tick 1", "key I", "tick 1", "key Tab", "tick 1", "key I", "tick 1", "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        Assert.Contains("screen: SUCCESFULLY SWAPPED TWO OBJECTS PLACEMENTS", output)
        Dim saved As String = Placement(game, "_TEMP_PLACMENT")
        Assert.Contains("bm_bench,110,109.799,0,", saved)
        Assert.Contains("cj_cone,100,109.799,0,", saved)
    End Sub

    <Fact>
    Public Sub ObjZObjRollAndDistSetHeightStepRotationStepAndPlacementDistance()
        Dim game As New HostSession()

        ' With the button held, a second bench comes once the point has moved dist (3) away;
        ' then Q with the wheel raises it by obj_z and Y with the wheel turns it by obj_roll.
        Dim output As String = game.Run("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0",
            "obj_z 2", "obj_roll 90", "dist 3", "hold G", "tick 2", "down left", "tick 1", "mouse 3.2 0", "tick 2", "up left", "release G",
            "hold Q", "wheel -1", "tick 1", "release Q", "hold Y", "wheel -1", "tick 1", "release Y", "key F6", "tick 1")

        Assert.DoesNotContain("error", output)
        ' Each setting command reports its new value on the console.
        Assert.Contains("Height offset set to : 2", output)
        Assert.Contains("Rotation angle set to : 90", output)
        Assert.Contains("Placement distance set to : 3", output)
        ' A bench at (104, 109.799, 0) is the second one laid while the button was held. It shows
        ' the point had to travel at least the dist of 3 before another object was created.
        Assert.Contains("world: created bm_bench at (104, 109.799, 0)", output)
        ' Saved fields: model, x, y, z, then a quaternion. z is 2 because Q with one wheel step
        ' raised the bench by obj_z. The quaternion (0, 0, -0.7071068, 0.7071068) is a 90-degree
        ' turn about the vertical axis, matching obj_roll 90.
        Assert.Contains("bm_bench,104,109.799,2,0,0,-0.7071068,0.7071068", Placement(game, "_TEMP_PLACMENT"))
    End Sub

    <Fact>
    Public Sub NonNumericOrIncompleteArgumentsLeaveCameraAndSettingsAsTheyWere()
        Dim game As New HostSession()

        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0",
            "fov 70", "tick 1", "fov wide", "zoom x", "rot 1 2", "offset a b c", "obj_z 2", "obj_z up", "obj_roll x", "dist far",
            "move fast", "tick 1", Place, "hold Q", "wheel -1", "tick 1", "release Q", "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' The valid fov 70 yields this message twice, but the world gets exactly one field-of-view
        ' change. So fov wide changed nothing.
        Assert.Equal(2, Count(output, "FOV set to : 70"))
        Assert.Contains("world: camera field of view 70", output)
        Assert.Equal(1, Count(output, "camera field of view"))
        ' Only the valid obj_z 2 reports a value. obj_z up is rejected.
        Assert.Equal(1, Count(output, "set to : 2"))
        Assert.DoesNotContain("Rotation angle set to", output)
        Assert.DoesNotContain("Placement distance set to", output)
        Assert.DoesNotContain("Setting mouse speed", output)
        ' The bench lands where camera 100 90 20 -45 0 alone puts it, so the rejected rot and
        ' offset left the camera untouched.
        Assert.Contains("world: created bm_bench at (100, 109.799, 0)", output)
        ' z 2 in the saved line shows the wheel step still used the earlier obj_z of 2 after obj_z
        ' up was refused.
        Assert.Contains("bm_bench,100,109.799,2,", Placement(game, "_TEMP_PLACMENT"))
    End Sub

    <Fact>
    Public Sub FovZoomRotAndOffsetSteerTheEditorCamera()
        Dim game As New HostSession()

        ' rot turns the camera to look along +X, offset moves it 5 along +Y.
        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0",
            "fov 70", "tick 1", "zoom 2", "tick 1", "rot -45 0 -90", "offset 0 5 0", Place))

        Assert.DoesNotContain("error", output)
        Assert.Contains("FOV set to : 70", output)
        Assert.Contains("world: camera field of view 70", output)
        ' zoom 2 divides the field of view: 70 becomes 35.
        Assert.Contains("world: camera field of view 35", output)
        ' rot -45 0 -90 looks along +X and offset 0 5 0 moves y from 90 to 95. The ground point is
        ' therefore 19.799 ahead in x: (119.799, 95, 0).
        Assert.Contains("world: created bm_bench at (119.799, 95, 0)", output)
    End Sub

    <Fact>
    Public Sub ModelFileAndAuthorNameWhatIsPlacedAndSaved()
        Dim game As New HostSession()

        Dim output As String = game.Run(Script("tick 1", "key F5", "camera 100 90 20 -45 0", "model cj_cone",
            "file mymap", "author Anna", "tick 1", "tel", "tick 1", "i 5", Place, "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' Every command in this script, "i 5" included, must be recognised.
        Assert.DoesNotContain("unknown command", output)
        Assert.Contains("SETTING MODEL TO : cj_cone", output)
        Assert.Contains("SETTING FILENAME TO : mymap", output)
        Assert.Contains("screen: Welcome : Anna", output)
        Assert.Contains("screen: setting player spawn position", output)
        Assert.Contains("world: created cj_cone at (100, 109.799, 0)", output)
        Dim saved As String = Placement(game, "mymap")
        Assert.Contains("cj_cone,100,109.799,0,", saved)
        ' The placement file records the author after the "unknown" field. The exported .ipl below
        ' carries the file name in that first field instead.
        Assert.Contains("unknown, Anna, ", saved)
        Assert.Contains("mymap, Anna, ", File.ReadAllText(game.FilePath("pc\data\maps\mymap.ipl")))
    End Sub

    <Fact>
    Public Sub MoveSetsTheFlightStepAndRootAndFolderPickWhereModelsAreListed()
        Dim game As New HostSession()

        ' A missing root keeps the last one (filter finds the one .ide of interiors); the folder
        ' given by hand replaces the clicked one, so the menu's file is no longer found there.
        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0",
            "root interiors", "root nowhere", "filter zzz", "root props", "move 4", "tick 1",
            "key Tab", "tick 1", "hold D", "tick 2", "release D", "key Tab", "tick 1", Place,
            "key F4", "tick 1", "click left", "tick 2", "folder nowhere", "click left", "tick 2"))

        Assert.DoesNotContain("error", output)
        ' root nowhere is refused and the root stays on interiors, which is why the filter that
        ' follows still finds exactly one match.
        Assert.Contains("ROOT FOLDER DOES NOT EXIST", output)
        Assert.Contains("folder: interiors is empty", output)
        Assert.Contains("FOUND : 1 matches", output)
        Assert.Contains("screen: Setting mouse speed to 4", output)
        ' move 4 sets the free-move step. D held for two ticks with the camera looking along +Y
        ' moves it 2 × 4 = 8 along +X, so the bench lands at x 108 instead of 100.
        Assert.Contains("world: created bm_bench at (108, 109.799, 0)", output)
        Assert.Contains("OK1", output)
        Assert.Contains("SETTING FOLDER TO : nowhere", output)
        ' After folder nowhere replaces the clicked folder, the second click finds no file to add.
        Assert.DoesNotContain("ADDED ", output)
    End Sub

    <Fact>
    Public Sub PauseModelsCollisionAndRadioKeys()
        Dim game As New HostSession()

        ' F7 acts only while editing, the radio keys only while not editing.
        Dim output As String = game.Run("tick 1", "key F7", "key Pause", "tick 1", "key Pause", "tick 1", "key M", "tick 1",
            "key None", "key None", "key Tab", "tick 1", "key F5", "tick 1", "key F7", "key None", "tick 1")

        Assert.DoesNotContain("error", output)
        ' Pause toggles the simulation, and each toggle is reported on the screen and to the
        ' world.
        Assert.Contains("screen: GAME SIMULATION PAUSED", output)
        Assert.Contains("screen: GAME SIMULATION UNPAUSED", output)
        Assert.Contains("screen: models loaded: False", output)
        ' AndAlso binds tighter than OrElse. A line is kept when it is a world line mentioning
        ' paused, or when it mentions radio or collision anywhere.
        Dim events As String() = output.Split(ControlChars.Lf).Where(Function(l) l.Contains("paused") AndAlso l.StartsWith("world") OrElse l.Contains("radio") OrElse l.Contains("collision")).ToArray()
        ' The F7 pressed before the editor is on adds no collision line. The key pressed after F5
        ' adds no radio line. Only the F7 inside the editor turns camera collision on.
        Assert.Equal({"world: paused", "world: unpaused", "world: radio station 1", "world: radio station 2", "world: radio station 1", "world: camera collision on"}, events)
    End Sub

    <Fact>
    Public Sub ScreenShowsTheBannerAndTheSelectedObjectOnlyWhileEditing()
        Dim game As New HostSession()

        Dim output As String = game.Run(Script("tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0", Place,
            "key F5", "tick 2", "key F5", "tick 2"))

        Assert.DoesNotContain("error", output)
        ' The banner appears while editing.
        Assert.Contains("screen: WPL tool", output)
        ' Exactly two Selected lines: the two ticks spent outside the editor add none, so the line
        ' is tied to edit mode.
        Assert.Equal(2, Count(output, "screen: Selected: bm_bench"))
    End Sub

    <Fact>
    Public Sub MessageLineHoldsFiveSecondsThenFadesOffTheScreen()
        Dim game As New HostSession()

        ' Shown again after 4 s it is still on screen; after the hold and the fade it is gone.
        Dim output As String = game.Run("tick 1", "move 4", "tick 40", "move 4", "tick 95", "move 4", "tick 1")

        Assert.DoesNotContain("error", output)
        Assert.Equal(2, Count(output, "screen: Setting mouse speed to 4"))
    End Sub

    <Fact>
    Public Sub TelSetsWhereLeavingTheEditorPutsThePlayer()
        Dim game As New HostSession()

        Dim output As String = game.Run("tick 1", "key F5", "camera 100 90 20", "tel", "tick 1", "key F5", "tick 1",
            "key F5", "camera 50 60 10", "tel", "key F5", "tick 1")

        Assert.DoesNotContain("error", output)
        ' Only the player moves are kept. There is one per exit from the editor.
        Dim moves As String() = Lines(output).Where(Function(l) l.StartsWith("world: player at")).ToArray()
        ' Each exit puts the player at the camera's x and y from the last tel, with z 0, not at
        ' the camera's height.
        Assert.Equal({"world: player at (100, 90, 0)", "world: player at (50, 60, 0)"}, moves)
    End Sub

    <Fact>
    Public Sub RadarFollowsTheDisableRadarSettingOnTheNextFrame()
        Dim game As New HostSession()
        Dim shown As String = game.Run("tick 1")
        Dim ini As String = game.FilePath("scripts\wpledit.ini")
        ' The settings file is edited between two runs of the same session. The next single frame
        ' must already reflect it.
        File.WriteAllText(ini, File.ReadAllText(ini).Replace("DISABLE_RADAR=False", "DISABLE_RADAR=True"))

        Dim hidden As String = game.Run("tick 1")

        Assert.Contains("world: radar on", shown)
        Assert.Contains("world: radar off", hidden)
        ' Once radar is disabled, no later frame turns it back on.
        Assert.DoesNotContain("radar on", hidden)
    End Sub

    <Fact>
    Public Sub HelpTipAfterIdleWithKeysAndSettingsFilledInThenEnterPageDownAndInfo()
        Dim game As New HostSession()

        Dim output As String = game.Run("tick 1", "key F5", "tick 140", "info", "tick 15",
            "key Enter", "tick 1", "key PageDown", "tick 1", "info 2", "tick 1")

        Assert.DoesNotContain("error", output)
        ' info with no number reports the current tip index, 0 by default.
        Assert.Contains("Current info id is : 0", output)
        ' The F5 tip appears twice in this run.
        Assert.Equal(2, Count(output, "screen: Press F5 to enter or leave the editor."))
        Assert.Contains("screen: Hold G and left-click to place the current model.", output)
        ' Tips are shown with their key and the current step filled in, here the 0.5-unit height
        ' step.
        Assert.Contains("screen: Hold Q and scroll the wheel to move objects 0.5 units up or down.", output)
        ' The info reply is printed before the first tip, so the tip only comes after 14 s of idle
        ' in the editor plus the following 1.5 s.
        Assert.True(output.IndexOf("Current info id is : 0") < output.IndexOf("screen: Press F5 to enter"))
    End Sub

    <Fact>
    Public Sub HelpTipsWaitForEditingAndIdleAndIgnoreBadIndices()
        Dim game As New HostSession()

        ' Idle but not editing: no tip. Editing: a key 10 s in restarts the 15 s wait.
        Dim output As String = game.Run("tick 200", "key F5", "info 9", "info -1", "info two", "tick 100", "key X",
            "tick 100", "info", "tick 60")

        Assert.DoesNotContain("error", output)
        ' The bad indices left the tip index at 0.
        Assert.Contains("Current info id is : 0", output)
        Assert.Contains("screen: Press F5 to enter or leave the editor.", output)
        Assert.True(output.IndexOf("Current info id is : 0") < output.IndexOf("screen: Press F5 to enter"))
    End Sub
End Class
