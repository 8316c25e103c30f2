' Maps string ids to StringCollection values. A Hashtable serves lookups and a StringCollection of
' ids records insertion order, which ToString follows. Each mutator updates both stores together,
' and unknown ids read as Nothing.
Imports System.Collections.Specialized

Public Class StringToStringCollection

	Private _items As New Hashtable
	Private _keys As New StringCollection


	''' <summary>
	''' Backs the indexer setter: unlike Add, which ignores an id that is already present, this
	''' replaces the stored collection and keeps the id's original position.
	''' </summary>
	Private Sub change(ByVal id As String, ByVal collection As StringCollection)

		If Not Contains(id) Then
			_items.Add(id, collection)
			_keys.Add(id)
		Else
			_items(id) = collection
		End If

	End Sub


	Private Function getItem(ByVal id As String) As StringCollection

		If Contains(id) Then
			Return _items(id)
		Else

			Return Nothing

		End If

	End Function


	Public Sub Add(ByVal id As String, ByVal collection As StringCollection)

		If Contains(id) Then Exit Sub
		_items.Add(id, collection)
		_keys.Add(id)

	End Sub


	Public Sub Remove(ByVal id As String)

		_items.Remove(id)
		_keys.Remove(id)

	End Sub


	Public ReadOnly Property Count() As Integer
		Get
			Return _items.Count
		End Get
	End Property


	Public ReadOnly Property isEmpty() As Boolean
		Get
			Return Count = 0
		End Get
	End Property


	Public Default Property Item(ByVal id As String) As StringCollection
		Get
			Return getItem(id)
		End Get
		Set(ByVal collection As StringCollection)
			change(id, collection)
		End Set
	End Property


	Public Sub Clear()

		_items.Clear()
		_keys.Clear()

	End Sub


	Public ReadOnly Property Contains(ByVal id As String) As Boolean
		Get
			Return _keys.Contains(id)
		End Get
	End Property


	Public Overrides Function ToString() As String
		Dim res As String = "{StringToStringCollection}" + _
			System.Environment.NewLine
		Dim k As String
		For Each k In _keys
			res += "*) " + k + " - " + _
				makeString(getItem(k)) + System.Environment.NewLine
		Next
		Return res
	End Function


	Private Function makeString(ByVal sc As StringCollection) As String

		Dim res As String = ""
		Dim s As String

		' Prefixes each entry with a comma and then drops the first character, so entries a and b
		' give ",a,b" and then "a,b"; an empty collection stays "".
		For Each s In sc
			res = res + "," + s
		Next
		If res = "" Then Return res
		Return res.Substring(1)

	End Function


End Class
