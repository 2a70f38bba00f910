' Reads interior records from game memory and does rotation math for game objects.
' getInteriorAddress turns an interior ID into an address inside the interior pool, and the
' position functions read three floats at InteriorStruct offsets from that address. Maths converts
' between degrees and radians, between axis-angle and quaternions, and from quaternions to Euler
' angles in degrees.
Imports GTA
Imports MemBiter
Module WPL_Interior
    Enum pools
        ''' <summary>
        ''' Pool base given to Functions.GetAddressOfItemInPool, where an interior's ID selects its
        ''' item.
        ''' </summary>
        InteriorPool = &H165D2E4
    End Enum
    ''' <summary>
    ''' Byte offsets into an interior record, read with Functions.GetFloat(offset, address); X, Y
    ''' and Z sit 4 bytes apart (16, 20, 24), one single-precision float each.
    ''' </summary>
    Enum InteriorStruct
        PositionX = 16
        PositionY = 20
        PositionZ = 24
        SomePosX = 144
        SomePosY = 148
        SomePosZ = 152
        LimboParam3 = &HB0
        LimboParam4 = &HB4
        LimboParam5 = &HB8
        Param6 = &HA0
        Param7 = &HA4
        Param8 = &HA8
        LimboWorldPosX1 = &HC0
        LimboWorldPosY1 = &HC4
        LimboWorldPosZ1 = &HC8
        LimboWorldPosX2 = &HD0
        LimboWorldPosY2 = &HD4
        LimboWorldPosZ2 = &HD8
        CameraOffsetX1 = &H118
        WorldPosX3 = &H120
        WorldPosY3 = &H124
        InteriorHash = &H13C
        InteriorFlag = &H140
        InteriorFlag1 = &H144
        InteriorFlag2 = &H148
        InteriorFlag3 = &H14C

    End Enum
    Class InteriorData
        Public Sub New()

        End Sub
        Public ROOM_COUNT As Int32 = 0
    End Class
    Public Function getInteriorAddress(ID As Integer) As Integer
        Return Functions.GetAddressOfItemInPool(pools.InteriorPool, ID)
    End Function
    Public Function getInteriorPosition(ID As Integer) As GTA.Vector3
        Dim addr As Integer = getInteriorAddress(ID)
        Dim xx As Single = Functions.GetFloat(InteriorStruct.PositionX, addr)
        Dim yy As Single = Functions.GetFloat(InteriorStruct.PositionY, addr)
        Dim zz As Single = Functions.GetFloat(InteriorStruct.PositionZ, addr)

        Return New GTA.Vector3(xx, yy, zz)
    End Function
    ''' <summary>
    ''' Gives pos relative to the interior's origin, e.g. pos (110, 205, 30) with the interior at
    ''' (100, 200, 25) yields (10, 5, 5).
    ''' </summary>
    Public Function getInteriorOffset(ID As Integer, pos As GTA.Vector3) As GTA.Vector3
        Dim addr As Integer = getInteriorAddress(ID)
        Dim xx As Single = Functions.GetFloat(InteriorStruct.PositionX, addr)
        Dim yy As Single = Functions.GetFloat(InteriorStruct.PositionY, addr)
        Dim zz As Single = Functions.GetFloat(InteriorStruct.PositionZ, addr)

        Return pos - New GTA.Vector3(xx, yy, zz)
    End Function


    Public Sub parseInterior(InteriorName As String)

    End Sub
