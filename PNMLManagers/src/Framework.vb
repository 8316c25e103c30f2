Imports PNML

Namespace Global.PNMLProperties

    ''' <summary>
    ''' A test on a selection. For a command, Applies tells whether Apply would change something.
    ''' </summary>
    Public Interface IPNMLProperty
        Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
    End Interface

    ''' <summary>
    ''' Holds on the primary element alone; never when there is none.
    ''' </summary>
    Public Class PNMLOnPrimarySelector
        Implements IPNMLProperty

        Private _inner As IPNMLProperty
        Private _primary As PNMLNetElementProvider

        Public Sub New(ByVal inner As IPNMLProperty, ByVal primary As PNMLNetElementProvider)
            _inner = inner
            _primary = primary
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements IPNMLProperty.Applies
            Dim p As PNMLNetElement = _primary()
            Return p IsNot Nothing AndAlso _inner.Applies(New PNMLSelection(p))
        End Function
    End Class

    ''' <summary>
    ''' Some selected arc has the given type.
    ''' </summary>
    Public Class PNMLContainsArcType
        Implements IPNMLProperty

        Private _arcType As String

        Public Sub New(ByVal arcType As String)
            _arcType = arcType
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements IPNMLProperty.Applies
            For Each a As PNMLTransPlaceArc In sel.Arcs
                If a.FullType = _arcType Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Some selected store arc has the aspect (creator, reader, updater or deleter) by its letter.
    ''' </summary>
    Public Class PNMLContainsArcAspect
        Implements IPNMLProperty

        Private _letter As Char

        Public Sub New(ByVal aspect As String)
            _letter = Char.ToUpper(aspect(0))
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements IPNMLProperty.Applies
            For Each a As PNMLTransPlaceArc In sel.Arcs
                If PNMLTransPlaceArc.IsStoreType(a.FullType) AndAlso a.FullType.IndexOf(_letter) > -1 Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Holds where the command applies.
    ''' </summary>
    Public Class PNMLApplies
        Implements IPNMLProperty

        Private _command As IPNMLProperty

        Public Sub New(ByVal command As IPNMLProperty)
            _command = command
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements IPNMLProperty.Applies
            Return _command.Applies(sel)
        End Function
    End Class

End Namespace

Namespace Global.PNMLModifiers

    ''' <summary>
    ''' A named command of the editor: it changes the net of a selection, or the selection.
    ''' </summary>
    Public Interface IPNMLModifier
        Inherits PNMLProperties.IPNMLProperty
        Sub Apply(ByVal sel As IPNMLSelection)
    End Interface

    ''' <summary>
    ''' A command on one element, which PNMLEachElementModifier runs on every selected element.
    ''' </summary>
    Public MustInherit Class PNMLElementModifier
        Public MustOverride Function Applies(ByVal e As PNMLNetElement) As Boolean
        Public MustOverride Sub Apply(ByVal e As PNMLNetElement)
    End Class

    ''' <summary>
    ''' The selection's elements that are not deleted, taken before any change.
    ''' </summary>
    Friend Module Selections
        Public Function Snapshot(ByVal sel As IPNMLSelectionRO) As ArrayList
            Dim result As New ArrayList
            For Each e As PNMLNetElement In sel
                If Not e.Deleted Then result.Add(e)
            Next
            Return result
        End Function
    End Module

    ''' <summary>
    ''' Runs each step that applies, in order, on the selection as the earlier steps left it.
    ''' </summary>
    Public Class PNMLSequentialModifier
        Implements IPNMLModifier

        Private _steps As IPNMLModifier()

        Public Sub New(ByVal first As IPNMLModifier, ByVal second As IPNMLModifier)
            _steps = New IPNMLModifier() {first, second}
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each s As IPNMLModifier In _steps
                If s.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each s As IPNMLModifier In _steps
                If s.Applies(sel) Then s.Apply(sel)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Runs an element command on every selected element it applies to.
    ''' </summary>
    Public Class PNMLEachElementModifier
        Implements IPNMLModifier

        Private _inner As PNMLElementModifier

        Public Sub New(ByVal inner As PNMLElementModifier)
            _inner = inner
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each e As PNMLNetElement In Snapshot(sel)
                If _inner.Applies(e) Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each e As PNMLNetElement In Snapshot(sel)
                If Not e.Deleted AndAlso _inner.Applies(e) Then _inner.Apply(e)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Runs a command on each selected element as a selection of its own.
    ''' </summary>
    Public Class PNMLEachElementAsSelModifier
        Implements IPNMLModifier

        Private _inner As IPNMLModifier

        Public Sub New(ByVal inner As IPNMLModifier)
            _inner = inner
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            For Each e As PNMLNetElement In Snapshot(sel)
                If _inner.Applies(New PNMLSelection(e)) Then Return True
            Next
            Return False
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            For Each e As PNMLNetElement In Snapshot(sel)
                If e.Deleted Then Continue For
                Dim alone As New PNMLSelection(e)
                If _inner.Applies(alone) Then _inner.Apply(alone)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Runs a command; the selection then holds what the command created, if it created anything.
    ''' </summary>
    Public Class PNMLAddedOrOriginal
        Implements IPNMLModifier

        Private _inner As IPNMLModifier

        Public Sub New(ByVal inner As IPNMLModifier)
            _inner = inner
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Return _inner.Applies(sel)
        End Function

        Public Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            Dim net As PNMLNet = sel.Net
            Dim before As New Hashtable
            For Each e As PNMLNetElement In net.NodesThenArcsWithVirtual
                before(e) = e
            Next
            _inner.Apply(sel)
            Dim added As New ArrayList
            For Each e As PNMLNetElement In net.NodesThenArcsWithVirtual
                If Not before.Contains(e) Then added.Add(e)
            Next
            If added.Count = 0 Then Return
            sel.Clear()
            For Each e As PNMLNetElement In added
                sel.Add(e)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Runs a command on the whole selection when it applies to the primary element.
    ''' </summary>
    Public Class PNMLTestedOnPrimaryModifier
        Implements IPNMLModifier

        Protected _inner As IPNMLModifier
        Protected _primary As PNMLNetElementProvider

        Public Sub New(ByVal inner As IPNMLModifier, ByVal primary As PNMLNetElementProvider)
            _inner = inner
            _primary = primary
        End Sub

        Public Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements PNMLProperties.IPNMLProperty.Applies
            Dim p As PNMLNetElement = _primary()
            Return p IsNot Nothing AndAlso _inner.Applies(New PNMLSelection(p))
        End Function

        Public Overridable Sub Apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.Apply
            _inner.Apply(sel)
        End Sub
    End Class

    ''' <summary>
    ''' Runs a command on the primary element alone.
    ''' </summary>
    Public Class PNMLOnPrimaryModifier
        Inherits PNMLTestedOnPrimaryModifier

        Public Sub New(ByVal inner As IPNMLModifier, ByVal primary As PNMLNetElementProvider)
            MyBase.New(inner, primary)
        End Sub

        Public Overrides Sub Apply(ByVal sel As IPNMLSelection)
            _inner.Apply(New PNMLSelection(_primary()))
        End Sub
    End Class

