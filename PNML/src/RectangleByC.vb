Namespace PNML.Drawing

    ''' <summary>
    ''' A rectangle held by its centre and its radius (half its width and height).
    ''' </summary>
    Public Structure RectangleByC

        ''' <summary>
        ''' Together with _radius this fixes the rectangle; Left, Top, Dimension and ToRectangle are
        ''' all derived from the two, so setting either one moves or resizes it.
        ''' </summary>
        Private _center As Point
        Private _radius As Size

        ''' <summary>
        ''' The default structure: centre (0,0) and zero radius, so ToRectangle gives an empty
        ''' rectangle at the origin.
        ''' </summary>
        Public Shared ReadOnly Property Origin() As RectangleByC
            Get
                Return New RectangleByC
            End Get
        End Property

        Public Sub New(ByVal rect As Rectangle)
            ' Integer division drops odd pixels: a rectangle at X 10 with width 7 gets radius 3
            ' and centre 13, and ToRectangle then gives back X 10 with width 6.
            _radius = New Size(rect.Width \ 2, rect.Height \ 2)
            _center = New Point(rect.X + _radius.Width, rect.Y + _radius.Height)
        End Sub

        Public Property Center() As Point
            Get
                Return _center
            End Get
            Set(ByVal value As Point)
                _center = value
            End Set
        End Property

        Public Property Radius() As Size
            Get
                Return _radius
            End Get
            Set(ByVal value As Size)
                _radius = value
            End Set
        End Property

        Public ReadOnly Property Left() As Integer
            Get
                Return _center.X - _radius.Width
            End Get
        End Property

        Public ReadOnly Property Top() As Integer
            Get
                Return _center.Y - _radius.Height
            End Get
        End Property

        ''' <summary>
        ''' Always even, twice the radius in each direction.
        ''' </summary>
        Public ReadOnly Property Dimension() As Size
            Get
                Return New Size(2 * _radius.Width, 2 * _radius.Height)
            End Get
        End Property

        Public Function ToRectangle() As Rectangle
            Return New Rectangle(New Point(Left, Top), Dimension)
        End Function

    End Structure

End Namespace
