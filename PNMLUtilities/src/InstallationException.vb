''' <summary>
''' Message-only exception that Installation throws when a searched path is not found.
''' </summary>
Public Class InstallationException

	Inherits System.Exception


	Public Sub New(ByVal msg As String)

		MyBase.New(msg)

	End Sub

End Class
