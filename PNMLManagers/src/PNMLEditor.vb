' Keeps named Petri-net editing commands and yes/no properties in tables keyed by a normalized
' name, and runs them against a selection. Applies and Apply look up commands, and Apply checks
' Applies itself before running anything. HoldsOn looks up properties, and every lookup normalizes
' the name first, so letter case and the kind of separator do not matter. PNMLEditor fills the
' tables once in its constructor, binding its position, grid and hit providers into the modifiers.
' PNMLRecursiveNetManager wraps another manager and repeats a command on every net that AllNets
' returns for pages in the selection.
Imports PNML
Imports PNMLUtilities
Imports PNMLModifiers
Imports PNMLProperties
Imports Drawing
Imports Drawing.HitTesting
Imports PNMLWorkflow
Imports wellformedfreechoice
Imports PNMLReductions
Imports PNMLSynthesis

''' <summary>
''' Base registry: subclasses register entries through AddCommand and AddProperty, and callers reach
''' them only by name through Applies, Apply and HoldsOn.
''' </summary>
Public MustInherit Class PNMLNetManager

#Region " Private "
    ''' <summary>
    ''' Normalized name mapped to an IPNMLModifier; registering the same normalized name again
    ''' replaces the earlier entry.
    ''' </summary>
    Private _commands As New System.Collections.Hashtable()
    ''' <summary>
    ''' Normalized name mapped to an IPNMLProperty, a separate namespace from _commands, so a
    ''' command and a property may share a name.
    ''' </summary>
    Private _properties As New System.Collections.Hashtable()

    ''' <summary>
    ''' Replaces each run of non-word characters with one space and lowercases the result, e.g.
    ''' "Desel/Esparza abstraction" becomes "desel esparza abstraction" and "elimination of
    ''' self-loop places" becomes "elimination of self loop places", while "WorkflowReduction"
    ''' becomes "workflowreduction" and so does not match "Workflow Reduction"; normalizing twice
    ''' gives the same string.
    ''' </summary>
    Private Shared ReadOnly Property normalized(ByVal name As String) As String
        Get
            ' A Static local in a Shared member, so one compiled pattern serves every call on
            ' every instance.
            Static re As New System.Text.RegularExpressions.Regex("\W+", System.Text.RegularExpressions.RegexOptions.CultureInvariant Or System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
            Return re.Replace(name, " ").ToLower()
        End Get
    End Property
#End Region

#Region " ctor "
    Protected Sub New()
    End Sub
#End Region

#Region " Protected "
    Protected Sub AddCommand(ByVal name As String, ByVal m As IPNMLModifier)
        name = normalized(name)
        ' An empty name is dropped silently, but a name made only of symbols normalizes to a
        ' single space and is stored under that key.
        If name = "" Then Return
        _commands(name) = m
    End Sub

    Protected Sub AddProperty(ByVal name As String, ByVal p As IPNMLProperty)
        name = normalized(name)
        If name = "" Then Return
        _properties(name) = p
    End Sub
#End Region

#Region " Public "
    ''' <summary>
    ''' Default property, so manager(name, sel) means this lookup; an empty or unregistered name
    ''' gives False instead of an exception.
    ''' </summary>
    Default Public Overridable ReadOnly Property Applies(ByVal name As String, ByVal sel As IPNMLSelection) As Boolean
        Get
            name = normalized(name)
            If name = "" Then Return False
            If Not _commands.Contains(name) Then Return False
            Return DirectCast(_commands(name), IPNMLModifier).Applies(sel)
        End Get
    End Property
    Public Overridable Sub Apply(ByVal name As String, ByVal sel As IPNMLSelection)
        name = PNMLNetManager.normalized(name)
        ' Me.Applies dispatches to an override when there is one, so a subclass's check decides
        ' whether the stored modifier runs; an unknown name does nothing.
        If Not Me.Applies(name, sel) Then Return
        DirectCast(_commands(name), IPNMLModifier).Apply(sel)
    End Sub
    ''' <summary>
    ''' Not overridable, so wrapping managers do not forward it and it consults only this instance's
    ''' _properties.
    ''' </summary>
    Public ReadOnly Property HoldsOn(ByVal name As String, ByVal sel As IPNMLSelection) As Boolean
        Get
            name = normalized(name)
            If name = "" Then Return False
            If Not _properties.Contains(name) Then Return False
            Return DirectCast(_properties(name), IPNMLProperty).Applies(sel)
        End Get

    End Property
#End Region

End Class

''' <summary>
''' Forwards commands to an inner manager and registers nothing itself, so HoldsOn on this class
''' finds no properties unless a subclass adds them.
''' </summary>
Public Class PNMLRecursiveNetManager : Inherits PNMLNetManager

#Region " private field "
    ''' <summary>
    ''' When Nothing, Applies is False and Apply does nothing.
    ''' </summary>
    Private _mgr As PNMLNetManager
