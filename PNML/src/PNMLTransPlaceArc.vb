' Models an arc that joins a transition and a place or reference place, and describes it through a
' type string. The string is "inflow", "outflow" or "biflow" for flow arcs with token counts;
' "inhibitor" or "reset" for undirected arcs; and anything else, including "", for store arcs
' written with letters from CRUD. SetFullType is the central step: it resets the token counts to
' fit the new type, turns the arc so that only inflow runs from the place to the transition, and
' then has the transition enforce its constraints. The count setters, CombineWith, the
' constructors and CopyToUsing all go through it or through the fields it keeps consistent. The
' shared type helpers classify, merge and adjust type strings without needing an arc.
Option Explicit On
Option Strict On

Imports System.Text
Imports PNML.Collections

Namespace PNML

    Partial Public NotInheritable Class PNMLTransPlaceArc
        Inherits PNMLProcessPlaceArc

        ''' <summary>
        ''' _source and _target always hold the transition and the place in some order; SetFullType
        ''' swaps them so that inflow arcs point from the place to the transition.
        ''' </summary>
        Private _source As PNMLNode
        Private _target As PNMLNode
        Private _transNode As PNMLTransition
        Private _placeNode As PNMLRefOrPlace
        ''' <summary>
        ''' Token counts matter only while _hasFlowType is True; store, inhibitor and reset arcs
        ''' keep both at 0.
        ''' </summary>
        Private _nrTokensConsumed As Integer ' standard arcs
        Private _nrTokensProduced As Integer ' standard arcs
        Private _fullType As String ' store arcs, and semantic type of standard arcs
        ''' <summary>
        ''' True for inflow, outflow and biflow; False for store, inhibitor and reset types.
        ''' </summary>
        Private _hasFlowType As Boolean  ' standard arcs


        Public Overrides ReadOnly Property kind() As String
            Get
                ' "" also counts as a store type, so a new arc on a store place reads "store arc";
                ' other types give text such as "inflow arc".
                If IsStoreType(FullType) Then
                    Return "store arc"
                End If
                Return FullType & " arc"
            End Get
        End Property

        Public Overrides ReadOnly Property IdPrefix() As String
            Get
                Return "ar"
            End Get
        End Property

        ''' <summary>
        ''' Anything outside the five fixed names is a store type, so "", "CR" or an unknown word
        ''' all give True.
        ''' </summary>
        Public Shared Function IsStoreType(ByVal arcFullType As String) As Boolean
            Select Case arcFullType
                Case "inflow", "outflow", "biflow", "inhibitor", "reset"
                    Return False
            End Select
            Return True
        End Function
        Public Shared Function IsDirectedChannelType(ByVal arcFullType As String) As Boolean
            Select Case arcFullType
                Case "inflow", "outflow", "biflow"
                    Return True
            End Select
            Return False
        End Function
        Public Shared Function IsNondirectedChannelType(ByVal arcFullType As String) As Boolean
            Select Case arcFullType
                Case "inhibitor", "reset"
                    Return True
            End Select
            Return False
        End Function
        ''' <summary>
        ''' Only the two directed one-way types swap; biflow, inhibitor, reset and store types come
        ''' back unchanged.
        ''' </summary>
        Public Shared Function OppositeFullType(ByVal arcFullType As String) As String
            Select Case arcFullType
                Case "inflow"
                    Return "outflow"
                Case "outflow"
                    Return "inflow"
            End Select
            Return arcFullType
        End Function
        ''' <summary>
        ''' Rebuilds a store type in CRUD order with one letter forced on or off; for example,
        ''' ("RD", "U"c, True) gives "RUD" and ("CRD", "R"c, False) gives "CD". Letters outside CRUD
        ''' are dropped, and non-store types are returned as they are.
        ''' </summary>
        Public Shared Function WithAspect( _
                                    ByVal arcType As String, _
                                    ByVal arcTypeAspect As Char, _
                                    ByVal wanted As Boolean _
                                ) As String
            If Not IsStoreType(arcType) Then
                Return arcType
            End If
            Dim result As _
                New StringBuilder("")
            Dim c As Char
            For Each c In "CRUD"
                If c = arcTypeAspect Then
                    If wanted Then
                        result.Append(c)
                    End If
                Else
                    If arcType.IndexOf(c) > -1 Then
                        result.Append(c)
                    End If
                End If
            Next
            Return result.ToString()
        End Function
        ''' <summary>
        ''' Two types can combine exactly when CombinedTypes gives a non-Nothing result.
        ''' </summary>
        Public Shared Function CanCombineTypes(ByVal arcFullType1 As String, ByVal arcFullType2 As String) As Boolean
            Return Not (CombinedTypes(arcFullType1, arcFullType2) Is Nothing)
        End Function
        ''' <summary>
        ''' The empty string acts as a neutral type, and two store types unite their letters in CRUD
        ''' order ("CR" with "RD" gives "CRD"). Different directed types merge to "biflow" (inflow
        ''' with outflow gives biflow), equal types stay as they are, and inhibitor with reset, or
        ''' types from different groups, give Nothing.
        ''' </summary>
        Public Shared Function CombinedTypes( _
                                              ByVal arcFullType1 As String, _
                                              ByVal arcFullType2 As String _
                                            ) As String
            If arcFullType1 = "" Then
                Return arcFullType2
            End If
            If arcFullType2 = "" Then
                Return arcFullType1
            End If
            If PNMLTransPlaceArc.IsStoreType(arcFullType1) _
               AndAlso PNMLTransPlaceArc.IsStoreType(arcFullType2) Then
                Dim result As _
                    New StringBuilder("")
                Dim c As Char
                For Each c In "CRUD"
                    If arcFullType1.IndexOf(c) > -1 _
                       OrElse arcFullType2.IndexOf(c) > -1 Then
                        result.Append(c)
                    End If
                Next
                Return result.ToString()
            End If
            If PNMLTransPlaceArc.IsDirectedChannelType(arcFullType1) AndAlso PNMLTransPlaceArc.IsDirectedChannelType(arcFullType2) Then
                If arcFullType1 = arcFullType2 Then
                    Return arcFullType1
                End If
                Return "biflow"
            End If
            If PNMLTransPlaceArc.IsNondirectedChannelType(arcFullType1) AndAlso PNMLTransPlaceArc.IsNondirectedChannelType(arcFullType2) Then
                If arcFullType1 = arcFullType2 Then
                    Return arcFullType1
                End If
                Return Nothing
            End If
            Return Nothing
        End Function

        Public Overrides ReadOnly Property sourceNode() As PNMLNode
            Get
                Return _source
            End Get
        End Property
        Public Overrides ReadOnly Property targetNode() As PNMLNode
            Get
                Return _target
            End Get
        End Property

        Public ReadOnly Property transNode() As PNMLTransition
            Get
                Return _transNode
            End Get
        End Property
        Public Overrides ReadOnly Property processNode() As PNMLProcess
            Get
                Return _transNode
            End Get
        End Property
        Public Overrides ReadOnly Property placeNode() As PNMLRefOrPlace
            Get
                Return _placeNode
            End Get
        End Property


        Public Overrides ReadOnly Property NrTokensConsumed() As Integer
            Get
                Return _nrTokensConsumed
            End Get
        End Property
        ''' <summary>
        ''' No-op for an unchanged value or a non-flow type. On inflow it refuses 0. On outflow a
        ''' positive value first promotes the arc to biflow, where SetFullType copies produced into
        ''' consumed, and then stores Value. On biflow, 0 demotes the arc to outflow.
        ''' </summary>
        Public Sub SetNrTokensConsumed(ByVal Value As Integer)
            If _nrTokensConsumed = Value Then
                Exit Sub
            End If
            If Not _hasFlowType Then
                Exit Sub
            End If
            Select Case FullType
                Case "inflow"
                    If Value = 0 Then
                        Exit Sub
                    End If

                Case "outflow"
                    If Value > 0 Then
                        SetFullType("biflow")
                        If (Not FullType = "biflow") Then
                            Exit Sub
                        End If
                    End If

                Case "biflow"
                    If Value = 0 Then
                        SetFullType("outflow")
                        If (Not FullType = "outflow") Then
                            Exit Sub
                        End If
                    End If

            End Select
            _nrTokensConsumed = Value
        End Sub
        Public Overrides ReadOnly Property NrTokensProduced() As Integer
            Get
                Return _nrTokensProduced
            End Get
        End Property
        ''' <summary>
        ''' Mirror of SetNrTokensConsumed: on outflow it refuses 0, on inflow a positive value
        ''' promotes the arc to biflow, and on biflow 0 demotes it to inflow.
        ''' </summary>
        Public Sub SetNrTokensProduced(ByVal Value As Integer)
            If _nrTokensProduced = Value Then
                Exit Sub
            End If
            If Not _hasFlowType Then
                Exit Sub
            End If
            Select Case _fullType
                Case "inflow"
                    If Value > 0 Then
                        SetFullType("biflow")
                        If (Not FullType = "biflow") Then
                            Exit Sub
                        End If
                    End If

                Case "outflow"
                    If Value = 0 Then
                        Exit Sub
                    End If

                Case "biflow"
                    If Value = 0 Then
                        SetFullType("inflow")
                        If (Not FullType = "inflow") Then
                            Exit Sub
                        End If
                    End If

            End Select
            _nrTokensProduced = Value
        End Sub

        ''' <summary>
        ''' Another arc between the same transition and place, of a type this one can take on.
        ''' </summary>
        Public Function CanCombineWith(ByVal arc As PNMLTransPlaceArc) As Boolean
            ' Requires a different arc object on the same transition and place, compared by
            ' reference, with a combinable type.
            Return arc IsNot Me AndAlso arc.transNode Is transNode AndAlso arc.placeNode Is placeNode _
                AndAlso CanCombineTypes(FullType, arc.FullType)
        End Function

        ''' <summary>
        ''' Takes over the type and the token counts of arc, which is deleted.
        ''' </summary>
        Public Sub CombineWith(ByVal arc As PNMLTransPlaceArc)
            ' Both sums are taken before the other arc is deleted. For example, inflow consuming 2
            ' combined with outflow producing 1 gives biflow; SetFullType makes the counts 2 and
            ' 2, and the setters then leave 2 consumed and 1 produced. Expects CanCombineWith(arc)
            ' to hold.
            Dim consumed As Integer = NrTokensConsumed + arc.NrTokensConsumed
            Dim produced As Integer = NrTokensProduced + arc.NrTokensProduced
            Dim combined As String = CombinedTypes(FullType, arc.FullType)
            ' Deleting first detaches the other arc from the place and transition, so the
            ' EnforceConstraints call inside SetFullType runs without it.
            arc.Delete()
            SetFullType(combined)
            SetNrTokensConsumed(consumed)
            SetNrTokensProduced(produced)
        End Sub

        Public Overrides ReadOnly Property FullType() As String
            Get
                Return _fullType
            End Get
        End Property

        ''' <summary>
        ''' The place decides whether its adjacent arcs may take this type.
        ''' </summary>
        Public Function CanSetFullType(ByVal arcType As String) As Boolean
            Return placeNode.CanChangeAdjacentArcTypeTo(arcType)
        End Function
        ''' <summary>
        ''' Returns at once for an unchanged type, in which case EnforceConstraints is not called.
        ''' Inflow sets produced to 0 and keeps consumed but raises it to at least 1; outflow does
        ''' the reverse. Biflow copies the count from the old one-way side (inflow consuming 3
        ''' becomes 3 and 3) or else starts at 1 and 1. Every other type clears both counts and the
        ''' flow flag.
        ''' </summary>
        Public Sub SetFullType(ByVal newType As String)
            If _fullType = newType Then
                Exit Sub
            End If
            _hasFlowType = True
            Select Case newType
                Case "inflow"
                    _nrTokensProduced = 0
                    If Not _hasFlowType OrElse _nrTokensConsumed < 1 Then
                        _nrTokensConsumed = 1
                    End If
                Case "outflow"
                    _nrTokensConsumed = 0
                    If Not _hasFlowType OrElse _nrTokensProduced < 1 Then
                        _nrTokensProduced = 1
                    End If
                Case "biflow"
                    Select Case _fullType
                        Case "inflow"
                            _nrTokensProduced = _nrTokensConsumed
                        Case "outflow"
                            _nrTokensConsumed = _nrTokensProduced
                        Case Else
                            _nrTokensConsumed = 1
                            _nrTokensProduced = 1
                    End Select
                Case Else ' store arc
                    _hasFlowType = False
                    _nrTokensConsumed = 0
                    _nrTokensProduced = 0
                    _fullType = newType
            End Select
            _fullType = newType
            ' Swaps when the orientation does not fit the new type: the transition is the target
            ' only for inflow, so for example an outflow arc turned to inflow now runs from the
            ' place to the transition; the support points are reversed along with the endpoints.
            If (_transNode Is _source) Xor (Not (newType = "inflow")) Then
                Dim tempNode As PNMLNode = _target
                _target = _source
                _source = tempNode
                SupportPoints = SupportPoints.Reversed
            End If
            _transNode.EnforceConstraints()

        End Sub


        ''' <summary>
        ''' Starts as an empty-typed store arc on a store place, or else as outflow producing 1,
        ''' running from the transition to the place. The requested type is applied only if the
        ''' place accepts it, and the arc then registers with both nodes.
        ''' </summary>
        Public Sub New( _
                                ByVal fullType As String, _
                                ByVal transNode As PNMLTransition, _
                                ByVal placeNode As PNMLRefOrPlace _
                            )
            MyBase.New(transNode.Container)
            _transNode = transNode
            _placeNode = placeNode

            _source = transNode
            _target = placeNode

            If placeNode.MyPlace.IsStore Then
                _fullType = ""
                _hasFlowType = False
                _nrTokensConsumed = 0
                _nrTokensProduced = 0
            Else
                _fullType = "outflow"
                _hasFlowType = True
                _nrTokensConsumed = 0
                _nrTokensProduced = 1
            End If
            If (_transNode Is Nothing) OrElse (_placeNode Is Nothing) Then
                Exit Sub
            End If
            If CanSetFullType(fullType) Then
                SetFullType(fullType)
            End If
            Me.placeNode.OnAddedArc(Me)
            Me.transNode.OnAddedArc(Me)
        End Sub
        ''' <summary>
        ''' Same steps as the constructor above, with an explicit id passed to the base class.
        ''' </summary>
        Public Sub New( _
                                ByVal fullType As String, _
                                ByVal transNode As PNMLTransition, _
                                ByVal placeNode As PNMLRefOrPlace, _
                                ByVal id As String _
                            )
            MyBase.New(transNode.Container, id)
            _transNode = transNode
            _placeNode = placeNode

            _source = transNode
            _target = placeNode

            If placeNode.MyPlace.IsStore Then
                _fullType = ""
                _hasFlowType = False
                _nrTokensConsumed = 0
                _nrTokensProduced = 0
            Else
                _fullType = "outflow"
                _hasFlowType = True
                _nrTokensConsumed = 0
                _nrTokensProduced = 1
            End If
            If (_transNode Is Nothing) OrElse (_placeNode Is Nothing) Then
                Exit Sub
            End If
            If CanSetFullType(fullType) Then
                SetFullType(fullType)
            End If
            Me.placeNode.OnAddedArc(Me)
            Me.transNode.OnAddedArc(Me)
        End Sub

        ''' <summary>
        ''' Both endpoints are told about the arc before the base deletion runs.
        ''' </summary>
        Public Overrides Sub Delete()
            placeNode.OnDeletingArc(Me)
            processNode.OnDeletingArc(Me)
            MyBase.Delete()
        End Sub

        Public Overrides Sub Accept( _
                                        ByVal visitor As PNML.IVisitEPNML)
            visitor.visitArc(Me)
        End Sub

        ''' <summary>
        ''' Skips an arc that is already mapped, or one that is itself an image from this copy, so
        ''' repeated calls cannot duplicate arcs. Both endpoints are copied first, and nothing is
        ''' created if either has no image.
        ''' </summary>
        Public Overrides Sub CopyToUsing( _
                                        ByVal net As PNMLNet, _
                                        ByVal old2new As PNML.Collections.PNMLNetElementBijection _
                                    )
            If Not old2new.Of(Me) Is Nothing Then
                Exit Sub
            End If
            If Not old2new.Original(Me) Is Nothing Then
                Exit Sub
            End If
            transNode.CopyToUsing(net, old2new)
            Dim newtrans As PNMLTransition = _
                    CType(old2new.Of(_transNode), PNMLTransition)
            If newtrans Is Nothing Then
                Exit Sub
            End If
            placeNode.CopyToUsing(net, old2new)
            Dim newplace As PNMLRefOrPlace = _
                    CType(old2new.Of(_placeNode), PNMLRefOrPlace)
            If newplace Is Nothing Then
                Exit Sub
            End If
            ' The new arc's constructor applies FullType only if the new place accepts it; the
            ' counts are then copied directly into the fields, bypassing the setters' type
            ' changes.
            Dim newArc As PNMLTransPlaceArc = New PNMLTransPlaceArc(FullType, newtrans, newplace)
            old2new.SetOf(Me, newArc)
            newArc.Name = Name
            newArc.Description = Description
            newArc._nrTokensConsumed = _nrTokensConsumed
            newArc._nrTokensProduced = _nrTokensProduced
            newArc.SupportPoints = SupportPoints.Clone()
        End Sub

    End Class

End Namespace
