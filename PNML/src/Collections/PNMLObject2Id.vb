' Assigns string ids to PNML objects and keeps two hashtables, object to id and id to object, so
' lookups work in both directions. SetId moves an object to a new id and drops its old id from the
' reverse table. When the requested id is taken, it retries with nextid until it finds a free one.
' Enumeration walks the objects that have ids.
Imports TypeObjectid = System.Collections.Hashtable
Imports System.Text.RegularExpressions

Namespace PNML.Collections

#Region "Object to Id mapping   Not in iso diagrams."
#Region "Class PNMLObject2Id"

  Public NotInheritable Class PNMLObject2Id
    Implements IPNMLObject2Id


#Region "Implementation"

    Public Function Id(ByVal pnmlObj As PNMLObject _
                ) As String _
              Implements IPNMLObject2Id.Id

      If _obj2id.Contains(pnmlObj) Then
        Return CType(_obj2id(pnmlObj), String)
      End If

      Return Nothing
    End Function

    Public Sub SetId( _
                ByVal pnmlObj As PNMLObject, _
                ByVal newId As String _
                ) _
              Implements IPNMLObject2Id.SetId

      If (pnmlObj Is Nothing) Then

        If ((newId IsNot Nothing) AndAlso _
          _id2obj.Contains(newId)) Then
          _id2obj.Remove(newId)
        End If

      ElseIf (newId Is Nothing) Then

        If _obj2id.Contains(pnmlObj) Then
          _obj2id.Remove(pnmlObj)
        End If

      Else

        ' Setting the id an object already has changes nothing.
        If (Id(pnmlObj) = newId) Then Return

        ' Taken ids are skipped by recursing through nextid: if p1 and p2 are taken, asking for p1
        ' ends on p3. If the object itself owns the candidate, the equality check above stops
        ' there.
        If _id2obj.Contains(newId) Then
          'We are trying to set the id to some existing Id.  Find next free id
          SetId(pnmlObj, nextid(newId))
          Return
        End If

        ' Order matters: the old id is looked up before _obj2id is overwritten.
        If _obj2id.Contains(pnmlObj) Then
          'The object's old id no longer resolves to it.  Remove it.
          _id2obj.Remove(_obj2id(pnmlObj))
        End If
        _obj2id(pnmlObj) = newId  'objects new Id
        _id2obj(newId) = pnmlObj  'lookup object by new id
      End If
    End Sub

    Public Function Obj(ByVal objId As String _
                ) As PNMLObject _
              Implements IPNMLObject2Id.Obj

      ' objId must not be Nothing, since Hashtable.Contains throws ArgumentNullException on a
      ' Nothing key.
      If _id2obj.Contains(objId) Then
        Return CType(_id2obj(objId), PNMLObject)
      End If

      Return Nothing
    End Function

    Public Sub SetObj( _
                ByVal objId As String, _
                ByVal newObj As PNMLObject _
                ) _
              Implements IPNMLObject2Id.SetObj
      SetId(newObj, objId)
    End Sub

#Region "nexid"
    ''' <summary>
    ''' Generates the next Id for specified Id.
    ''' </summary>
    ''' <returns>The next (unique) Id.</returns>
    Private Function nextid( _
                ByVal oldId As String _
                ) As String
      Dim i As Integer
      ' Splits the id into a trailing run of digits and the text before it, then adds one to the
      ' number: p7 gives p8, place gives place1, and 42 gives id43. The loop body returns on its
      ' first pass, and an empty oldId skips it and gives an empty string.
      For i = oldId.Length - 1 To 0 Step -1
        Dim un As String = ""
        Dim num As String = ""

        Static pNextid As New Regex("\d+$")

        Dim m As Match = pNextid.Match(oldId)

        If m.Success Then
          num = m.Value
          un = oldId.Substring(0, oldId.Length - num.Length)
        End If

        If (un = "") Then
          un = "id"
        End If
        If (num = "") Then
          Return un & ("1")
        End If
        ' Integer.Parse throws OverflowException when the digit run exceeds Integer.MaxValue.
        ' Leading zeros are lost, so p007 gives p8.
        Return un & (Integer.Parse(num) + 1).ToString()
      Next i
      Return ""
    End Function

#End Region 'Nextid


    Public Function GetEnumerator() As IPNMLObjectEnumerator _
              Implements IPNMLObjectEnumerable.GetEnumerator
      ' Walks the keys of the object-to-id table, so each object with an id appears once, in no
      ' set order; changing ids during the walk makes MoveNext throw.
      Return _
        New PNMLObjectCastingEnumerator(_obj2id.Keys.GetEnumerator)
    End Function

#End Region 'Implementation

#Region "Name, Mapping"

    Private Class PNMLObjectCastingEnumerator
      Implements IPNMLObjectEnumerator

      Private _etor As IEnumerator

      Public Sub New(ByVal etor As IEnumerator)
        _etor = etor
      End Sub 'New

      Public ReadOnly Property Current As PNMLObject Implements IPNMLObjectEnumerator.Current
        Get
          Return CType(_etor.Current, PNMLObject)
        End Get
      End Property 'Current

      Public Function MoveNext As Boolean Implements IPNMLObjectEnumerator.MoveNext
        Return _etor.MoveNext()
      End Function 'MoveNext

      Public Sub Reset() Implements IPNMLObjectEnumerator.Reset
        _etor.Reset()
      End Sub  'Reset

    End Class 'PNMLObjectCastingEnumerator

    Private _id2obj As TypeObjectid = New Hashtable()

    Private _obj2id As TypeObjectid = New Hashtable()

#End Region 'Name, Mapping

  End Class

#End Region 'Class PNMLObject2Id
#End Region 'Object to Id mapping   Not in iso diagrams.

End Namespace 'PNML.Collections
