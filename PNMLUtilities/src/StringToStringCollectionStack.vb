''' <summary>
''' Typed wrapper over a Stack of StringToStringCollection values. Pop and Peek return Nothing on an
''' empty stack instead of throwing, so callers test the result or IsEmpty.
''' </summary>
Public Class StringToStringCollectionStack

	Private _items As New Stack


	Public Sub Push(ByVal element As StringToStringCollection)

		_items.Push(element)

	End Sub


	Public Function Pop() As StringToStringCollection

		If Count > 0 Then
			Return _items.Pop
		Else
			Return Nothing
		End If

	End Function


	Public Function Peek() As StringToStringCollection

		If Count > 0 Then
			Return _items.Peek
		Else
			Return Nothing
		End If

	End Function


	Public ReadOnly Property Count() As Integer
		Get
			Return _items.Count
		End Get
	End Property


	Public ReadOnly Property IsEmpty() As Boolean
		Get
			Return Count = 0
		End Get
	End Property


	Public Sub Clear()

		_items.Clear()

	End Sub

End Class
