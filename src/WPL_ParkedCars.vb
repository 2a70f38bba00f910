''' <summary>
''' Native names are plain strings, so a misspelling is not caught at compile time.
''' </summary>
Module WPL_ParkedCars
    ''' <summary>
    ''' One 56-byte parked car record of a placement file.
    ''' </summary>
    Public Structure ParkedCars
        Public PositionX As Single
        Public PositionY As Single
        Public PositionZ As Single
        Public RotationX As Single
        Public RotationY As Single
        Public RotationZ As Single
        Public Hash As Integer
        Public Unknown1 As Integer
        Public Unknown2 As Integer
        Public Unknown3 As Integer
        Public Unknown4 As Integer
        Public Unknown5 As UInteger
        Public Unknown6 As Integer
        Public Unknown7 As Integer
    End Structure
    Public Sub OverrideNumOfParkedCars(ByVal newNum As Integer)  'Set max number of parked cars in randomly generated areas.
        GTA.Native.Function.Call("OVERRIDE_NUMBER_OF_PARKED_CARS", newNum)
    End Sub
    Public Sub SetParkedDensityMultiplier(ByVal Density As Single) 'Density setting for parked cars.
        GTA.Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", Density)
    End Sub
End Module
