' Looks up Petri net places by a string key, with subclasses choosing the key: the place's id, or
' its name with the id as fallback. The first place stored under a key is kept.
Namespace PNML.Mappings
Public Class StringToPlaceMapping
  Protected items As Hashtable 'string|unique -> place

  Public Sub New()
    Me.items = New Hashtable
  End Sub
  Public Sub AddItem(ByVal key As String, ByVal place As PNMLPlace)
    ' A duplicate key is silently ignored, so the earlier place stays mapped.
    If Me.items.ContainsKey(key) Then Return
    Me.items.Add(key, place)
  End Sub
  Default Public ReadOnly Property Item(ByVal key As String) As PNMLPlace
    Get
      ' A missing key yields Nothing rather than an exception.
      If Me.items.ContainsKey(key) Then
        Return CType(Me.items.Item(key), PNMLPlace)
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property Count() As Integer
    Get
      Return Me.items.Count
    End Get
  End Property
  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return Me.Count = 0
    End Get
  End Property

  Public Function Contains(ByVal key As String) As Boolean
    Return Me.items.ContainsKey(key)
  End Function
End Class
Public Class NameToPlaceMapping
  Inherits StringToPlaceMapping
  Public Sub New()
    MyBase.New()
  End Sub

  Overloads Sub Add(ByVal place As PNMLPlace)
    Dim name As String
    ' An unnamed place is keyed by its id, so it collides with any named place whose name equals
    ' that id.
    If place.Name.Length = 0 Then name = place.Id Else name = place.Name
    Me.AddItem(name, place)
  End Sub
End Class
Public Class IdToPlaceMapping
  Inherits StringToPlaceMapping
  Public Sub New()
    MyBase.New()
  End Sub

  Overloads Sub Add(ByVal place As PNMLPlace)
    Me.AddItem(place.Id, place)
  End Sub
End Class
End Namespace
