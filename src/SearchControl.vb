' Console-driven search that walks the shared files array one entry per tick, so the work is
' spread across frames rather than done in a single pass. At startup it registers the "search"
' command and then builds the interiors database if int.ini is absent, or loads it otherwise. The
' search criteria, the file list and the index are module state that searchNow and other modules
' set up before the tick runs. Each hit is recorded in WPL_USED and appended to search.txt. When
' the list runs out, delayed loading is switched off and any world-database build is reported as
' finished.
Imports GTA
Imports System.Windows.Forms
Imports System
Imports System.Math
Imports System.IO
Imports GTA.Native


Imports WPL_tool.WPL_Editor
Imports WPL_tool.WPL_InOut
Imports WPL_tool.Common
Imports WPL_tool.WPL_Cam


Public Class SearchControl
    Inherits GTA.Script
    Public Sub New()

        BindConsoleCommand("search", AddressOf searchNow)

        ' The presence of int.ini decides between rebuilding the interiors database with findMLO
        ' and loading the existing one with loadMLO.
        If Not File.Exists(Game.InstallFolder & "\scripts\placement" & "\int.ini") Then
            findMLO()
            Game.Console.Print("Successfully created interiors database...")
        Else
            loadMLO()
        End If
    End Sub


    Private Sub SearchControl_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick


        Dim tFOUND As Integer = 0
        If files.Length > currentFile Then
            Dim currentFileName As String = files(currentFile)
            ' A Nothing entry stops the search. The non-null entries are printed with their
            ' indexes, then the list and the index are reset.
            If currentFileName Is Nothing Then
                Game.Console.Print("Error : " & files.Length & " : " & currentFile)
                For Each f As String In files
                    If f <> Nothing Then
                        Game.Console.Print(f & " : " & Array.IndexOf(files, f))
                    End If
                Next
                files = {}
                currentFile = 0
                Exit Sub
            End If
            Dim filename As String = IO.Path.GetFileName(currentFileName)
            ' Keeps the name up to the last dot, so "area.wpl" gives "area".
            Dim blokName As String = filename.Substring(0, filename.LastIndexOf("."))

            If INIT_BLOK_DATABASE Then
                debugThis("Creating world database. Reading..." & blokName, "")
            End If

            ' Matching, and the advance to the next file, happen only while SEARCH_STATE is False.
            ' Otherwise the same file waits for a later tick.
            If SEARCH_STATE = False Then

                'this routine is activated only when searching criteria has been saved to Search Variables (see searchNow)
                If SEARCH_HASH = 0 Then
                    ' looking for blok
                    If SEARCH_TYPE = 1 Then
                        ' Type 2 runs only when BLOCKS has an entry at BLOK_CURRENT, and it passes
                        ' True as the last argument. Type 1 passes False.
                        tFOUND = searchWPL(currentFileName, SEARCH_HASH, SEARCH_POS, SEARCH_DIST, False)
                    ElseIf SEARCH_TYPE = 2 Then
                        If BLOCKS.Count > BLOK_CURRENT Then
                            tFOUND = searchWPL(currentFileName, SEARCH_HASH, SEARCH_POS, SEARCH_DIST, True)
                        End If
                    End If
                Else
                    ' looking for HASH
                    tFOUND = searchWPL(currentFileName, SEARCH_HASH, Nothing, 50, False)

                End If

                ' tFOUND holds the match count that searchWPL returned for this file.
                If tFOUND > 0 Then

                    WPL_USED.Add(currentFileName)

                    File.AppendAllLines(Game.InstallFolder & "\scripts\placement" & "\search.txt", {"FOUND: " & tFOUND & " in " & currentFileName})


                    If SHADOW_COPY And LOADED_OBJECTS.Count > 0 Then
                        Game.Console.Print(" You are editing: " & currentFileName)
                    End If

                    Game.Console.Print("DELAYED SEARCH ON")
                    ' A single search empties the list at the first hit. The increment below then
                    ' sets currentFile to 1, and 0 <= 1 ends delayed loading on this same tick.
                    If SEARCH_MULTIPLE = False Then
                        files = {}
                        currentFile = 0

                    End If
                End If
                currentFile += 1
            End If

            If files.Length <= currentFile Then
                DELAY_DELAYED_LOADING = False
            End If
        Else
            ' Once every file is consumed, the list is emptied. A pending world-database build is
            ' marked done, and it is reported only if any blocks were loaded.
            files = {}
            If INIT_BLOK_DATABASE Then
                If LOADED_BLOKS.Count > 0 Then
                    Game.Console.Print("World database successfully created!")
                    debugThis("World database successfully created!", "")
                End If

                INIT_BLOK_DATABASE = False
            End If
        End If
    End Sub
End Class
