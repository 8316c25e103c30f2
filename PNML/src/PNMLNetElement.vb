' Base for every element that lives in a net: it records its container, registers itself with that
' net on construction and takes its Id from the container's document. Document is reached through
' the container, and ConnectedComponent follows arcs and nodes to gather everything linked to the
' element.
Option Strict On
Option Explicit On
Option Infer Off

Namespace PNML
    Public MustInherit Class PNMLNetElement : Inherits PNMLObject

        Private _name As String
        Private _description As String
        Private _container As PNMLNet
        Private _id As String = ""

        Public MustOverride ReadOnly Property HasPosition() As Boolean


        ''' <summary>
        ''' Never returns Nothing, because a missing name becomes an empty string; ToString relies
        ''' on this when it checks Length. Description gets no such treatment.
        ''' </summary>
        Public Overrides Property Name() As String
            Get
                If _name Is Nothing Then
                    _name = ""
                End If
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        Public Overrides Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                _description = Value
            End Set
        End Property

        Public ReadOnly Property Container() As PNMLNet
            Get
                Return _container
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As String
            Get
                Return _id
            End Get
        End Property

        Public Overrides ReadOnly Property Document() As PNMLDocument
            Get
                If _container Is Nothing Then Return Nothing
                Return _container.Document
            End Get
        End Property

        Private Class ProviderCreator
            Public Sub New(ByVal elem As PNMLNetElement)
                _elem = elem
            End Sub

            Public Function Provider() As PNMLNetElement
                Return _elem
            End Function
            Private _elem As PNMLNetElement
        End Class

        ''' <summary>
        ''' Always throws, so an element can only be made through the protected constructors that
        ''' take a parent net.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Throw New Exception("Not allowed!")
        End Sub 'New

        ''' <summary>
        ''' Passes an empty id string on; the final Id is whatever DocIDFor returns.
        ''' </summary>
        Protected Sub New(ByVal parent As PNMLNet)
            Me.New(parent, "")
        End Sub 'New

        ''' <summary>
        ''' Order matters here. _container is set first so that Document works inside parent.Add,
        ''' and the Id is assigned only afterwards, so during Add the element still has its initial
        ''' Id.
        ''' </summary>
        Protected Sub New(ByVal parent As PNMLNet, ByVal id As String)
            _container = parent
            parent.Add(Me)
            Me._id = parent.Document.DocIDFor(Me, id)
        End Sub 'New

        Public ReadOnly Property ConnectedComponent() As PNML.Collections.IPNMLNetElementsCountableRO
            Get
                Dim comp As New PNML.Collections.PNMLNetElements
                extendConnectedComponent(comp)
                Return comp
            End Get
        End Property

        ''' <summary>
        ''' Depth-first walk in which the Contains check makes each element enter only once and
        ''' stops cycles. Nodes spread to their connecting arcs, and arcs spread to both end nodes;
        ''' in debug builds the asserts check that all of them share one container. Starting from
        ''' place P joined by arc a to transition T gives [P, a, T].
        ''' </summary>
        Private Sub extendConnectedComponent(ByVal comp As PNML.Collections.PNMLNetElements)
            With Me
                If comp.Contains(Me) Then Return
                comp.Add(Me)
                If TypeOf Me Is PNMLNode Then
                    With CType(Me, PNMLNode)
                        For Each a As PNMLArc In .ConnectingArcs
                            Debug.Assert(a.Container Is .Container)
                            a.extendConnectedComponent(comp)
                        Next
                    End With
                ElseIf TypeOf Me Is PNMLArc Then
                    With CType(Me, PNMLArc)
                        .sourceNode.extendConnectedComponent(comp)
                        Debug.Assert(.sourceNode.Container Is .Container)
                        .targetNode.extendConnectedComponent(comp)
                        Debug.Assert(.targetNode.Container Is .Container)
                    End With
                End If
            End With
        End Sub

        ''' <summary>
        ''' Gives the Id in parentheses, followed by the name when there is one; Id p1 and Name
        ''' Start give "(p1) Start".
        ''' </summary>
        Public Overrides Function ToString() As String
            With Me
                Dim res As String = "(" & .Id & ")"
                If .Name.Length > 0 Then res &= " " & .Name
                Return res
            End With
        End Function


    End Class 'PNMLNetElement
End Namespace
