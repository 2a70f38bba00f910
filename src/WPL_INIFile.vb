' Stores editor settings in an INI file in the game's scripts folder, reads them back into shared
' globals, and looks up interior file paths in scripts\placement\int.ini. When the file is
' missing, loadAll calls saveAll to create it from the current values and returns without reading.
' saveAll writes only part of the keys loadAll reads, so the rest keep their defaults unless they
' are already present in the file. convertKeyCodeToVal turns a key code into its Windows Forms
' Keys name.
Imports GTA
Imports System.Collections.ObjectModel
Imports System.IO

Module WPL_INIFile
    Public MODEL_HASHES As New Collection(Of String)

    ''' <summary>
    ''' Loading before setting keeps any keys and sections this method does not write; MOVE_SPEED
    ''' goes under CAMERA, matching where loadAll reads it.
    ''' </summary>
    Public Sub saveAll(filename As String)
        Dim settings As SettingsFile = Nothing

        settings = SettingsFile.Open(Game.InstallFolder & "\scripts\" & filename & ".ini")
        settings.Load()

        'CAMERA
        settings.SetValue("FOV", "CAMERA", FOV)

        'EDITOR
        settings.SetValue("OBJECT_ROTATION_ANGLE", "EDITOR", ROTATION_ANGLE)
        settings.SetValue("MASS_PLACEMENT_DISTANCE", "EDITOR", PLACEMENT_DISTANCE)
        settings.SetValue("MOVE_SPEED", "CAMERA", MOVE_SPEED)
        settings.SetValue("UP_DOWN_MOVEMENT", "EDITOR", HEIGHT_MOVE)
        settings.SetValue("CAM_TO_GROUND_DISTANCE", "EDITOR", CAM_TO_GROUND_DISTANCE)


        'GENERAL
        settings.SetValue("WPL_EXPORT", "GENERAL", WPL_EXPORT)
        settings.SetValue("EXPORT_PATH", "GENERAL", EXPORT_PATH)



        settings.SetValue("PUSH_POWER", "EDITOR", PUSH_POWER)

        settings.Save()
        settings.Dispose()
    End Sub

    ''' <summary>
    ''' The third argument of each GetValue call is the default used when the key is missing.
    ''' </summary>
    Public Sub loadAll(filename As String)
        Dim settings As SettingsFile = Nothing

        If File.Exists(Game.InstallFolder & "\scripts\" & filename & ".ini") Then
            settings = SettingsFile.Open(Game.InstallFolder & "\scripts\" & filename & ".ini")
            Game.Console.Print("loading: \scripts\" & filename & ".ini")
        Else
            ' On a first run the file is created from the in-memory values, and nothing is read,
            ' so the globals keep those values.
            saveAll(filename)
            Exit Sub
        End If
        settings.Load()

        'CAMERA

        FOV = settings.GetValueFloat("FOV", "CAMERA", 50)

        'EDITOR
        ROTATION_ANGLE = settings.GetValueFloat("OBJECT_ROTATION_ANGLE", "EDITOR", 30)

        PLACEMENT_DISTANCE = settings.GetValueFloat("MASS_PLACEMENT_DISTANCE", "EDITOR", 5)
        MOVE_SPEED = settings.GetValueFloat("MOVE_SPEED", "CAMERA", 1)
        HEIGHT_MOVE = settings.GetValueFloat("UP_DOWN_MOVEMENT", "EDITOR", 0.5)
        CAM_TO_GROUND_DISTANCE = settings.GetValueFloat("CAM_TO_GROUND_DISTANCE", "EDITOR", 100)

        'GENERAL
        WPL_EXPORT = settings.GetValueBool("WPL_EXPORT", "GENERAL", True)
        EXPORT_PATH = settings.GetValueString("EXPORT_PATH", "GENERAL", "\pc\data\maps\")


        DISABLE_RADAR = settings.GetValueBool("DISABLE_RADAR", "GENERAL", False)
        PUSH_POWER = settings.GetValueFloat("PUSH_POWER", "EDITOR", 2.0)
        ' Stored as a number: any value other than 0 turns spheres on, and the missing-key default
        ' of -1 also gives true.
        DRAW_SPHERE = (Not settings.GetValueFloat("DRAW_SPHERE", "EDITOR", -1.0) = 0)

        AUTO_SAVE_EVERY = settings.GetValueInteger("AUTO_SAVE_EVERY", "GENERAL", 1)
        SELECTION_PRECISION = settings.GetValueFloat("SELECTION_PRECISION", "EDITOR", 0.3)
        UPDATE_GTADAT = settings.GetValueBool("AUTO_UPDATE_GTADAT", "GENERAL", False)

        SEARCH_MULTIPLE = settings.GetValueBool("SEARCH_MULTIPLE", "WPL", False)
        SEARCH_FOLDER = settings.GetValueString("SEARCH_FOLDER", "WPL", "\pc\data\maps\exported\")

        PLAY_RADIO = settings.GetValueBool("PLAY_RADIO", "GENERAL", False)
        DICTIONARY_TEXT = settings.GetValueBool("DICTIONARY_TEXT", "GENERAL", False)
        DISABLE_INTERIOR = settings.GetValueBool("DISABLE_INTERIOR", "GENERAL", False)


        GRAB_ONLY = settings.GetValueBool("GRAB_ONLY_MODEL", "WPL", False)
        HIDE_ONLY = settings.GetValueBool("PICK_AND_HIDE", "WPL", False)

        ' There is no Save here, so the file is only read.
        settings.Dispose()

    End Sub
    ''' <summary>
    ''' Returns the game folder joined directly with the _FOLDER and _FILE values, so FOLDER needs
    ''' leading and trailing backslashes, e.g. "\pc\int\" plus "x.ide". With no int.ini it returns
    ''' an empty string; with missing keys it returns only the install folder.
    ''' </summary>
    Public Function getInteriorFile(InteriorName As String) As String
        Dim settings As SettingsFile = Nothing
        Dim FILE_ As String = ""
        Game.Console.Print("TRYING TO READ: " & InteriorName)
        If File.Exists(Game.InstallFolder & "\scripts\placement\int.ini") Then
            settings = SettingsFile.Open(Game.InstallFolder & "\scripts\placement\int.ini")
            Game.Console.Print("loading: \scripts\placement\int.ini")
        Else
            Return ""
        End If
        settings.Load()
        Dim FOLDER As String = ""

        FILE_ = settings.GetValueString(InteriorName & "_FILE", "INTERIORS", "")
        FOLDER = settings.GetValueString(InteriorName & "_FOLDER", "INTERIORS", "")
        settings.Dispose()
        Game.Console.Print("TRYING TO READ: " & FILE_)
        Return Game.InstallFolder & FOLDER & FILE_

    End Function
    ''' <summary>
    ''' Gives the Keys member name for a numeric code, e.g. 65 gives "A"; a code with no matching
    ''' member gives Nothing.
    ''' </summary>
    Public Function convertKeyCodeToVal(i As Integer) As String
        Return System.Enum.GetName(GetType(Windows.Forms.Keys), CType(i, Windows.Forms.Keys))

    End Function
End Module
