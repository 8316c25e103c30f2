Imports PNML
Imports PNMLImaging

Public Class ImagingTests

    <Fact>
    Public Sub PictureSizeFollowsTheNetAndTheScale()
        Dim p1 As PNMLPlace = Nothing, t As PNMLTransition = Nothing, p2 As PNMLPlace = Nothing
        Dim doc As PNMLDocument = Chain(p1, t, p2)
        ' The margined bounding box of the whole net sets the picture size, so at scale 2.0 each
        ' side of the bitmap must be exactly twice the box's side.
        Dim box As Size = doc.ContentAsSelection.BoundingBoxMargined.Size
        Using bmp As Bitmap = Imager.BitmapWithNet(doc, False, 2.0F)
            Assert.Equal(New Size(2 * box.Width, 2 * box.Height), bmp.Size)
            ' The transition's green box lies at the centre of the picture.
            Dim c As Color = bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2)
            Assert.True(c.G > c.R AndAlso c.G > c.B)
        End Using
        ' Chain put the transition at (100, 40), so drawing must leave its centre where Trans
        ' placed it.
        Assert.Equal(New Point(100, 40), t.Center)
        ' The extension lookup must accept an upper-case extension and still give the PNG format.
        Assert.Equal(Imaging.ImageFormat.Png.Guid, Utilities.ImageFormat(".PNG").Guid)
    End Sub

    <Fact>
    Public Sub ChoicesAndMergesBecomeXorTransitionsInTheActivityDiagram()
        Dim doc As New PNMLDocument()
        Dim start As PNMLPlace = Place(doc, 0, 50, 1)
        Dim a As PNMLTransition = Trans(doc, 100, 0), b As PNMLTransition = Trans(doc, 100, 100)
        Dim merge As PNMLPlace = Place(doc, 200, 50)
        Dim c As PNMLTransition = Trans(doc, 300, 50)
        ' Arc(merge, x, False) runs from x into merge. So start splits to a or b, both lead into
        ' merge, and merge feeds c: one choice and one merge.
        Arc(start, a, True) : Arc(start, b, True) : Arc(merge, a, False) : Arc(merge, b, False) : Arc(merge, c, True)
        Dim diagram As New PNMLTransformation.PNMLDocumentPlaceToXor(doc)
        Dim xors As Integer = 0
        For Each t As PNMLTransition In diagram.trans
            If t.IsXor Then xors += 1
        Next
        ' There are two XOR transitions, matching the one choice and the one merge in the net.
        Assert.Equal(2, xors)
        ' The start stays, feeding its choice; every other place has one input and one output.
        Dim starts As Integer = 0
        For Each p As PNMLPlace In diagram.place
            If p.Preset.IsEmpty Then
                starts += 1
                Assert.True(p.Postset.One.IsXor)
            Else
                Assert.Equal(1, p.Preset.Count)
                Assert.Equal(1, p.Postset.Count)
            End If
        Next
        Assert.Equal(1, starts)
        ' The source document still has exactly its two places after the conversion.
        Assert.Equal(2, doc.place.Count)
        Using bmp As Bitmap = Imager.BitmapWithNet(doc, True)
            Assert.True(bmp.Width > 0)
        End Using
    End Sub

End Class
