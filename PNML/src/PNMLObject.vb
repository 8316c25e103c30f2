' Root of the net element hierarchy on top of Deletable. Subclasses supply identity, naming,
' visitor dispatch, center and copying, and this class builds Offset, a copy entry point and
' display strings from those members.
Imports System.Drawing

Namespace PNML
''' <summary>
''' Any ePNML element. It has Deletability, an Id number and can be serialized (or Print'ed)
''' </summary>
Public MustInherit Class PNMLObject : Inherits Deletable : Implements IPNMLObject
    Protected Sub New()
    End Sub
    Public MustOverride ReadOnly Property IdPrefix() As String
    Public MustOverride ReadOnly Property kind() As String
    Public MustOverride ReadOnly Property Id() As String
    Public MustOverride Property Name() As String Implements IPNMLObject.Name
    Public MustOverride Property Description() As String Implements IPNMLObject.Description
    Public MustOverride ReadOnly Property Document() As PNMLDocument Implements IPNMLObject.Document
    Public MustOverride Sub Accept(ByVal visitor As IVisitEPNML) Implements IPNMLObject.Accept
    Public MustOverride Property Center() As Point
    ''' <summary>
    ''' Reads and writes through the Center property, so a subclass's Center setter carries out the
    ''' move.
    ''' </summary>
    Public Sub Offset(ByVal dx As Integer,ByVal dy As Integer)
        Dim c As Point = Center()
        Center() = New Point( c.X+dx, c.Y+dy)
    End Sub
    Public Overloads Sub CopyTo(ByVal net As PNMLNet) Implements IPNMLObject.CopyTo
        ' A new old-to-new mapping is made on each call, so separate CopyTo calls share no
        ' mapping.
        CopyToUsing(net,New Collections.PNMLNetElementBijection)
    End Sub
    Public MustOverride Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)
    ''' <summary>
    ''' The label to show: the name, the id, or "name (id)", as the two switches ask.
    ''' </summary>
    Public Function NameToDisplay(ByVal showName As Boolean, ByVal showId As Boolean) As String
        Dim hasName As Boolean = showName AndAlso Name IsNot Nothing AndAlso Name <> ""
        If hasName AndAlso showId Then Return Name + " (" + Id + ")"
        If hasName Then Return Name
        If showId Then Return Id
        Return ""
    End Function
    Public Overrides Function ToString() As String
        ' Without a name the id is shown in parentheses, for example an id p3 gives (p3).
        If Name Is Nothing OrElse Name = "" Then Return "("+Id+")"
        Return name
    End Function
End Class
End Namespace
