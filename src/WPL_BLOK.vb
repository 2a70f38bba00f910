' Lets the user mark rectangular areas ("blocks") on the map, stores them in BLOCKS, tests whether
' a position lies inside one, and shows or removes them with spheres. BLOK_EDIT is the working
' rectangle. BLOK_AREA_CURRENT_POINT counts key presses toward it, and BLOK_CURRENT picks the
' stored block that ShowBlock, removeBlock and the search work on. Two presses of key 4 complete
' an area. The first fixes one corner, and the second fixes the opposite corner, from which
' setBLOKPos derives the other two.
Imports GTA
Imports GTA.Native
Imports System
Imports System.Math
Imports Microsoft.Win32

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.ObjectModel

Imports WPL_tool.WPL_Cam
Imports WPL_tool.WPL_Editor
Imports WPL_tool.WPL_InOut
Imports WPL_tool.Common
Module WPL_BLOK
    Public BLOK_AREA_DEFINITION_IN_PROGRESS As Boolean = False
    ''' <summary>
    ''' Index of the next corner to place: 0 for the first press, 1 for the second.
    ''' </summary>
    Public BLOK_AREA_CURRENT_POINT As Integer = 0
    Public BLOK_CURRENT As Integer = 0
    ''' <summary>
    ''' Holds one camera position per press. Its count decides how many checkpoint markers
    ''' watchBLOKEditing draws.
    ''' </summary>
    Public BLOK_AREA As New Collection(Of GTA.Vector3)
    Public BLOK_EDIT As New BLOK(0, 0, 0, 0, 0, 0, 0, 0, "")
    ''' <summary>
    ''' Latch that makes a held key 4 count as a single press until it is released.
    ''' </summary>
    Public BLOCK_SET_DOWN As Boolean = False

    ''' <summary>
    ''' Collapses all four corners onto the camera's X/Y, which gives a zero-size rectangle to start
    ''' a new area from.
    ''' </summary>
    Public Sub defineBLOKArea()
        BLOK_EDIT.X1 = Game.CurrentCamera.Position.X
        BLOK_EDIT.Y1 = Game.CurrentCamera.Position.Y
        BLOK_EDIT.X2 = Game.CurrentCamera.Position.X
        BLOK_EDIT.Y2 = Game.CurrentCamera.Position.Y
        BLOK_EDIT.X3 = Game.CurrentCamera.Position.X
        BLOK_EDIT.Y3 = Game.CurrentCamera.Position.Y
        BLOK_EDIT.X4 = Game.CurrentCamera.Position.X
        BLOK_EDIT.Y4 = Game.CurrentCamera.Position.Y
        debugThis("DEFINED BLOK AREA", "")
    End Sub

    ''' <summary>
    ''' ID 0 sets corner 1. ID 1 takes the point as the opposite corner and builds an axis-aligned
    ''' rectangle. For example, (0,0) then (10,5) gives corners (0,0), (10,0), (10,5), (0,5). Any
    ''' other ID changes nothing.
    ''' </summary>
    Public Sub setBLOKPos(ByVal ID As Integer, ByVal X As Decimal, ByVal Y As Decimal)
        Select Case ID
            Case 0
                BLOK_EDIT.X1 = X
                BLOK_EDIT.Y1 = Y
            Case 1
                BLOK_EDIT.X2 = X
                BLOK_EDIT.Y2 = BLOK_EDIT.Y1
                BLOK_EDIT.X3 = X
                BLOK_EDIT.Y3 = Y
                BLOK_EDIT.X4 = BLOK_EDIT.X1
                BLOK_EDIT.Y4 = Y
        End Select

    End Sub

    Public Function checkBLOKArea(ByVal tB As BLOK, ByVal Pos As GTAVector.GTAVector3) As Boolean
        ' The corners take Pos.Z only to fill the vector; the test below uses X and Y alone.
        Dim corner1 As New Vector3(tB.X1, tB.Y1, Pos.Z)
        Dim corner2 As New Vector3(tB.X2, tB.Y2, Pos.Z)
        Dim corner3 As New Vector3(tB.X3, tB.Y3, Pos.Z)
        Dim corner4 As New Vector3(tB.X4, tB.Y4, Pos.Z)

        Dim SwapH As Vector3
        Dim SwapV As Vector3

        ' For corners laid out by setBLOKPos, these two swaps leave corner1 at the smallest X and Y
        ' and corner3 at the largest, so width and height are not negative.
        If corner1.Y > corner3.Y Then 'horizontal swap
            SwapH = corner1
            SwapV = corner3
            corner1 = corner4
            corner3 = corner2
            corner4 = SwapH
            corner2 = SwapV
        End If

        ' Trace with (10,5) placed first and (0,0) second. The first swap moves corner1 to (10,0)
        ' and corner3 to (0,5). This swap then moves them to (0,0) and (10,5), giving width 10 and
        ' height 5.
        If corner3.X < corner1.X Then 'vertical swap
            SwapH = corner1
            SwapV = corner3
            corner1 = corner2
            corner3 = corner4
            corner2 = SwapH
            corner4 = SwapV
        End If

        ' Rectangle holds integers, so the corners are rounded. Contains includes the left and top
        ' edges but excludes the right and bottom ones. With a 0..10 block, X 10, or X 9.6 once
        ' CInt rounds it to 10, falls outside.
        Dim area As New Rectangle(corner1.X, corner1.Y, corner3.X - corner1.X, corner3.Y - corner1.Y)
        Dim isInside As Boolean = area.Contains(CInt(Pos.X), CInt(Pos.Y))
        If isInside = False Then
            Return False
        End If
        Return True
    End Function

    Public Sub watchBLOKEditing()

        If Game.isKeyPressed(Keys.D4) Then
            If BLOCK_SET_DOWN = False Then
                ' Only two presses are accepted per area; a third press before the reset is
                ' ignored.
                If BLOK_AREA_CURRENT_POINT + 1 <= 2 Then

                    BLOK_AREA.Add(Game.CurrentCamera.Position)
                    ' The corners come from EDITED_POS, not the camera. The camera position only
                    ' feeds BLOK_AREA for the markers.
                    setBLOKPos(BLOK_AREA_CURRENT_POINT, EDITED_POS.X, EDITED_POS.Y)
                    BLOK_AREA_CURRENT_POINT += 1
                    If BLOK_AREA_CURRENT_POINT = 2 Then

                        ' The first completed area is appended. After that, each completed area
                        ' overwrites the entry at BLOK_CURRENT instead of adding one.
                        If BLOCKS.Count = 0 Then
                            BLOCKS.Add(BLOK_EDIT)
                        Else
                            BLOCKS(BLOK_CURRENT) = BLOK_EDIT
                        End If
                        ' The stored block keeps its corners; later edits go to a copy of it.
                        BLOK_EDIT = New BLOK(BLOK_EDIT.X1, BLOK_EDIT.Y1, BLOK_EDIT.X2, BLOK_EDIT.Y2, BLOK_EDIT.X3, BLOK_EDIT.Y3, BLOK_EDIT.X4, BLOK_EDIT.Y4, BLOK_EDIT.Signature)

                        ' Clearing BLOK_AREA removes the markers and makes the next press start a
                        ' new first corner.
                        BLOK_AREA_CURRENT_POINT = 0
                        BLOK_AREA.Clear()
                        debugThis("BLOK area defined...: " & BLOCKS.Count - 1, "")
                    End If
                End If
                BLOCK_SET_DOWN = True
            End If
        Else
            If Game.isKeyPressed(Keys.D4) = False Then
                BLOCK_SET_DOWN = False
            End If
        End If

        ' Backspace abandons the current area: the corners collapse onto the camera and the next
        ' press counts as the first corner.
        If Game.isKeyPressed(Keys.Back) Then

            BLOK_AREA.Clear()
            defineBLOKArea()
            BLOK_AREA_CURRENT_POINT = 0
        End If

        ' watchBLOKEditing clears BLOK_AREA when it reaches two points, so with only this code
        ' filling it, just the first marker shows between presses.
        If BLOK_AREA.Count > 0 Then
            If BLOK_AREA.Count >= 1 Then
                Native.Function.Call("DRAW_CHECKPOINT", BLOK_EDIT.X1, BLOK_EDIT.Y1, EDITED_POS.Z, 1.0, 10, 200, 10)
            End If

            If BLOK_AREA.Count >= 2 Then
                Native.Function.Call("DRAW_CHECKPOINT", BLOK_EDIT.X2, BLOK_EDIT.Y2, EDITED_POS.Z, 1.0, 10, 12, 10)
            End If

            If BLOK_AREA.Count >= 3 Then
                Native.Function.Call("DRAW_CHECKPOINT", BLOK_EDIT.X3, BLOK_EDIT.Y3, EDITED_POS.Z, 1.0, 211, 200, 10)
            End If
            If BLOK_AREA.Count >= 4 Then
                Native.Function.Call("DRAW_CHECKPOINT", BLOK_EDIT.X4, BLOK_EDIT.Y4, EDITED_POS.Z, 1.0, 10, 200, 211)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Selects a block by index, moves the camera near it, and marks its four corners with spheres
    ''' at the camera's ground height. The corners are green, red, blue and white, in corner order.
    ''' </summary>
    Public Sub ShowBlock(ByVal e As GTA.ParameterCollection)
        If e.Count = 0 Then
            Exit Sub
        End If
        Game.Console.Print("BLOCKS: " & BLOCKS.Count)
        Dim blockIndex As Integer
        ' Missing, non-numeric or out-of-range indexes return silently; only the block count has
        ' been printed by then.
        If Not Integer.TryParse(e(0), blockIndex) Then Exit Sub
        If BLOCKS.Count <= blockIndex Or blockIndex < 0 Then Exit Sub
        Dim firstCorner As Vector2
        BLOK_CURRENT = blockIndex
        If SPHERES.Count > 0 Then
            For Each s As Integer In SPHERES
                Native.Function.Call("REMOVE_SPHERE", s)
            Next
            SPHERES.Clear()
            
        End If

        firstCorner = New Vector2(BLOCKS(blockIndex).X1, BLOCKS(blockIndex).Y1)
        
        ' The camera teleports only when it is more than 50 units from corner 1 in the X/Y plane.
        If Vector2.Distance(New Vector2(Game.CurrentCamera.Position.X, Game.CurrentCamera.Position.Y), firstCorner) > 50 Then
            Dim tPos As New Vector3(firstCorner.X, firstCorner.Y, 50)
            WPL_Cam.teleportCamToObject(tPos.ToGround)
        End If
        ' The label comes from WPL_USED at the same index, so the block and file lists are read as
        ' parallel.
        If WPL_USED.Count > blockIndex Then debugThis("SHOWING : " & WPL_USED(blockIndex), "")

        ' Sphere handles are kept in SPHERES so that the next ShowBlock or hideAllBlocks call can
        ' remove them.
        SPHERES.Add(Native.Function.Call(Of Integer)("ADD_SPHERE", BLOCKS(blockIndex).X1, BLOCKS(blockIndex).Y1, Game.CurrentCamera.Position.ToGround.Z, 0.5, 0, 255, 0))

        SPHERES.Add(Native.Function.Call(Of Integer)("ADD_SPHERE", BLOCKS(blockIndex).X2, BLOCKS(blockIndex).Y2, Game.CurrentCamera.Position.ToGround.Z, 0.5, 255, 0, 0))

        SPHERES.Add(Native.Function.Call(Of Integer)("ADD_SPHERE", BLOCKS(blockIndex).X3, BLOCKS(blockIndex).Y3, Game.CurrentCamera.Position.ToGround.Z, 0.5, 0, 0, 255))

        SPHERES.Add(Native.Function.Call(Of Integer)("ADD_SPHERE", BLOCKS(blockIndex).X4, BLOCKS(blockIndex).Y4, Game.CurrentCamera.Position.ToGround.Z, 0.5, 255, 255, 255))

        debugThis("BLOK " & blockIndex & " VISIBLE", "")


    End Sub

   
    ''' <summary>
    ''' The parameters are ignored; the block removed is BLOK_CURRENT. For example, with 3 blocks
    ''' and current 2, block 2 goes and current becomes 1. At current 0 the index stays 0 and now
    ''' points at the former block 1.
    ''' </summary>
    Public Sub removeBlock(ByVal e As GTA.ParameterCollection)

        If BLOCKS.Count > BLOK_CURRENT Then
            ' The spheres go first, since they may mark the block being removed.
            hideAllBlocks()
            BLOCKS.RemoveAt(BLOK_CURRENT)
            If BLOK_CURRENT - 1 >= 0 Then BLOK_CURRENT -= 1
            debugThis("BLOK REMOVED", "")
        End If

    End Sub

    Public Sub hideAllBlocks()
        For Each v As Integer In SPHERES
            Native.Function.Call("REMOVE_SPHERE", v)
        Next
        SPHERES.Clear()
        debugThis("BLOKS HIDDEN", "")

    End Sub

End Module
