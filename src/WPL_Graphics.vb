' Handles per-tick drawing for the editor. The tick handler runs menu watching, the HUD, the menu
' and object info, radar visibility and BLOK editing in a fixed order. drawBLOKNow marks the four
' corners of the current BLOK. shadeSelected marks each selected object with a white checkpoint
' sized to its largest dimension.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Public Class WPL_Graphics : Inherits Script


    Public Sub New()

    End Sub

    Public Sub shadeSelected()

        If SELECTED_OBJECTS.Count = 0 Then Exit Sub

        For Each index As Integer In SELECTED_OBJECTS
            ' Only OBJ_POS is length-checked, so MODEL_DIMENSIONS and OBJECTS must also hold this
            ' index. Size is the largest extent, so dimensions (2, 5, 3) give 5.
            If OBJ_POS.Count > index Then


                Dim size As Single = MODEL_DIMENSIONS(index).Y
                If MODEL_DIMENSIONS(index).X > size Then
                    size = MODEL_DIMENSIONS(index).X
                End If
                If MODEL_DIMENSIONS(index).Z > size Then
                    size = MODEL_DIMENSIONS(index).Z
                End If


                [Function].Call("DRAW_CHECKPOINT", OBJECTS(index).Position.X, OBJECTS(index).Position.Y, OBJECTS(index).Position.Z, _
                         size, 255, 255, 255)

            End If

        Next

    End Sub


    Private Sub Graphics_Tick(sender As Object, e As System.EventArgs) Handles Me.Tick


        watchMenu()
        DrawHUD.drawHud()

        '============== Menu Draw ================
        If EDIT_ACTIVATE And OBJECTS.Count > SELECTED Then

            drawMenu()

            ' Object details appear only while MENU_ON is False.
            If MENU_ON = False Then drawObjectInfo()
        End If


        If DISABLE_RADAR Then
            ' Radar state is set every tick, so a change to DISABLE_RADAR takes effect on the next
            ' tick.
            [Function].Call("DISPLAY_RADAR", False)
        Else
            [Function].Call("DISPLAY_RADAR", True)
        End If

        '=====================================================

        watchBLOKEditing()

        drawBLOKNow()

    End Sub


    Public Sub drawBLOKNow()
        If LOADED_BLOKS.Count > BLOK_CURRENT And DRAW_SPHERE Then 'just draw blok
            ' All four corner markers are drawn in red with radius 15 at two thirds of the
            ' camera's height, for example 60 for a camera at 90.
            Dim z As Single = Game.CurrentCamera.Position.Z
            [Function].Call("DRAW_CHECKPOINT", LOADED_BLOKS(BLOK_CURRENT).X1, LOADED_BLOKS(BLOK_CURRENT).Y1, z / 1.5, 15.0F, _
                     255, 10, 10)
            [Function].Call("DRAW_CHECKPOINT", LOADED_BLOKS(BLOK_CURRENT).X2, LOADED_BLOKS(BLOK_CURRENT).Y2, z / 1.5, 15.0F, _
                     255, 10, 10)
            [Function].Call("DRAW_CHECKPOINT", LOADED_BLOKS(BLOK_CURRENT).X3, LOADED_BLOKS(BLOK_CURRENT).Y3, z / 1.5, 15.0F, _
                     255, 10, 10)
            [Function].Call("DRAW_CHECKPOINT", LOADED_BLOKS(BLOK_CURRENT).X4, LOADED_BLOKS(BLOK_CURRENT).Y4, z / 1.5, 15.0F, _
                     255, 10, 10)
        End If
    End Sub
End Class
