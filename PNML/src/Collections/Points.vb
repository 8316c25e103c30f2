' Ordered list of System.Drawing.Point addressed by 1-based indexes. Operations given an index
' outside the range do nothing instead of raising. Clone and Reversed build new lists, while
' Offset shifts the stored points in place.
Imports System.Drawing

Namespace PNML.Collections
Public NotInheritable Class Points
    Implements IPoints

    ' Liste des points
    Private list As ArrayList
    Public Sub New()
        list = New ArrayList
    End Sub

    ''' <summary>
    ''' Index 1 is the first point. A get outside the range runs off the end of the getter and
    ''' returns a default Point (0, 0), and a set outside the range is ignored.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Point
        Get
            If index > 0 AndAlso index <= list.Count Then
                Return CType(list(index - 1), Point)
            End If
        End Get
        Set(ByVal value As Point)
            If index > 0 AndAlso index <= list.Count Then
                list(index - 1) = value
            End If
        End Set
    End Property

    Public Sub Clear() Implements IPoints.Clear
        list.Clear()
    End Sub

    ''' <summary>
    ''' Accepts 1 to Count + 1, and Count + 1 appends. Example: with 2 points, Insert(3, p) adds p
    ''' at the end, while Insert(4, p) does nothing.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal p As Point) Implements IPoints.Insert
        If index > 0 AndAlso index <= list.Count + 1 Then
            list.Insert(index - 1, p)
        End If
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IPoints.RemoveAt
        If index > 0 AndAlso index <= list.Count Then
            list.RemoveAt(index - 1)
        End If
    End Sub

    Public Sub Add(ByVal value As Point) Implements IPoints.Add
        ' Les points ne sont pas tests
        list.Add(value)
    End Sub

    Public Sub Remove(ByVal value As Point) Implements IPoints.Remove
        If list.Contains(value) Then
            list.Remove(value)
        End If
    End Sub

    Public Function Contains(ByVal value As Point) As Boolean Implements IPoints.Contains
        Return list.Contains(value)
    End Function

    ''' <summary>
    ''' Compares point by point in order, so the same points in a different order do not match.
    ''' </summary>
    Public Function HasSamePointsAs(ByVal pts As Points) As Boolean
        If Count() <> pts.Count() Then
            Return False
        End If
        For i As Integer = 1 To Count()
            If Not Item(i).Equals(pts.Item(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function Count() As Integer Implements IPoints.Count
        Return list.Count
    End Function

    Public Sub AddRange(ByVal items As IPoints) Implements IPoints.AddRange
        For Each i As Point In items
            Add(i)
        Next
    End Sub

    ''' <summary>
    ''' Point is a structure, so the clone holds its own copies, and later changes to either list do
    ''' not affect the other.
    ''' </summary>
    Public Function Clone() As Points Implements IPoints.Clone
        Dim result As New Points()
        result.AddRange(Me)
        Return result
    End Function

    Public Function Reversed() As Points Implements IPoints.Reversed
        Dim result As New Points()
        For i As Integer = Count() To 1 Step -1
            result.Add(Item(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Because Point is a structure, each element is copied out, shifted and written back. Shifting
    ''' only the copy would leave the list unchanged.
    ''' </summary>
    Public Sub Offset(ByVal x As Integer, ByVal y As Integer) Implements IPoints.Offset
        Dim ldx As Point
        For i As Integer = 0 To list.Count - 1
            ldx = CType(list(i), Point)
            ldx.Offset(x, y)
            list(i) = ldx
        Next
    End Sub

    Public Function GetEnumerator() As IPointEnumerator Implements IPointEnumerable.GetEnumerator
        Return New PointEnumerator(list.GetEnumerator)
    End Function

    Private Class PointEnumerator
        Implements IPointEnumerator
        Protected uEnumerator As IEnumerator

        Public Sub New(ByVal uEnumerator As IEnumerator)
            Me.uEnumerator = uEnumerator
        End Sub

        Public Overridable Function MoveNext() As Boolean _
                Implements IPointEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function

        Public Sub Reset() Implements IPointEnumerator.Reset
            uEnumerator.Reset()
        End Sub

        Public ReadOnly Property Current() As Point Implements IPointEnumerator.Current
            Get
                Dim r As Object = uEnumerator.Current
                If r Is Nothing Then Return Nothing
                Return CType(r, Point)
            End Get
        End Property
    End Class

End Class
End Namespace
