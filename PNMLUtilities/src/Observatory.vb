' Holds distinct, non-null observer callbacks in order and calls each one on Notify.
#Region "Observatory"


Public Class Observatory

	Private _observers As New ArrayList

	Public Sub OnChange(ByVal obs As ObserverDelegate)

		If obs Is Nothing OrElse _observers.Contains(obs) Then Exit Sub
		_observers.Add(obs)

	End Sub

	Public Sub Notify()

		Dim o As ObserverDelegate
		' Iterates a copy, so an observer that registers another during notification does not
		' break the enumeration.
		For Each o In DirectCast(_observers.Clone, ArrayList)
			o()
		Next

	End Sub


	Public Function Clone() As Observatory
		Dim copy As New Observatory
		Dim obs As ObserverDelegate
		For Each obs In _observers
			copy._observers.Add(obs)
		Next
		Return copy
	End Function

End Class
#End Region
