' Double values that remember whether they have ever been set, with a default to fall back on.
' SimpleDoubleDefinable holds the value, the default and the flag. DoubleObservable adds an
' Observatory and notifies registered observers when the flag flips or a new value is stored.
#Region "Simple Double Definables"


Public MustInherit Class DoubleDefinable

	Implements IDoubleDefinable

	Protected Sub New()

	End Sub


	Public MustOverride Property IsDefined() As Boolean _
		Implements IDoubleDefinable.IsDefined


	Public MustOverride Property Value() As Double _
		Implements IDoubleDefinable.Value

End Class


Public Class SimpleDoubleDefinable

	Inherits DoubleDefinable

	Public Sub New(ByVal defaultValue As Double)

		_default = defaultValue
		_value = defaultValue
		_isDefined = False

	End Sub


	Private _value As Double
	Private _default As Double
	Private _isDefined As Boolean

	Public Overrides Property IsDefined() As Boolean
		Get
			Return _isDefined
		End Get
		Set(ByVal value As Boolean)
			If _isDefined = value Then Exit Property
			_isDefined = value
			' Any actual change of the flag, in either direction, resets the value to the default,
			' so a value stored before undefining is lost.
			_value = _default
		End Set
	End Property
	

	Public Overrides Property Value() As Double
		Get
			Return _value
		End Get
		Set(ByVal value As Double)
			' Storing a value sets the flag directly, which bypasses the reset done by the
			' IsDefined setter.
			_isDefined = True
			_value = value
		End Set
	End Property

End Class
#End Region

#Region "Double Observables"

Public Class DoubleObservable

	Inherits SimpleDoubleDefinable
	Implements IDoubleObservable


	Public Sub New(ByVal defaultValue As Double)

		MyBase.new(defaultValue)

	End Sub


	Private _observers As New Observatory


	Public Sub AddObserver(ByVal obs As ObserverDelegate) _
		Implements IDoubleObservable.AddObserver

		_observers.OnChange(obs)

	End Sub


	Public Overrides Property IsDefined() As Boolean _
		Implements IDoubleDefinable.IsDefined

		Get
			Return MyBase.IsDefined
		End Get

		Set(ByVal value As Boolean)

			If MyBase.IsDefined = value Then Exit Property
			MyBase.IsDefined = value
			_observers.Notify()

		End Set

	End Property


	Public Overrides Property Value() As Double _
		Implements IDoubleDefinable.Value

		Get
			Return MyBase.Value
		End Get

		Set(ByVal value As Double)

			' Skips only when already defined with an equal value, so an undefined holder given
			' its own default, e.g. 0 with default 0, still becomes defined and notifies.
			If MyBase.IsDefined AndAlso MyBase.Value = value Then Exit Property
			MyBase.Value = value
			If Not MyBase.IsDefined Then
				MyBase.IsDefined = True
			Else
				_observers.Notify()
			End If

		End Set

	End Property

	Public Function Clone() As IDoubleObservable Implements IDoubleObservable.Clone

		Dim copy As New DoubleObservable(Value)
		copy.IsDefined = IsDefined
		' Observers are copied after IsDefined is set, so setting up the copy fires no callbacks,
		' and the copy then owns a separate list holding the same delegates.
		copy._observers = _observers.Clone
		Return copy

	End Function


End Class
#End Region
