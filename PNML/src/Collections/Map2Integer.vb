' Keeps a sparse mapping from arbitrary keys to integers, in which any key that is not stored
' reads as a fixed default value. The indexer setter keeps one invariant: the hashtable never
' holds a key whose value equals the default. Because of that, Domain lists only keys with
' non-default values. Clone and ElementWise build their results through the same setter, so the
' results keep the invariant too.
Imports System.Collections

Namespace PNML.Collections
Public Class Map2Integer
    Implements PNML.Collections.IMap2Integer

    Private _hash As Hashtable
    Private _defaultValue As Integer = 0

    Public Sub New(ByVal defaultValue As Integer)
        _hash = New Hashtable()
        _defaultValue = defaultValue
    End Sub

    Public ReadOnly Property Clone() As IMap2Integer Implements IMap2Integer.Clone
        Get
            Dim res As New Map2Integer(Me.DefaultValue)
            Dim orig As Object
            For Each orig In Me.Domain
                ' Stored values are never the default, so this check passes for every key in
                ' Domain; the new map refers to the same key objects as this one.
                If Not Me.Item(orig) = Me.DefaultValue Then
                    res.Item(orig) = Me.Item(orig)
                End If
            Next
            Return res
        End Get
    End Property

    Public ReadOnly Property DefaultValue() As Integer Implements IMap2Integer.DefaultValue
        Get
            Return _defaultValue
        End Get
    End Property

    Public ReadOnly Property Domain() As IEnumerable Implements IMap2Integer.Domain
        Get
            ' Copies the keys into a fresh ArrayList, so callers can set items while looping over
            ' the result without disturbing the hashtable's own enumeration.
            Dim objectList As ArrayList = New ArrayList()
            Dim orig As Object
            For Each orig In _hash.Keys
                objectList.Add(orig)
            Next orig
            Return objectList
        End Get
    End Property

    Public Function ElementWise(ByVal op As IMap2Integer.IntegerOperationDelegate, ByVal map As IMap2Integer) As IMap2Integer _
        Implements IMap2Integer.ElementWise

        ' The result's default is op applied to both defaults. The first loop covers keys stored
        ' here, each paired with map's value or default. The second loop covers keys stored only
        ' in map. Example: this {a:2} default 0 and map {b:5} default 1, with op adding, give
        ' default 1, a -> 3 and b -> 5; any result equal to 1 would be left unstored.
        Dim res As New Map2Integer(op.Invoke(_defaultValue, map.DefaultValue))
        Dim orig As Object
        For Each orig In Me.Domain
            res.Item(orig) = op.Invoke(Me.Item(orig), map.Item(orig))
        Next
        For Each orig In map.Domain
            If Me.Item(orig) = Me.DefaultValue Then
                res.Item(orig) = op.Invoke(Me.Item(orig), map.Item(orig))
            End If
        Next
        Return res
    End Function

    Default Public Property Item(ByVal orig As Object) As Integer Implements IMap2Integer.Item
        Get
            If _hash.ContainsKey(orig) Then
                Return CInt(_hash(orig))
            Else
                Return _defaultValue
            End If
        End Get
        Set(ByVal newValue As Integer)
            ' Assigning the default removes the key instead of storing it, e.g. with default 0,
            ' setting 0 deletes the entry and a later read still returns 0.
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

    Public Overrides Function ToString() As String Implements IMap2Integer.ToString
        Dim k As Integer
        Dim s As New System.Text.StringBuilder("Map2Integer [")
        k = 1
        For Each elem As Object In Me.Domain
            s.Append(elem.ToString())
            s.Append(": ")
            s.Append(Me.Item(elem).ToString())
            s.Append(", ")
            k += 1
        Next
        ' For a non-empty map the last two characters are the trailing ", " separator, which
        ' Substring drops before the closing bracket is added.
        Return s.ToString().Substring(0, s.ToString().Length - 2) + "]"

    End Function

End Class
End Namespace
