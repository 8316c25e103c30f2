' Stores a partial map in a Hashtable and keeps the set of its keys beside it in a
' PNMLNetElements. Of consults that set first and answers Nothing for unmapped elements. SetOf
' inserts, replaces or, when given a Nothing image, deletes a pair, and always updates both stores
' together.
Namespace PNML.Collections

    Public NotInheritable Class PNMLNetElementMapping
        Implements IPNMLNetElementMapping

        ' implements a mapping from net elements to net elements
        Public Sub New()
            MyBase.New()
        End Sub

        Private _orig As New PNMLNetElements
        Private _orig2image As New Hashtable

        Function [Of](ByVal original As PNMLNetElement) As PNMLNetElement Implements IPNMLNetElementMapping.[Of]
            If _orig.Contains(original) Then
                Return CType(_orig2image.Item(original), PNMLNetElement)
            Else
                Return Nothing
            End If
        End Function

        Public Sub SetOf(ByVal original As PNMLNetElement, ByVal image As PNMLNetElement) Implements IPNMLNetElementMapping.SetOf
            ' Hashtable keys cannot be Nothing, so such originals are ignored.
            If original Is Nothing Then Exit Sub
            If image Is Nothing Then
                If _orig.Contains(original) Then
                    _orig.Remove(original)
                    _orig2image.Remove(original)
                End If
                Exit Sub
            End If

            If _orig.Contains(original) Then
                ' Replacing in place avoids Hashtable.Add, which throws for an existing key, and
                ' keeps _orig free of repeats.
                _orig2image.Item(original) = image
            Else
                _orig.Add(original)
                _orig2image.Add(original, image)
            End If
        End Sub

        Public ReadOnly Property Domain() As IPNMLNetElementsRO Implements IPNMLNetElementMapping.Domain
            Get
                ' Returns the live key set, so it reflects later SetOf calls.
                Return _orig
            End Get
        End Property

        Public ReadOnly Property Range() As IPNMLNetElementsRO Implements IPNMLNetElementMapping.Range
            Get
                ' Range is rebuilt from Domain on every read, by looking up each key's image.
                Dim result As New PNMLNetElements
                Dim uNode As PNMLNetElement
                For Each uNode In Domain
                    result.Add([Of](uNode))
                Next
                Return result
            End Get
        End Property
    End Class
End Namespace
