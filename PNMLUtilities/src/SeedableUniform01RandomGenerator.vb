''' <summary>
''' Uniform generator whose seed can be read back and reset.
''' </summary>
Public Class SeedableUniform01RandomGenerator

	Inherits Uniform01RandomGenerator

	Implements ISeedableUniform01RandomGenerator

	Public Sub New(ByVal seed As Integer)

		Me.New()
		' Reseeds after the base constructor has created a generator seeded from the clock.
		SetSeed(seed)
		_seed = seed

	End Sub


	Public Sub New()
		' Seeded from the clock, and through Seed, so that the seed can be read back and replayed.
		Seed = Environment.TickCount
	End Sub

	Private _seed As Integer


	Public Property Seed() As Integer Implements ISeedableUniform01RandomGenerator.Seed

		Get
			Return _seed
		End Get

		Set(ByVal value As Integer)

			' Setting the seed restarts the sequence.
			SetSeed(value)
			_seed = value

		End Set

	End Property


End Class
