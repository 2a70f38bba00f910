' Stand-in for the game itself: the world state that the script-hook API stand-in reads and
' changes, and the frame loop that the host runner (stubs/Host) drives. Nothing here is public.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    Friend NotInheritable Class Engine
        Public Const FRAME_MS As Integer = 100

        Public Shared Clock As Integer = 0
        Public Shared Scripts As New List(Of Script)
        Public Shared Objects As New List(Of [Object])
        Public Shared Blips As New List(Of Blip)
        Public Shared Vehicles As New List(Of Vehicle)
        Public Shared LoadedModels As New HashSet(Of Integer)
        Public Shared ModelNames As New Dictionary(Of Integer, String)
        Public Shared NextHandle As Integer = 1

        ' Input of the coming frame.
        Public Shared HeldKeys As New HashSet(Of Keys)
        Public Shared FrameKeys As New HashSet(Of Keys)
        Public Shared HeldButtons As New HashSet(Of MouseButtons)
        Public Shared FrameButtons As New HashSet(Of MouseButtons)
        Public Shared MouseMove As PointF
        Public Shared Wheel As Integer

        ' The game's interiors (host line "interior NAME X Y Z"): name and origin. An interior's
        ' handle, and the key of its room, is its index + 1.
        Public Shared Interiors As New List(Of KeyValuePair(Of String, Vector3))

        Public Shared GameCamera As New Camera(True) With {.Position = New Vector3(0, -4, 2)}
        Public Shared ActiveCamera As Camera
        Public Shared LocalPlayer As New Player

        ' Text drawn during the current frame, and during the previous one.
        Public Shared Screen As New List(Of String)
        Private Shared shownScreen As New List(Of String)

        Public Shared Sub Out(ByVal line As String)
            System.Console.Out.WriteLine(line)
            System.Console.Out.Flush()
        End Sub

        Public Shared Sub WorldEvent(ByVal text As String)
            Out("world: " & text)
        End Sub

        Public Shared Function ModelName(ByVal hash As Integer) As String
            If ModelNames.ContainsKey(hash) Then Return ModelNames(hash)
            Return hash.ToString()
        End Function

        ''' <summary>The handle of the interior whose origin is horizontally within 10 m of the point, else 0.</summary>
        Public Shared Function InteriorAt(ByVal point As Vector3) As Integer
            Return Interiors.FindIndex(Function(i) Vector2.Distance(New Vector2(point.X, point.Y), New Vector2(i.Value.X, i.Value.Y)) <= 10) + 1
        End Function

        Public Shared Function IsKeyHeld(ByVal key As Keys) As Boolean
            Return HeldKeys.Contains(key) OrElse FrameKeys.Contains(key)
        End Function

        Public Shared Function IsButtonHeld(ByVal button As MouseButtons) As Boolean
            Return HeldButtons.Contains(button) OrElse FrameButtons.Contains(button)
        End Function

        ''' <summary>One frame: every script's Tick, then the frame's input is spent and the screen compared.</summary>
        Public Shared Sub RunFrame()
            For Each s As Script In Scripts.ToArray()
                s.RunTick()
            Next
            StepPhysics()
            Clock += FRAME_MS
            FrameKeys.Clear()
            FrameButtons.Clear()
            MouseMove = PointF.Empty
            Wheel = 0
            For Each text As String In Screen
                If Not String.IsNullOrWhiteSpace(text) AndAlso Not shownScreen.Contains(text) Then Out("screen: " & text)
            Next
            shownScreen = New List(Of String)(Screen)
            Screen.Clear()
        End Sub

        ''' <summary>Objects that are not frozen move with their speed, which halves every frame.</summary>
        Private Shared Sub StepPhysics()
            For Each o As [Object] In Objects.ToArray()
                If o.FreezePosition OrElse o.Velocity = New Vector3() Then Continue For
                o.Position += o.Velocity * (FRAME_MS / 1000.0F)
                o.Velocity *= 0.5F
                If o.Velocity.Length < 0.01F Then
                    o.Velocity = New Vector3()
                    WorldEvent(o.Model.Name & " came to rest at " & o.Position.ToString())
                End If
            Next
        End Sub
    End Class

End Namespace
