''' <summary>
''' Gamma distribution with shape NrExponentialDraws and scale ExponentialMean, so Mean is shape ×
''' scale and Deviation is √shape × scale. Setting Deviation to d derives the scale as d²/Mean and
''' then the shape as (d/scale)²; e.g. Mean 4 and Deviation 2 give scale 1 and shape 4. With a
''' nonzero shape, setting Mean recomputes the scale and then restores the earlier Deviation. Shape
''' 0 is a point mass at the scale, and a zero scale forces shape 0. Random returns Mean when
''' Deviation is 0, and otherwise rejection-samples an unscaled gamma variate of that shape and
''' multiplies it by Mean/shape.
''' </summary>
Public Class GammaDistribution

	Implements IProbabilityDistribution


	Public Sub New()

		Mean = 1
		Deviation = 0

	End Sub

	Private _nrExponentialDraws As Double
	Private _exponentialMean As Double


	Public Overridable Property NrExponentialDraws() As Double
		Get
			Return _nrExponentialDraws
		End Get
		Set(ByVal value As Double)
			If ExponentialMean = 0 Then
				_nrExponentialDraws = 0
				Exit Property
			End If
			If value < 0 Then value = 0
			_nrExponentialDraws = value
		End Set
	End Property


	Public Overridable Property ExponentialMean() As Double
		Get
			Return _exponentialMean
		End Get
		Set(ByVal value As Double)
			If value <= 0 Then value = 0
			_exponentialMean = value
			If _exponentialMean = 0 Then _nrExponentialDraws = 0
		End Set
	End Property


	Public Property Mean() As Double Implements IProbabilityDistribution.Mean
		Get
			If NrExponentialDraws = 0 Then Return ExponentialMean
			Try
				Return ExponentialMean * NrExponentialDraws
			Catch ex As OverflowException
				Return Double.PositiveInfinity
			End Try
		End Get
		Set(ByVal value As Double)
			If value < 0 Then value = 0
			If Mean = value Then Exit Property
			If NrExponentialDraws = 0 Then
				ExponentialMean = value
			Else
				Dim d As Double = Deviation
				Try
					ExponentialMean = value / NrExponentialDraws
				Catch ex As OverflowException
					ExponentialMean = value
				End Try
				Deviation = d
			End If
		End Set
	End Property


	Public Property Deviation() As Double Implements IProbabilityDistribution.Deviation
		Get
			Return Math.Sqrt(NrExponentialDraws) * ExponentialMean
		End Get
		Set(ByVal value As Double)
			If value < 0 Then value = 0
			If Deviation = value Then Exit Property
			If value = 0 Then
				Dim m As Double = Mean
				NrExponentialDraws = 0
				Mean = m
				Exit Property
			End If
			If ExponentialMean = 0 Then
				NrExponentialDraws = 0
				Exit Property
			End If
			Try
				ExponentialMean = value ^ 2 / Mean
			Catch ex As OverflowException
				ExponentialMean = Double.PositiveInfinity
			End Try
			Try
				NrExponentialDraws = (value / ExponentialMean) ^ 2
			Catch e As Exception
				NrExponentialDraws = 0
			End Try
		End Set
	End Property


	Public Overridable ReadOnly Property Random(ByVal gen As IUniform01RandomGenerator) As Double
		Get

			If Deviation = 0 Then Return Mean
			Try
				Return Mean * unScaledRandomDevroyeGamma(NrExponentialDraws, gen) / NrExponentialDraws
			Catch e As Exception
				Return Mean
			End Try

		End Get
	End Property


	Private Shared Function unscaledRandomErlang(ByVal nrExponentialDraws As Integer, _
		ByVal gen As IUniform01RandomGenerator) As Double

		Dim e As Double = 0
		For i As Integer = 1 To nrExponentialDraws
			e -= Math.Log(1 - gen.NextDouble)
		Next
		Return e

	End Function


	Private Shared Function unScaledRandomDevroyeGamma( _
		ByVal nrExponentialDraws As Double, ByVal gen As IUniform01RandomGenerator) As Double

		Dim a As Double = nrExponentialDraws
		If a = 0 Then Return 0

		If a <= 1 Then
			While True
				Dim U As Double = gen.NextDouble
				Dim V As Double = gen.NextDouble
				Dim X As Double = U ^ (1 / a)
				Dim Y As Double = V ^ (1 / (1 - a))
				If (X + Y) <= 1 Then Return X * unScaledRandomDevroyeGamma(2, gen)
			End While
		End If

		Dim b As Double = a - 1
		Dim c As Double = 3 * a - 0.75
		Dim W As Double
		While True
			Dim U As Double = gen.NextDouble
			Dim V As Double = gen.NextDouble
			Dim Y As Double = U * (1 - U)
			Dim X As Double = Math.Sqrt(c / Y) * (U - 0.5)
			W = b + X
			If W >= 0 Then
				Dim Z As Double = 64 * Y ^ 3 * V ^ 2
				If Z <= 1 - 2 * X ^ 2 / W Then Exit While
				If Math.Log(Z) <= 2 * (b * Math.Log(W / b) - X) Then Exit While
			End If
		End While
		Return W

	End Function


End Class