End Module
Module Maths
    Public Const Rad2Deg As Single = 57.29578
    Public Const Deg2Rad As Double = Math.PI / 180D


    ''' <summary>
    ''' Returns Atan(A / B) in radians, within -π/2..π/2, so opposite quadrants give the same
    ''' result; B = 0 makes A / B ±Infinity and the result ±π/2, or NaN when A is also 0.
    ''' </summary>
    Public Function getAngleBetweenAB(A As Single, B As Single, H As Single) As Single
        Dim c As Single = A / B

        Dim result As Single = Math.Atan(c)

        Return result
    End Function
    ''' <summary>
    ''' Multiplies in Double through Deg2Rad, then narrows, e.g. 90 gives about 1.5708.
    ''' </summary>
    Public Function ToRadians(ByVal angle As Single) As Single
        Return CSng(angle * Deg2Rad)
    End Function
    Public Function FromAxisAngleDegrees(ByVal deg As Vector3) As Quaternion

        ' The vector's length is the angle in degrees, and its direction the axis.
        Dim angle As Single = deg.Length()
        ' The length must be read before normalizing, which sets it to 1; e.g. (0, 0, 90) gives
        ' axis (0, 0, 1) and 90°, passed on as π/2 radians.
        deg.Normalize()


        Return Quaternion.RotationAxis(deg, Maths.ToRadians(angle))
    End Function
    Public Function ToAxisAngle(ByVal q As Quaternion) As HumanAngleInfo
        Dim result As HumanAngleInfo
        Dim angle As Single
        Dim scale As Single


        ' For a unit quaternion W is the cosine of half the angle, so 1 / Sin(half) rescales X, Y,
        ' Z into the axis. E.g. (0, 0, 0.7071, 0.7071) gives a half-angle of π/4, scale 1.414,
        ' axis (0, 0, 1) and angle π/2. With W = ±1 the sine is 0 and the axis becomes the zero
        ' vector.
        angle = CType(Math.Acos(q.W), Single)
        scale = CType(Math.Sin(angle), Single)
        If scale <> 0 Then
            scale = CType(1 / scale, Single)
        Else
            scale = 0.0F
        End If

        angle *= 2.0F
        result = New Maths.HumanAngleInfo()

        result.Axis = New Vector3(q.X, q.Y, q.Z) * scale
        result.Angle = angle
        Return result
    End Function
    Public Function getObjectQuaternion(ByVal o As GTA.Object) As Quaternion
        Dim x As New GTA.Native.Pointer(GetType(Single))
        Dim y As New GTA.Native.Pointer(GetType(Single))
        Dim z As New GTA.Native.Pointer(GetType(Single))
        Dim w As New GTA.Native.Pointer(GetType(Single))
        ' The native call writes the four components through the pointers, which then build the
        ' quaternion.
        GTA.Native.Function.Call("GET_OBJECT_QUATERNION", o, x, y, z, w)
        Return New Quaternion(x, y, z, w)
    End Function
    Public Function getObjectQuaternionNew(ByVal o As GTA.Object) As Quaternion
        Return o.RotationQuaternion
    End Function
    Public Function quaternionToDegreeVector3(ByVal q As Quaternion) As Vector3
        Return QuaternionToEuler_new(q)
    End Function
    ''' <summary>
    ''' Euler angles in degrees (X pitch, Y roll, Z heading) of a rotation made of heading, then
    ''' pitch, then roll, the order the game's rotations use.
    ''' </summary>
    Public Function QuaternionToEuler_new(ByVal q As Quaternion) As Vector3
        ' The clamp keeps rounding from pushing Asin outside [-1, 1], which would give NaN. E.g.
        ' (0, 0, 0.7071, 0.7071) gives pitch 0, roll 0 and heading Atan2(1, 0) = 90°.
        Dim pitch As Double = Math.Asin(Math.Max(-1.0, Math.Min(1.0, 2 * (q.Y * q.Z + q.W * q.X))))
        Dim roll As Double = Math.Atan2(-2 * (q.X * q.Z - q.W * q.Y), 1 - 2 * (q.X * q.X + q.Y * q.Y))
        Dim heading As Double = Math.Atan2(-2 * (q.X * q.Y - q.W * q.Z), 1 - 2 * (q.X * q.X + q.Z * q.Z))
        Return New Vector3(pitch * Rad2Deg, roll * Rad2Deg, heading * Rad2Deg)
    End Function
    ''' <summary>
    ''' Result of ToAxisAngle, whose Angle is in radians, not degrees.
    ''' </summary>
    Public Class HumanAngleInfo
        Public Axis As Vector3
        Public Angle As Single
    End Class
End Module
