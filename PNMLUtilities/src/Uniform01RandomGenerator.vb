''' <summary>
''' Wraps System.Random and exposes Next and NextDouble only through the interface. SetSeed lets
''' subclasses replace the generator with a seeded one.
''' </summary>
Public Class Uniform01RandomGenerator

	Implements IUniform01RandomGenerator

	Public Sub New()

	End Sub

	Private _rg As New Random


	Protected Sub SetSeed(ByVal seed As Integer)

		_rg = New Random(seed)

	End Sub


	Private ReadOnly Property [Next]() As Integer Implements IUniform01RandomGenerator.[Next]
		Get
			Return _rg.Next
		End Get
	End Property


	Private ReadOnly Property NextDouble() As Double Implements IUniform01RandomGenerator.NextDouble
		Get
			Return _rg.NextDouble
		End Get
	End Property


End Class
