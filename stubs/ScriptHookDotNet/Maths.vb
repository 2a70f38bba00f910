' Stand-in for the game's script-hook API: vector and quaternion maths (real maths, degrees for
' rotations: X pitch, Y roll, Z heading; heading 0 looks along +Y and grows anticlockwise).
Imports System.Globalization

Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Single
            Get
                Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property

        Public Function DistanceTo(ByVal other As Vector3) As Single
            Return (Me - other).Length
        End Function

        ''' <summary>The point on the ground below (or above) this one: the ground is flat at Z 0.</summary>
        Public Function ToGround() As Vector3
            ' Unlike the script-hook API, which asks the game for the ground height under the
            ' point, this stub sets Z to 0 at any X and Y.
            Return New Vector3(X, Y, 0)
        End Function

        Public Sub Normalize()
            Dim l As Single = Length
            If l > 0 Then
                X /= l
                Y /= l
                Z /= l
            End If
        End Sub

        Public Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###}, {2:0.###})", X, Y, Z)
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3) As Vector3
            Return New Vector3(-a.X, -a.Y, -a.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator

        Public Shared Operator /(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator

        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Function Distance(ByVal a As Vector2, ByVal b As Vector2) As Single
            Return CSng(Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2))
        End Function
    End Structure

    Public Structure Quaternion
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Public Shared Function RotationAxis(ByVal axis As Vector3, ByVal angle As Single) As Quaternion
            axis.Normalize()
            Dim s As Single = CSng(Math.Sin(angle / 2))
            Return New Quaternion(axis.X * s, axis.Y * s, axis.Z * s, CSng(Math.Cos(angle / 2)))
        End Function

        ''' <summary>Heading (Z), then pitch (X), then roll (Y), in degrees.</summary>
        Public Shared Function FromRotation(ByVal rotation As Vector3) As Quaternion
            Dim d As Single = CSng(Math.PI / 180)
            Return Multiply(Multiply(RotationAxis(New Vector3(0, 0, 1), rotation.Z * d), RotationAxis(New Vector3(1, 0, 0), rotation.X * d)), RotationAxis(New Vector3(0, 1, 0), rotation.Y * d))
        End Function

        Friend Shared Function Multiply(ByVal a As Quaternion, ByVal b As Quaternion) As Quaternion
            Return New Quaternion(a.W * b.X + a.X * b.W + a.Y * b.Z - a.Z * b.Y,
                                  a.W * b.Y - a.X * b.Z + a.Y * b.W + a.Z * b.X,
                                  a.W * b.Z + a.X * b.Y - a.Y * b.X + a.Z * b.W,
                                  a.W * b.W - a.X * b.X - a.Y * b.Y - a.Z * b.Z)
        End Function

        ''' <summary>The inverse of FromRotation.</summary>
        Friend Function ToRotation() As Vector3
            Dim r As Double = 180 / Math.PI
            Dim sinPitch As Double = Math.Max(-1.0, Math.Min(1.0, 2 * (Y * Z + W * X)))
            Return New Vector3(CSng(Math.Asin(sinPitch) * r),
                               CSng(Math.Atan2(-2 * (X * Z - W * Y), 1 - 2 * (X * X + Y * Y)) * r),
                               CSng(Math.Atan2(-2 * (X * Y - W * Z), 1 - 2 * (X * X + Z * Z)) * r))
        End Function

        ''' <summary>The heading (Z rotation) in degrees, from 0 up to 360.</summary>
        Friend Function Heading() As Single
            Dim h As Single = ToRotation().Z Mod 360.0F
            If h < 0 Then h += 360.0F
            Return h
        End Function

        ''' <summary>The same pitch and roll with another heading.</summary>
        Friend Function WithHeading(ByVal heading As Single) As Quaternion
            Dim r As Vector3 = ToRotation()
            Return FromRotation(New Vector3(r.X, r.Y, heading))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###}, {2:0.###}, {3:0.###})", X, Y, Z, W)
        End Function

        Public Shared Operator =(ByVal a As Quaternion, ByVal b As Quaternion) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z AndAlso a.W = b.W
        End Operator

        Public Shared Operator <>(ByVal a As Quaternion, ByVal b As Quaternion) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public NotInheritable Class Helper
        Private Sub New()
        End Sub

        Public Shared Function HeadingToDirection(ByVal heading As Single) As Vector3
            Dim h As Double = heading * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(h)), CSng(Math.Cos(h)), 0)
        End Function

        Public Shared Function RotationToDirection(ByVal rotation As Vector3) As Vector3
            Dim h As Double = rotation.Z * Math.PI / 180
            Dim p As Double = rotation.X * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function

        ''' <summary>Pitch and heading (degrees) that look along a direction; roll 0.</summary>
        Friend Shared Function DirectionToRotation(ByVal direction As Vector3) As Vector3
            direction.Normalize()
            Dim r As Double = 180 / Math.PI
            Return New Vector3(CSng(Math.Asin(Math.Max(-1.0F, Math.Min(1.0F, direction.Z))) * r), 0, CSng(Math.Atan2(-direction.X, direction.Y) * r))
        End Function
    End Class

End Namespace

Namespace GTA
    Public Enum Font
        [Default] = 0
        ChaletLondon = 1
    End Enum
End Namespace
