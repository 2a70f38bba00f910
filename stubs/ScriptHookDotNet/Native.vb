' Stand-in for the game's script-hook API: natives called by name. Those whose result the code
' reads are answered from the in-memory world, those that change the world act on it, text (while
' its colour's alpha is above 0) and checkpoints drawn on screen are captured; other drawing,
' sound, weather and the rest are accepted and do nothing.
Imports System.Globalization

Namespace GTA.Native

    Public Class Pointer
        Private ReadOnly valueType As Type

        Public Sub New(ByVal type As Type)
            valueType = type
            If type.IsValueType Then Value = Activator.CreateInstance(type)
        End Sub

        Public ReadOnly Property Value As Object

        Public Sub SetValue(ByVal newValue As Object)
            _Value = Convert.ChangeType(newValue, valueType, CultureInfo.InvariantCulture)
        End Sub

        Public Shared Widening Operator CType(ByVal p As Pointer) As Single
            Return Convert.ToSingle(p.Value, CultureInfo.InvariantCulture)
        End Operator
    End Class

    Public Class Parameter
        Friend ReadOnly Value As Object

        Private Sub New(ByVal v As Object)
            Value = v
        End Sub

        Public Shared Widening Operator CType(ByVal v As Integer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Single) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Double) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Boolean) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As String) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Pointer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As GTA.Object) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Ped) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Vehicle) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Camera) As Parameter
            Return New Parameter(v)
        End Operator
    End Class

    Public NotInheritable Class [Function]
        Private Shared ReadOnly random As New Random()
        Private Shared sphereCount As Integer = 0
        Private Shared radarShown As Boolean? = Nothing
        Private Shared textAlpha As Integer = 255

        Private Sub New()
        End Sub

        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args As Parameter())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args As Parameter()) As T
            Dim result As Object = Run(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(result, GetType(T), CultureInfo.InvariantCulture), T)
        End Function

        Private Shared Function Run(ByVal name As String, ByVal args As Parameter()) As Object
            Dim a As Object() = Array.ConvertAll(args, Function(p) p.Value)
            ' Only the native names listed here do anything in this stub. Any other name is
            ' accepted, has no effect and gives Nothing, whereas the script hook passes every name
            ' on to the game's own native.
            Select Case name
                Case "TIMERA"
                    Return Engine.Clock
                Case "GET_MOUSE_WHEEL"
                    CType(a(0), Pointer).SetValue(Engine.Wheel)
                Case "GET_OBJECT_QUATERNION"
                    Dim q As Quaternion = CType(a(0), GTA.Object).RotationQuaternion
                    CType(a(1), Pointer).SetValue(q.X)
                    CType(a(2), Pointer).SetValue(q.Y)
                    CType(a(3), Pointer).SetValue(q.Z)
                    CType(a(4), Pointer).SetValue(q.W)
                Case "SET_OBJECT_QUATERNION"
                    CType(a(0), GTA.Object).RotationQuaternion = New Quaternion(Num(a(1)), Num(a(2)), Num(a(3)), Num(a(4)))
                Case "SET_OBJECT_ROTATION"
                    CType(a(0), GTA.Object).Rotation = New Vector3(Num(a(1)), Num(a(2)), Num(a(3)))
                Case "GET_OBJECT_MASS"
                    CType(a(1), Pointer).SetValue(GTA.Object.MASS)
                Case "FREEZE_OBJECT_POSITION"
                    CType(a(0), GTA.Object).FreezePosition = CBool(a(1))
                Case "SET_OBJECT_DYNAMIC"
                    CType(a(0), GTA.Object).Dynamic = CBool(a(1))
                Case "DOES_OBJECT_HAVE_PHYSICS"
                    Return CType(a(0), GTA.Object).Dynamic
                Case "SET_OBJECT_LIGHTS"
                    Engine.WorldEvent("lights " & If(CBool(a(1)), "on", "off") & " on " & CType(a(0), GTA.Object).Model.Name)
                Case "SET_STATE_OF_CLOSEST_DOOR_OF_TYPE"
                    Engine.WorldEvent("door " & Engine.ModelName(CInt(a(0))) & " near " & New Vector3(Num(a(1)), Num(a(2)), Num(a(3))).ToString() & If(CBool(a(4)), " locked", " unlocked"))
                Case "REQUEST_MODEL"
                    Engine.LoadedModels.Add(CInt(a(0)))
                Case "HAS_MODEL_LOADED"
                    Return Engine.LoadedModels.Contains(CInt(a(0)))
                Case "GENERATE_RANDOM_INT_IN_RANGE"
                    Dim low As Integer = CInt(a(0)), high As Integer = CInt(a(1))
                    CType(a(2), Pointer).SetValue(If(high > low, random.Next(low, high), low))
                Case "GENERATE_RANDOM_FLOAT_IN_RANGE"
                    CType(a(2), Pointer).SetValue(Num(a(0)) + CSng(random.NextDouble()) * (Num(a(1)) - Num(a(0))))
                Case "GET_KEY_FOR_VIEWPORT_IN_ROOM"
                    ' The room of the interior around the camera, else -1.
                    Dim key As Integer = Engine.InteriorAt(Game.CurrentCamera.Position)
                    If key = 0 Then key = -1
                    CType(a(1), Pointer).SetValue(key)
                    Return key
                Case "GET_INTERIOR_AT_COORDS"
                    CType(a(3), Pointer).SetValue(Engine.InteriorAt(New Vector3(Num(a(0)), Num(a(1)), Num(a(2)))))
                Case "ADD_OBJECT_TO_INTERIOR_ROOM_BY_KEY"
                    Engine.WorldEvent(CType(a(0), GTA.Object).Model.Name & " added to a room of " & Engine.Interiors(CInt(a(1)) - 1).Key)
                Case "GET_WATER_HEIGHT"
                    ' No water: the height stays unwritten.
                Case "ADD_SPHERE"
                    sphereCount += 1
                    Engine.WorldEvent("sphere " & sphereCount & " at " & New Vector3(Num(a(0)), Num(a(1)), Num(a(2))).ToString())
                    Return sphereCount
                Case "REMOVE_SPHERE"
                    Engine.WorldEvent("sphere " & CInt(a(0)) & " removed")
                Case "GET_STRING_WIDTH_WITH_STRING"
                    ' This stub gives a flat 0.01 per character and ignores font and scale, unlike
                    ' the game, which measures the text as it would be drawn.
                    Return If(a(1) Is Nothing, 0, CStr(a(1)).Length) * 0.01F
                Case "GET_GAME_VIEWPORT_ID"
                    CType(a(0), Pointer).SetValue(1)
                Case "SET_TEXT_COLOUR"
                    textAlpha = CInt(a(3))
                Case "DISPLAY_TEXT_WITH_LITERAL_STRING"
                    ' Text drawn with alpha 0 can't be seen.
                    If textAlpha > 0 Then Engine.Screen.Add(CStr(a(3)))
                Case "DRAW_CHECKPOINT"
                    Engine.Screen.Add("checkpoint at " & New Vector3(Num(a(0)), Num(a(1)), Num(a(2))).ToString())
                Case "DISPLAY_RADAR"
                    If radarShown Is Nothing OrElse radarShown.Value <> CBool(a(0)) Then Engine.WorldEvent("radar " & If(CBool(a(0)), "on", "off"))
                    radarShown = CBool(a(0))
                Case "FIRE_SINGLE_BULLET"
                    Engine.WorldEvent("bullet from " & New Vector3(Num(a(0)), Num(a(1)), Num(a(2))).ToString() & " to " & New Vector3(Num(a(3)), Num(a(4)), Num(a(5))).ToString())
                Case "ENABLE_CAM_COLLISION"
                    Engine.WorldEvent("camera collision " & If(CBool(a(1)), "on", "off"))
                Case "RETUNE_RADIO_TO_STATION_INDEX"
                    Engine.WorldEvent("radio station " & CInt(a(0)))
            End Select
            Return Nothing
        End Function

        Private Shared Function Num(ByVal value As Object) As Single
            Return Convert.ToSingle(value, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
