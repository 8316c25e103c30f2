' Defines an abstract token-bag base that implements IPNMLTokenBag, plus one concrete bag whose
' tokens share a single case. The base supplies bag merging and the two removal helpers in terms
' of Any, One, Add and RemoveIfPresent, and leaves storage and case rules to subclasses.
' PNMLUniformlyCasedTokenBag stores tokens in an ArrayList and takes its case from the first token
' added while it is empty. Later tokens of a different case are dropped silently, and the case
' queries compare against that stored case.
Namespace PNML
Public MustInherit Class PNMLDontCastToThisTokenBag
    Implements IPNMLTokenBag

    ' a protected base class for concrete TokenContent bags (uniform, none, mixed) 
    ' derived classes must overload CastTo, OfCase, GetEnumerator, Count, ... 
    ' This ensures that casts to this class (which implements an fundamental interface
    ' of TokenBags) are detected and the error made evident by a runtime error when 
    ' a derived class instance (like UniformTokenBag) is "cast down" to PNMLDontCastToThisTokenBag

    Protected Sub New()
    End Sub

    ' Enumerable:
    Public Sub AddBag(ByVal b As IPNMLTokenBag) Implements IPNMLTokenBag.AddBag
        ' Each token goes through the subclass's Add, so tokens the subclass rejects are not
        ' added.
        For Each token As PNMLTokenContent In b
            Add(token)
        Next
    End Sub
    Public Function RemoveAny(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenEnumerableRO.RemoveAny
        ' In effect choose any token content "at random" (non-deterministically)
        Dim token As PNMLTokenContent = Any(gen)
        ' An empty bag returns Nothing and removes nothing.
        If token Is Nothing Then Return Nothing
        ' Removes a token that compares equal to the chosen one, as the subclass's RemoveIfPresent
        ' defines equality.
        RemoveIfPresent(token)
        Return token
    End Function

    Public Function RemoveOne() As PNMLTokenContent Implements IPNMLTokenEnumerableRO.RemoveOne
        ' In effect chooses the "first" token "at random" (non-deterministically)
        Dim token As PNMLTokenContent = One()
        If token Is Nothing Then Return Nothing
        RemoveIfPresent(One())
        Return token
    End Function

    Public MustOverride Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenBagRO.Any
    Public MustOverride Function Clone() As IPNMLTokenBag Implements IPNMLTokenBagRO.Clone
    Public MustOverride ReadOnly Property Count() As Integer Implements IPNMLTokenBagRO.Count
    Public MustOverride ReadOnly Property IsEmpty() As Boolean Implements IPNMLTokenBagRO.IsEmpty
    Public MustOverride Function One() As PNMLTokenContent Implements IPNMLTokenBagRO.One
    Public MustOverride Function Cased(ByVal tokenCase As PNMLCase) As IPNMLTokenBagRO Implements IPNMLTokenBagRO.Cased
    Public MustOverride Function SomeTokenWithCase(ByVal tokenCase As PNMLCase) As PNMLTokenContent Implements IPNMLTokenBagRO.SomeTokenWithCase
    Public MustOverride Sub Add(ByVal token As PNMLTokenContent) Implements IPNMLTokenBag.Add
    Public MustOverride Sub Clear() Implements IPNMLTokenBag.Clear
    Public MustOverride Sub ClearCased() Implements IPNMLTokenBag.ClearCased
    Public MustOverride Function RemoveAnyWithCase(ByVal tokenCase As PNMLCase, ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenBag.RemoveAnyWithCase
    Public MustOverride Sub RemoveBag(ByVal b As IPNMLTokenBag) Implements IPNMLTokenBag.RemoveBag
    Public MustOverride Function RemoveIfPresent(ByVal token As PNMLTokenContent) As Boolean Implements IPNMLTokenBag.RemoveIfPresent
    Public MustOverride Function GetEnumerator() As IPNMLTokenEnumerator Implements IPNMLTokenEnumerable.GetEnumerator
    Public MustOverride Function Merged(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent Implements IPNMLTokenBagRO.Merged
End Class

#Region "Uniformly Cased"
Public Class PNMLUniformlyCasedTokenBag
    Inherits PNMLDontCastToThisTokenBag
    ''' <summary>
    ''' Tokens are kept in insertion order and may repeat.
    ''' </summary>
    Private _tokens As New ArrayList
    ''' <summary>
    ''' The case of the first token added while the bag was empty. Only the next Add to an empty bag
    ''' resets it; Clear and ClearCased leave it unchanged.
    ''' </summary>
    Private _case As PNMLCase

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return _tokens.Count
        End Get
    End Property
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return (_tokens.Count = 0)
        End Get
    End Property
    Private Function item(ByVal index As Integer) As PNMLTokenContent
        ' Indexes out of range give Nothing instead of an exception.
        If index >= 0 AndAlso index < _tokens.Count Then
            Return CType(_tokens(index), PNMLTokenContent)
        End If
        Return Nothing
    End Function
    Public Overrides Sub Clear()
        _tokens.Clear()
    End Sub
    Public Overrides Function Cased(ByVal tokenCase As PNMLCase) As IPNMLTokenBagRO
        ' Compares cases by reference. Any other case gets a new empty bag, not a filtered copy.
        If tokenCase Is _case Then Return Me
        Return New PNMLUniformlyCasedTokenBag
    End Function
    Public Overrides Sub ClearCased()
        ' Walks backwards so that RemoveAt does not shift indexes still to be visited. Tokens with
        ' no case are kept.
        For i As Integer = _tokens.Count - 1 To 0 Step -1
            Dim token As PNMLTokenContent = item(i)
            If token.tokenCase IsNot Nothing Then _tokens.RemoveAt(i)
        Next
    End Sub
    Public Overrides Sub Add(ByVal token As PNMLTokenContent)
        ' An empty bag adopts the token's case. A bag with no case rejects cased tokens. Otherwise
        ' a token is kept only if its case compares equal (CompareTo = 0) to the bag's case, so a
        ' bag of case A silently drops a token of case B.
        If IsEmpty Then
            _case = token.tokenCase
            _tokens.Add(token)
        ElseIf _case Is Nothing AndAlso token.tokenCase IsNot Nothing Then
            ' Do nothing! Is not uniformly cased as _case is nothing (i.e. empty, default case)
        ElseIf _case Is Nothing OrElse _case.CompareTo(token.tokenCase) = 0 Then
            _tokens.Add(token)
        End If
    End Sub
    Public Overrides Function RemoveIfPresent(ByVal token2lose As PNMLTokenContent) As Boolean
        ' Returns right after Remove because changing the ArrayList invalidates the running
        ' enumerator. Only the first token that compares equal is removed.
        For Each token As PNMLTokenContent In Me
            If token.CompareTo(token2lose) = 0 Then
                _tokens.Remove(token) : Return True
            End If
        Next
        Return False
    End Function
    Public Overrides Sub RemoveBag(ByVal b As IPNMLTokenBag)
        For Each token As PNMLTokenContent In b
            RemoveIfPresent(token)
        Next
    End Sub
    Public Overrides Function Clone() As IPNMLTokenBag
        ' The copy is rebuilt through AddBag, so each token passes Add's case rules again.
        Dim b As IPNMLTokenBag = New PNMLUniformlyCasedTokenBag
        b.AddBag(Me)
        Return b
    End Function
    Public Overrides Function One() As PNMLTokenContent
        For Each token As PNMLTokenContent In Me
            Return token
        Next
        Return Nothing
    End Function
    Public Overrides Function Any(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent
        If IsEmpty Then Return Nothing
        ' The index is floor(draw × Count): three tokens and a draw of 0.5 give floor(1.5) = 1.
        Dim index As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * _tokens.Count))
        Return CType(_tokens(index), PNMLTokenContent)
    End Function
    Public Overrides Function SomeTokenWithCase(ByVal tokenCase As PNMLCase) As PNMLTokenContent
        ' A bag with no case matches only a request for no case, and a cased bag matches a case
        ' that compares equal. On a match the first token is returned.
        If _case Is Nothing Then
            If tokenCase Is Nothing Then Return One() Else Return Nothing
        ElseIf _case.CompareTo(tokenCase) = 0 Then
            Return One()
        End If
        Return Nothing
    End Function
    Public Overrides Function RemoveAnyWithCase(ByVal tokenCase As PNMLCase, ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent
        ' Applies the same case test as SomeTokenWithCase, then removes a randomly chosen token.
        If _case Is Nothing Then
            If tokenCase Is Nothing Then Return RemoveAny(gen) Else Return Nothing
        ElseIf _case.CompareTo(tokenCase) = 0 Then
            Return RemoveAny(gen)
        End If
        Return Nothing
    End Function
    Public Overrides Function Merged(ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLTokenContent
        ' For a uniformly cased bag, merging returns one randomly chosen token unchanged.
        Return Any(gen)
    End Function
    Private Class PNMLTokenEnumeratorFromUniformlyCasedBag
        Implements IPNMLTokenEnumerator
        Protected uEnumerator As IEnumerator

        Sub New(ByVal tb As PNMLUniformlyCasedTokenBag)
            ' Walks the ArrayList directly, so the bag must not change while it is being
            ' enumerated.
            uEnumerator = tb._tokens.GetEnumerator()
        End Sub
        Public Overridable Function MoveNext() As Boolean Implements IPNMLTokenEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPNMLTokenEnumerator.Reset
            uEnumerator.Reset()
        End Sub
        Public ReadOnly Property Current() As PNMLTokenContent Implements IPNMLTokenEnumerator.Current
            Get
                Return CType(uEnumerator.Current, PNMLTokenContent)
            End Get
        End Property
    End Class

    Public Overrides Function GetEnumerator() As IPNMLTokenEnumerator
        Return New PNMLTokenEnumeratorFromUniformlyCasedBag(Me)
    End Function
End Class
#End Region

End Namespace
