''' <summary>
''' Holds a buy price and volume alongside a sell price and volume.
''' </summary>
Friend Structure orderPV
    Dim buyPrice As Double
    Dim buyVol As Double
    Dim sellPrice As Double
    Dim sellVol As Double
End Structure
