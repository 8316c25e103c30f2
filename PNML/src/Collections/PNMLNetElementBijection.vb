' Keeps a forward and an inverse PNMLNetElementMapping in step, so each original has at most one
' image and each image at most one original. Reads go to one side only, while SetOf and
' SetOriginal rewrite both.
Namespace PNML.Collections
    ' An implementation of a bijection as a delegate of a mapping and of its inverse
    Public NotInheritable Class PNMLNetElementBijection
        Implements IPNMLNetElementBijection


        Private _orig2image As New PNMLNetElementMapping
        Private _image2orig As New PNMLNetElementMapping

        Function [Of](ByVal orig As PNMLNetElement) As PNMLNetElement Implements IPNMLNetElementMapping.[Of]
            Return _orig2image.[Of](orig)
        End Function

        Public Sub SetOf(ByVal orig As PNMLNetElement, _
                         ByVal image As PNMLNetElement) _
           Implements IPNMLNetElementMapping.SetOf
            ' First unlinks any other original already paired with image. Example: with a to x and
            ' b to y, SetOf(a, y) unlinks b, then removes x's way back, leaving only a paired with
            ' y.
            _orig2image.SetOf(Original(image), Nothing)
            ' Likewise the image currently mapped from orig loses its way back to orig.
            _image2orig.SetOf([Of](orig), Nothing)
            ' The two directions are written last, so Of(orig) and Original(image) agree once
            ' SetOf returns.
            _orig2image.SetOf(orig, image)
            _image2orig.SetOf(image, orig)
        End Sub

        Public Function Original(ByVal image As PNMLNetElement) _
           As PNMLNetElement Implements IPNMLNetElementBijection.Original
            Return _image2orig.[Of](image)
        End Function

        Public Sub SetOriginal(ByVal image As PNMLNetElement, _
                               ByVal orig As PNMLNetElement) _
           Implements IPNMLNetElementBijection.SetOriginal
            SetOf(orig, image)
        End Sub

        Public ReadOnly Property Domain() As IPNMLNetElementsRO _
           Implements IPNMLNetElementMapping.Domain
            Get
                Return _orig2image.Domain
            End Get
        End Property

        Public ReadOnly Property Range() As IPNMLNetElementsRO _
           Implements IPNMLNetElementMapping.Range
            Get
                ' The range is the inverse mapping's key set, so no scan of the images is needed.
                Return _image2orig.Domain
            End Get
        End Property
    End Class
End Namespace
