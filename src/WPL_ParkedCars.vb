''' <summary>
''' Native names are plain strings, so a misspelling is not caught at compile time.
''' </summary>
Module WPL_ParkedCars
    Public Sub OverrideNumOfParkedCars(ByVal newNum As Integer)  'Set max number of parked cars in randomly generated areas.
        GTA.Native.Function.Call("OVERRIDE_NUMBER_OF_PARKED_CARS", newNum)
    End Sub
    Public Sub SetParkedDensityMultiplier(ByVal Density As Single) 'Density setting for parked cars.
        GTA.Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", Density)
    End Sub
End Module
