''' <summary>
''' Extends SimpleBooleanDefinable so that each real change of IsDefined or Value calls Notify on
''' the Observatory that AddObserver registers callbacks with. A write that leaves the state
''' unchanged returns early. Setting Value marks it defined through the base setter, so the change
''' notifies once. Clone builds a copy whose default is the current value, copies IsDefined, then
''' replaces the copy's Observatory with a clone of this one.
''' </summary>
Public Class BooleanObservable
    Inherits SimpleBooleanDefinable
    Private _observers As Observatory
    Public Sub New(ByVal defaultValue As Boolean)
        MyBase.New(defaultValue)
        _observers = New Observatory
    End Sub
    Public Sub AddObserver(ByVal obs As ObserverDelegate)
        _observers.OnChange(obs)
    End Sub
    Public Overrides Property IsDefined() As Boolean
        Get
            Return MyBase.IsDefined()
        End Get
        Set(ByVal value As Boolean)
            If MyBase.IsDefined() = value Then Return
            MyBase.IsDefined = value
            _observers.Notify()
        End Set
    End Property
    Public Overrides Property Value() As Boolean
        Get
            Return MyBase.Value()
        End Get
        Set(ByVal value As Boolean)
            If (MyBase.IsDefined() AndAlso MyBase.Value() = value) Then Return
            MyBase.Value = value
            If Not MyBase.IsDefined Then MyBase.IsDefined = True _
            Else _observers.Notify()
        End Set
    End Property

    Public Function Clone() As BooleanObservable
        Dim b As BooleanObservable = New BooleanObservable(Value)
        b.IsDefined = IsDefined
        b._observers = _observers.Clone
        Return b
    End Function
End Class
