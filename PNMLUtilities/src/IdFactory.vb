''' <summary>
''' Hands out ids 1, 2, 3 and so on from a counter kept per instance.
''' </summary>
Public Class IdFactory


	Public Event WrapAround()

	Public Sub New()

	End Sub

	Private _id As Integer = 0

	Public ReadOnly Property NextId() As Long
		Get
			If _id = Long.MaxValue Then
				_id = 0
				RaiseEvent WrapAround()
			End If
			_id += 1
			Return _id
		End Get
	End Property

End Class
