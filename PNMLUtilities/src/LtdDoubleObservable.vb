''' <summary>
''' Wrapper around IDoubleObservable that keeps the "value" between the given bounds.
''' </summary>
Public Class LtdDoubleObservable

	Implements IDoubleObservable

	''' <summary>
	''' Delegates the flag, the observers and the storage to the wrapped observable, and only clamps
	''' values written through Value to the bounds.
	''' </summary>
	Private _wrapped As IDoubleObservable
	Private _min As Double
	Private _max As Double


	Public Sub New(ByVal wrapped As IDoubleObservable, ByVal minimum As Double, ByVal maximum As Double)

		_wrapped = wrapped
		_min = minimum
		_max = maximum
		' Writes the current value back through the clamping setter, so a wrapped value already
		' out of range is pulled inside, e.g. 5 with bounds 0 and 1 becomes 1.
		Me.Value = Me.Value

	End Sub

	Public Property IsDefined() As Boolean Implements IDoubleDefinable.IsDefined
		Get
			Return _wrapped.IsDefined
		End Get
		Set(ByVal value As Boolean)
			_wrapped.IsDefined = value
		End Set
	End Property


	Public Property Value() As Double Implements IDoubleDefinable.Value

		Get
			Return _wrapped.Value
		End Get

		Set(ByVal value As Double)

			_wrapped.Value = Math.Min(Math.Max(value, _min), _max)

		End Set

	End Property


	Public Sub AddObserver(ByVal obs As ObserverDelegate) _
		Implements IDoubleObservable.AddObserver

		_wrapped.AddObserver(obs)

	End Sub


	Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone
		Return New LtdDoubleObservable(_wrapped.Clone, _min, _max)
	End Function


End Class
