Imports System.Numerics
Imports PNML
Imports PNMLReductions

Namespace Global.wellformedfreechoice

    ''' <summary>
    ''' An exact fraction.
    ''' </summary>
    Friend Structure Rational
        Public ReadOnly Num As BigInteger
        Public ReadOnly Den As BigInteger

        Public Sub New(ByVal n As BigInteger, ByVal d As BigInteger)
            If d.Sign < 0 Then
                n = -n
                d = -d
            End If
            Dim g As BigInteger = BigInteger.GreatestCommonDivisor(n, d)
            Num = n / g
            Den = d / g
        End Sub

        Public Sub New(ByVal n As Integer)
            Me.New(n, 1)
        End Sub

        Public ReadOnly Property Sign() As Integer
            Get
                Return Num.Sign
            End Get
        End Property

        Public Shared Operator -(ByVal a As Rational, ByVal b As Rational) As Rational
            Return New Rational(a.Num * b.Den - b.Num * a.Den, a.Den * b.Den)
        End Operator

        Public Shared Operator *(ByVal a As Rational, ByVal b As Rational) As Rational
            Return New Rational(a.Num * b.Num, a.Den * b.Den)
        End Operator

        Public Shared Operator /(ByVal a As Rational, ByVal b As Rational) As Rational
            Return New Rational(a.Num * b.Den, a.Den * b.Num)
        End Operator

        Public Shared Operator <(ByVal a As Rational, ByVal b As Rational) As Boolean
            Return (a - b).Sign < 0
        End Operator

        Public Shared Operator >(ByVal a As Rational, ByVal b As Rational) As Boolean
            Return (a - b).Sign > 0
        End Operator
    End Structure

    Friend Module LinearAlgebra
        ''' <summary>
        ''' Whether b is a combination of the columns of a with coefficients of at least 0: the first
        ''' phase of the simplex method in exact arithmetic, with Bland's rule.
        ''' </summary>
        Public Function IsNonNegativeCombination(ByVal a As Integer(,), ByVal b As Integer()) As Boolean
            Dim m As Integer = b.Length, n As Integer = a.GetLength(1), w As Integer = n + m
            Dim t(m - 1, w) As Rational
            Dim basis(m - 1) As Integer
            Dim c(w) As Rational
            For j As Integer = 0 To w
                c(j) = New Rational(0)
            Next
            For i As Integer = 0 To m - 1
                Dim s As Integer = If(b(i) < 0, -1, 1)
                For j As Integer = 0 To w - 1
                    If j < n Then t(i, j) = New Rational(s * a(i, j)) Else t(i, j) = New Rational(If(j - n = i, 1, 0))
                Next
                t(i, w) = New Rational(s * b(i))
                basis(i) = n + i
                ' The cost row holds the reduced costs of the sum of the artificial variables.
                For j As Integer = 0 To w
                    If j < n OrElse j = w Then c(j) = c(j) - t(i, j)
                Next
            Next
            Do
                Dim e As Integer = -1
                For j As Integer = 0 To w - 1
                    If c(j).Sign < 0 Then
                        e = j
                        Exit For
                    End If
                Next
                If e < 0 Then Exit Do
                Dim r As Integer = -1
                Dim best As Rational = Nothing
                For i As Integer = 0 To m - 1
                    If t(i, e).Sign <= 0 Then Continue For
                    Dim ratio As Rational = t(i, w) / t(i, e)
                    If r < 0 OrElse ratio < best OrElse (Not ratio > best AndAlso basis(i) < basis(r)) Then
                        r = i
                        best = ratio
                    End If
                Next
                If r < 0 Then Exit Do
                Dim p As Rational = t(r, e)
                For j As Integer = 0 To w
                    t(r, j) = t(r, j) / p
                Next
                For i As Integer = 0 To m - 1
                    If i = r OrElse t(i, e).Sign = 0 Then Continue For
                    Dim f As Rational = t(i, e)
                    For j As Integer = 0 To w
                        t(i, j) = t(i, j) - f * t(r, j)
                    Next
                Next
                Dim fc As Rational = c(e)
                For j As Integer = 0 To w
                    c(j) = c(j) - fc * t(r, j)
                Next
                basis(r) = e
            Loop
            Return c(w).Sign = 0
        End Function
    End Module

    ''' <summary>
    ''' The incidence matrix of a net of places and transitions joined by inflow, outflow and biflow
    ''' arcs only.
    ''' </summary>
    Friend Class Incidence
        Public ReadOnly Places As New ArrayList
        Public ReadOnly Transitions As New ArrayList
        Public ReadOnly C As Integer(,)

        Public Sub New(ByVal net As PNMLNet)
            For Each p As PNMLPlace In net.place
                Places.Add(p)
            Next
            For Each t As PNMLTransition In net.trans
                Transitions.Add(t)
            Next
            ReDim C(Places.Count - 1, Transitions.Count - 1)
            For j As Integer = 0 To Transitions.Count - 1
                Dim t As PNMLTransition = DirectCast(Transitions(j), PNMLTransition)
                For i As Integer = 0 To Places.Count - 1
                    C(i, j) = t.PostRefBag.Count(DirectCast(Places(i), PNMLPlace)) - t.PreRefBag.Count(DirectCast(Places(i), PNMLPlace))
                Next
            Next
        End Sub

        ''' <summary>
        ''' True for a net of plain places and AND transitions with channel arcs, and no pages.
        ''' </summary>
        Public Shared Function Fits(ByVal net As PNMLNet) As Boolean
            If Not net.page.IsEmpty OrElse Not net.refPlace.IsEmpty OrElse AnyXor(net.trans) Then Return False
            For Each p As PNMLPlace In net.place
                If p.IsStore Then Return False
            Next
            For Each a As PNMLTransPlaceArc In net.arc
                If Not PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Whether row (or column) k is a non-negative combination of the other rows (columns).
        ''' </summary>
        Public Function Dependent(ByVal k As Integer, ByVal rows As Boolean) As Boolean
            Dim count As Integer = If(rows, Places.Count, Transitions.Count)
            Dim length As Integer = If(rows, Transitions.Count, Places.Count)
            If count < 2 Then Return False
            Dim a(length - 1, count - 2) As Integer
            Dim b(length - 1) As Integer
            For x As Integer = 0 To length - 1
                b(x) = If(rows, C(k, x), C(x, k))
                Dim col As Integer = 0
                For y As Integer = 0 To count - 1
                    If y = k Then Continue For
                    a(x, col) = If(rows, C(y, x), C(x, y))
                    col += 1
                Next
            Next
            Return IsNonNegativeCombination(a, b)
        End Function
    End Class

    ''' <summary>
    ''' A selected place whose row of the incidence matrix is a non-negative combination of the
    ''' other places' rows goes; with columns, the same for transitions.
    ''' </summary>
    Friend Class LinearlyDependentNode
        Inherits PNMLReductionRule

        Private _rows As Boolean

        Public Sub New(ByVal rows As Boolean)
            _rows = rows
        End Sub

        Protected Overrides Function Match(ByVal sel As IPNMLSelectionRO) As PNMLNode()
            Dim inc As New Incidence(sel.Net)
            Dim nodes As ArrayList = If(_rows, inc.Places, inc.Transitions)
            For k As Integer = 0 To nodes.Count - 1
                Dim n As PNMLNode = DirectCast(nodes(k), PNMLNode)
                If sel.Contains(n) AndAlso Not Keep.Contains(n) AndAlso inc.Dependent(k, _rows) Then Return New PNMLNode() {n}
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Desel and Esparza's reduction of free-choice nets: the abstraction rule and the removal of
    ''' linearly dependent places and transitions, until none holds. A well-formed free-choice net
    ''' ends as one place and one transition in a loop.
    ''' </summary>
    Public Class WellFormedFreeChoiceReduction
        Inherits PNMLRuleSet

        Public Sub New()
            MyBase.New(New PNMLAbstractionRule(), New LinearlyDependentNode(True), New LinearlyDependentNode(False))
        End Sub

        ''' <summary>
        ''' Every arc from a place p to a transition t has p• = {t} or •t = {p}.
        ''' </summary>
        Protected Overrides Function Holds(ByVal sel As IPNMLSelectionRO) As Boolean
            Dim net As PNMLNet = sel.Net
            If Not Incidence.Fits(net) Then Return False
            For Each t As PNMLTransition In net.trans
                For Each p As PNMLRefOrPlace In t.Preset
                    If p.Postset.Count > 1 AndAlso t.Preset.Count > 1 Then Return False
                Next
            Next
            Return True
        End Function

    End Class

End Namespace
