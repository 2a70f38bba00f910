Imports System.IO
Imports Xunit

''' <summary>
''' The world database, searches of the game's placement files (shadow copies, hide and grab
''' modes), filter, shadow, the folder menu, saving and loading, gta.dat update, blocks, bug, info
''' and quat, driven through the host runner as a user does.
''' </summary>
Public Class FileAndSearchTests

    ''' <summary>
    ''' An area record is a name followed by four x, y corner pairs. Downtown spans x 96 to 110 and
    ''' y 96 to 108.
    ''' </summary>
    Private Const DowntownArea As String = "downtown, 96, 96 , 96, 108, 110, 108, 110, 96"
    ''' <summary>
    ''' The harbour area lies at negative x, far from the downtown corners used by the search tests.
    ''' </summary>
    Private Const HarbourArea As String = "harbour, -205, 300 , -205, 315, -190, 315, -190, 300"

    ''' <summary>Editor on, a bench placed at about (100, 109.8, 0), then F6.</summary>
    Private Shared ReadOnly PlaceBenchAndSave As String() = {"tick 1", "key F5", "model bm_bench", "camera 100 90 20 -45 0",
        "hold G", "tick 2", "click left", "tick 2", "release G", "key F6", "tick 1"}

    ''' <summary>Key 4 at the ground point (100, 109.799), then at (120, 89.799): one block.</summary>
    Private Shared ReadOnly DefineBlock As String() = {"tick 1", "key F5", "camera 100 90 20 -45 0", "key D3", "tick 1",
        "hold G", "tick 2", "release G", "key D4", "tick 2",
        "camera 120 70 20 -45 0", "hold G", "tick 2", "release G", "key D4", "tick 2"}

    Private Shared Function GameWithWorldDatabase() As HostSession
        Dim game As New HostSession()
        ' Writes both areas before the first run so that searches have areas to look in without a
        ' rebuild.
        File.WriteAllLines(game.FilePath("scripts\placement\world.dat"), {DowntownArea, HarbourArea})
        Return game
    End Function

    <Fact>
    Public Sub RebuildReplacesTheWorldDatabaseAndTheFirstF12BuildsIt()
        Dim game As New HostSession()
        game.Run("tick 1")
        ' A one-area stale database that rebuild must discard rather than extend.
        File.WriteAllLines(game.FilePath("scripts\placement\world.dat"), {"old, 1, 1, 1, 2, 2, 2, 2, 1"})

        Dim output As String = game.Run("tick 1", "rebuild", "tick 4")

        Assert.DoesNotContain("error", output)
        Assert.Contains("LOADED 2 placement info areas.", output)
        Dim world As String() = File.ReadAllLines(game.FilePath("scripts\placement\world.dat"))
        ' Exactly two lines: the old record is gone and no area appears twice.
        Assert.Equal(2, world.Length)
        Assert.Contains(DowntownArea, world)
        Assert.Contains(HarbourArea, world)

        Dim fresh As New HostSession()
        ' A new session with no world.dat: the first F12 must build the database.
        output = fresh.Run("tick 1", "key F12", "tick 4")
        Assert.DoesNotContain("error", output)
        Assert.Contains("LOADED 2 placement info areas.", output)
        Assert.Contains(DowntownArea, File.ReadAllLines(fresh.FilePath("scripts\placement\world.dat")))
    End Sub

    <Fact>
    Public Sub SearchAtTheCameraShadowsNearbyPlacementsAndSearchByNameFindsThatModel()
        Dim game As HostSession = GameWithWorldDatabase()

        Dim output As String = game.Run("tick 1", "camera 101 100 3", "search pos", "tick 6")

        Assert.DoesNotContain("error", output)
        ' The game's own bench at (100, 100, 0) is set to visibility 0 and collision 0, and a copy
        ' is created at the same spot. This is what shadowing a placement means here.
        Assert.Contains("near (100, 100, 0) within 1 visibility 0", output)
        Assert.Contains("near (100, 100, 0) within 1 collision 0", output)
        Assert.Contains("world: created bm_bench at (100, 100, 0)", output)
        Assert.Contains("world: created bm_lamppost at (104, 102, 0)", output)
        Assert.Contains("world: created bm_bin at (96, 108, 0)", output)
        Assert.DoesNotContain("cj_crate", output) ' (110, 96) lies beyond the radius of 10

        ' Searching by model name shadows only that model's placement, so no bench appears.
        output = game.Run("tick 1", "camera 101 100 3", "search bm_lamppost", "tick 4")

        Assert.DoesNotContain("error", output)
        Assert.Contains("near (104, 102, 0) within 1 visibility 0", output)
        Assert.Contains("world: created bm_lamppost at (104, 102, 0)", output)
        Assert.DoesNotContain("bm_bench", output)
    End Sub

    <Fact>
    Public Sub MSaysModelsAreLoadedOnlyWhenEveryQueuedModelIs()
        Dim game As HostSession = GameWithWorldDatabase()

        ' The search's first frame queues bench, lamppost and bin; only the bin, the last, is loaded.
        Dim output As String = game.Run("tick 1", "model bm_bin", "camera 101 100 3", "search pos", "tick 1", "key M", "tick 1")

        Assert.DoesNotContain("error", output)
        Assert.Contains("screen: models loaded: False", output)
        Assert.DoesNotContain("models loaded: True", output)
    End Sub

    <Fact>
    Public Sub HideModeOnlyHidesGrabModeOnlySetsTheModelAndPageUpFlipsTheFoundItems()
        Dim game As HostSession = GameWithWorldDatabase()

        ' F10 turns on pick-and-hide. The left click then picks the lamppost near the ground
        ' point.
        Dim output As String = game.Run("tick 1", "camera 101 100 3", "key F10", "tick 1", "click left", "tick 3",
                                        "key PageUp", "tick 1", "key PageUp", "tick 1")

        Assert.DoesNotContain("error", output)
        Assert.Contains("screen: PICK AND HIDE ON", output)
        Assert.Contains("near (104, 102, 0) within 1 visibility 0", output)
        ' In hide mode the pick hides the original and creates no copy.
        Assert.DoesNotContain("world: created", output)
        Dim hidden As Integer = output.IndexOf("near (104, 102, 0) within 50 visibility 0")
        ' PageUp first hides the found item (visibility 0 within 50), then shows it again
        ' (visibility 1), in that order. And here evaluates both sides.
        Assert.True(hidden >= 0 And output.IndexOf("near (104, 102, 0) within 50 visibility 1") > hidden)

        ' F11 grab mode: the click only copies the picked model name into the current model.
        output = game.Run("tick 1", "camera 101 100 3", "key F11", "tick 1", "click left", "tick 3")

        Assert.DoesNotContain("error", output)
        Assert.Contains("SETTING MODEL TO : bm_lamppost", output)
        ' Grab mode neither hides nor creates anything.
        Assert.DoesNotContain("visibility 0", output)
        Assert.DoesNotContain("world: created", output)
    End Sub

    <Fact>
    Public Sub FilterListsMatchingModelsForTheMenuAndShadowPrintsTheRecordsModel()
        Dim game As New HostSession()

        ' filter LAMP lists matching model names. The folder menu then offers them, so its first
        ' click selects bm_lamppost. shadow harbour 2 prints the model of record 2 in the harbour
        ' file.
        Dim output As String = game.Run("tick 1", "filter LAMP", "shadow harbour 2",
                                        "key F5", "tick 1", "key F4", "tick 2", "click left", "tick 2")

        Assert.DoesNotContain("error", output)
        Dim printed As String() = Lines(output)
        ' Lines are compared whole, so these checks need a line holding just the model name.
        Assert.Contains("bm_lamppost", printed)
        Assert.DoesNotContain("bm_bench", printed)
        Assert.Contains("cj_crate", printed)
        Assert.Contains("SETTING MODEL TO : bm_lamppost", output)
    End Sub

    <Fact>
    Public Sub DrawSwitchesTheCurrentAreaMarkersOffAndOn()
        Dim game As HostSession = GameWithWorldDatabase()

        Dim output As String = game.Run("camera 0 0 30", "tick 2", "draw", "tick 2", "camera 0 0 45", "tick 2", "draw", "tick 2")

        Assert.DoesNotContain("error", output)
        Dim markers As String() = Lines(output).Where(Function(l) l.StartsWith("screen: checkpoint")).ToArray()
        ' Four corners of the downtown record, at two heights. None are printed between the two
        ' draw commands.
        Assert.Equal({"screen: checkpoint at (96, 96, 20)", "screen: checkpoint at (96, 108, 20)", "screen: checkpoint at (110, 108, 20)",
                      "screen: checkpoint at (110, 96, 20)", "screen: checkpoint at (96, 96, 30)", "screen: checkpoint at (96, 108, 30)",
                      "screen: checkpoint at (110, 108, 30)", "screen: checkpoint at (110, 96, 30)"}, markers)
    End Sub

    <Fact>
    Public Sub FolderMenuGoesIntoAFolderAndAFileToSetAModelAndRightClickGoesBack()
        Dim game As New HostSession()

        Dim output As String = game.Run("tick 1", "key F5", "tick 1", "key F4", "tick 2", "wheel 1", "tick 1",
                                        "click left", "tick 2", "click left", "tick 2", "wheel 1", "tick 1",
                                        "click left", "tick 2", "click right", "tick 2")

        Assert.DoesNotContain("error", output)
        ' The clicks walk down the menu from the generic folder to gen_props and then to the
        ' cj_barrel file.
        Assert.Contains("screen: generic", output)
        Assert.Contains("screen: gen_props", output)
        Assert.Contains("screen: cj_barrel", output)
        Assert.Contains("SETTING MODEL TO : cj_barrel", output)
        ' The right click returns to the upper level, whose commercial entry is shown again after
        ' the model was set.
        Assert.True(output.LastIndexOf("screen: commercial") > output.IndexOf("SETTING MODEL TO : cj_barrel"))
    End Sub

    <Fact>
    Public Sub SaveWritesThePlacementIplAndWplAndF2LoadsThemAskingFirstWhenObjectsExist()
        Dim game As New HostSession()

        Dim output As String = game.Run(PlaceBenchAndSave)

        Assert.DoesNotContain("error", output)
        Assert.StartsWith("bm_bench,100,109.7", File.ReadAllLines(game.FilePath("scripts\placement\_TEMP_PLACMENT"))(1))
        ' The text .ipl line carries the position, the identity quaternion (0, 0, 0, 1) and then
        ' 384, -1, -1, -1.
        Assert.Contains("bm_bench, 100, 109.799, 0, 0, 0, 0, 1, 384, -1, -1, -1", File.ReadAllText(game.FilePath("pc\data\maps\_TEMP_PLACMENT.ipl")))
        Using r As New BinaryReader(File.OpenRead(game.FilePath("pc\data\maps\_TEMP_PLACMENT.wpl")))
            ' The binary file starts with two Int32 values, 3 and 1.
            Assert.Equal({3, 1}, {r.ReadInt32(), r.ReadInt32()})
            ' The first instance record starts at byte 68.
            r.BaseStream.Position = 68
            ' Seven Singles: position, then the quaternion. Rounding to one decimal turns the
            ' stored 109.799 into 109.8 so the comparison is exact.
            Assert.Equal({100.0F, 109.8F, 0F, 0F, 0F, 0F, 1.0F}, Enumerable.Range(0, 7).Select(Function(i) CSng(Math.Round(r.ReadSingle(), 1))).ToArray())
            Assert.Equal(-351473711, r.ReadInt32()) ' the model-name hash of bm_bench
            Assert.Equal({384, -1, -1, -1}, {r.ReadInt32(), r.ReadInt32(), r.ReadInt32(), r.ReadInt32()})
        End Using
        ' The exported .ipl loads back at the same place.
        File.Copy(game.FilePath("pc\data\maps\_TEMP_PLACMENT.ipl"), game.FilePath("scripts\placement\placed.ipl"))
        ' Loading the exported text file back recreates the bench at the same spot.
        Assert.Contains("world: created bm_bench at (100, 109.799, 0)", game.Run("tick 1", "file placed.ipl", "key F2", "tick 3"))

        ' F2 loads once. The second F2, with objects present, asks; N keeps them. The third F2
        ' asks again, and Y deletes and reloads, giving the second create.
        output = game.Run("tick 1", "key F2", "tick 3", "key F2", "tick 1", "hold N", "tick 1", "release N",
                          "key F2", "tick 1", "hold Y", "tick 1", "release Y", "tick 3")

        Assert.DoesNotContain("error", output)
        Assert.Contains("DELAYED LOADING : 0 : bm_bench", output)
        Assert.Equal(2, Count(output, "world: created bm_bench at (100, 109.799, 0)"))
        Assert.Contains("screen: Loading new file will clear current session. Press Y or N to confirm.", output)
        Dim kept As Integer = output.IndexOf("screen: We didn't delete anything. Keep modding.")
        ' The keep message must come before any deletion, so N deleted nothing.
        Assert.True(kept >= 0 And output.IndexOf("world: deleted bm_bench") > kept)
    End Sub

    <Fact>
    Public Sub ObjectsPlacedInAnInteriorAreExportedWithTheirOffsetToIntTxt()
        Dim game As New HostSession()

        ' A bench outside, then one inside.
        Dim output As String = game.Run({"interior int_shop 200 200 0"}.Concat(PlaceBenchAndSave.Take(9)).Concat(
            {"tick 1", "camera 203 195 10 -45 0", "hold G", "tick 2", "click left", "tick 2", "release G", "tick 1", "key F6", "tick 1"}).ToArray())

        Assert.DoesNotContain("error", output)
        Assert.Contains("world: bm_bench added to a room of int_shop", output)
        Assert.Contains("screen: You are placing objects to int_shop", output)
        Dim interior As String() = File.ReadAllLines(game.FilePath("scripts\placement\_TEMP_PLACMENT_int.txt"))
        ' Three lines: the IDE hint, the interior header and one record. Only the inside bench is
        ' exported.
        Assert.Equal(3, interior.Length)
        Assert.StartsWith("#MUST BE PLACED IN IDE FILE : ", interior(0))
        Assert.EndsWith("int_rooms.ide", interior(0))
        ' Offsets from the interior origin: 203 − 200 = 3 and 204.192398 − 200 = 4.192398.
        Assert.Equal({"#BELOW: int_shop", "bm_bench,3,4.192398,0,0,0,0,1, 0, 384,"}, interior.Skip(1))
        Dim placed As String = File.ReadAllText(game.FilePath("scripts\placement\_TEMP_PLACMENT"))
        Assert.Contains("bm_bench,100,109.799,0,", placed)
        ' The world placement file still holds both benches at absolute positions.
        Assert.Contains("bm_bench,203,204.1924,0,", placed)
    End Sub

    <Fact>
    Public Sub UpdateAddsTheIplLineAfterTheIplListOnceAndKeepsABackup()
        Dim game As New HostSession()
        Dim original As String() = File.ReadAllLines(game.FilePath("common\data\gta.dat"))

        Dim output As String = game.Run("tick 1", "update")

        Assert.DoesNotContain("error", output)
        Assert.Contains("Successfully updated GTA.dat", output)
        ' The backup is the file as it was before the update.
        Assert.Equal(original, File.ReadAllLines(game.FilePath("common\data\gta.dat_backup")))
        Dim gtaDat As String() = File.ReadAllLines(game.FilePath("common\data\gta.dat"))
        ' The new IPL line sits directly after the INT_ROOMS line.
        Assert.Equal(Array.IndexOf(gtaDat, "IPL platform:/DATA/MAPS/INTERIORS/INT_ROOMS.IPL") + 1, Array.IndexOf(gtaDat, "IPL platform:/DATA/MAPS/_TEMP_PLACMENT.IPL"))

        output = game.Run("tick 1", "update")

        Assert.DoesNotContain("error", output)
        Assert.Contains("Update is not required. _TEMP_PLACMENT is already in gta.dat", output)
        ' A second update adds nothing, so the line occurs once.
        Assert.Equal(1, Count(File.ReadAllText(game.FilePath("common\data\gta.dat")), "_TEMP_PLACMENT.IPL"))
    End Sub

    <Fact>
    Public Sub TwoCornerPointsDefineABlockThatShowbShowsAndHidebAndRemovebTakeAway()
        Dim game As New HostSession()

        ' D3 starts a block and each D4 stores the ground point as a corner, here (100, 109.799)
        ' and (120, 89.799).
        Dim output As String = game.Run(DefineBlock.Concat({"showb 0", "tick 1", "hideb", "tick 1", "removeb", "tick 1", "showb 0"}).ToArray())

        Assert.DoesNotContain("error", output)
        Assert.Contains("screen: DEFINED BLOK AREA", output)
        Assert.Contains("screen: BLOK area defined...: 0", output)
        Assert.Contains("world: sphere 1 at (100, 109.799, 0)", output)
        ' Sphere 1 marks the first corner and sphere 3 the opposite one. The other two corners are
        ' derived from them.
        Assert.Contains("world: sphere 3 at (120, 89.799, 0)", output)
        Assert.Contains("world: sphere 4 removed", output)
        Assert.Contains("screen: BLOK REMOVED", output)
        ' After removeb, showb 0 reports zero blocks as the last output.
        Assert.EndsWith("BLOCKS: 0", output.TrimEnd())
    End Sub

    <Fact>
    Public Sub BlocksDefinedOneAfterTheOtherStayTwoAreas()
        Dim game As New HostSession()

        ' After rebuild, block 0 and then block 1 are redefined; a 3 between them must not move
        ' block 0.
        Dim output As String = game.Run({"tick 1", "rebuild", "tick 4", "showb 0"}.Concat(DefineBlock).Concat({"key D3", "tick 1", "showb 1",
            "camera 300 290 20 -45 0", "hold G", "tick 2", "release G", "key D4", "tick 2",
            "camera 320 270 20 -45 0", "hold G", "tick 2", "release G", "key D4", "tick 2",
            "showb 0", "tick 1", "showb 1", "tick 1"}).ToArray())

        Assert.DoesNotContain("error", output)
        ' The first eight sphere lines come from the earlier displays. The last eight are the
        ' final showb 0 and showb 1, four corners each. And here evaluates both sides.
        Dim spheres As String() = Lines(output).Where(Function(l) l.StartsWith("world: sphere") And l.Contains(" at ")).Skip(8).ToArray()
        ' Corners run (x1, y1), (x2, y1), (x2, y2), (x1, y2). Block 0 keeps its first two points,
        ' so the D3 before block 1 did not move it.
        Assert.Equal({"world: sphere 9 at (100, 109.799, 0)", "world: sphere 10 at (120, 109.799, 0)", "world: sphere 11 at (120, 89.799, 0)",
                      "world: sphere 12 at (100, 89.799, 0)", "world: sphere 13 at (300, 309.799, 0)", "world: sphere 14 at (320, 309.799, 0)",
                      "world: sphere 15 at (320, 289.799, 0)", "world: sphere 16 at (300, 289.799, 0)"}, spheres)
    End Sub

    <Fact>
    Public Sub BugWritesALineInfoShowsAndSetsTheTipAndQuatRotatesTheSelectedObject()
        Dim game As New HostSession()

        ' The bug text goes to debug.txt. quat sets the rotation of the bench placed just before.
        Dim output As String = game.Run({"bug lamp flickers here", "info", "info 2", "info"}.Concat(PlaceBenchAndSave.Take(9)).Concat({"quat 0 0 0.7071 0.7071", "key F6", "tick 1"}).ToArray())

        Assert.DoesNotContain("error", output)
        Dim bug As String() = File.ReadAllLines(game.FilePath("scripts\placement\debugger\debug.txt"))
        Assert.Single(bug)
        ' The bug line starts with the author field, "unknown" when no author was given.
        Assert.StartsWith("unknown, ", bug(0))
        Assert.EndsWith("flickers here", bug(0))
        Assert.Contains("Current info id is : 0", output)
        Assert.Contains("Current info id is : 2", output)
        Assert.Contains("quat ok", output)
        ' The saved line ends with the quaternion exactly as typed.
        Assert.EndsWith(",0,0,-0.7071,0.7071", File.ReadAllLines(game.FilePath("scripts\placement\_TEMP_PLACMENT"))(1))
    End Sub

    <Fact>
    Public Sub SearchWithTheCameraOutsideEveryAreaFindsNothing()
        Dim game As HostSession = GameWithWorldDatabase()

        ' (0, 0) lies outside both the downtown and harbour corners.
        Dim output As String = game.Run("tick 1", "camera 0 0 3", "search pos", "tick 3")

        Assert.DoesNotContain("error", output)
        Assert.Contains("NO AREAS EXIST HERE", output)
        Assert.DoesNotContain("visibility 0", output)
        Assert.DoesNotContain("world: created", output)
    End Sub

    <Fact>
    Public Sub InfoAndQuatIgnoreOutOfRangeAndNonNumericArguments()
        Dim game As New HostSession()

        Dim output As String = game.Run({"info 2", "info 99", "info -1", "info x", "info"}.Concat(PlaceBenchAndSave.Take(9)).Concat(
                                        {"quat 0 0 0.7071 0.7071", "quat 0 0 x 1", "quat 1 2 3", "key F6", "tick 1"}).ToArray())

        Assert.DoesNotContain("error", output)
        Assert.Contains("Current info id is : 2", output)
        ' Only the first, complete quat is applied. The non-numeric and three-value forms are
        ' refused.
        Assert.Equal(1, Count(output, "quat ok"))
        Assert.EndsWith(",0,0,-0.7071,0.7071", File.ReadAllLines(game.FilePath("scripts\placement\_TEMP_PLACMENT"))(1))
    End Sub

    <Fact>
    Public Sub ShadowWithAnIndexOutsideTheFilePrintsNoModelName()
        Dim game As New HostSession()

        ' Index 4 and index -1 fall outside the downtown file, so neither may print a model name.
        Dim output As String = game.Run("tick 1", "shadow downtown 4", "shadow downtown -1")

        Assert.Empty(Lines(output).Where(Function(l) l.StartsWith("bm_") Or l.StartsWith("cj_")))
        Assert.DoesNotContain("error", output)
    End Sub
End Class
