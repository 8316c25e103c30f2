' Token bag that never keeps a cased token itself. Nothing is ignored, a token with a case is
' replaced by a new PNMLTokenContent, and ClearCased does nothing.
Namespace PNML
Public Class PNMLUncasedTokenBag
    Inherits PNML.PNMLUniformlyCasedTokenBag

    Public Overrides Sub Add(ByVal token As PNML.PNMLTokenContent)
        If token Is Nothing Then
            Exit Sub
        End If

        If token.tokenCase Is Nothing Then
            MyBase.Add(token)
        Else
            MyBase.Add(New PNML.PNMLTokenContent())
        End If
    End Sub

    Public Overrides Sub ClearCased()
    End Sub
End Class
End Namespace
