' Reads and writes fields of a model's info, found by model ID in a table at one fixed address,
' through MemBiter helpers, and extracts an object's model index straight from its entity memory.
Imports MemBiter
Imports GTA

Public Class CModelInfo
    Public Enum ModelOffsets
        MassData = &H4
        CollisionData = &H8

        CameraZ = &H38
        Hash = &H3C

        SomethingData = &H64

        ShadowOrWheel = &H74
        HandlingIndex = &H8C
    End Enum

    Public Enum MassData
        ModelMass = &H1C
        ''' <summary>
        ''' ModelMass and MASS share &amp;H1C, so both names address the same field.
        ''' </summary>
        MASS = &H1C
        DENSITY = &H20
        ANGLINTERTIA = &H24
        INTERTIABOX = &H28
        INTERTIASCALE = &H2C
        GRAVITYFACTOR = &H2D

        DAMPING = &H2E
        LINEARC = &H2F
        LINEARV = &H30
        LINEARV2 = &H31

        ANGUALRV = &H32
        ANGULARV2 = &H33

        RollOnTouchOrSpeed = &H48

        GravityDirectionA = &H70
        GravityDirectionB = &H74
        GravityDirectionC = &H78

        SomeFloat = &HDC
    End Enum

    Public Overloads Shared Function readModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Integer
        ' Each read and write wrapper passes the same table address with the model ID and offset;
        ' only the value type differs.
        Return getModelInfoInt(modelID, &H15F73B0, mOffsets)
    End Function

    Public Overloads Shared Function readModelInfoUInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As UInt32
        Return getModelInfoUInt(modelID, &H15F73B0, mOffsets)
    End Function

    Public Overloads Shared Function readModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Single
        Return getModelInfoFloat(modelID, &H15F73B0, mOffsets)
    End Function

    Public Overloads Shared Sub writeModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Integer)
        setModelInfoInt(modelID, &H15F73B0, mOffsets, value)
    End Sub

    Public Overloads Shared Sub writeModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Single)
        setModelInfoFloat(modelID, &H15F73B0, mOffsets, value)
    End Sub

    Shared Function getModelIndex(ByVal o As GTA.Object) As Integer
        ' A missing object yields 0 without reading memory.
        If Not Game.Exists(o) Then Return 0
        Dim bytes As Byte()

        Dim d1 As Byte = GetByte(CEntity.EntityOffset.ModelID, CType(o, GTA.base.iAddressableObject).MemoryAddress)
        Dim d2 As Byte = GetByte(CEntity.EntityOffset.ModelID + 1, CType(o, GTA.base.iAddressableObject).MemoryAddress)

        Dim ims As Integer()

        bytes = New Byte() {d1, d2}
        ims = New Integer() {0, 0, 0, 0}

        ' Fills the low two bytes of the first Integer, so on a little-endian machine d1 = &H34
        ' and d2 = &H12 give &H1234 (4660); the result always lies in 0 to 65535.
        System.Buffer.BlockCopy(bytes, 0, ims, 0, 2)

        Return ims(0)

    End Function

End Class
