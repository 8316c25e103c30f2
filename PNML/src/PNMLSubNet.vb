' Gives a page a net view of its own. The document, name and description are all taken from the
' owning page, so renaming the subnet renames that page.
Namespace PNML
Public MustInherit Class PNMLSubNet
    Inherits PNMLNet

    Private _container As PNMLPage
    Private _id As String

    Public Overrides ReadOnly Property kind() As String
        Get
            Return "subnet"
        End Get
    End Property
    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "sn"
        End Get
    End Property

    Public Overrides ReadOnly Property Document() As PNMLDocument
        Get
            Return Me.Container.Document
        End Get
    End Property
    Public Overrides Property Name() As String
        Get
            Return Me.Container.Name
        End Get
        Set(ByVal value As String)
            Me.Container.Name = value
        End Set
    End Property
    Public Overrides Property Description() As String
        Get
            Return Me.Container.Description
        End Get
        Set(ByVal value As String)
            Me.Container.Description = value
        End Set
    End Property
    Public ReadOnly Property Container() As PNMLPage
        Get
            Return _container
        End Get
    End Property
    Public Overrides ReadOnly Property Id() As String
        Get
            Return _id
        End Get
    End Property
    Protected Sub New(ByVal page As PNMLPage)
        Me.New(page, "")
    End Sub
    Protected Sub New(ByVal page As PNMLPage, ByVal id As String)
        ' The container must be set first, because Document is reached through it and the id
        ' depends on Document.
        _container = page

        ' DocIDFor receives the requested id, which is empty when the constructor that takes only
        ' a page is used.
        _id = Document.DocIDFor(Me, id)
    End Sub

    ''' <summary>
    ''' Climbs from the page to the net that holds it and then on upward, matching the first net
    ''' that is net.
    ''' </summary>
    Public Overrides Function IsRecursivelyIn(ByVal net As PNMLNet) As Boolean
        Dim n As PNMLNet = Me.Container.Container
        If n Is net Then Return True
        Return n.IsRecursivelyIn(net)
    End Function

    Public Overrides Function Clone() As PNMLNet
        ' The whole document is cloned, and the net with the same id is looked up in the copy.
        Dim doc As PNMLNet = Document.Clone()
        Return doc.Document.NetById(Me.Id)
    End Function


End Class
End Namespace