#End Region


#Region " ctor "
    Public Sub New(ByVal mgr As PNMLNetManager)
        MyBase.New()
        _mgr = mgr
    End Sub
#End Region

#Region " public property "
    ''' <summary>
    ''' True as soon as the inner manager accepts the whole content of any net under a selected
    ''' page; otherwise the answer comes from the whole content of the selection's own net, not from
    ''' the selection alone.
    ''' </summary>
    Default Public Overrides ReadOnly Property Applies(ByVal name As String, ByVal sel As IPNMLSelection) As Boolean
        Get
            If _mgr Is Nothing Then Return False
            ' Walks a clone of the selection rather than sel itself; only PNMLPage elements are
            ' expanded and other elements are skipped here.
            For Each el As PNMLNetElement In DirectCast(sel.Clone(), PNML.Collections.IPNMLNetElementEnumerable)
                If TypeOf el Is PNMLPage Then
                    For Each net As PNMLNet In DirectCast(DirectCast(el, PNMLPage).net.AllNets(), PNML.Collections.IPNMLNetEnumerable)
                        If _mgr(name, net.ContentAsSelection) Then Return True
                    Next
                End If
            Next
            ' Also reached when the selection holds no pages, so a plain selection is judged by
            ' its net's full content.
            Return _mgr(name, sel.Net.ContentAsSelection)
        End Get
    End Property
#End Region

#Region " public methods "
    ''' <summary>
    ''' Unlike the base Apply, this runs without first checking its own Applies; each inner Apply
    ''' call checks the inner manager's Applies for its own selection, so nets that reject the
    ''' command are skipped one by one.
    ''' </summary>
    Public Overrides Sub Apply(ByVal name As String, ByVal sel As IPNMLSelection)
        If _mgr Is Nothing Then Return
        For Each el As PNMLNetElement In DirectCast(sel.Clone(), PNML.Collections.IPNMLNetElementEnumerable)
            If TypeOf el Is PNMLPage Then
                For Each net As PNMLNet In DirectCast(DirectCast(el, PNMLPage).net.AllNets(), PNML.Collections.IPNMLNetEnumerable)
                    _mgr.Apply(name, net.ContentAsSelection)
                Next
            End If
        Next
        ' The original selection is handled last, after every net reached through pages.
        _mgr.Apply(name, sel)
    End Sub
#End Region

End Class


