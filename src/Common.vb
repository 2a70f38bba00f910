' Shared helpers and state for a script on the GTA scripting API. Native game functions that
' return through an out pointer are wrapped as plain functions, and a debug message is routed to
' the on-screen HUD text. Module-level state (the HUD strings and the last screen position) is
' shared with DrawHUD and other code. Two registries keep the blips and vehicles a mission
' creates, so that they can be released together.
Imports GTA
Imports System.Collections.ObjectModel
Imports GTA.Native
Module Common
    Public SearchOffset As Int32 = 0
    Public IntValue As Single = 0
    Public FloatValue As Single = 0
    Public HUD As New DrawString With {.Text = ""}
    Public HUD2 As New DrawString
    Public viewX, viewY As Single

    ''' <summary>
    ''' Shows strx through DrawHUD.showInfo for 5000 timer units; str2 is accepted but not read.
    ''' </summary>
    Sub debugThis(ByVal strx As String, Optional ByVal str2 As String = "", Optional ByVal noSound As Boolean = False)

        DrawHUD.showInfo(strx, noSound, 5000)

    End Sub

    ''' <summary>
    ''' The selected object's info line, drawn by WPL_HUD.drawObjectInfo.
    ''' </summary>
    Public MODELINFO As New DrawString With {.ForeColor = Drawing.Color.White}

    Sub printDebugMsg(ByVal msg As String)
        Game.Console.Print(msg)
    End Sub

    Public Class Debugger
        Public Shared Sub Print(ByVal Message As String)
        End Sub
    End Class

    Function getCarHandle(ByVal Car As GTA.Vehicle) As Integer
        Return CType(Car, GTA.base.iHandleObject).Handle
    End Function

    Function getMouseWheel() As Integer
        ' The native writes its result into the pointer, not into the return value, so the
        ' pointer's Value is returned.
        Dim x As New GTA.Native.Pointer(GetType(Integer))
        GTA.Native.Function.Call(Of Integer)("GET_MOUSE_WHEEL", x)
        Return x.Value
    End Function

    Function getPhoneRenderID() As Integer
        Dim int2 As New GTA.Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_MOBILE_PHONE_RENDER_ID", int2)
        Return int2.Value
    End Function

    Function getScriptRenderID() As Integer
        Dim int2 As New GTA.Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_SCRIPT_RENDER_ID", int2)
        Return int2.Value
    End Function

    ''' <summary>
    ''' TIMERA is the clock that DrawHUD uses to set and test FADE_TIMER.
    ''' </summary>
    Function getTimerA() As Integer
        Return Native.Function.Call(Of Integer)("TIMERA")
    End Function

    ''' <summary>
    ''' For example, with the stored position at (100, 100) and a new screen position of (130, 110),
    ''' only X moves by more than 20, so the function still returns (100, 100).
    ''' </summary>
    Function GetScreenPositionFromWorldCoordinate(ByVal XPOS As GTA.Vector3) As GTA.Vector2

        Dim RenderID As Integer = 0
        Dim X As New Pointer(GetType(Single)), Y As New Pointer(GetType(Single))
        Dim viewport As New Pointer(GetType(Integer))
        Native.Function.Call("GET_GAME_VIEWPORT_ID", viewport) ' will just use the first viewport for now
        RenderID = viewport.Value
        Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", XPOS.X, XPOS.Y, XPOS.Z, RenderID, X, Y)
        ' Returns the stored viewX/viewY. They are replaced, rounded to whole pixels, only when
        ' both differ from the new screen X and Y by more than 20.
        If Math.Abs(viewX - X.Value) > 20 And Math.Abs(viewY - Y.Value) > 20 Then
            viewX = Math.Round(X.Value, 0)
            viewY = Math.Round(Y.Value, 0)
        End If
        Return New GTA.Vector2(viewX, viewY)
    End Function

    Function getRandomIntegerInRange(ByVal Low As Integer, ByVal High As Integer) As Integer

        Dim Value As New Pointer(GetType(Integer))
        ' The pointer is preset to Low before the call, so it holds Low until the native writes to
        ' it.
        Value.SetValue(Low)
        Native.Function.Call("GENERATE_RANDOM_INT_IN_RANGE", Low, High, Value)
        Return Value.Value

    End Function

    Function getRandomFloatInRange(ByVal Low As Single, ByVal High As Single) As Single

        Dim Value As New Pointer(GetType(Single))
        Value.SetValue(Low)
        Native.Function.Call("GENERATE_RANDOM_FLOAT_IN_RANGE", Low, High, Value)
        Return Value.Value

    End Function

    ''' <summary>
    ''' Result is in radians; for example, parallel vectors give 0 and opposite vectors give pi.
    ''' </summary>
    Function angleBetween(ByVal v1 As Vector3, ByVal v2 As Vector3) As Single
        v1.Normalize()
        v2.Normalize()
        Dim angleInRad As Single = Math.Acos(Vector3.Dot(v1, v2))
        Return angleInRad
    End Function

    ''' <summary>
    ''' BlipHandles and BlipNames are parallel lists, and each index pairs a blip with its name, so
    ''' every add and remove must touch both at the same position.
    ''' </summary>
    Public Class MissionBlips
        Public Shared Property BlipHandles As New Collection(Of GTA.Blip)
        Public Shared Property BlipNames As New Collection(Of String)

        Public Shared Sub Add(ByVal BliptoAdd As GTA.Blip, Optional ByVal BlipName As String = "")
            BlipHandles.Add(BliptoAdd)
            If BlipName <> "" Then
                BlipNames.Add(BlipName)
            Else
                ' An unnamed blip is named from the count after its own add, for example "blip3"
                ' for the third entry.
                BlipNames.Add("blip" & BlipHandles.Count)
            End If
        End Sub

        Public Shared Sub RemoveByName(ByVal BlipName As String)
            ' IndexOf finds the first match, so if a name is duplicated, only the earliest entry
            ' is removed.
            Dim Position As Integer = BlipNames.IndexOf(BlipName)
            If Position <> -1 Then
                BlipNames.RemoveAt(Position)
                Dim BlipHandle As Blip = BlipHandles(Position)
                If Game.Exists(BlipHandle) = True Then
                    BlipHandle.Delete()
                End If
                BlipHandles.RemoveAt(Position)
            End If
        End Sub

        ''' <summary>
        ''' Blips that no longer exist in the game are skipped but still cleared from both lists.
        ''' </summary>
        Public Shared Sub Release()
            For Each BlipHandle As Blip In BlipHandles
                If Game.Exists(BlipHandle) = True Then
                    BlipHandle.Delete()
                End If
            Next
            BlipHandles.Clear()
            BlipNames.Clear()
        End Sub

    End Class


    Public Class MissionVehicles
        Public Shared Property VehicleHandles As New Collection(Of GTA.Vehicle)


        Public Shared Sub Add(ByVal VehicletoAdd As GTA.Vehicle)
            VehicleHandles.Add(VehicletoAdd)
        End Sub

        ''' <summary>
        ''' Each vehicle that still exists loses its mission flag and is marked no longer needed
        ''' before the list is cleared.
        ''' </summary>
        Public Shared Sub Release()
            For Each VehicleHandle As Vehicle In VehicleHandles
                If Game.Exists(VehicleHandle) = True Then
                    VehicleHandle.isRequiredForMission = False
                    VehicleHandle.NoLongerNeeded()
                    VehicleHandle = Nothing
                End If
            Next
            VehicleHandles.Clear()
        End Sub

    End Class


End Module
