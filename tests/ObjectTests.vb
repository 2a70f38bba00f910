Imports System.IO
Imports System.Linq
Imports Xunit

''' <summary>
''' Selecting, grouping, moving, adding, physics, deleting and autosaving placed objects, driven
''' through the host runner. Most tests start from a bench at (100, 109.8, 0) and a crate at
''' (110, 109.8, 0), the crate placed last and so selected.
''' </summary>
Public Class ObjectTests

    Private Shared ReadOnly TwoObjects As String() = {
        "tick 1", "key F5",
        "model bm_bench", "camera 100 90 20 -45 0", "hold G", "tick 2", "click left", "tick 2", "release G", "tick 1",
        "model cj_crate", "camera 110 90 20 -45 0", "hold G", "tick 2", "click left", "tick 2", "release G", "tick 1"}

    Private Shared Function WithTwoObjects(ByVal ParamArray lines As String()) As String()
        Return TwoObjects.Concat(lines).ToArray()
    End Function

    ''' <summary>The object lines of the inst section of the saved placement file.</summary>
    Private Shared Function Placed(ByVal game As HostSession) As String()
        Dim lines As String() = File.ReadAllLines(game.FilePath("scripts\placement\_TEMP_PLACMENT"))
        Return lines.Skip(1).TakeWhile(Function(l) l <> "end").ToArray()
    End Function

    <Fact>
    Public Sub WheelKeysAndRaysSelectAndZTakesTheCameraToTheSelection()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "wheel 1", "tick 1", "wheel -1", "tick 1", "key Subtract", "tick 1", "key Add", "tick 1",
            "camera 100 109.8 5 -90 0", "click right", "tick 1",
            "camera 110 109.8 5 -90 0", "key O", "tick 1",
            "key Z", "key B", "tick 1"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "screen: Selected: cj_crate", "screen: Selected: bm_bench", "screen: Selected: cj_crate",
                      "screen: Selected: bm_bench", "screen: Selected: cj_crate", "screen: Selected: bm_bench",
                      "screen: Selected: cj_crate", "world: bullet from (110, 112.799, 3) to (110, 109.799, 0)")
    End Sub

    <Fact>
    Public Sub SpaceTogglesShiftSelectsAllControlClearsAndBrushSelectsAroundThePoint()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "key Space", "tick 1", "key Space", "tick 1", "key Space", "tick 1",
            "key Control+Space", "tick 1", "key Shift+Space", "tick 1",
            "hold R", "hold W", "key Space", "tick 1", "release W", "release R",
            "camera 105 90 20 -45 0", "hold G", "tick 2", "release G", "tick 1",
            "hold R", "hold W", "key Space", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' The brush takes objects within BRUSH_SIZE / 2 = 10 of the point: at the crate only the
        ' crate (the bench is exactly 10 away), halfway between them both.
        AssertInOrder(output, "screen: SELECTED 1 OBJECT", "screen: SELECTED 0 OBJECT", "screen: SELECTED 1 OBJECT",
                      "screen: SELECTED 2 OBJECTS", "screen: SELECTED 1 OBJECT", "screen: SELECTED 2 OBJECTS")
    End Sub

    <Fact>
    Public Sub YDragMovesTheSelectedObjectFromItsOwnPositionAndTheGroupFollows()
        Dim game As New HostSession()

        ' With the placing point moved away, the crate alone 1 to the right (K finds the door at
        ' its new place), then bench and crate (Shift+Space makes the bench the anchor): the bench
        ' moves 1 from its own place, and the crate follows. A drag of the crate alone then starts
        ' where it followed to, and the brush finds it there.
        Dim output As String = game.Run(WithTwoObjects(
            "camera 130 90 20 -45 0", "hold G", "tick 2", "release G", "tick 1",
            "hold Y", "tick 1", "mouse 0.8 0", "tick 1", "release Y", "tick 1", "key K", "tick 1",
            "key Shift+Space", "tick 1",
            "hold Y", "tick 1", "mouse 0.8 0", "tick 1", "release Y", "tick 1",
            "key Control+Space", "tick 1", "key Add", "tick 1", "hold Y", "tick 1", "release Y", "tick 1", "key F6", "tick 1",
            "camera 121.5 90 20 -45 0", "hold G", "tick 2", "release G", "tick 1", "hold R", "hold W", "key Space", "tick 1"))

        Assert.DoesNotContain("error", output)
        Assert.Contains("world: door cj_crate near (111, 109.799, 0)", output)
        Assert.Equal({"bm_bench,101,109.799,0,0,0,0,1", "cj_crate,112,109.799,0,0,0,0,1"}, Placed(game))
        AssertInOrder(output, "screen: Successfully exported", "screen: SELECTED 1 OBJECT")
    End Sub

    <Fact>
    Public Sub QWheelMovesTheGroupUpAndDownWheelRotatesWhileDraggingAndTGrounds()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "key Shift+Space", "key Add", "tick 1",
            "hold Q", "wheel -1", "tick 1", "wheel 1", "tick 1", "wheel -1", "tick 1", "release Q", "tick 1",
            "key Control+Space", "tick 1",
            "hold Y", "wheel -1", "tick 1", "hold X", "wheel -1", "tick 1", "release X",
            "hold LShiftKey", "wheel -1", "tick 1", "release LShiftKey", "release Y", "tick 1",
            "key T", "tick 1", "hold Y", "tick 1", "release Y", "tick 1", "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' The drag starts from the crate's stored place, where Q raised it.
        AssertInOrder(output, "screen: (110, 109.799, 0.5) : (0, 0, 30)", "screen: (110, 109.799, 0.5) : (30, 0, 30)",
                      "screen: (110, 109.799, 0.5) : (30, 30, 30)")
        ' The bench followed the crate up, down and up; grounding puts the crate down and levels it
        ' on the flat ground, keeping its heading, and a drag after it starts there.
        Assert.Equal({"bm_bench,100,109.799,0.5,0,0,0,1", "cj_crate,110,109.799,0,0,0,-0.258819,0.9659258"}, Placed(game))
    End Sub

    <Fact>
    Public Sub DKeepsThePlacingPointOnTheGroundAndISwapsTwoSelectedObjects()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "hold Y", "wheel -1", "tick 1", "release Y", "tick 1",
            "key Space", "tick 1", "key I", "tick 1",
            "key Subtract", "key Space", "tick 1", "key I", "tick 1",
            "key D", "tick 1", "camera 120 90 20 -45 0", "hold G", "tick 2",
            "hold Q", "wheel -1", "tick 1", "release Q", "tick 1", "click left", "tick 1", "release G", "tick 1",
            "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        ' I with one object selected does nothing; with two it swaps places and rotations. The
        ' new crate takes the rotation of the selected object, the bench.
        Assert.Equal(1, Count(output, "SUCCESFULLY SWAPPED TWO OBJECTS PLACEMENTS"))
        Assert.Contains("screen: POINT TO GROUND: True", output)
        Assert.Equal({"bm_bench,110,109.799,0,0,0,-0.258819,0.9659258", "cj_crate,100,109.799,0,0,0,0,1",
                      "cj_crate,120,109.799,0,0,0,-0.258819,0.9659258"}, Placed(game))
    End Sub

    <Fact>
    Public Sub HAddsTheCurrentModelAtThePointAndJDuplicatesTheSelectedModel()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "camera 120 90 20 -45 0", "hold G", "tick 2", "release G", "tick 1",
            "key H", "tick 1", "key Subtract", "key Subtract", "tick 1", "key J", "tick 1", "key F6", "tick 1"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "world: created cj_crate at (120, 109.799, 0)", "world: created bm_bench at (120, 109.799, 0)")
        Assert.Equal({"bm_bench,100,109.799,0,0,0,0,1", "cj_crate,110,109.799,0,0,0,0,1",
                      "cj_crate,120,109.799,0,0,0,0,1", "bm_bench,120,109.799,0,0,0,0,1"}, Placed(game))
    End Sub

    <Fact>
    Public Sub PushPhysicsFreezeUnfreezeLightsDoorAndShoot()
        Dim game As New HostSession()

        ' After P the crate rises; F stops it in the air and it moves on only after U (the fov
        ' line prints at once and marks that point in the output).
        Dim output As String = game.Run(WithTwoObjects(
            "click middle", "tick 8",
            "key P", "tick 1", "key F", "tick 5", "fov 50", "key U", "tick 8",
            "key L", "tick 2", "key L", "tick 1", "key K", "tick 1", "key B", "tick 1"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "world: force (0, 0.057, -0.057) on cj_crate", "world: cj_crate came to rest at (110, 109.855, -0.056)",
                      "world: force (0, 0, 0.2) on cj_crate", "screen: OBJECT PHYSICS ACTIVATED", "screen: STATIC",
                      "FOV set to : 50", "world: cj_crate came to rest at (110, 109.855, 0.142)",
                      "world: lights on on cj_crate", "world: lights off on cj_crate", "world: door cj_crate near",
                      "world: bullet from (110, 90, 20) to (110, 109.855, 0.142)")
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedObjectAndF8ClearsAll()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "key Delete", "tick 1", "key F6", "tick 1", "key F8", "tick 1", "key F5", "key H", "tick 1"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "world: deleted cj_crate at (110, 109.799, 0)", "screen: OBJECT REMOVED", "screen: Selected: bm_bench",
                      "world: deleted bm_bench at (100, 109.799, 0)", "world: scripted camera off")
        Assert.Equal({"bm_bench,100,109.799,0,0,0,0,1"}, Placed(game))
        ' H adds nothing once no object is left.
        Assert.DoesNotContain("world: created", output.Substring(output.IndexOf("deleted bm_bench")))
        Assert.Contains("screen: ALL OBJECTS CLEARED", output)
    End Sub

    <Fact>
    Public Sub AutosaveWritesThePlacementFileAndAgainAMinuteLaterOnlyWhileEditing()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects("tick 600", "key F5", "tick 700"))

        Assert.DoesNotContain("error", output)
        Assert.Contains("screen: AUTOSAVING...", output)
        ' Once when the bench is placed, once 600 frames later, and not after leaving the editor.
        Assert.Equal(2, Count(output, "XX1"))
        Assert.Equal(2, Count(output, "screen: AUTOSAVING..."))
        Assert.Equal({"bm_bench,100,109.799,0,0,0,0,1", "cj_crate,110,109.799,0,0,0,0,1"}, Placed(game))
    End Sub

    <Fact>
    Public Sub ObjectKeysDoNothingWhileNoObjectIsPlaced()
        Dim game As New HostSession()

        Dim output As String = game.Run("tick 1", "key F5", "model bm_bench", "tick 1",
            "key H", "key J", "key Delete", "key Z", "key Add", "key Subtract", "key I", "key Space", "tick 1",
            "hold Y", "hold Q", "wheel -1", "tick 1", "key T", "key P", "key F", "key U", "key L", "key K", "tick 1")

        Assert.DoesNotContain("error", output)
        Assert.DoesNotContain("world: created", output)
        Assert.DoesNotContain("world: force", output)
        Assert.DoesNotContain("world: lights", output)
        Assert.False(File.Exists(game.FilePath("scripts\placement\_TEMP_PLACMENT")))
    End Sub

    <Fact>
    Public Sub ShotsAimAtThePointWithRAlongTheViewWithRightButtonAndComeEveryThirdFrame()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "key Subtract", "tick 1",
            "hold R", "key B", "tick 1", "release R", "tick 3",
            "down right", "key B", "tick 1", "up right", "tick 3",
            "hold B", "tick 6"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "world: bullet from (110, 90, 20) to (110, 109.799, 0)",
                      "world: bullet from (110, 90, 20) to (110, 160.711, -50.711)")
        Assert.Equal(2, Count(output, "world: bullet from (110, 90, 20) to (100, 109.799, 0)"))
    End Sub

    <Fact>
    Public Sub PhysicsAndPushActOnEveryObjectOfAGroup()
        Dim game As New HostSession()

        ' F freezes the group in the air and U lets both move on (the fov line marks the point).
        Dim output As String = game.Run(WithTwoObjects("key Shift+Space", "tick 1", "click middle", "tick 1", "key P", "tick 1",
            "key F", "tick 5", "fov 50", "key U", "tick 8"))

        Assert.DoesNotContain("error", output)
        AssertInOrder(output, "world: force (0, 0.054, -0.054) on bm_bench", "world: force (0, 0.057, -0.057) on cj_crate",
                      "world: force (0, 0, 0.2) on bm_bench", "world: force (0, 0, 0.2) on cj_crate", "screen: FROZEN", "FOV set to : 50")
        Dim afterU As String = output.Substring(output.IndexOf("FOV set to : 50"))
        Assert.Contains("world: bm_bench came to rest", afterU)
        Assert.Contains("world: cj_crate came to rest", afterU)
    End Sub

    <Fact>
    Public Sub NBlipsEveryObjectOfTheCurrentModelOncePerPress()
        Dim game As New HostSession()

        Dim output As String = game.Run(WithTwoObjects(
            "model bm_bench", "camera 120 90 20 -45 0", "hold G", "tick 2", "click left", "tick 2", "release G", "tick 1",
            "hold N", "tick 2", "release N", "tick 1"))

        Assert.DoesNotContain("error", output)
        Dim blips As String() = Lines(output.Substring(output.IndexOf("screen: Selected: bm_bench", output.IndexOf("created bm_bench at (120")))).Where(Function(l) l.StartsWith("world: blip")).ToArray()
        Assert.Equal({"world: blip on bm_bench at (100, 109.799, 0)", "world: blip on bm_bench at (120, 109.799, 0)"}, blips)
    End Sub
End Class