''' <summary>
''' Concrete manager holding the editor's full command and property set; the providers passed in are
''' read by the modifiers that need a primary element, a point, a support point, a segment, a grid
''' or a rectangle hit.
''' </summary>
Public Class PNMLEditor : Inherits PNMLNetManager

#Region "ctor's"
    Public Sub New(ByVal primarySelector As PNMLNetElementProvider, ByVal pointer As PointProvider, ByVal supportPointer As SupportPointProvider, ByVal segmentPointer As SegmentProvider, ByVal g As GridProvider, ByVal where As RectangleHitProvider)
        MyBase.New()
        ' Any exception stops registration at that point, so the commands and properties added
        ' before it stay and the later ones are missing, without the caller being told.
        Try
            addCommandsAndProperties(primarySelector, pointer, supportPointer, segmentPointer, g, where)
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' The stubs below back the parameterless constructor: no primary element, Point.Empty, support
    ''' point 0, segment -1, a grid built from Size.Empty and the default node size, and
    ''' RectangleHit.Outside.
    ''' </summary>
    Private Function noPrimarySelection() As PNMLNetElement
        Return Nothing
    End Function

    Private Function pointZero() As System.Drawing.Point
        Return System.Drawing.Point.Empty
    End Function

    Private Function noSupportPoint(ByVal arc As PNMLArc) As Integer
        Return 0
    End Function

    Private Function noSegment(ByVal arc As PNMLArc, ByVal pt As System.Drawing.Point) As Integer
        Return -1
    End Function

    Private Function transWideGrid() As Grid
        Return New Grid(System.Drawing.Size.Empty, PNMLNode.DefaultSize, PNMLNode.DefaultSize)
    End Function

    Private Function hitOutside() As RectangleHit
        Return RectangleHit.Outside
    End Function

    ''' <summary>
    ''' Registers the same names as the other constructor, but every provider-driven modifier
    ''' receives the fixed stub values.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            addCommandsAndProperties(AddressOf noPrimarySelection, AddressOf pointZero, AddressOf noSupportPoint, AddressOf noSegment, AddressOf transWideGrid, AddressOf hitOutside)
        Catch ex As Exception
            'ignore
        End Try
    End Sub
#End Region

#Region " add commands and properties "
    ''' <summary>
    ''' Registration order matters only when two names normalize alike, because the later entry then
    ''' wins.
    ''' </summary>
    Private Sub addCommandsAndProperties(ByVal primarySelector As PNMLNetElementProvider, ByVal pointer As PointProvider, ByVal supportPointer As SupportPointProvider, ByVal segmentPointer As SegmentProvider, ByVal g As GridProvider, ByVal where As RectangleHitProvider)

        AddCommand("HAlign", New PNMLAlign(False))
        AddCommand("VAlign", New PNMLAlign(True))
        AddCommand("HDistr", New PNMLDistribute(False))
        AddCommand("VDistr", New PNMLDistribute(True))
        ' The step length is twice the default node height plus width. The 32 by 32 default gives
        ' 128.
        AddCommand("springstep", New PNMLSpringStep(2 * (PNMLNode.DefaultSize.Height + PNMLNode.DefaultSize.Width), 0.2F))
        AddCommand("select all", New PNMLSelectAll())
        AddCommand("clear selection", New PNMLClearSelection())
        AddCommand("delete", New PNMLDelete())
        AddCommand("HFlip", New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.HorizontalFlip))
        AddCommand("VFlip", New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.VerticalFlip))
        AddCommand("LRotate", New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.LeftRotate))
        AddCommand("RRotate", New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.RightRotate))
        AddCommand("snap nodes", New PNMLSnapNodesToGrid(g, where))
        AddCommand("snap arcs", New PNMLSnapArcsToGrid(g))
        ' Uses fresh snapping instances rather than the ones registered as "snap nodes" and "snap
        ' arcs", nodes given first and arcs second.
        AddCommand("Snap", New PNMLSequentialModifier(New PNMLSnapNodesToGrid(g, where), New PNMLSnapArcsToGrid(g)))

        AddCommand("unoverlap", New PNMLSequentialModifier(New PNMLUnOverlapWithin(), New PNMLUnOverlapWithRest()))

        AddCommand("connect here", New PNMLAddedOrOriginal(New PNMLConnectHere(primarySelector)))
        AddCommand("invert flow", New PNMLEachElementModifier(New PNMLInvertArcFlow()))
        ' Each channel arc type gets a "change to" command, checked against the primary element,
        ' and a matching "is" property read on the primary element.
        For Each p As String In New String() {"inflow", "outflow", "biflow", "inhibitor", "reset"}
            AddCommand("change to " & p, New PNMLTestedOnPrimaryModifier(New PNMLEachElementModifier(New PNMLChangeChannelArcType(p)), primarySelector))
            AddProperty("is " & p, New PNMLOnPrimarySelector(New PNMLContainsArcType(p), primarySelector))
        Next
        ' Store arc aspects get a set command, a "non" command and an "is" property; unlike the
        ' channel loop, these commands are not wrapped in the primary-element test.
        For Each p As String In New String() {"creator", "reader", "updater", "deleter"}
            AddCommand("change to " & p, New PNMLEachElementModifier(New PNMLChangeStoreArcAspect(p)))
            AddCommand("change to non" & p, New PNMLEachElementModifier(New PNMLChangeStoreArcAspect("non" & p)))
            AddProperty("is " & p, New PNMLOnPrimarySelector(New PNMLContainsArcAspect(p), primarySelector))
        Next

        AddCommand("add point", New PNMLOnPrimaryModifier(New PNMLAddSupportPoint(pointer, segmentPointer), primarySelector))
        AddCommand("delete point", New PNMLOnPrimaryModifier(New PNMLRemoveSupportPoint(supportPointer), primarySelector))
        AddCommand("change to transition", New PNMLChangeToTransition(False))
        AddCommand("flatten", New PNMLChangeToTransition(True))
        AddCommand("change to subnet", New PNMLChangeToSubnet())
        AddCommand("change to subnets", New PNMLEachElementAsSelModifier(New PNMLChangeToSubnet())) 'change one by one
        AddCommand("change to place xor", New PNMLChangeToPlaceXor())

        AddCommand("change to timed", New PNMLEachElementModifier(New PNMLSetTimedness(True)))
        ' The same modifier instance serves as the command and as the base of the property, so "is
        ' timed" depends on this object; the xor, case and store pairs below follow the same
        ' pattern.
        Dim untimed As IPNMLModifier = New PNMLEachElementModifier(New PNMLSetTimedness(False))
        AddCommand("change to untimed", untimed)
        AddProperty("is timed", New PNMLApplies(untimed))

        AddCommand("change to xor", New PNMLEachElementModifier(New PNMLSetXorness(True)))
        Dim xorness As IPNMLModifier = New PNMLEachElementModifier(New PNMLSetXorness(False))
        AddCommand("change to and", xorness)
        AddProperty("is xor", New PNMLApplies(xorness))

        AddCommand("change to case sensitive", New PNMLEachElementModifier(New PNMLSetCaseSensitivity(True)))
        Dim insensitive As IPNMLModifier = New PNMLEachElementModifier(New PNMLSetCaseSensitivity(False))
        AddCommand("change to case insensitive", insensitive)
        AddProperty("is case sensitive", New PNMLApplies(insensitive))

        AddCommand("change to store", New PNMLEachElementModifier(New PNMLSetStoreness(True)))
        Dim notstore As IPNMLModifier = New PNMLEachElementModifier(New PNMLSetStoreness(False))
        AddCommand("change to channel", notstore)
        AddProperty("is store", New PNMLApplies(notstore))

        AddCommand("add token", New PNMLEachElementModifier(New PNMLSetNrOfTokens(1)))
        AddCommand("remove token", New PNMLEachElementModifier(New PNMLSetNrOfTokens(-1)))

        AddCommand("Desel/Esparza abstraction", New PNMLAbstractionRule())
        AddCommand("Unfold XOR", New PNMLXor2And())
        ' Arcs are merged first, then every element's support points are normalized with the value
        ' 5.
        AddCommand("merge arcs", New PNMLSequentialModifier(New PNMLMergeArcs(), New PNMLEachElementModifier(New PNMLNormalizeSupportPoints(5.0F))))

        AddCommand("Transition Loop Addition", New PNMLSynthesis.Murata.PNMLLoopAddition())
        AddCommand("Place Loop Addition", New PNMLSynthesis.Murata.PNMLPlaceLoopAddition())
        ' Each selected element is handled as its own selection, expanded with the grid provider
        ' and then stretched; Transition Expansion below follows the same pattern.
        AddCommand("Place Expansion", New PNMLEachElementAsSelModifier(New PNMLSequentialModifier(New PNMLSynthesis.Murata.ExpansionOfSeriesPlaces(g), New PNML1DStretcher(False, True))))
        AddCommand("Transition Expansion", New PNMLEachElementAsSelModifier(New PNMLSequentialModifier(New PNMLSynthesis.Murata.ExpansionOfSeriesTransitions(g), New PNML1DStretcher(False, True))))
        AddCommand("Duplicate Node", New PNMLSequentialModifier(New PNMLSynthesis.Murata.PNMLDuplicateNode(), New PNMLCompactStretcher()))

        AddCommand("Well Formed Free Choice reduction", New WellFormedFreeChoiceReduction())
        AddCommand("WorkflowReduction", New PNMLWorkflowReduction())
        AddCommand("AllWorkflowReduced", New PNMLWorkflowReduceAll())

        AddCommand("fusion of series places", New PNMLReductions.Murata.FusionOfSeriesPlaces())
        AddCommand("fusion of series transitions", New PNMLReductions.Murata.FusionOfSeriesTransitions())
        AddCommand("fusion of parallel places", New PNMLReductions.Murata.FusionOfParallelPlaces())
        AddCommand("fusion of parallel transitions", New PNMLReductions.Murata.FusionOfParallelTransitions())
        AddCommand("elimination of self-loop places", New PNMLReductions.Murata.EliminationOfSelfLoopPlaces())
        AddCommand("elimination of self-loop transitions", New PNMLReductions.Murata.EliminationOfSelfLoopTransitions())
        AddCommand("murata rules", New PNMLReductions.Murata.MurataRules())
        AddCommand("identity transitions", New PNMLReductions.Berthelot.IdentityTransition())
        AddCommand("identical transitions", New PNMLReductions.Berthelot.IdenticalTransition())
        AddCommand("berthelot rules", New PNMLReductions.Berthelot.BerthelotRules())
    End Sub
#End Region

End Class
