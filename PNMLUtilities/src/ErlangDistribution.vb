''' <summary>
''' Gamma distribution whose shape setter rounds to a whole number, e.g. 2.6 becomes 3.
''' </summary>
Public Class ErlangDistribution

	Inherits GammaDistribution


	Public Overrides Property NrExponentialDraws() As Double
		Get
			Return MyBase.NrExponentialDraws
		End Get
		Set(ByVal value As Double)
			MyBase.NrExponentialDraws = CInt(value)
		End Set

	End Property


End Class