End Namespace

Namespace Global.Drawing

    Public Delegate Function PointProvider() As System.Drawing.Point
    ''' <summary>
    ''' The 1-based index of the support point of arc that is pointed at; 0 for none.
    ''' </summary>
    Public Delegate Function SupportPointProvider(ByVal arc As PNMLArc) As Integer
    ''' <summary>
    ''' The 0-based segment of arc's polyline that holds pt (segment i runs from point i to point
    ''' i + 1, point 0 being the source); -1 for none.
    ''' </summary>
    Public Delegate Function SegmentProvider(ByVal arc As PNMLArc, ByVal pt As System.Drawing.Point) As Integer
    Public Delegate Function GridProvider() As Grid

    ''' <summary>
    ''' Grid points lie at Origin plus whole multiples of Spacing. NodeSize is the size of a cell's
    ''' node.
    ''' </summary>
    Public Class Grid

        Private _origin As System.Drawing.Size
        Private _spacing As System.Drawing.Size
        Private _nodeSize As System.Drawing.Size

        Public Sub New(ByVal origin As System.Drawing.Size, ByVal spacing As System.Drawing.Size, ByVal nodeSize As System.Drawing.Size)
            _origin = origin
            _spacing = spacing
            _nodeSize = nodeSize
        End Sub

        Public ReadOnly Property Spacing() As System.Drawing.Size
            Get
                Return _spacing
            End Get
        End Property

        Public ReadOnly Property NodeSize() As System.Drawing.Size
            Get
                Return _nodeSize
            End Get
        End Property

        ''' <summary>
        ''' The grid point nearest to p.
        ''' </summary>
        Public Function Snap(ByVal p As System.Drawing.Point) As System.Drawing.Point
            Return New System.Drawing.Point(snap1d(p.X, _origin.Width, _spacing.Width), snap1d(p.Y, _origin.Height, _spacing.Height))
        End Function

        Private Shared Function snap1d(ByVal v As Integer, ByVal origin As Integer, ByVal spacing As Integer) As Integer
            If spacing <= 0 Then Return v
            Return origin + CInt(Math.Round((v - origin) / spacing, MidpointRounding.AwayFromZero)) * spacing
        End Function

    End Class

End Namespace

Namespace Global.Drawing.HitTesting

    ''' <summary>
    ''' Where a pointer holds a node's rectangle: outside it, or inside it.
    ''' </summary>
    Public Enum RectangleHit
        Outside
        Inside
    End Enum

    Public Delegate Function RectangleHitProvider() As RectangleHit

End Namespace
