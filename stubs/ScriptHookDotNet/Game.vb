' Stand-in for the game's script-hook API: Game and World, answered from the in-memory world of
' stubs/ScriptHookDotNet/Engine.vb.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Game
        Private Sub New()
        End Sub

        Public NotInheritable Class Console
            Private Sub New()
            End Sub

            Public Shared Sub Print(ByVal text As Object)
                Engine.Out(Convert.ToString(text, Globalization.CultureInfo.InvariantCulture))
            End Sub
        End Class

        Public NotInheritable Class Mouse
            Private Sub New()
            End Sub

            Public Shared Function isButtonDown(ByVal button As MouseButtons) As Boolean
                Return Engine.IsButtonHeld(button)
            End Function

            Public Shared ReadOnly Property Movement As PointF
                Get
                    Return Engine.MouseMove
                End Get
            End Property
        End Class

        ''' <summary>The environment variable WPL_GAME_FOLDER when set, else the current folder.</summary>
        Public Shared ReadOnly Property InstallFolder As String
            Get
                Dim folder As String = Environment.GetEnvironmentVariable("WPL_GAME_FOLDER")
                If String.IsNullOrEmpty(folder) Then folder = Environment.CurrentDirectory
                Return folder.TrimEnd("/"c, "\"c)
            End Get
        End Property

        ''' <summary>The active scripted camera, else the game's own camera.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If Engine.ActiveCamera IsNot Nothing Then Return Engine.ActiveCamera
                Return Engine.GameCamera
            End Get
        End Property

        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return Engine.LocalPlayer
            End Get
        End Property

        ''' <summary>
        ''' This stub always gives a fixed 1280 by 720, unlike the script hook, which gives the
        ''' game's actual screen resolution.
        ''' </summary>
        Public Shared ReadOnly Property Resolution As Size
            Get
                Return New Size(1280, 720)
            End Get
        End Property

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return Engine.IsKeyHeld(key)
        End Function

        ''' <summary>The model-name hash: Jenkins one-at-a-time over the lower-case name.</summary>
        Public Shared Function GenerateHash(ByVal name As String) As Integer
            Dim h As UInteger = 0
            For Each c As Char In name.ToLowerInvariant()
                h = CUInt((CULng(h) + AscW(c)) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Dim hash As Integer = BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
            ' Recording each name against its hash belongs to this stub alone, so that world
            ' events can name created objects; the script hook only computes and returns the hash.
            Engine.ModelNames(hash) = name
            Return hash
        End Function

        Public Shared Sub DisplayText(ByVal text As String)
            Engine.Screen.Add(text)
        End Sub

        Public Shared Sub Pause()
            Engine.WorldEvent("paused")
        End Sub

        Public Shared Sub Unpause()
            Engine.WorldEvent("unpaused")
        End Sub

        Public Shared Function Exists(ByVal o As [Object]) As Boolean
            Return o IsNot Nothing AndAlso o.Exists
        End Function

        Public Shared Function Exists(ByVal b As Blip) As Boolean
            Return b IsNot Nothing AndAlso b.Exists
        End Function

        Public Shared Function Exists(ByVal c As Camera) As Boolean
            Return c IsNot Nothing
        End Function

        Public Shared Function Exists(ByVal v As Vehicle) As Boolean
            Return v IsNot Nothing AndAlso v.Exists
        End Function
    End Class

    Public NotInheritable Class World
        Private Sub New()
        End Sub

        Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
            Return CreateObject(Game.GenerateHash(model), position)
        End Function

        Public Shared Function CreateObject(ByVal modelHash As Integer, ByVal position As Vector3) As [Object]
            Dim o As New [Object](New Model(modelHash), position)
            Engine.LoadedModels.Add(modelHash)
            Engine.Objects.Add(o)
            Engine.WorldEvent("created " & o.Model.Name & " at " & position.ToString())
            Return o
        End Function

        Public Shared Function CreateVehicle(ByVal model As String, ByVal position As Vector3) As Vehicle
            Dim v As New Vehicle(New Model(model), position)
            Engine.Vehicles.Add(v)
            Engine.WorldEvent("created vehicle " & model & " at " & position.ToString())
            Return v
        End Function

        Public Shared Function GetAllObjects(ByVal model As String) As [Object]()
            Dim hash As Integer = Game.GenerateHash(model)
            Return Engine.Objects.FindAll(Function(o) o.Model.Hash = hash).ToArray()
        End Function
    End Class

End Namespace
