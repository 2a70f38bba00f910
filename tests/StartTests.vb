Imports System.IO
Imports Xunit

''' <summary>
''' Start-up tests: a run with the settings file removed must write defaults, and a second run over
''' the same folder must read back the files the first run wrote.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartCreatesSettingsAndInteriorsAndLoadsTheFolderMenu()
        Dim game As New HostSession()
        ' With no settings file in the folder, this run must create one holding the default values
        ' checked below.
        File.Delete(game.FilePath("scripts\wpledit.ini"))

        Dim output As String = game.Run("tick 3")

        Assert.DoesNotContain("error", output)
        Assert.Contains("loading : props", output)
        Assert.Contains("Successfully created interiors database...", output)
        Assert.Contains("LOADED 0 placement info areas.", output)
        Assert.Contains("screen: WPL tool", output)
        Dim ini As String = File.ReadAllText(game.FilePath("scripts\wpledit.ini"))
        Assert.Contains("FOV=50", ini)
        Assert.Contains("OBJECT_ROTATION_ANGLE=30", ini)
        Assert.Contains("EXPORT_PATH=\pc\data\maps\", ini)
        Dim interiors As String() = File.ReadAllLines(game.FilePath("scripts\placement\int.ini"))
        Assert.Equal({"[INTERIORS]", "int_shop_FOLDER=\pc\data\maps\interiors\", "int_shop_FILE=int_rooms.ide", "int_shop_ROOM=shop_front", "int_shop_ROOM=shop_back"}, interiors)
    End Sub

    <Fact>
    Public Sub LaterStartReadsSettingsInteriorsAndWorldAreas()
        Dim game As New HostSession()
        ' The first run writes the settings and interiors files; HostSession keeps its folder
        ' between runs, so the next run reads them instead.
        game.Run("tick 1")
        ' One area line, a name and eight numbers with uneven spacing around the commas, must
        ' still load as exactly one area.
        File.WriteAllLines(game.FilePath("scripts\placement\world.dat"), {"downtown, 96, 96 , 96, 108, 110, 108, 110, 96"})

        Dim output As String = game.Run("tick 1")

        Assert.DoesNotContain("error", output)
        Assert.Contains("loading: \scripts\wpledit.ini", output)
        Assert.Contains("INTERIOR DATABASE LOADED", output)
        Assert.Contains("LOADED 1 placement info areas.", output)
    End Sub
End Class
