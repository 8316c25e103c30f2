''' <summary>
''' A Double value paired with a flag saying whether it is set.
''' </summary>
Public Interface IDoubleDefinable
    Property IsDefined As Boolean
    Property Value As Double
End Interface
