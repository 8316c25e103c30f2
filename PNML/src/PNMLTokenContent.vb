' Wraps a token's case and value, and orders tokens by their case through either CompareTo or a
' separate comparer.
Namespace PNML
Public NotInheritable Class PNMLTokenContent
    Implements IComparable

    Private _case As PNMLCase
    Private _value As Object
    Public ReadOnly Property tokenCase() As PNMLCase
        Get
            Return _case
        End Get
    End Property
    Public ReadOnly Property tokenValue() As Object
        Get
            Return _value
        End Get
    End Property
    Sub New()

    End Sub
    Sub New(ByVal c As PNMLCase)
        _case = c
    End Sub
    Sub New(ByVal c As PNMLCase, ByVal value As Object)
        _case = c
        _value = value
    End Sub

    ' TOKEN: Compare case numbers

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim other As PNMLTokenContent
        ' Anything that is not token content compares as less than this token.
        If TypeOf obj Is PNMLTokenContent Then
            other = obj
        Else
            Return -1
        End If
        ' In this method, a token with a case sorts before a token without one, and two tokens
        ' without a case are equal.
        If other.tokenCase Is Nothing Then
            If Me.tokenCase Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If Me.tokenCase Is Nothing Then
                Return 1
            Else
                Return (Me.tokenCase).CompareTo(other.tokenCase)
            End If
        End If

    End Function

End Class

''' <summary>
''' Casts both arguments, so it only works on token content.
''' </summary>
Public Class PNMLTokenComparer
    Implements IComparer

    ' TOKEN comparer.
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim xx As PNMLTokenContent = DirectCast(x, PNMLTokenContent)
        Dim yy As PNMLTokenContent = DirectCast(y, PNMLTokenContent)
        ' A caseless token sorts first, two caseless tokens are equal; otherwise the cases are
        ' compared.
        If xx.tokenCase Is Nothing Then
            If yy.tokenCase Is Nothing Then Return 0
            Return -1
        End If
        If yy.tokenCase Is Nothing Then
            Return 1
        End If
        Return xx.tokenCase.CompareTo(yy.tokenCase)
    End Function
End Class
End Namespace
