''' <summary>
''' Read-only properties that yield the next random Integer and the next random Double.
''' </summary>
Public Interface IUniform01RandomGenerator
    ReadOnly Property [Next] As Integer
    ReadOnly Property NextDouble As Double
End Interface
