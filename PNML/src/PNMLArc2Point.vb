' Stores a drawing point for each arc in a hashtable and treats Point.Empty, the point (0,0), as
' the value of any arc without an entry. The setter removes an arc when given an empty point, so
' Domain lists only arcs with a non-empty point and Clone copies exactly those.
Namespace PNML
Public Class PNMLArc2Point
    Implements PNML.IPNMLArc2Point

    Public Sub New()
        _hash = New Hashtable()
    End Sub

    Private _hash As Hashtable

    Public ReadOnly Property Domain() As IEnumerable Implements IPNMLArc2Point.Domain
        Get
            Dim arcList As New ArrayList()
            Dim arc As PNMLArc
            ' Each key is cast to PNMLArc as it is read; the indexer only ever adds PNMLArc keys.
            For Each arc In _hash.Keys
                arcList.Add(arc)
            Next arc
            Return arcList
        End Get
    End Property

    Default Public Property Item(ByVal orig As PNMLArc) As System.Drawing.Point Implements IPNMLArc2Point.Item
        Get
            If _hash.ContainsKey(orig) Then
                Return CType(_hash(orig), System.Drawing.Point)
            Else
                Return System.Drawing.Point.Empty
            End If
        End Get
        Set(ByVal newValue As System.Drawing.Point)
            ' Assigning (0,0) deletes the entry, so a point at the origin cannot be told apart
            ' from having no point.
            If Not newValue.IsEmpty Then
                If _hash.ContainsKey(orig) Then
                    _hash(orig) = newValue
                ElseIf newValue.IsEmpty Then
                    If _hash.ContainsKey(orig) Then _hash.Remove(newValue)
                    Return
                Else
                    _hash.Add(orig, newValue)
                End If
            Else
                If _hash.ContainsKey(orig) Then _hash.Remove(orig)
                Return
            End If
        End Set
    End Property

    Public ReadOnly Property Clone() As IPNMLArc2Point Implements IPNMLArc2Point.Clone
        Get
            Dim res As IPNMLArc2Point = New PNMLArc2Point()
            Dim orig As PNMLArc
            For Each orig In Me.Domain
                If Not Me.Item(orig).IsEmpty Then
                    ' Point is a structure, so the clone holds its own copies of the points while
                    ' the arc keys are shared.
                    res.Item(orig) = Me.Item(orig)
                End If
            Next
            Return res
        End Get
    End Property

End Class
End Namespace
