' Runs as a script, and each tick it watches the HUD menu and draws the HUD. It draws the editor
' menu and object info only while editing is on and OBJECTS and OBJ_POS are non-empty with equal
' counts. It then sets the radar and watches BLOK editing.
Imports GTA
Imports GTA.Native

Public Class Graphics
    Inherits Script


    Public Sub shadeSelected()
        If WPL_Editor.SELECTED_OBJECTS.Count = 0 Then
            Return
        End If
        For Each index As Integer In WPL_Editor.SELECTED_OBJECTS

            ' Indices are checked against OBJECTS, the list read below.
            If WPL_Editor.OBJECTS.Count > index Then
                ' The checkpoint size is the largest of the model's three dimensions, so a 2 by 5
                ' by 1 model gives 5.
                Dim size As Single = WPL_Editor.OBJECTS(index).Model.GetDimensions().Y
                If WPL_Editor.OBJECTS(index).Model.GetDimensions().X > size Then
                    size = WPL_Editor.OBJECTS(index).Model.GetDimensions().X
                End If
                If WPL_Editor.OBJECTS(index).Model.GetDimensions().Z > size Then
                    size = WPL_Editor.OBJECTS(index).Model.GetDimensions().Z
                End If

                [Function].Call("DRAW_CHECKPOINT", New Parameter() {WPL_Editor.OBJECTS(index).Position.X, WPL_Editor.OBJECTS(index).Position.Y, WPL_Editor.OBJECTS(index).Position.Z, size, 255, 255, 255})
            End If
        Next
    End Sub

    Private Sub Graphics_Tick(sender As Object, e As System.EventArgs) Handles Me.Tick

        WPL_HUD.watchMenu()
        DrawHUD.drawHud()
        If WPL_Editor.EDIT_ACTIVATE And WPL_Editor.OBJECTS.Count > 0 And WPL_Editor.OBJECTS.Count = WPL_Editor.OBJ_POS.Count Then
            DrawHUD.drawMenu()
            WPL_HUD.drawObjectInfo()
        End If
        ' The radar is set on every tick, so a change to DISABLE_RADAR takes effect on the next
        ' frame.
        If (WPL_Editor.DISABLE_RADAR) Then
            [Function].Call("DISPLAY_RADAR", New Parameter() {False})
        Else
            [Function].Call("DISPLAY_RADAR", New Parameter() {True})
        End If

        WPL_BLOK.watchBLOKEditing()

    End Sub
End Class
