''' <summary>
''' Stores a Boolean with a default value and a defined flag, and starts undefined at the default.
''' Changing IsDefined in either direction resets the value to the default, and setting Value marks
''' it defined. Example: with default False, setting Value to True and then IsDefined to False makes
''' Value False again.
''' </summary>
Public Class SimpleBooleanDefinable
    Inherits BooleanDefinable
    Private _value, _default, _isDefined As Boolean
    Public Sub New(ByVal defaultValue As Boolean)
        _default = defaultValue
        _value = defaultValue
        _isDefined = False
    End Sub
    Public Overrides Property IsDefined() As Boolean
        Get
            Return _isDefined
        End Get
        Set(ByVal value As Boolean)
            If _isDefined = value Then Return
            _isDefined = value
            _value = _default
        End Set
    End Property

    Public Overrides Property Value() As Boolean
        Get
            Return _value
        End Get
        Set(ByVal value As Boolean)
            _isDefined = True
            _value = value
        End Set
    End Property

End Class
