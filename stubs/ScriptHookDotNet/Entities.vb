' Stand-in for the game's script-hook API: the things of the world (objects, peds, vehicles,
' blips, cameras, models). They live in memory (stubs/ScriptHookDotNet/Engine.vb) until deleted.
Namespace GTA.base
    Public Interface iHandleObject
        ReadOnly Property Handle As Integer
    End Interface

    Public Interface iAddressableObject
        ReadOnly Property MemoryAddress As Integer
    End Interface
End Namespace

Namespace GTA

    Public Enum Weapon
        Unarmed = 0
    End Enum

    ''' <summary>Every model exists, measures 1 x 1 x 1, has mass 10 and is loaded once requested.</summary>
    Public Class Model
        Public ReadOnly Property Hash As Integer

        Public Sub New(ByVal name As String)
            Hash = Game.GenerateHash(name)
        End Sub

        Friend Sub New(ByVal modelHash As Integer)
            Hash = modelHash
        End Sub

        Public ReadOnly Property isInMemory As Boolean
            Get
                Return Engine.LoadedModels.Contains(Hash)
            End Get
        End Property

        Public Function GetDimensions() As Vector3
            Return New Vector3(1, 1, 1)
        End Function

        Friend ReadOnly Property Name As String
            Get
                Return Engine.ModelName(Hash)
            End Get
        End Property
    End Class

    Public Class [Object]
        Implements base.iHandleObject, base.iAddressableObject

        Friend Const MASS As Single = 10
        Friend Exists As Boolean = True
        Friend Dynamic As Boolean = False
        Friend Velocity As Vector3
        Private ReadOnly _handle As Integer

        Friend Sub New(ByVal objectModel As Model, ByVal objectPosition As Vector3)
            Model = objectModel
            Position = objectPosition
            _handle = Engine.NextHandle
            Engine.NextHandle += 1
        End Sub

        Public ReadOnly Property Model As Model
        Public Property Position As Vector3
        Public Property FreezePosition As Boolean
        Public Property Collision As Boolean = True
        Public Property Visible As Boolean = True
        Public Property RotationQuaternion As New Quaternion(0, 0, 0, 1)

        Public Property Rotation As Vector3
            Get
                Return RotationQuaternion.ToRotation()
            End Get
            Set(ByVal value As Vector3)
                RotationQuaternion = Quaternion.FromRotation(value)
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return RotationQuaternion.Heading()
            End Get
            Set(ByVal value As Single)
                RotationQuaternion = RotationQuaternion.WithHeading(value)
            End Set
        End Property

        Public ReadOnly Property Handle As Integer Implements base.iHandleObject.Handle
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property MemoryAddress As Integer Implements base.iAddressableObject.MemoryAddress
            Get
                ' Always 0 in this stub, whereas ScriptHookDotNet gives the object's address in
                ' game memory.
                Return 0
            End Get
        End Property

        Public Function AttachBlip() As Blip
            Return New Blip(Me)
        End Function

        ''' <summary>An impulse: the object takes it as speed and moves while it is not frozen.</summary>
        Public Sub ApplyForce(ByVal force As Vector3)
            Velocity += force * (50.0F / MASS)
            Engine.WorldEvent("force " & force.ToString() & " on " & Model.Name)
        End Sub

        Public Sub Delete()
            If Not Exists Then Return
            Exists = False
            Engine.Objects.Remove(Me)
            For Each b As Blip In Engine.Blips.FindAll(Function(x) x.Target Is Me)
                b.Delete()
            Next
            Engine.WorldEvent("deleted " & Model.Name & " at " & Position.ToString())
        End Sub
    End Class

    Public Class Ped
        Implements base.iHandleObject

        Private _frozen As Boolean = False
        Private _visible As Boolean = True
        Private _position As Vector3

        Public Property Position As Vector3
            Get
                Return _position
            End Get
            Set(ByVal value As Vector3)
                If value <> _position Then Engine.WorldEvent("player at " & value.ToString())
                _position = value
            End Set
        End Property

        Public Property FreezePosition As Boolean
            Get
                Return _frozen
            End Get
            Set(ByVal value As Boolean)
                If value <> _frozen Then Engine.WorldEvent("player " & If(value, "frozen", "unfrozen"))
                _frozen = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                If value <> _visible Then Engine.WorldEvent("player " & If(value, "shown", "hidden"))
                _visible = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing in this stub ever sets this property, so it stays Nothing and isSittingInVehicle
        ''' is always False. In the game it gives the vehicle the ped sits in.
        ''' </summary>
        Public ReadOnly Property CurrentVehicle As Vehicle

        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public ReadOnly Property Handle As Integer Implements base.iHandleObject.Handle
            Get
                ' Every ped gets the fixed handle 0 here, while in the game each ped has its own
                ' handle.
                Return 0
            End Get
        End Property
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped
        Public Property CanControlCharacter As Boolean = True
    End Class

    Public Class Vehicle
        Implements base.iHandleObject

        Friend Exists As Boolean = True
        Private ReadOnly _handle As Integer

        Friend Sub New(ByVal vehicleModel As Model, ByVal vehiclePosition As Vector3)
            Model = vehicleModel
            Position = vehiclePosition
            _handle = Engine.NextHandle
            Engine.NextHandle += 1
        End Sub

        Friend ReadOnly Property Model As Model
        Public Property Position As Vector3
        Public Property RotationQuaternion As New Quaternion(0, 0, 0, 1)
        Public Property isRequiredForMission As Boolean

        Public Property Rotation As Vector3
            Get
                Return RotationQuaternion.ToRotation()
            End Get
            Set(ByVal value As Vector3)
                RotationQuaternion = Quaternion.FromRotation(value)
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return RotationQuaternion.Heading()
            End Get
            Set(ByVal value As Single)
                RotationQuaternion = RotationQuaternion.WithHeading(value)
            End Set
        End Property

        Public ReadOnly Property Handle As Integer Implements base.iHandleObject.Handle
            Get
                Return _handle
            End Get
        End Property

        ''' <summary>Hands the vehicle back to the game, which takes it away.</summary>
        Public Sub NoLongerNeeded()
            ' The stub takes the vehicle out of the world at once. In the game this call only
            ' marks the vehicle as no longer needed, and it can stay until the game itself removes
            ' it.
            Exists = False
            Engine.Vehicles.Remove(Me)
            Engine.WorldEvent("released vehicle " & Model.Name)
        End Sub
    End Class

    Public Class Blip
        Friend Exists As Boolean = True
        Friend ReadOnly Target As [Object]

        Friend Sub New(ByVal blipTarget As [Object])
            Target = blipTarget
            Engine.Blips.Add(Me)
            Engine.WorldEvent("blip on " & Target.Model.Name & " at " & Target.Position.ToString())
        End Sub

        Public Property Color As Integer
        Public Property Icon As Integer

        Public Sub Delete()
            If Not Exists Then Return
            Exists = False
            Engine.Blips.Remove(Me)
            Engine.WorldEvent("blip removed from " & Target.Model.Name)
        End Sub
    End Class

    ''' <summary>Direction follows Rotation (X pitch, Z heading) and setting one sets the other.</summary>
    Public Class Camera
        Private ReadOnly isGameCamera As Boolean

        Public Sub New()
        End Sub

        Friend Sub New(ByVal gameCamera As Boolean)
            isGameCamera = gameCamera
        End Sub

        Private _fov As Single = 45

        Public Property Position As Vector3
        Public Property Rotation As Vector3

        Public Property FOV As Single
            Get
                Return _fov
            End Get
            Set(ByVal value As Single)
                If value <> _fov Then Engine.WorldEvent("camera field of view " & value.ToString(Globalization.CultureInfo.InvariantCulture))
                _fov = value
            End Set
        End Property

        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(ByVal value As Vector3)
                Rotation = Helper.DirectionToRotation(value)
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(ByVal value As Single)
                Rotation = New Vector3(Rotation.X, Rotation.Y, value)
            End Set
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                If isGameCamera Then Return Engine.ActiveCamera Is Nothing
                Return Engine.ActiveCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            If Engine.ActiveCamera IsNot Me Then Engine.WorldEvent("scripted camera on at " & Position.ToString())
            Engine.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If Engine.ActiveCamera IsNot Me Then Return
            Engine.ActiveCamera = Nothing
            Engine.WorldEvent("scripted camera off")
        End Sub
    End Class

End Namespace
