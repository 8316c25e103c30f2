' Set-like document collection: Add skips any document already present by Equals, so each appears
' once.
Imports PNML.Collections
Imports PNML
Namespace PNML.Collections
Public Class PNMLDocuments

    Inherits PNMLDocumentSequence

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Add(ByVal value As PNMLDocument)
        If Not Contains(value) Then
            MyBase.Add(value)
        End If
    End Sub 'Add

End Class 'PNMLDocuments
End Namespace
