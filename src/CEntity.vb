' Wraps one game entity, identified by a handle or by a raw memory address, and reads or writes
' values at fixed byte offsets from its base address through the MemBiter helpers. Each
' constructor resolves that base once through getAddress, and every property and accessor calls
' getAddress again before reading.
Imports GTA
Imports MemBiter

Public Class CEntity

    ''' <summary>
    ''' Handle stays 0 when only an address is given; Address stays non-positive when the pool
    ''' lookup yields nothing positive, so each later getAddress call repeats the lookup.
    ''' </summary>
    Public ReadOnly Handle As Integer = 0
    Public ReadOnly Address As Integer = 0

    Sub New(ByVal vHandle As Integer, Optional vAddress As Integer = 0)
        ' A positive handle wins: Address comes from the pool and vAddress is ignored. Otherwise
        ' Handle stays 0 and vAddress is used as given.
        If vHandle > 0 Then
            Me.Handle = vHandle
            Me.Address = getAddress()
        Else
            Me.Address = vAddress
        End If
    End Sub

    Sub New(ByVal c As GTA.Vehicle)
        ' Handle must be set before getAddress runs, because while Address is still 0 it resolves
        ' the pool entry by Handle.
        Me.Handle = CType(c, GTA.base.iHandleObject).Handle
        Me.Address = getAddress()
    End Sub

    Sub New(ByVal p As GTA.Ped)
        Me.Handle = CType(p, GTA.base.iHandleObject).Handle
        Me.Address = getAddress()
    End Sub


    Sub New(ByVal o As GTA.Object)
        Me.Handle = CType(o, GTA.base.iHandleObject).Handle
        Me.Address = getAddress()
    End Sub


    Public ReadOnly Property ModelIndex() As Integer
        Get
            Return GetInt(getAddress(), EntityOffset.ModelID)
        End Get
    End Property

    Public Enum EntityType
        Pedestrian = &HDD
        Vehicle = &H9D
        DynamicObject = &H1D
        StaticObject = &H88
        Tree = &H5D
        World = &H4D
    End Enum

    Public Enum EntityOffset
        EntityType = &H28
        ModelID = &H2E

        SomeVectorX = &H90
        SomeVectorY = &H94
        SomeVectorZ = &H98


        LastDamageVectorX = &H190
        LastDamageVectorY = &H194
        LastDamageVectorZ = &H198

        HasCollidedWithAnything = &H150
        LastCollidedEntity = &H154
        LastDamagedEntity = &H1E4
        LastDamagedWeapon = &H1EC
        EntityHealth = &H1F0
        SomeVectorX2 = &H200
        SomeVectorY2 = &H202
        SomeVectorZ2 = &H204


        PlayerInfoStruct = &H228
        TargettedEntity = &H3A8

        dwVoiceHash = &H600
        AddressOf3DDrawStruct = &HE14
    End Enum

    Public Enum DrawStruct
        ScaleSomething = &H38
        CreatedAtX = &H70
        CreatedAtY = &H74
        CreatedAtZ = &H78
    End Enum


    Public Property Health() As Single
        Get
            Return GetFloat(EntityOffset.EntityHealth, getAddress())
        End Get

        Set(ByVal val As Single)
            SetFloat(EntityOffset.EntityHealth, getAddress(), val)
        End Set
    End Property

    Public ReadOnly Property CollidedEntity() As Integer
        Get
            Return GetInt(EntityOffset.LastCollidedEntity, getAddress())
        End Get
    End Property

    Public ReadOnly Property DamagedEntity() As Integer
        Get
            Return GetInt(EntityOffset.LastDamagedEntity, getAddress())
        End Get
    End Property


    Public ReadOnly Property DamagedWeapon() As Weapon
        Get
            Return GetInt(EntityOffset.LastDamagedWeapon, getAddress())
        End Get
    End Property

    ''' <summary>
    ''' Built from three consecutive Singles at &amp;H190, &amp;H194 and &amp;H198, each read
    ''' through a fresh getAddress call.
    ''' </summary>
    Public ReadOnly Property CollistionVector() As Vector3
        Get
            Dim vecX As Single = GetFloat(EntityOffset.LastDamageVectorX, getAddress())
            Dim vecY As Single = GetFloat(EntityOffset.LastDamageVectorY, getAddress())
            Dim vecZ As Single = GetFloat(EntityOffset.LastDamageVectorZ, getAddress())

            Dim vec As New Vector3(vecX, vecY, vecZ)
            Return vec

        End Get
    End Property

    ''' <summary>
    ''' The byte at offset &amp;H28 comes back as an EntityType even when it matches none of the
    ''' named members.
    ''' </summary>
    Public ReadOnly Property ClassType() As EntityType
        Get
            Return GetByte(EntityOffset.EntityType, getAddress())
        End Get
    End Property

    ''' <summary>
    ''' Lets a caller read any EntityOffset as a byte, Integer or Single from the same base address
    ''' as the named properties.
    ''' </summary>
    Public Function getEntityByte(ByVal Param As EntityOffset) As Byte
        Return GetByte(Param, getAddress())

    End Function


    Public Function getEntityInt(ByVal Param As EntityOffset) As Integer
        Return GetInt(Param, getAddress())

    End Function


    Public Function getEntityFloat(ByVal Param As EntityOffset) As Single
        Return GetFloat(Param, getAddress())
    End Function


    ''' <summary>
    ''' Returns the stored Address when positive; otherwise looks Handle up in the pool at a fixed
    ''' address on every call.
    ''' </summary>
    Private Function getAddress() As Integer
        If Address > 0 Then
            Return Address
        Else
            Return GetAddressOfItemInPool(&H15C17B0, Handle)
        End If
    End Function

End Class
