' Reads the world position of a game object or ped and returns it as a Decimal-based vector. Each
' lookup asks the native game function for the point at a zero offset from the entity, which is
' the entity's own origin. GTAVector3 converts its Decimals back to the game's Single-based
' Vector3 to measure distances.
Imports GTA
Imports GTA.Native
Imports System.Math
Imports System
Public Module GTAVector
    Public Function getPosition(ByVal pObject As GTA.Object) As GTAVector3
        ' The native call writes its three Single results through these pointers, which are then
        ' read back through Value.
        Dim x_out As New Pointer(GetType(Single))
        Dim y_out As New Pointer(GetType(Single))
        Dim z_out As New Pointer(GetType(Single))

        Native.Function.Call("GET_OFFSET_FROM_OBJECT_IN_WORLD_COORDS", pObject, 0.0F, 0.0F, 0.0F, x_out, y_out, z_out)

        Return New GTAVector3(CType(x_out.Value, Decimal), CType(y_out.Value, Decimal), CType(z_out.Value, Decimal))

    End Function

    Public Function getPosition(ByVal pPed As GTA.Ped) As GTAVector3
        Dim x_out As New Pointer(GetType(Single))
        Dim y_out As New Pointer(GetType(Single))
        Dim z_out As New Pointer(GetType(Single))

        Native.Function.Call("GET_OFFSET_FROM_CHAR_IN_WORLD_COORDS", pPed, 0.0F, 0.0F, 0.0F, x_out, y_out, z_out)
        ' Each Single result widens to Decimal on its way into the constructor.
        Return New GTAVector3(x_out.Value, y_out.Value, z_out.Value)


    End Function

    Public Class GTAVector2
        Public X As Decimal = 0
        Public Y As Decimal = 0
    End Class

    Public Class GTAVector3
        Public X As Decimal = 0
        Public Y As Decimal = 0
        Public Z As Decimal = 0

        Public Sub New(ByVal tX As Decimal, ByVal tY As Decimal, ByVal tZ As Decimal)
            X = tX
            Y = tY
            Z = tZ
        End Sub

        Public Function distanceTo(ByVal pos As GTA.Vector3) As Decimal
            ' Decimal coordinates narrow back to Single here, so the distance carries only Single
            ' precision.
            Dim tVect As New Vector3(CType(X, Single), CType(Y, Single), CType(Z, Single))
            Return tVect.DistanceTo(pos)
        End Function
    End Class

    Public Class GTAVector4
        Public X As Decimal = 0
        Public Y As Decimal = 0
        Public Z As Decimal = 0
        Public W As Decimal = 0
    End Class

End Module
