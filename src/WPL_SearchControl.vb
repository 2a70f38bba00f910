' A console-driven search script spreads a scan of placement files over game ticks, handling one
' entry of the shared files array per tick and using currentFile as its cursor. At construction it
' binds the quat, search and i console commands. It also either builds the interiors database with
' findMLO or loads it with loadMLO, depending on whether int.ini exists. Each hit is added to
' WPL_USED and may be logged to search.txt. When the array is used up, any pending world-database
' build is finished. A module keeps parallel collections of spawned vehicles and their parked-car
' records.
Imports System.Collections.ObjectModel
Imports GTA

'This class is a script media that may be used to continuiusly do stuff that is cannot be done in main game thread (where search routine is called)

Public Class WPL_SearchControl
    Inherits Script

    ''' <summary>
    ''' Acts only when exactly one parameter is given and it is numeric; any other input is ignored
    ''' without a message.
    ''' </summary>
    Public Sub setI(e As ParameterCollection)
        If e.Count = 1 Then
            If IsNumeric(e(0)) Then
                IntValue = e(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Needs exactly four parameters. The loop stops at the first non-numeric one, so isOK stays
    ''' True only when all four are numeric.
    ''' </summary>
    Public Sub quat(e As ParameterCollection)
        If e.Count = 4 Then
            Dim isOK As Boolean = False
            For Each x In e
                If IsNumeric(x) Then
                    isOK = True
                Else
                    isOK = False
                    Exit For
                End If
            Next
            If isOK Then
                ' SELECTED must index an existing entry of OBJECTS, and that object must still
                ' exist in the game, before its quaternion is set from the four values in the
                ' order given.
                If OBJECTS.Count > SELECTED AndAlso Game.Exists(OBJECTS(SELECTED)) Then
                    GTA.Native.[Function].Call("SET_OBJECT_QUATERNION", OBJECTS(SELECTED), Single.Parse(e(0)), Single.Parse(e(1)), Single.Parse(e(2)), Single.Parse(e(3)))
                    Game.Console.Print("quat ok")
                End If

            End If

        End If

    End Sub

    Public Sub New()
        BindConsoleCommand("quat", AddressOf quat)
        BindConsoleCommand("search", AddressOf searchNow)
        BindConsoleCommand("i", AddressOf setI)

        ' The presence of int.ini decides between building the interiors database and loading it.
        If Not IO.File.Exists(Game.InstallFolder & "\scripts\placement\int.ini") Then
            findMLO()
            Game.Console.Print("Successfully created interiors database...")
        Else
            loadMLO()
        End If
    End Sub

    Private Sub SearchControl_Tick(sender As Object, e As EventArgs) Handles Me.Tick
        Dim found As Integer = 0
        ' While SEARCH_STATE is set, the tick does nothing and keeps the cursor where it is.
        If SEARCH_STATE Then Return
        If files.Length > currentFile Then 'READ IS STILL LOADING THEN ...

            Dim WPLF As String = files(currentFile)

            ' A Nothing entry aborts the whole scan: the remaining names are printed with their
            ' indexes for diagnosis, and the list and cursor are reset.
            If WPLF Is Nothing Then
                Game.Console.Print("Error : " & files.Length & " : " & currentFile)
                For Each s As String In files
                    If s <> Nothing Then Game.Console.Print(s & " : " & Array.IndexOf(files, s))
                Next
                files = {}
                currentFile = 0
                Return
            End If

            Dim shortName As String = IO.Path.GetFileName(WPLF)
            Dim blokName As String = shortName.Substring(0, shortName.LastIndexOf("."))
            If INIT_BLOK_DATABASE Then
                debugThis("Creating world database. Reading..." & blokName, "", False)
            End If

            If Not SEARCH_STATE Then 'WHEN SEARCH IS IN PLACE...
                ' With no hash set, SEARCH_TYPE picks the search. Type 2 also needs BLOK_CURRENT
                ' to be a valid index into BLOCKS. Any other type leaves found at 0, so the file
                ' is skipped.
                If SEARCH_HASH = Nothing Then
                    If SEARCH_TYPE = 1 Then
                        found = searchWPL(WPLF, SEARCH_HASH, SEARCH_POS, SEARCH_DIST, False)
                    ElseIf SEARCH_TYPE = 2 Then
                        If BLOCKS.Count > BLOK_CURRENT Then
                            found = searchWPL(WPLF, SEARCH_HASH, SEARCH_POS, SEARCH_DIST, True)
                        End If
                    End If
                Else
                    found = searchWPL(WPLF, SEARCH_HASH, Nothing, 50.0F, False)
                End If

                If found > 0 Then
                    WPL_USED.Add(WPLF)
                    If Not SHADOW_COPY Then
                        IO.File.AppendAllLines(Game.InstallFolder & "\scripts\placement\search.txt", {"FOUND: " & found & " in " & WPLF})
                    End If
                    If SHADOW_COPY And LOADED_OBJECTS.Count > 0 Then
                        Game.Console.Print(" You are editing: " & WPLF)
                    End If
                    ' In single-hit mode the list is emptied and the cursor set to 0. The
                    ' increment below then makes it 1, and 0 <= 1 clears the delay flag on this
                    ' same tick.
                    If Not SEARCH_MULTIPLE Then
                        Game.Console.Print("FOUND AN ITEM IN: " & WPLF & ". STOPPING SEARCH.")
                        files = {}
                        currentFile = 0
                    End If
                End If

                currentFile = currentFile + 1
            End If

            If files.Length <= currentFile Then
                DELAY_DELAYED_LOADING = False 'REMOVE DELAYLING WHEN SEARCH IS ENDED

            End If
        Else
            ' Reached once every file has been processed. The database finish below runs a single
            ' time because INIT_BLOK_DATABASE is reset afterwards.
            files = {}

            If INIT_BLOK_DATABASE Then
                If LOADED_BLOKS.Count > 0 Then
                    Game.Console.Print("World database successfully created!")
                    debugThis("World database successfully created!", "", False)
                End If
                LOADED_BLOKS.Clear()
                loadWorldPlacements()
                INIT_BLOK_DATABASE = False


            End If
        End If

    End Sub


End Class

Module WPL_Vehicle
    Public VEHICLE_MODEL As String = "MANANA"
    ''' <summary>
    ''' VEHICLES, VEH_POS, VEH_MODELS and WPL_OUT_CARS are appended together by addVehicle, so one
    ''' index refers to the same vehicle in each.
    ''' </summary>
    Public VEHICLES As New Collection(Of Vehicle)
    Public WPL_OUT_CARS As New Collection(Of WPL_ParkedCars.ParkedCars)
    Public VEH_POS As New Collection(Of Vector3)
    Public VEH_MODELS As New Collection(Of String)

    Public Function addVehicle(Optional Position As Vector3 = Nothing, Optional Rotation As Quaternion = Nothing, Optional modelHash As Integer = Nothing, Optional Name As String = "") As Boolean
        ' The vehicle is created from Name, not modelHash. If creation fails, nothing is recorded
        ' and the function returns False.
        Dim V As Vehicle = World.CreateVehicle(Name, Position)
        If Game.Exists(V) Then
            V.RotationQuaternion = Rotation
            VEH_MODELS.Add(Name)
            VEH_POS.Add(Position)
            VEHICLES.Add(V)

            Dim park As WPL_ParkedCars.ParkedCars

            ' Only X, Y and Z of the rotation are copied, read back from the spawned vehicle.
            ' modelHash is stored as given.
            park.Hash = modelHash
            park.PositionX = Position.X
            park.PositionY = Position.Y
            park.PositionZ = Position.Z
            park.RotationX = V.RotationQuaternion.X
            park.RotationY = V.RotationQuaternion.Y
            park.RotationZ = V.RotationQuaternion.Z
            park.Unknown1 = Nothing
            park.Unknown2 = Nothing
            park.Unknown3 = Nothing
            park.Unknown4 = Nothing
            park.Unknown5 = Nothing
            park.Unknown6 = Nothing
            park.Unknown7 = Nothing

            WPL_OUT_CARS.Add(park)
            Return True
        End If
        Return False

    End Function

End Module
