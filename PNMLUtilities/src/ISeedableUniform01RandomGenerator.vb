''' <summary>
''' Adds a readable and settable integer Seed to the random generator.
''' </summary>
Public Interface ISeedableUniform01RandomGenerator
    Inherits IUniform01RandomGenerator
    Shadows Property Seed As Integer
End Interface
