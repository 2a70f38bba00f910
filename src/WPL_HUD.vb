' Drives a mouse-controlled, three-level browser over map data under the game's
' pc\data\maps\<ROOT_FOLDER> directory. Level 0 lists subfolders, level 1 lists the .ide files in
' the chosen folder, and level 2 lists the first comma-separated field of each line in the chosen
' file. loadFolders, InitMenu and loadItems each rebuild the shared menu collection and set
' MENU_DEPTH and MENU_ID. watchMenu reads the mouse on each call and, on a left-click, calls the
' loader for the next level or passes the chosen name to setModel. LOADED_OBJECTS holds the full
' item list, SEL_ITEM is the offset of the visible rows into it, and drawObjectInfo separately
' shows the model name of the SELECTED object.
Imports GTA
Imports GTA.ParameterCollection
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Drawing

Module WPL_HUD
    ''' <summary>
    ''' Rows currently shown; every loader clears and refills it, and watchMenu indexes it with
    ''' MENU_ID.
    ''' </summary>
    Public menu As New Collection(Of DrawString)
    Public MENU_ID As Integer = 0
    Public MENU_ON As Boolean = False
    ''' <summary>
    ''' 0 is the folder list, 1 the .ide file list and 2 the item list; watchMenu picks the click
    ''' action from it.
    ''' </summary>
    Public MENU_DEPTH As Integer = 0
    ''' <summary>
    ''' Offset into LOADED_OBJECTS of the first visible row at depth 2.
    ''' </summary>
    Public SEL_ITEM As Integer = 0
    ''' <summary>
    ''' Last seen left-button state, so a held click triggers only one action.
    ''' </summary>
    Public MOUSE_DOWN As Boolean = False

    ''' <summary>
    ''' Lists the .ide files in ROOT_FOLDER\CURRENT_FOLDER as level 1; the folder must exist or
    ''' Directory.GetFiles throws.
    ''' </summary>
    Public Sub InitMenu()
        MENU_ID = 0
        MENU_DEPTH = 1
        menu.Clear()

        ' "_" is the single row loadFolders shows when the root has no subfolders; turning it into
        ' an empty name makes the path point at the root itself.
        If CURRENT_FOLDER = "_" Then
            CURRENT_FOLDER = ""
        End If

        Dim files() As String = Directory.GetFiles(Game.InstallFolder & "\pc\data\maps\" & ROOT_FOLDER & "\" & CURRENT_FOLDER & "\", "*.ide", SearchOption.TopDirectoryOnly)
        Game.Console.Print("OK")
        If files.Length > 0 Then
            For Each file As String In files
                Dim temps As String = IO.Path.GetFileName(file)
                If temps.Contains(".") Then
                    ' Keeps the text before the first dot, so "a.ide" shows as "a"; loadItems
                    ' appends ".ide" again to find the file.
                    temps = temps.Split("."c)(0)
                End If
                menu.Add(New DrawString)
                menu.Item(menu.Count - 1).Text = temps
            Next
            Game.Console.Print("OK1")
        Else
            ' With no files the menu holds one "EMPTY" row, so MENU_ID 0 still indexes a row.
            menu.Add(New DrawString)
            menu.Item(menu.Count - 1).Text = "EMPTY"
            Game.Console.Print("OK3")
            Exit Sub
        End If


    End Sub

    ''' <summary>
    ''' Builds level 0 from the subfolders of ROOT_FOLDER, listing at most 11; if the root is
    ''' missing, the menu and depth are left as they were.
    ''' </summary>
    Public Sub loadFolders()

        If Not Directory.Exists(Game.InstallFolder & "\pc\data\maps\" & ROOT_FOLDER) Then
            Game.Console.Print(ROOT_FOLDER & " DOESNT EXIST")
            Exit Sub
        End If


        Game.Console.Print("loading : " & ROOT_FOLDER)

        Dim folders = Directory.GetDirectories(Game.InstallFolder & "\pc\data\maps\" & ROOT_FOLDER)


        If folders.Length = 0 Then
            Game.Console.Print("folder: " & ROOT_FOLDER & " is empty")
            menu.Clear()
            menu.Add(New DrawString)
            menu.Item(menu.Count - 1).Text = "_"
            MENU_DEPTH = 0
            MENU_ID = 0
            LOADED_OBJECTS.Clear()
            Exit Sub
        End If

        Dim i As Integer = 0

        menu.Clear()
        MENU_DEPTH = 0
        MENU_ID = 0
        LOADED_OBJECTS.Clear()
        For i = 0 To folders.Length - 1

            If folders(i).Contains("\") Then
                Dim temps As String = IO.Path.GetFileName(folders(i))
                If menu.Count < 11 Then
                    menu.Add(New DrawString)
                    menu.Item(menu.Count - 1).Text = temps
                End If
            End If

        Next

        If menu.Count = 0 Then
            menu.Add(New DrawString)
            menu.Item(menu.Count - 1).Text = "EMPTY"

        End If


    End Sub

    ''' <summary>
    ''' Reads the file named by the highlighted row and replaces the menu with level 2 only if that
    ''' file exists and has lines.
    ''' </summary>
    Public Sub loadItems()
        If Not File.Exists(Game.InstallFolder & "\pc\data\maps\" & ROOT_FOLDER & "\" & CURRENT_FOLDER & "\" & menu.Item(MENU_ID).Text & ".ide") Then
            Exit Sub
        End If
        Dim lines() As String = File.ReadAllLines(Game.InstallFolder & "\pc\data\maps\" & ROOT_FOLDER & "\" & CURRENT_FOLDER & "\" & menu.Item(MENU_ID).Text & ".ide")

        If lines.Length = 0 Then
            Exit Sub
        End If

        Dim i As Integer = 0
        Dim tempstr As String = ""
        menu.Clear()
        MENU_DEPTH = 2
        MENU_ID = 0

        LOADED_OBJECTS.Clear()

        For i = 0 To lines.Length - 1

            ' Lines without a comma are skipped; for the others the first field is kept, e.g.
            ' "abc,1,2" gives "abc".
            If lines(i).Contains(",") Then
                tempstr = lines(i).Split(","c)(0)
                ' LOADED_OBJECTS keeps every distinct name in file order, but only the first 11
                ' become rows; watchMenu scrolls the rest into view.
                If Not LOADED_OBJECTS.Contains(tempstr) Then
                    LOADED_OBJECTS.Add(tempstr)

                    If menu.Count < 11 Then
                        menu.Add(New DrawString)
                        menu.Item(menu.Count - 1).Text = tempstr
                        Game.Console.Print("ADDED " & tempstr)
                    End If
                End If


            End If

        Next
        If menu.Count = 0 Then
            menu.Add(New DrawString)
            menu.Item(menu.Count - 1).Text = "EMPTY"
        End If

    End Sub


    ''' <summary>
    ''' Called repeatedly while the menu is on; it handles one wheel step, repaints the depth-2 rows
    ''' and acts on clicks.
    ''' </summary>
    Public Sub watchMenu()
        If MENU_ON = False Then
            Exit Sub
        End If

        If menu.Count > 0 Then
            ' A positive wheel value moves the highlight down; getMouseWheel is read a second time
            ' only when the first read is not positive.
            If getMouseWheel() > 0 Then
                ' The list scrolls only when the highlight was already on the last row, which is
                ' checked before MENU_ID moves; SEL_ITEM stops at LOADED_OBJECTS.Count - 1.
                If MENU_DEPTH = 2 AndAlso MENU_ID + 1 >= menu.Count Then
                    If SEL_ITEM + 1 < LOADED_OBJECTS.Count Then
                        SEL_ITEM += 1
                    End If
                End If
                If MENU_ID + 1 < menu.Count Then
                    MENU_ID += 1
                End If

            ElseIf getMouseWheel() < 0 Then
                If MENU_DEPTH = 2 AndAlso MENU_ID - 1 < 0 Then
                    If SEL_ITEM - 1 >= 0 Then
                        SEL_ITEM -= 1
                    End If
                End If
                If MENU_ID - 1 >= 0 Then
                    MENU_ID -= 1
                End If


            End If

            ' Row i shows LOADED_OBJECTS(SEL_ITEM + i), or "_" past the end; e.g. with 12 names,
            ' SEL_ITEM 3 and 11 rows, rows 0-8 get names 3-11 and rows 9-10 get "_".
            If MENU_DEPTH = 2 And MENU_ON = True Then
                For i As Integer = 0 To menu.Count - 1
                    If LOADED_OBJECTS.Count > SEL_ITEM + i Then
                        menu.Item(i).Text = LOADED_OBJECTS.Item(SEL_ITEM + i)
                    Else
                        menu.Item(i).Text = "_"
                    End If

                Next
            End If

            If (Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Left) = True) Then

                If MOUSE_DOWN = False Then
                    MOUSE_DOWN = True
                    ' A click at depth 0 opens the folder, at depth 1 opens the file, and at depth
                    ' 2 hands the row's name to setModel.
                    If MENU_DEPTH = 0 Then
                        CURRENT_FOLDER = menu.Item(MENU_ID).Text

                        InitMenu()

                        MENU_DEPTH = 1
                    ElseIf MENU_DEPTH = 1 Then
                        loadItems()
                    ElseIf MENU_DEPTH = 2 Then
                        setModel(New GTA.ParameterCollection(New String() {menu.Item(MENU_ID).Text}))
                    End If
                End If

            Else
                MOUSE_DOWN = False
            End If
            ' There is no edge check here, so the folder list is rebuilt on every call while the
            ' right button is held; it also clears SELECTED and the scroll offset.
            If (Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Right) = True) Then

                MENU_DEPTH = 0
                MENU_ID = 0
                SEL_ITEM = 0
                SELECTED = 0

                loadFolders()
            End If
        End If


    End Sub

    Public Sub addMenuItem(str As String)
        Dim text As New DrawString
        text.Text = str
        menu.Add(text)

    End Sub

    Public Sub drawObjectInfo()

        ' OBJECTS, OBJ_POS and MODELS are used as parallel lists, so nothing is drawn unless their
        ' counts match and SELECTED is below that count.
        If OBJECTS.Count > SELECTED And OBJ_POS.Count = OBJECTS.Count And MODELS.Count = OBJECTS.Count Then
            ' The text scale comes from the screen-percent form of the point at half width and
            ' height/1.3 (831 px on a 1080-line screen), divided by 3.
            Dim screenpos = DrawString.ScreenPositionToScreenPercent(CInt(Game.Resolution.Width / 2), CInt(Game.Resolution.Height / 1.3))


            MODELINFO.PositionX = CInt(Game.Resolution.Width / 2)
            MODELINFO.CentreText = True
            MODELINFO.PositionY = 50
            MODELINFO.Background = True
            MODELINFO.BackColor = Color.Black
            ' Keeps the black colour but sets alpha to 100 of 255, so the backing is see-through.
            MODELINFO.BackColor = Color.FromArgb(100, MODELINFO.BackColor.R, MODELINFO.BackColor.G, MODELINFO.BackColor.B)
            MODELINFO.Font = GTA.Font.ChaletLondon
            MODELINFO.TextScaleWidth = screenpos.X / 3
            MODELINFO.TextScaleHeight = screenpos.Y / 3

            MODELINFO.Text = "Selected: " & MODELS.Item(SELECTED)
            MODELINFO.DrawText()
        End If

    End Sub
End Module
