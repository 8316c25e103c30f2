''' <summary>
''' An Integer value paired with a flag saying whether it is set.
''' </summary>
Public Interface IIntegerDefinable
    Property IsDefined As Boolean
    Property Value As Integer
End Interface
