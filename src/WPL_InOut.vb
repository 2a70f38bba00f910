Imports System.IO
Imports System.Collections.ObjectModel
Imports GTA
Imports MemBiter
Imports System.Windows.Forms
Imports Keys = System.Windows.Forms.Keys
Module WPL_InOut

    ''' <summary>
    ''' Base name for the exported .ipl and .wpl, the gta.dat entry, and the file that loadTextPL
    ''' reads from scripts\placement.
    ''' </summary>
    Public FILE_NAME As String = "_TEMP_PLACMENT"       'The name of the current modified file. This file is used for easy-load mechanism
    Public inst As Collection(Of Instance) = New Collection(Of Instance)    'list of instance
    Public wplHeader As WPLFileHeader = New WPLFileHeader     'binary file header
    Public CURRENT_FOLDER As String = "commercial"          'the name of the folder to grab files to search or export to
    Public ROOT_FOLDER As String = "props"              'similar as above, the props folder in this case
    Public instanceTest As Instance = New Instance          'this variable is used for do what?
    Public BLOCKS As Collection(Of BLOK) = New Collection(Of BLOK)  'list of bloks
    Public SPHERES As Collection(Of Integer) = New Collection(Of Integer)   'this is unused. Probably you can remove it.
    Public WPL_FILE_SEARCH_COMPLETE As Boolean = True   'set true when search is complete. Est set to false automatically to prevent another search
    Public FND_NAME As String = ""
    Public FOUND_WPL_ITEMS As Collection(Of Instance) = New Collection(Of Instance) 'list of found search instances. This is used mainly for grabber
    Public currentFile As Integer = 0           'the current file number which is being parsed. Files are stored in an array
    Public maxFiles As Integer = 0              'the amount of files to parse. At the main time, this should be 1
    Public files As String() = New String() {}      'which files to parse, all files are grabbed from pc/data/maps/exported
    Public IPL_STATE As Integer = 0             'used to know where to put the index of an instance in the BLOK.
    Public SEARCH_HASH As Integer = 0           'store hash to search. Mostly used for searching hash only.
    Public SEARCH_TYPE As Integer = 0           'the search type. 0 is hash, 1 is position, 2 is BLOK.
    Public SEARCH_POS As Vector3                 'store search position
    Public SEARCH_DIST As Single                 'store search distance
    Public SEARCH_STATE As Boolean = False      'whether is it searching? in progress.
    Public SEARCH_MULTIPLE As Boolean = False   'um what is this?
    ''' <summary>
    ''' Joined directly between InstallFolder and file names, so it must start and end with a
    ''' backslash.
    ''' </summary>
    Public SEARCH_FOLDER As String = "\pc\data\maps\exported\"  'the data when files found, are put here. If you change it, you are doomed! v013 added support for subfolder.
    Public SEARCH_AREA_ONLY As Boolean = True  'search currently only limited to BLOKS
    Public INIT_BLOK_DATABASE As Boolean = True  'load placements in order to get all interiors
    Public LOADED_BLOKS As Collection(Of BLOK) = New Collection(Of BLOK)    'hold all the interiors in the game. This is used for searching for the appropriate files
    Public GRAB_ONLY As Boolean = False         'users can only grab placement. This mode allow them to grab
    Public HIDE_ONLY As Boolean = False         'only to hide an instance
    Public WPL_USED As Collection(Of String) = New Collection(Of String)        'a list of files found
    Public SHADOW_COPY As Boolean = True        'create shadow copy instances inside your game so you can manipulate them.
    Public DELAY_DELAYED_LOADING As Boolean = False 'load the instances slower to prevent crash
    Public LAST_DELAYED_LOADING_TIME As Integer = 0     'this makes sure not to load the next instance too fast
    Public PREVENT_AUTO_SAVE As Boolean = False     'because autosaving is buggy, you can disable it
    Public LAST_SAVE_TIME As Integer = 0            'this tracks the time of last save so it is not the second time it saves.
    Public BLOK_SIGNATURE As String = ""        'this is the blok signature you are currently working in.
    Public ROOM_NAMES As Collection(Of String) = New Collection(Of String)  'what is this? I think it was for searching mlo rooms
    Public ROOM_HASHES As Collection(Of Integer) = New Collection(Of Integer)  'what is this? I think it was for searching mlo rooms
    Public Enum WPLSections
        Inst
        ParkedCars
    End Enum
    Public SEARCH_WPL_SECTION As WPLSections = WPLSections.Inst  'the section of the placement file being edited

    'you can forget what rest of variables do... because they are redundant
    Public Sub setFilename(ByVal e As ParameterCollection)
        If e.Count > 0 Then
            FILE_NAME = e(0)
            Game.Console.Print("SETTING FILENAME TO : " & e(0))


        End If
    End Sub

    Public Sub setFolder(ByVal e As ParameterCollection)
        If e.Count > 0 Then
            CURRENT_FOLDER = e(0)
            Game.Console.Print("SETTING FOLDER TO : " & e(0))
        End If

    End Sub
    Public Sub setRootFolder(ByVal e As ParameterCollection)
        If e.Count > 0 Then

            ' Accepts only folders that already exist under \pc\data\maps\. The HUD folder list is
            ' reloaded after a change.
            If Directory.Exists(Game.InstallFolder & "\pc\data\maps\" & e(0)) Then
                ROOT_FOLDER = e(0)
                Game.Console.Print("SETTING ROOT FOLDER TO : " & e(0))
                WPL_HUD.loadFolders()
            Else
                Game.Console.Print("ROOT FOLDER DOES NOT EXIST")
            End If
        End If
    End Sub

    'this function will search for the data files to find stored model name for shadow copy purposes
    Public Function getShadowModelName(ByVal fileName As String, ByVal Index As Integer) As String
        'case 1 : handles old IWE data files
        If WPL_Dictionary.DICTIONARY_TEXT = False Then
            ' Looks up the model name for record Index of fileName. The text dictionary uses line
            ' Index and the binary one uses the first item read. Returns "" when nothing is found.
            If File.Exists(Game.InstallFolder & SEARCH_FOLDER & fileName & ".dat") Then
                Game.Console.Print("loading shadow db")
                WPL_Dictionary.readBinary(Game.InstallFolder & SEARCH_FOLDER & fileName & ".dat", False, False, Index)
                If WPL_Dictionary.dItems.Length > 0 Then
                    'the problem here : which one do we need to keep?
                    'currently bug with multiple items in bin file
                    'after doing binary data string to name, found name occurr twice for some reason
                    Return WPL_Dictionary.BytesToString(WPL_Dictionary.dItems(0).Name)
                End If
            Else
                Return ""
            End If

            'should be updated to make sure binary files contain names
            Return ""
        Else
            'attempting to read raw file
            If File.Exists(Game.InstallFolder & SEARCH_FOLDER & fileName & ".txt") Then
                Dim dSearch As String() = File.ReadAllLines(Game.InstallFolder & SEARCH_FOLDER & fileName & ".txt")

                'maybe do it like this
                If dSearch.Length > Index And Index >= 0 Then
                    If dSearch(Index).Contains(",") Then
                        Dim dSearchItem As String = dSearch(Index)
                        Dim dItems As String() = dSearchItem.Split(New Char() {","c})
                        ' Only twelve-field lines count, and field 7 holds the name.
                        If dItems.Length = 12 Then
                            Return dItems(7)
                        End If
                    End If
                End If
            End If
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Adds the BLOKs in world.dat to LOADED_BLOKS without clearing it first. A missing file leaves
    ''' the collection unchanged.
    ''' </summary>
    Public Sub loadWorldPlacements()
        If File.Exists(Game.InstallFolder & "\scripts\placement\world.dat") Then
            Dim placements As String() = File.ReadAllLines(Game.InstallFolder & "\scripts\placement\world.dat")

            For Each placement As String In placements
                If placement.Contains(",") Then

                    Dim data As Single() = New Single() {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F}
                    Dim name As String = ""

                    Dim items As String() = placement.Split(New Char() {","c})

                    ' Expects the nine fields written by searchWPL: field 0 is the file name and
                    ' fields 1 to 8 are the corners in X1,Y1 to X4,Y4 order. Numeric fields fill
                    ' data by position and the rest set name, so data(0) never reaches the BLOK.
                    If items.Count() >= 9 Then
                        Dim index As Integer = 0
                        For Each i As String In items
                            i = i.Trim()

                            If IsNumeric(i) Then
                                data(index) = Single.Parse(i)
                            Else
                                name = i
                            End If
                            index += 1
                        Next

                    End If

                    Dim tBLOK As BLOK = New BLOK(data(1), data(2), data(3), data(4), data(5), data(6), data(7), data(8), name)
                    LOADED_BLOKS.Add(tBLOK)

                End If
            Next
        End If

        Game.Console.Print("LOADED " & LOADED_BLOKS.Count & " placement info areas.")

    End Sub

    ''' <summary>
    ''' Returns the .wpl path, built from the signature, of every loaded BLOK that contains the
    ''' point. The result is empty when none does.
    ''' </summary>
    Public Function getPlacementsInArea(ByVal area As GTAVector.GTAVector3) As Collection(Of String)
        Dim placeBLOK As Collection(Of String) = New Collection(Of String)
        Dim tBLOK As BLOK
        Dim res As Boolean

        For Each tBLOK In LOADED_BLOKS
            res = WPL_BLOK.checkBLOKArea(tBLOK, area)
            If res Then
                placeBLOK.Add(Game.InstallFolder & SEARCH_FOLDER & tBLOK.Signature & ".wpl")
            End If
        Next

        Return placeBLOK
    End Function

    'this function searches for the WPL items.
    'this function probably needs some checkout of checking search position when in vehicle.
    Public Sub searchNow(ByVal e As ParameterCollection)

        ' Dictionary files are checked only once the database is built. While INIT_BLOK_DATABASE
        ' is True, the pass builds world.dat and needs no dictionary files.
        If INIT_BLOK_DATABASE = False Then

            If Directory.Exists(Game.InstallFolder & SEARCH_FOLDER) Then
                If WPL_Dictionary.DICTIONARY_TEXT Then
                    If Directory.GetFiles(Game.InstallFolder & SEARCH_FOLDER, "*.txt").Length = 0 Then
                        Game.Console.Print("No dictionary text files in " & SEARCH_FOLDER & ". Use IWE data tool.")
                        Exit Sub
                    End If
                Else
                    If Directory.GetFiles(Game.InstallFolder & SEARCH_FOLDER, "*.dat").Length = 0 Then
                        Game.Console.Print("No dictionary files in " & SEARCH_FOLDER & ". Use IWE data tool.")
                        Exit Sub
                    End If
                End If
            Else
                Game.Console.Print("Create new folder at " & SEARCH_FOLDER)
                Exit Sub
            End If
        End If

        If Directory.Exists(Game.InstallFolder & SEARCH_FOLDER) Then
            If Directory.GetFiles(Game.InstallFolder & SEARCH_FOLDER, "*.wpl").Length = 0 Then
                Game.Console.Print("No files to search. Paste WPL files to " & SEARCH_FOLDER & "\ folder.")
                Exit Sub
            End If
        Else
            Game.Console.Print("Create new folder at " & SEARCH_FOLDER)
            Exit Sub
        End If


        If e.Count = 0 Then
            Exit Sub
        End If

        WPL_USED.Clear()
        FOUND_WPL_ITEMS.Clear()
        WPL_Object.resetDelayedList()

        ' An existing world.dat switches to search mode for this call and later ones. Without it,
        ' this pass builds the database.
        INIT_BLOK_DATABASE = Not File.Exists(Game.InstallFolder & "\scripts\placement\world.dat")


        DELAY_DELAYED_LOADING = True    'create a timer of a second to prevent new instance from grabbing too many at times
        ' A brush size of 20 gives a search radius of 10. A numeric third argument replaces this
        ' value.
        SEARCH_DIST = WPL_Editor.BRUSH_SIZE / 2.0F
        IPL_STATE = 0           'no idea what this is.
        ' Earlier shadow copies are cleared only when new ones will replace them.
        If SHADOW_COPY And GRAB_ONLY = False And HIDE_ONLY = False Then
            WPL_Editor.clearAll(False)
        End If

        SEARCH_POS = New Vector3

        Dim param As String = e(0)  'if you want to add other search mode, please using this as search option

        ' Any argument other than "pos" or "area" is searched as a model name, by its hash.
        SEARCH_HASH = Game.GenerateHash(param)

        If e(0) = "pos" Then

            SEARCH_HASH = 0
            SEARCH_POS = Game.CurrentCamera.Position
            ' Holding R searches around the edited position instead of the camera.
            If Game.isKeyPressed(Keys.R) Then SEARCH_POS = WPL_Editor.EDITED_POS
            SEARCH_TYPE = 1
        ElseIf e(0) = "area" Then
            SEARCH_HASH = 0
            SEARCH_TYPE = 2
        End If

        FND_NAME = e(0) 'this is the search name.
        currentFile = 0 'current file currently to find a WPL has index of 0
        Dim specFile As String = ""

        ' Only specFile and SEARCH_POS carry on from here. files and maxFiles are set again below
        ' in both branches.
        If e.Count = 2 Then
            files = New String(0) {Game.InstallFolder & "\pc\data\maps\" & e(1)}
            maxFiles = 1    'only search on the specific file
            SEARCH_POS = Game.CurrentCamera.Position        'if the file is specified, it works when you are outside. But this is unused
            specFile = e(1)
        End If

        If e.Count = 3 Then
            If IsNumeric(e(2)) Then
                SEARCH_DIST = e(2)
            End If
            files = New String(0) {Game.InstallFolder & "\pc\data\maps\" & e(1)}
            maxFiles = 1    'only search on the specific file
            SEARCH_POS = Game.CurrentCamera.Position        'if the file is specified, it works when you are outside. But this is unused
            specFile = e(1)

        End If

        'clear the current txt.txt file which contains the previous search if exists
        File.Delete(Game.InstallFolder & "\scripts\placement\txt.txt")

        ' The database pass reads every placement file; later searches only those whose area holds
        ' the camera.
        If SEARCH_AREA_ONLY And Not INIT_BLOK_DATABASE Then
            Dim posNorm As GTAVector.GTAVector3 = New GTAVector.GTAVector3(Game.CurrentCamera.Position.X, Game.CurrentCamera.Position.Y, Game.CurrentCamera.Position.Z)
            Dim searchablePlaceList As Collection(Of String) = getPlacementsInArea(posNorm)

            ' With no matches, ReDim to -1 yields an empty array, so files is emptied before the
            ' early exit.
            ReDim files(searchablePlaceList.Count - 1)
            searchablePlaceList.CopyTo(files, 0)
            If searchablePlaceList.Count = 0 Then
                Game.Console.Print("NO AREAS EXIST HERE")
                Exit Sub
            End If
        Else
            ' specFile acts as a name suffix. Empty matches every .wpl under SEARCH_FOLDER; "abc"
            ' matches any name ending in abc.wpl.
            files = Directory.GetFiles(Game.InstallFolder & SEARCH_FOLDER, "*" & specFile & ".wpl", SearchOption.AllDirectories)
        End If


        maxFiles = files.Length


        Game.Console.Print("Results after searching : " & files.Length & " files  can be found in your \scripts\placement\ folder")

        If File.Exists(Game.InstallFolder & "\scripts\placement\search.txt") Then
            File.Delete(Game.InstallFolder & "\scripts\placement\search.txt")
        End If

        'search in progress

    End Sub


    'what this function does is to wrap up the instance with new settings and one by one to know the correct dimension of the interior
    Public Sub initBLOK(ByVal data As Instance, ByRef tBLOK As BLOK)
        tBLOK.X1 = data.PositionX
        tBLOK.Y1 = data.PositionY
        tBLOK.X2 = data.PositionX
        tBLOK.Y2 = data.PositionY
        tBLOK.X3 = data.PositionX
        tBLOK.Y3 = data.PositionY
        tBLOK.X4 = data.PositionX
        tBLOK.Y4 = data.PositionY

    End Sub
    'This function, as it named WPL, searches for the model designated by the data, and puts it in text file.
    'In fact, the Position variables passed contains the ACTUAL instance position, if in the IPL mode.
    'The distance specified is the default distance (by default in walk mode) of 50F, just in case position method isn't being used.
    Public Function searchWPL(ByVal filename As String, ByVal hash As Integer, Optional ByVal Position As Vector3 = Nothing, Optional ByVal Distance As Single = 50.0F, Optional ByVal inBLOK As Boolean = False) As Integer
        'Temporary variables to handle data
        SEARCH_STATE = True

        'DO not parse if no file specified
        If Not File.Exists(filename) Then
            Game.Console.Print("WPL file " & filename & " does not exists")
            SEARCH_STATE = False
            Return 0
        End If

        'So if we reach that far, the file definitely exists
        inst.Clear()

        Dim foundCount As Single = 0.0F
        Dim filenameS As String = IO.Path.GetFileName(filename)
        ' Keeps the name without folder or extension, so "...\abc.wpl" gives "abc". A name with no
        ' "." makes Substring throw.
        Dim filenameW As String = filenameS.Substring(0, filenameS.LastIndexOf("."))
        'stream and reading from a file in "binary" mode
        Dim instList As Collection(Of Instance) = New Collection(Of Instance)
        Dim tBLOK As BLOK = New BLOK(0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)
        Dim recordIndex As Integer = 0
        Dim lastFile As String = ""


        'with file locking
        Dim sW As StreamWriter = File.AppendText(Game.InstallFolder & "\scripts\placement\txt.txt")
        Dim fs As FileStream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Try
            Dim br As BinaryReader = New BinaryReader(fs)
            Try
                wplHeader.header = br.ReadInt32()      'a word of FEATFACE 
                wplHeader.instCount = br.ReadInt32()           'amount of instances in the file
                br.ReadBytes(4)            'word of 00000000000, unused
                wplHeader.garageCount = br.ReadInt32()     'amount of garage, unknown in what mode
                wplHeader.ParkedCars = br.ReadInt32()      'amount of parked cars if using old censored versions of WPL
                br.ReadBytes(48)       'bunch of zeroes

                'looping through all instances. if the hash instance equals to the model needed to be found, an instance is created and stored in the list
                While br.BaseStream.Position < (68 + 48 * wplHeader.instCount)
                    Dim ist As Instance = New Instance      'this keeps creating new instances every time, otherwise very useless except for highest instance. it will keep all found instances in the database but the previous always is no longer good
                    'collecting the values
                    ist.PositionX = br.ReadSingle()
                    ist.PositionY = br.ReadSingle()
                    ist.PositionZ = br.ReadSingle()
                    ' The X, Y and Z rotation values are negated on read and W is kept as is.
                    ' loadTextPL negates its text values the same way.
                    ist.RotationX = -br.ReadSingle()
                    ist.RotationY = -br.ReadSingle()
                    ist.RotationZ = -br.ReadSingle()
                    ist.RotationW = br.ReadSingle()
                    ist.Hash = br.ReadInt32()
                    ist.Unknown1 = br.ReadInt32()
                    ist.LOD_Index = br.ReadInt32()
                    ist.Unknown2 = br.ReadInt32()
                    ist.Unknown3 = br.ReadInt32()

                    Dim tPos As GTAVector.GTAVector3 = New GTAVector.GTAVector3(ist.PositionX, ist.PositionY, ist.PositionZ)
                    Dim passes As Boolean = False

                    ' In database mode no record passes. The file is only scanned to grow tBLOK to
                    ' the bounds of all its records.
                    If (INIT_BLOK_DATABASE = True) Then
                        'init blok first before process
                        If recordIndex = 0 Then
                            ' recordIndex is 0 only for the first record. Seeding all four corners
                            ' from it keeps the zero corners of the blank BLOK out of the bounds.
                            initBLOK(ist, tBLOK)

                        End If

                        tBLOK = resizeBLOK(ist, tBLOK)

                        'build the placement database of each level
                        'currently will only init once.
                        'otherwise keep updating

                    Else
                        ' A record passes if its hash matches or if the area or distance test
                        ' below passes; the two tests are alternatives. For "pos" and "area"
                        ' searches the hash is 0, so only the position test decides. For a model
                        ' search, every record within Distance also passes, whatever its model.
                        If ist.Hash = hash Then
                            passes = True
                        Else
                            passes = False
                        End If

                        'check by distance
                        If Position = Nothing Then
                            ' Nothing for the Vector3 structure is the zero vector. So an omitted
                            ' Position, or one exactly at 0,0,0, is replaced by this far point
                            ' before the distance test.
                            Position = New Vector3(20000, 20000, 20000)
                        End If

                        Dim distPos As Single = Convert.ToSingle(tPos.distanceTo(Position))

                        If inBLOK Then
                            ' Indexes BLOCKS with BLOK_CURRENT, so BLOCKS must hold that index
                            ' whenever inBLOK is True.
                            Dim inpos As Boolean = WPL_BLOK.checkBLOKArea(WPL_InOut.BLOCKS(WPL_BLOK.BLOK_CURRENT), tPos)
                            If inpos Then
                                passes = True
                            End If

                        ElseIf distPos <= Distance Then
                            passes = True

                        End If

                    End If

                    If passes Then
                        'JUST INCLUDES ALL ITEMS IN BLOK REGARDLESS OF HASH

                        FOUND_WPL_ITEMS.Add(ist)
                        instList.Add(ist)   'push into instance array
                        If SHADOW_COPY Then
                            ' recordIndex is the record's position in the file, so the dictionary
                            ' entry for record n must sit at index n.
                            Dim modelName As String = getShadowModelName(filenameW, recordIndex)
                            If modelName <> "" Then
                                ' A numeric name cannot be used as a model name, so it is dropped
                                ' and no shadow copy is made.
                                If IsNumeric(modelName) Then
                                    modelName = ""
                                End If

                                If (modelName <> "" And GRAB_ONLY = False) Then
                                    Functions.setVisibility(ist.PositionX, ist.PositionY, ist.PositionZ, 1.0F, ist.Hash, 0)
                                    Functions.setCollision(ist.PositionX, ist.PositionY, ist.PositionZ, 1.0F, ist.Hash, 0)
                                    If Not HIDE_ONLY Then
                                        WPL_Object.addObjectToLoadList(ist.Hash, modelName, tPos, New Quaternion(ist.RotationX, ist.RotationY, ist.RotationZ, ist.RotationW), ist.Unknown1, ist.LOD_Index, ist.Unknown2, ist.Unknown3)
                                    End If
                                ElseIf modelName <> "" And GRAB_ONLY = True Then
                                    Dim z As String() = New String() {modelName}
                                    WPL_Object.setModel(New ParameterCollection(z))
                                End If


                            End If
                        End If

                        ' The text report is written only when nothing is hidden, grabbed or
                        ' copied.
                        If (SHADOW_COPY = False And HIDE_ONLY = False And GRAB_ONLY = False) Then
                            sW.WriteLine("# " & filenameW & " : " & getShadowModelName(filenameW, recordIndex) & " = " & ist.Hash & " : " & tPos.X & "," & tPos.Y & "," & tPos.Z & " # Distance from search position: " & tPos.distanceTo(Position))
                        End If

                        'set last filename so I don't need to find out so much
                        lastFile = filenameW

                        foundCount += 1
                    End If

                    recordIndex += 1
                End While
            Finally
                br.Close()
            End Try
        Finally
            fs.Close()
            sW.Close()   'so it can be read by other programs.
        End Try


        'write dat txt file
        If INIT_BLOK_DATABASE Then
            Dim placeFile As String = Game.InstallFolder & "\scripts\placement\world.dat"
            ' Writes one line per file: the name, then the four corners, nine comma fields in all.
            ' This is the layout loadWorldPlacements reads back. A file with no records writes
            ' every corner as 0.
            Dim tempStr As String() = New String() {filenameW & ", " & tBLOK.X1 & ", " & tBLOK.Y1 & " , " & tBLOK.X2 & ", " & tBLOK.Y2 & ", " _
                                                    & tBLOK.X3 & ", " & tBLOK.Y3 & ", " & tBLOK.X4 & ", " & tBLOK.Y4}
            File.AppendAllLines(placeFile, tempStr)

            BLOCKS.Add(tBLOK)
            WPL_USED.Add(filenameW)
        End If

        If SHADOW_COPY Then
            BLOK_SIGNATURE = "unknown, unknown, unknown"
        End If

        If foundCount > 0 And WPL_Object.LOADING_OBJ.Count > 0 Then
            Game.DisplayText("You are editing: " & lastFile)
        End If


        SEARCH_STATE = False        'WPL search is complete
        WPL_FILE_SEARCH_COMPLETE = True
        ' foundCount counts the passing records as a Single, and CInt returns that count.
        Return CInt(foundCount)

    End Function

    Public Sub clearStructures()
        inst.Clear()
        WPL_Editor.COLORS.Clear()
        WPL_Editor.OBJECTS.Clear()
        WPL_Editor.OBJ_POS.Clear()
        WPL_Editor.MODELS.Clear()
        WPL_Editor.START_POS.Clear()
        WPL_Editor.START_ROT.Clear()

        WPL_Editor.INTERIOR_OFFSETS.Clear()
        WPL_Editor.INTERIORS.Clear()
        WPL_Editor.SELECTED_OBJECTS.Clear()
        WPL_Editor.OBJ_ROTATION.Clear()

    End Sub

    Public Function fillInstance(ByVal hash As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal rx As Single, ByVal ry As Single, ByVal rz As Single, ByVal rw As Single, ByVal unknown1 As Integer, ByVal lodindex As Integer, ByVal unknown2 As Integer, ByVal unknown3 As Integer) As Instance
        Dim ist As Instance = New Instance
        'collecting the values
        ist.Hash = hash
        ist.PositionX = x
        ist.PositionY = y
        ist.PositionZ = z
        ist.RotationW = rw
        ist.RotationX = rx
        ist.RotationY = ry
        ist.RotationZ = rz
        ist.LOD_Index = lodindex
        ist.Unknown1 = unknown1
        ist.Unknown2 = unknown2
        ist.Unknown3 = unknown3


        Return ist
    End Function



    'firstly load the _temp file from scripts/placement, in order to load up the placement
    Public Sub loadTextPL()

        'find existing blocks
        PREVENT_AUTO_SAVE = True
        ' PREVENT_AUTO_SAVE stays True after a successful load; only the missing-file path clears
        ' it here.
        BLOCKS.Clear()


        If Not File.Exists(Game.InstallFolder & "\scripts\placement\" & FILE_NAME) Then
            Common.debugThis("FILE DOES NOT EXIST", "")
            PREVENT_AUTO_SAVE = False
            Exit Sub
        End If

        'search for the appropriate files
        Dim Lines As String() = File.ReadAllLines(Game.InstallFolder & "\scripts\placement\" & FILE_NAME)

        WPL_Object.resetDelayedList()

        ' Cleared before parsing, so the loaded file replaces the editor lists instead of adding
        ' to them.
        clearStructures()

        Dim instFound As Boolean = False
        For Each Line As String In Lines

            Line = Line.Trim()

            ' Lines between a line containing "inst" and an "end" line are read as instance lines.
            If Line.Contains("inst") Then
                instFound = True
            ElseIf Line = "end" And instFound Then
                instFound = False
            End If

            If Line.Contains(",") And instFound = True Then
                Dim ipl_items As String() = Line.Split(New [Char]() {","c})

                ' This exits the whole load rather than skipping the line. The rest of the file
                ' and preloadModels are not reached, and PREVENT_AUTO_SAVE stays True.
                If ipl_items.Count() < 8 Then Exit Sub  'old premature version, delete if not needed


                'there is a buggy problem with creating WPL here
                'new version has fixed

                If IsNumeric(ipl_items(1)) And IsNumeric(ipl_items(2)) And IsNumeric(ipl_items(3)) And IsNumeric(ipl_items(4)) And IsNumeric(ipl_items(5)) And IsNumeric(ipl_items(6)) And IsNumeric(ipl_items(7)) Then
                    Game.Console.Print("import ok")
                    Dim hash As Integer = 0
                    ' Field 0 is a model name or a numeric hash, fields 1 to 3 are the position,
                    ' and fields 4 to 7 the rotation, with X, Y and Z negated as in searchWPL.
                    Dim modelname As String = ipl_items(0)

                    If IsNumeric(ipl_items(0)) Then
                        hash = CInt(ipl_items(0))
                    Else
                        hash = Game.GenerateHash(ipl_items(0))
                    End If

                    Dim vec3 As GTAVector.GTAVector3 = New GTAVector.GTAVector3(ipl_items(1), ipl_items(2), ipl_items(3))
                    Dim quatz As Quaternion = New Quaternion(-ipl_items(4), -ipl_items(5), -ipl_items(6), CSng(ipl_items(7)))

                    wplHeader.header = 3
                    wplHeader.instCount = inst.Count
                    WPL_Editor.SELECTED = WPL_Editor.OBJ_POS.Count - 1


                    'add object
                    WPL_Object.addObjectToLoadList(hash, modelname, vec3, quatz, 384, -1, -1, -1)

                End If
            ElseIf Line <> "blok" And Line <> "end" And Line <> "inst" Then
                If Line.Contains(",") Then
                    Dim ipl_items As String() = Line.Split(New [Char]() {","c})
                    Dim ipl_items2 As [String]()
                    ' A six-field blok line sets BLOK_SIGNATURE from its first three fields,
                    ' joined by "," with no spaces.
                    If ipl_items.Length = 6 Then
                        ipl_items2 = New [String]() {ipl_items(0), ",", ipl_items(1), ",", ipl_items(2)}
                        BLOK_SIGNATURE = String.Concat(ipl_items2)
                    End If


                    ' A fourteen-field line becomes a BLOK. Fields 0 to 2 form its signature,
                    ' joined by ", ", and fields 6 to 13 are its corners.
                    If ipl_items.Length = 14 Then
                        Dim tBLOK As BLOK = New BLOK(0, 0, 0, 0, 0, 0, 0, 0, "")

                        tBLOK.X1 = ipl_items(6)
                        tBLOK.Y1 = ipl_items(7)
                        tBLOK.X2 = ipl_items(8)
                        tBLOK.Y2 = ipl_items(9)
                        tBLOK.X3 = ipl_items(10)
                        tBLOK.Y3 = ipl_items(11)
                        tBLOK.X4 = ipl_items(12)
                        tBLOK.Y4 = ipl_items(13)
                        tBLOK.Signature = ipl_items(0).Trim() & ", " & ipl_items(1).Trim() & ", " & ipl_items(2).Trim()

                        'There was a bug on handling collection of references
                        'Currently the proper way was to make the new collection based on the collection that doesn't work
                        'then it should be fine
                        BLOCKS.Add(tBLOK)
                    End If
                End If
            End If
        Next

        Game.Console.Print("LOADED : " & BLOCKS.Count & " bloks")
        WPL_Object.preloadModels()

    End Sub


    ''' <summary>
    ''' Grows a box so it includes the instance. Corner 1 is minX,minY, 2 is minX,maxY, 3 is
    ''' maxX,maxY and 4 is maxX,minY. A box seeded at 1,5 and then fed 3,2 gives X1=1, Y1=2, X2=1,
    ''' Y2=5, X3=3, Y3=5, X4=3, Y4=2.
    ''' </summary>
    Public Function resizeBLOK(ByVal data As Instance, ByVal tBLOK As BLOK) As BLOK
        ' BLOK is a class, so this aliases the argument. The caller's BLOK corners change in place
        ' and the same object is returned.
        Dim tempBLOK As BLOK = tBLOK

        If data.PositionX < tempBLOK.X1 Then
            tempBLOK.X1 = data.PositionX
        End If
        If data.PositionY < tempBLOK.Y1 Then
            tempBLOK.Y1 = data.PositionY
        End If
        If data.PositionX < tempBLOK.X2 Then
            tempBLOK.X2 = data.PositionX
        End If
        If data.PositionY > tempBLOK.Y2 Then
            tempBLOK.Y2 = data.PositionY
        End If
        If data.PositionX > tempBLOK.X3 Then
            tempBLOK.X3 = data.PositionX
        End If
        If data.PositionY > tempBLOK.Y3 Then
            tempBLOK.Y3 = data.PositionY
        End If
        If data.PositionX > tempBLOK.X4 Then
            tempBLOK.X4 = data.PositionX
        End If
        If data.PositionY < tempBLOK.Y4 Then
            tempBLOK.Y4 = data.PositionY
        End If


        Return tempBLOK
    End Function

    Public Sub writePlainIPL()
        Dim strBLOK As String

        Dim tt As String = ""
        tt &= "# Exported with In-Game WPL v0.20" & ControlChars.CrLf
        tt &= "inst" & ControlChars.CrLf
        Dim tBLOK As BLOK = New BLOK(0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, "")

        Dim ind As Integer = 0
        For Each Instance As Instance In inst
            ' MODELS is matched to inst by index. A missing entry falls back to the numeric hash,
            ' which loadTextPL accepts as field 0.
            If WPL_Editor.MODELS.Count > ind Then
                tt &= Trim(WPL_Editor.MODELS(ind)) & ", "
            Else
                tt &= CStr(Instance.Hash) & ", "
            End If

            ' The first instance seeds every corner and the rest grow the box through resizeBLOK.
            ' With no instances the corners stay 0.
            If ind = 0 Then
                tBLOK.X1 = Instance.PositionX
                tBLOK.Y1 = Instance.PositionY
                tBLOK.X2 = Instance.PositionX
                tBLOK.Y2 = Instance.PositionY
                tBLOK.X3 = Instance.PositionX
                tBLOK.Y3 = Instance.PositionY
                tBLOK.X4 = Instance.PositionX
                tBLOK.Y4 = Instance.PositionY


            Else
                tBLOK = resizeBLOK(Instance, tBLOK)

            End If


            tt &= CStr(Instance.PositionX) & ", "
            tt &= CStr(Instance.PositionY) & ", "
            tt &= CStr(Instance.PositionZ) & ", "

            tt &= CStr(Instance.RotationX) & ", "
            tt &= CStr(Instance.RotationY) & ", "
            tt &= CStr(Instance.RotationZ) & ", "
            tt &= CStr(Instance.RotationW) & ", "
            tt &= CStr(Instance.Unknown1) & ", "


            tt &= CStr(Instance.LOD_Index) & ", "
            tt &= CStr(Instance.Unknown2) & ", "
            tt &= CStr(Instance.Unknown3) & ControlChars.CrLf


            ind += 1
        Next

        ' Colons keep the date free of commas, so it stays a single field. HH is the 24-hour
        ' clock.
        Dim dateT As String = DateTime.Now.ToString("yyyy:MM:dd:HH:mm:ss")

        strBLOK = FILE_NAME & ", " & WPL_Editor.CURRENT_AUTHOR & ", " & dateT & ", 128, 0, unknown" & ControlChars.CrLf
        strBLOK &= "unknown, " & WPL_Editor.CURRENT_AUTHOR & ", " & dateT & ", 7, 0, " _
                            & tBLOK.X1 & ", " & tBLOK.Y1 & ", " & tBLOK.X2 & ", " & tBLOK.Y2 & ", " _
                            & tBLOK.X3 & ", " & tBLOK.Y3 & ", " & tBLOK.X4 & ", " & tBLOK.Y4


        ' Every section is written, mostly empty, in this fixed order. The blok section holds the
        ' two lines built above.
        tt &= "end" & ControlChars.CrLf
        tt &= "cull" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "path" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "grge" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "enex" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "pick" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "cars" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "jump" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "tcyc" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "auzo" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "blok" & ControlChars.CrLf & strBLOK & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "mult" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "vnod" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "link" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "mlo+" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "2dfx" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "lodm" & ControlChars.CrLf & "end" & ControlChars.CrLf
        tt &= "slow" & ControlChars.CrLf & "end" & ControlChars.CrLf

        ' Uses the same base name as the .wpl from WriteBinaryWPL and the entry that updateGTADat
        ' adds.
        File.WriteAllText(Game.InstallFolder & WPL_Editor.EXPORT_PATH & FILE_NAME & ".ipl", tt)
    End Sub

    ''' <summary>
    ''' A linear search over the parallel lists. It returns the first name whose hash matches, or ""
    ''' when none does.
    ''' </summary>
    Public Function MLOHashToString(ByVal hash As Integer) As String
        Dim index As Integer = 0
        For Each t As Integer In ROOM_HASHES
            If hash = t Then
                Return ROOM_NAMES(index)
            End If
            index += 1
        Next

        Return ""
    End Function

    Public Sub findMLO()
        Dim files As String() = Directory.GetFiles(Game.InstallFolder & "\pc\data\maps\interiors\", "*.ide", SearchOption.AllDirectories)

        'with clear file
        File.Delete(Game.InstallFolder & "\scripts\placement\int.ini")
        ' int.ini is deleted just before this, so it is rebuilt from scratch on each run.
        Dim sW As StreamWriter = File.AppendText(Game.InstallFolder & "\scripts\placement\int.ini")
        'Write a String as a line.
        sW.WriteLine("[INTERIORS]")

        For Each ideFile As String In files
            Dim lines As String() = File.ReadAllLines(ideFile)
            Dim isMLO As Boolean = False
            Dim inRoom As Boolean = False
            Dim mloName As String = ""

            For Each Line As String In lines
                ' Section markers are compared untrimmed and case-sensitively.
                If Line = "mlo" Then isMLO = True
                If Line = "mloroomstart" Then inRoom = True

                If isMLO And Line = "end" Then
                    inRoom = False
                    isMLO = False

                End If
                If isMLO And Line = "roomend" Then
                    inRoom = False
                End If


                ' And binds tighter than Or, so inside a room every line is split, with or without
                ' commas.
                If (Line.Contains(",") And isMLO Or inRoom) Then
                    Dim ipl_items As String() = Line.Split(New [Char]() {","c})

                    If ipl_items.Length = 8 Then
                        Dim index As Integer = ideFile.LastIndexOf("\pc\data\maps\") + 1
                        mloName = ipl_items(0)
                        ' For ...\pc\data\maps\interiors\a\b.ide this writes the folder
                        ' "\pc\data\maps\interiors\a\", keeping both outer backslashes, and the
                        ' file "b.ide".
                        sW.WriteLine(ipl_items(0) & "_FOLDER=" & ideFile.Substring(index - 1, ideFile.LastIndexOf("\") + 2 - index))
                        sW.WriteLine(ipl_items(0) & "_FILE=" & IO.Path.GetFileName(ideFile))
                        ' ROOM_NAMES and ROOM_HASHES grow together and are never cleared here, so
                        ' each run adds duplicates. They must stay the same length for
                        ' MLOHashToString.
                        ROOM_NAMES.Add(ipl_items(0))
                        ROOM_HASHES.Add(Game.GenerateHash(ipl_items(0)))
                    End If

                    If inRoom And ipl_items.Length = 12 Then
                        'mlo room found
                        sW.WriteLine(mloName & "_ROOM=" & ipl_items(0).Trim())
                        ROOM_NAMES.Add(ipl_items(0))
                        ROOM_HASHES.Add(Game.GenerateHash(ipl_items(0)))
                    End If
                End If

            Next
        Next

        'close the write file
        sW.Close()
    End Sub
    Public Sub updateGTADat()

        If (File.Exists(Game.InstallFolder & "\common\data\gta.dat_backup")) Then
            File.Delete(Game.InstallFolder & "\common\data\gta.dat_backup")

        End If


        ' File.Copy without overwrite throws when the target exists, which is why the old backup
        ' is deleted first.
        File.Copy(Game.InstallFolder & "\common\data\gta.dat", Game.InstallFolder & "\common\data\gta.dat_backup")
        Game.Console.Print("Writing backup file to gta.dat_backup...")

        Dim newDAT As Collection(Of String)
        ' Lines are read from the backup copy, so gta.dat itself can be rewritten below from the
        ' collected lines.
        Dim lines As String() = File.ReadAllLines(Game.InstallFolder & "\common\data\gta.dat_backup")
        Dim iplLIST As Boolean = False
        Dim lastLine As Integer = 0
        Dim lineIndex As Integer = 0
        newDAT = New Collection(Of String)
        Dim lodFound As Boolean = False

        For Each Line As String In lines
            If Not lodFound Then
                ' lastLine ends up at the last "IPL platform" line of the first list, and the new
                ' entry goes right after it. If there is no such line, lastLine stays 0 and the
                ' entry becomes the second line.
                If Not Line.Trim() = "" And Not Line.Contains("#") Then
                    If Line.Contains("IPL platform") Then
                        iplLIST = True
                        lastLine = lineIndex
                    ElseIf Line.Contains("lod") Then
                        If iplLIST Then
                            Game.Console.Print("end " & Line)
                            iplLIST = False
                        End If

                    End If
                ElseIf Line.Trim() = "" And Not Line.Contains("#") Then
                Else
                    ' Only lines containing "#" reach this branch. The first comment after the
                    ' list ends it and freezes lastLine for the rest of the file.
                    If (Line.Contains("#") Or Line.Contains("lod")) Then
                        If iplLIST Then
                            iplLIST = False
                            lodFound = True
                        End If

                    End If
                End If
            End If

            ' This test matches the exact form inserted below, so a second run leaves gta.dat
            ' unchanged. By then the backup has already been replaced.
            If (Line.Contains(FILE_NAME & ".IPL")) Then
                Game.Console.Print("Update is not required. " & FILE_NAME & " is already in gta.dat")
                newDAT.Clear()
                Exit Sub
            End If


            newDAT.Add(Line)
            lineIndex += 1
        Next

        ' Holds one slot per original line, plus the inserted line and one spare. Slots past
        ' newDAT.Count stay Nothing.
        Dim str As [String]() = New [String](lines.Length + 1) {}
        'MODIFIED : SUPPORT FOR USING IN OTHER FOLDER THAT IS NOT IN /PC/DATA/MAPS
        If WPL_Editor.EXPORT_PATH.Contains("\common\") Then
            ' If EXPORT_PATH contains neither "\common\" nor "\pc\", no entry is inserted, but the
            ' file is still rewritten.
            Dim exp As String = WPL_Editor.EXPORT_PATH.Replace("\", "/")
            exp = exp.ToUpper()
            exp = exp.Replace("/COMMON/", "common:/")
            newDAT.Insert(lastLine + 1, "IPL " & exp & FILE_NAME & ".IPL")


        ElseIf WPL_Editor.EXPORT_PATH.Contains("\pc\") Then
            ' For example, "\pc\data\maps\custom\" becomes "IPL platform:/DATA/MAPS/CUSTOM/"
            ' followed by FILE_NAME and ".IPL". FILE_NAME keeps its case because it is appended
            ' after ToUpper.
            Dim exp As String = WPL_Editor.EXPORT_PATH.Replace("\", "/")
            exp = exp.ToUpper()
            exp = exp.Replace("/PC/", "platform:/")
            newDAT.Insert(lastLine + 1, "IPL " & exp & FILE_NAME & ".IPL")

        End If
        newDAT.CopyTo(str, 0)

        File.WriteAllLines(Game.InstallFolder & "\common\data\gta.dat", str)
        Game.Console.Print("Successfully updated GTA.dat")
        Game.Console.Print("Restart is required for your wpl to appear in game.")

    End Sub
    ''' <summary>
    ''' Reads the int.ini written by findMLO and uses only its _FOLDER lines, so room names are not
    ''' restored. ReadAllLines throws if the file is missing.
    ''' </summary>
    Public Sub loadMLO()
        Dim lines As String() = File.ReadAllLines(Game.InstallFolder & "\scripts\placement\int.ini")
        For Each Line As String In lines
            If Line.Contains("FOLDER") Then
                Dim fol As String() = Line.Split(New [Char]() {"="c})
                ' Replace strips "_FOLDER" anywhere in the key, and what remains is used as the
                ' MLO name.
                fol(0) = fol(0).Replace("_FOLDER", "")
                ROOM_NAMES.Add(fol(0))
                ROOM_HASHES.Add(Game.GenerateHash(fol(0)))
            End If

        Next
        Game.Console.Print("INTERIOR DATABASE LOADED")
    End Sub


    Public Sub WriteBinaryWPL()
        ' With no instances nothing is written, and an existing .wpl keeps its old contents.
        If inst.Count = 0 Then Exit Sub 'no need writing if no placements found

        'binary representation
        Dim wplBytes As Byte() = New Byte(System.Runtime.InteropServices.Marshal.SizeOf(wplHeader) + 48 * (wplHeader.instCount + 1)) {}
        ' The buffer above uses Marshal.SizeOf(wplHeader), which is 64 for sixteen Int32 fields, and VB
        ' array bounds are inclusive. For 2 instances it holds 64 + 48*3 + 1 = 209 bytes; the
        ' records fill 68 to 163 and the remaining bytes stay zero.
        wplHeader.ParkedCars = 0
        'in future, should write an else condition, but not today.
        Dim tempInt As Integer() = New Integer(0) {}
        tempInt(0) = wplHeader.header
        Buffer.BlockCopy(tempInt, 0, wplBytes, 0, 4)
        tempInt = New Integer(0) {}
        tempInt(0) = wplHeader.instCount
        Buffer.BlockCopy(tempInt, 0, wplBytes, 4, 4)
        tempInt = New Integer(0) {}
        tempInt(0) = wplHeader.unused1
        Buffer.BlockCopy(tempInt, 0, wplBytes, 8, 4)
        tempInt = New Integer(0) {}
        tempInt(0) = wplHeader.garageCount
        Buffer.BlockCopy(tempInt, 0, wplBytes, 12, 4)
        tempInt = New Integer(0) {}
        tempInt(0) = wplHeader.ParkedCars
        Buffer.BlockCopy(tempInt, 0, wplBytes, 16, 4)


        ' if we've got more filled out fields, then we'd no need to write this.
        For i As Integer = 4 To 48 - 1 Step 4
            ' Zeroes offsets 16 to 59. Offsets 60 to 67 keep the array's initial zeros, which
            ' completes the 68-byte header.
            tempInt = New Integer(0) {}
            tempInt(0) = 0
            Buffer.BlockCopy(tempInt, 0, wplBytes, 12 + i, 4)
        Next
        Dim j As Integer = 0

        ' wplHeader.instCount drives this loop, so it must not exceed inst.Count or inst(j) throws.
        While j < wplHeader.instCount
            Dim ist As Instance = inst(j)
            Dim tempFloat As Single() = New Single() {ist.PositionX}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j, 4)
            tempFloat = New Single() {ist.PositionY}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 4, 4)
            tempFloat = New Single() {ist.PositionZ}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 8, 4)
            tempFloat = New Single() {ist.RotationX}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 12, 4)
            tempFloat = New Single() {ist.RotationY}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 16, 4)
            tempFloat = New Single() {ist.RotationZ}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 20, 4)
            tempFloat = New Single() {ist.RotationW}
            Buffer.BlockCopy(tempFloat, 0, wplBytes, 68 + 48 * j + 24, 4)
            tempInt = New Integer(0) {}
            tempInt(0) = ist.Hash
            Buffer.BlockCopy(tempInt, 0, wplBytes, 68 + 48 * j + 28, 4)
            tempInt = New Integer(0) {}
            tempInt(0) = ist.Unknown1
            Buffer.BlockCopy(tempInt, 0, wplBytes, 68 + 48 * j + 32, 4)
            tempInt = New Integer(0) {}
            tempInt(0) = ist.LOD_Index
            Buffer.BlockCopy(tempInt, 0, wplBytes, 68 + 48 * j + 36, 4)
            tempInt = New Integer(0) {}
            tempInt(0) = ist.Unknown2
            Buffer.BlockCopy(tempInt, 0, wplBytes, 68 + 48 * j + 40, 4)
            tempInt = New Integer(0) {}
            tempInt(0) = ist.Unknown3
            Buffer.BlockCopy(tempInt, 0, wplBytes, 68 + 48 * j + 44, 4)
            j += 1
        End While

        While j < wplHeader.garageCount
            j += 1
        End While
        'and now write everything to file
        Using bw As BinaryWriter = New BinaryWriter(File.Open(Game.InstallFolder & WPL_Editor.EXPORT_PATH & FILE_NAME & ".wpl", FileMode.Create))
            ' The file was opened with FileMode.Create, so an existing file of the same name is
            ' replaced.
            For Each byt As Byte In wplBytes
                bw.Write(byt)
            Next
        End Using
    End Sub


    ' used to store the blok info
    Public Class BLOK
        ''' <summary>
        ''' Four X-Y corners. As built by resizeBLOK they run minX/minY, minX/maxY, maxX/maxY,
        ''' maxX/minY.
        ''' </summary>
        Public Signature As String = ""
        Public X1 As Single = 0.0F
        Public Y1 As Single = 0.0F
        Public X2 As Single = 0.0F
        Public Y2 As Single = 0.0F
        Public X3 As Single = 0.0F
        Public Y3 As Single = 0.0F
        Public X4 As Single = 0.0F
        Public Y4 As Single = 0.0F


        Public Sub New(Optional ByVal aX1 As Single = 0.0F, Optional ByVal aY1 As Single = 0.0F, Optional ByVal aX2 As Single = 0.0F, Optional ByVal aY2 As Single = 0.0F, Optional ByVal aX3 As Single = 0.0F, _
                       Optional ByVal aY3 As Single = 0.0F, Optional ByVal aX4 As Single = 0.0F, Optional ByVal aY4 As Single = 0.0F, Optional ByVal aSign As String = "")

            Signature = aSign
            X1 = aX1
            Y1 = aY1
            X2 = aX2
            Y2 = aY2
            X3 = aX3
            Y3 = aY3
            X4 = aX4
            Y4 = aY4

        End Sub
    End Class


    ' used to store the instance info
    Public Class Instance
        ''' <summary>
        ''' The fields follow the order of one 48-byte record in the binary file.
        ''' </summary>
        Public PositionX As Single

        Public PositionY As Single

        Public PositionZ As Single

        Public RotationX As Single

        Public RotationY As Single

        Public RotationZ As Single

        Public RotationW As Single

        Public Hash As Integer

        Public Unknown1 As Integer

        Public LOD_Index As Integer

        Public Unknown2 As Integer

        Public Unknown3 As Integer

        Public Sub New()
        End Sub
    End Class


    ' WPLFileHeader: informations of the binary data file
    Public Structure WPLFileHeader
        'the start
        Public header As Integer            '30 77 bc df (FEATFACE) 
        ''' <summary>
        ''' This structure is sixteen Int32 fields, 64 bytes, while the header read and written is
        ''' 68 bytes, so it does not map the header byte for byte.
        ''' </summary>
        Public instCount As Integer         'instance counts (71)
        Public unused1 As Integer           '00 00 00 00 
        Public garageCount As Integer       'garage counts (00)
        Public ParkedCars As Integer        'parked car counts (00)
        Public Cull As Integer              'cull counts (1)
        Public unused2 As Integer           '00 00 00 00 
        Public unused3 As Integer           '00 00 00 00 
        Public strBig As Integer            'big string
        Public lodCull As Integer           'lod cull zone?
        Public Zone As Integer              'new zone ID
        Public unused4 As Integer           '00 00 00 00
        Public unused5 As Integer           '00 00 00 00
        Public unused6 As Integer           '00 00 00 00
        Public unused7 As Integer           '00 00 00 00
        Public Blok As Integer              'block area?
    End Structure
End Module
