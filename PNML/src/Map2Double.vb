' Holds a sparse map from arbitrary keys to doubles that reads as a fixed default for any key not
' stored, with the same invariant as Map2Integer: the indexer never keeps a key whose value equals
' the default. The shared AddDouble and SubtractDouble take two doubles and return one, the shape
' with which ElementWise invokes op. Clone and ElementWise build their results through the
' indexer, so results equal to the new default are dropped.
Imports PNML
Imports System.Collections

Namespace PNML
Public Class Map2Double
    Implements PNML.IMap2Double

    Public Overloads Shared Function AddDouble(ByVal x As Double, ByVal y As Double) As Double
        Return x + y
    End Function
    Public Overloads Shared Function SubtractDouble(ByVal x As Double, ByVal y As Double) As Double
        Return x - y
    End Function
    Private _hash As Hashtable

    Private _defaultValue As Double
    Public ReadOnly Property Domain() As IEnumerable Implements IMap2Double.Domain
        Get
            ' Copies the keys into a new list, so callers can write to the map while iterating the
            ' result.
            Dim objectList As ArrayList = New ArrayList()
            Dim orig As Object
            For Each orig In _hash.Keys
                objectList.Add(orig)
            Next orig
            Return objectList
        End Get
    End Property


    Public ReadOnly Property DefaultValue() As Double Implements IMap2Double.DefaultValue
        Get
            Return _defaultValue
        End Get
    End Property

    Public Sub New(ByVal defaultValue As Double)
        _hash = New Hashtable()
        _defaultValue = defaultValue
    End Sub

    Default Public Property Item(ByVal orig As Object) As Double Implements IMap2Double.Item
        Get
            If _hash.ContainsKey(orig) Then
                Return CDbl(_hash(orig))
            Else
                Return _defaultValue
            End If
        End Get
        Set(ByVal newValue As Double)
            ' Comparison with the default is exact, so a value that differs from it only by
            ' rounding, such as 0.1 + 0.2 - 0.3 against 0, is still stored.
            If Not newValue = Me.DefaultValue Then
                If _hash.ContainsKey(orig) Then
                    _hash(orig) = newValue
                ElseIf newValue = _defaultValue Then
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

    Public ReadOnly Property Clone() As IMap2Double Implements IMap2Double.Clone
        Get
            Dim res As New Map2Double(Me.DefaultValue)
            Dim orig As Object
            For Each orig In Me.Domain
                If Not Me.Item(orig) = Me.DefaultValue Then
                    res.Item(orig) = Me.Item(orig)
                End If
            Next
            Return res
        End Get
    End Property

    Public Function ElementWise(ByVal op As DoubleOperationDelegate, ByVal map As IMap2Double) As IMap2Double _
        Implements IMap2Double.ElementWise
        ' Example with SubtractDouble: this {a:5} default 0 and map {a:5, b:2} default 0 give
        ' default 0, a -> 0 (which the setter leaves unstored) and b -> 0 - 2 = -2 from the second
        ' loop.
        Dim res As New Map2Double(op.Invoke(_defaultValue, map.DefaultValue))
        Dim orig As Object
        For Each orig In Me.Domain
            res.Item(orig) = op.Invoke(Me.Item(orig), map.Item(orig))
        Next
        For Each orig In map.Domain
            ' Keys stored here never read as the default, so this picks exactly the keys stored
            ' only in map.
            If Me.Item(orig) = Me.DefaultValue Then
                res.Item(orig) = op.Invoke(Me.Item(orig), map.Item(orig))
            End If
        Next
        Return res
    End Function

End Class
End Namespace
