''' <summary>
''' Collects messages, one line each, and counts them.
''' </summary>
Public Class StringLogger

	Private _text As New System.Text.StringBuilder
	Private _count As Integer

	Public Sub Log(ByVal message As String)
		_text.AppendLine(message)
		_count += 1
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Return _count
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return _text.ToString.TrimEnd()
	End Function

End Class

''' <summary>
''' Logs the errors met in the work its context names. Warnings go to NonFatal and do not count.
''' </summary>
Public Class ErrorLogger
	Inherits StringLogger

	Private _context As String
	Private _nonFatal As New StringLogger

	Public Sub New(ByVal context As String)
		_context = context
	End Sub

	Public ReadOnly Property NonFatal() As StringLogger
		Get
			Return _nonFatal
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return _context & ": " & MyBase.ToString()
	End Function

End Class
