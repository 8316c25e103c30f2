''' <summary>
''' A Boolean plus a flag telling whether it was explicitly set.
''' </summary>
Public MustInherit Class BooleanDefinable
    ''' <summary>
    ''' Is Value is defined or not. In some contexts, it wouldn't have any meaning.
    ''' In that case, the default value should be used
    ''' </summary>
    Public MustOverride Property IsDefined() As Boolean

    Public MustOverride Property Value() As Boolean
End Class
