' Stand-in for the game-memory library. The game's memory is a plain empty memory here: reads
' give what was written at that place, else 0, but for the interior pool, whose entries hold the
' interiors of the game stand-in's world. Hiding or showing the game's own map instances
' (setVisibility / setCollision) prints the new state as a world event.
Imports System.Collections.Generic
Imports System.Globalization

Namespace MemBiter

    Public Module Functions
        Private ReadOnly memory As New Dictionary(Of String, Object)
        Private Const INTERIOR_POOL As Integer = &H165D2E4

        Private Function Read(ByVal place As String) As Object
            If memory.ContainsKey(place) Then Return memory(place)
            Return 0
        End Function

        Public Function GetInt(ByVal offset As Integer, ByVal address As Integer) As Integer
            Return CInt(Read(address & "+" & offset))
        End Function

        Public Function GetFloat(ByVal offset As Integer, ByVal address As Integer) As Single
            Return CSng(Read(address & "+" & offset))
        End Function

        Public Function GetByte(ByVal offset As Integer, ByVal address As Integer) As Byte
            Return CByte(Read(address & "+" & offset))
        End Function

        Public Sub SetFloat(ByVal offset As Integer, ByVal address As Integer, ByVal value As Single)
            memory(address & "+" & offset) = value
        End Sub

        ''' <summary>
        ''' An interior's entry in the interior pool: its name's hash at 316 and its origin at 0x10,
        ''' 0x14 and 0x18. Other pools, and handles of no interior, give address 0.
        ''' </summary>
        Public Function GetAddressOfItemInPool(ByVal pool As Integer, ByVal handle As Integer) As Integer
            If pool <> INTERIOR_POOL OrElse handle < 1 OrElse handle > GTA.Engine.Interiors.Count Then Return 0
            Dim address As Integer = INTERIOR_POOL + handle * &H200
            Dim interior As KeyValuePair(Of String, GTA.Vector3) = GTA.Engine.Interiors(handle - 1)
            memory(address & "+316") = GTA.Game.GenerateHash(interior.Key)
            memory(address & "+16") = interior.Value.X
            memory(address & "+20") = interior.Value.Y
            memory(address & "+24") = interior.Value.Z
            Return address
        End Function

        Public Function getModelInfoInt(ByVal model As Integer, ByVal table As Integer, ByVal offset As Integer) As Integer
            Return CInt(Read("model" & model & "+" & offset))
        End Function

        Public Function getModelInfoUInt(ByVal model As Integer, ByVal table As Integer, ByVal offset As Integer) As UInteger
            Return CUInt(Read("model" & model & "+" & offset))
        End Function

        Public Function getModelInfoFloat(ByVal model As Integer, ByVal table As Integer, ByVal offset As Integer) As Single
            Return CSng(Read("model" & model & "+" & offset))
        End Function

        Public Sub setModelInfoInt(ByVal model As Integer, ByVal table As Integer, ByVal offset As Integer, ByVal value As Integer)
            memory("model" & model & "+" & offset) = value
        End Sub

        Public Sub setModelInfoFloat(ByVal model As Integer, ByVal table As Integer, ByVal offset As Integer, ByVal value As Single)
            memory("model" & model & "+" & offset) = value
        End Sub

        Public Sub setVisibility(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal radius As Single, ByVal hash As Integer, ByVal state As Integer)
            SetMapState("visibility", x, y, z, radius, hash, state)
        End Sub

        Public Sub setCollision(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal radius As Single, ByVal hash As Integer, ByVal state As Integer)
            SetMapState("collision", x, y, z, radius, hash, state)
        End Sub

        Private Sub SetMapState(ByVal what As String, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal radius As Single, ByVal hash As Integer, ByVal state As Integer)
            Dim place As String = String.Format(CultureInfo.InvariantCulture, "map {0} near ({1:0.###}, {2:0.###}, {3:0.###}) within {4:0.###}", hash, x, y, z, radius)
            System.Console.Out.WriteLine("world: " & place & " " & what & " " & state)
            System.Console.Out.Flush()
        End Sub
    End Module

End Namespace
