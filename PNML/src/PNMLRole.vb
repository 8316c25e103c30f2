Imports System.Collections.Specialized

Namespace PNML
Public Class PNMLRole
    Inherits PNMLNetElement

#Region "Private classes Implementing IPNMLActorEnumerable, IPNMLActorEnumerator, IPNMLActor"
    ''' <summary>
    ''' Holds only its role and name. The members are Private but can be reached through IPNMLActor.
    ''' </summary>
    Private Class PNMLActor
        Implements IPNMLActor

        Private _role As PNMLRole
        Private _name As String
        Private ReadOnly Property role() As PNMLRole Implements IPNMLActor.Role
            Get
                Return _role
            End Get
        End Property
        Private ReadOnly Property name() As String Implements IPNMLActor.Name
            Get
                Return _name
            End Get
        End Property
        Public Sub New(ByVal role As PNMLRole, ByVal name As String)
            _role = role
            _name = name
        End Sub
        Public Function CloneTo(ByVal doc As PNMLDocument) As IPNMLActor Implements IPNMLActor.CloneTo
            ' The actor of the same name in the role of the same name in doc.
            Dim r As PNMLRole = doc.ExistingRoleNamed(_role.Name)
            If r Is Nothing Then Return Nothing
            For Each a As IPNMLActor In r.Actors
                If a.Name = _name Then Return a
            Next
            Return Nothing
        End Function
    End Class
    Private Class PNMLRoleActorEnumerator
        Implements IPNMLActorEnumerator

        'Provide access to the actors of the underlying role
        Private _uEnumerator As IEnumerator
        Public Sub New(ByVal role As PNMLRole)
            ' Walks the role's live actor list, so adding or removing actors during enumeration
            ' makes the ArrayList enumerator throw.
            _uEnumerator = role._actors.GetEnumerator()
        End Sub

        'Implementation of IPNMLActorEnumerator (, surprisingly enough)
        Public ReadOnly Property Current() As IPNMLActor Implements IPNMLActorEnumerator.Current
            Get
                ' The list only ever holds PNMLActor instances, because AddActor is the only place
                ' that fills it.
                Return _uEnumerator.Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IPNMLActorEnumerator.MoveNext
            Return _uEnumerator.MoveNext()
        End Function
        Public Sub Reset() Implements IPNMLActorEnumerator.Reset
            _uEnumerator.Reset()
        End Sub

    End Class
    Private Class PNMLRoleActorEnumerable
        Implements IPNMLActorEnumerable

        'Provide access to the actors of the underlying role
        Private _role As PNMLRole
        Public Sub New(ByVal role As PNMLRole)
            _role = role
        End Sub

        'Create an enumerator
        Public Function GetEnumerator() As IPNMLActorEnumerator Implements IPNMLActorEnumerable.GetEnumerator
            ' Each call gives a fresh enumerator that starts before the first actor.
            Return New PNMLRoleActorEnumerator(_role)
        End Function
        'Cannot enumerate the enumerator level, therefore no property Current
    End Class

#End Region

#Region "PNML variable stuff"
    Public Overrides ReadOnly Property kind() As String
        Get
            Return "role"
        End Get
    End Property
    Public Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "rl"
        End Get
    End Property
    Public Overrides ReadOnly Property HasPosition() As Boolean
        Get
            Return False
        End Get
    End Property

    ' Create a new string that serves as a name that
    ' differs from each of those in list
    Public Shared Function UniqueNonEmptyAmong(ByVal [str] As String, ByVal list As StringCollection) As String
        'Make sure [str] has a head and a non-number tail
        Dim tail As String = [str].TrimEnd("0123456789".ToCharArray)
        ' When str is empty or all digits there is no text to number from, so alternatives are
        ' built on "r". An empty str also becomes "r" itself.
        If tail = "" Then
            tail = "r"
            If [str] = "" Then [str] = "r"
        End If

        Dim fact As New PNMLUtilities.IdFactory

        Dim ok As Boolean

        'Forever do this
        While True

            'Test wether str occurs in names
            ok = True
            ' Nothing entries are skipped. After a rename the scan starts again from the top,
            ' because the new candidate may match an entry that was already passed.
            For Each i As Object In list
                If i Is Nothing Then

                ElseIf i.ToString = [str] Then

                    'Create a new alternative and loop again
                    [str] = tail + CStr(fact.NextID)
                    ok = False
                    Exit For

                End If
            Next

            'All names tested
            If ok Then Return [str]

            'Fresh start with [str] being the new alternative
        End While
    End Function
    ''' <summary>
    ''' The name is made unique among the names of all roles in the document.
    ''' </summary>
    Private Function uniqueNonEmpty([name] As String) As String

        Dim roleNames As New StringCollection
        For Each role As PNMLRole In Document.Roles
            roleNames.Add(role.Name)
        Next
        Return UniqueNonEmptyAmong([name], roleNames)


    End Function

    Friend Sub New(ByVal [name] As String, ByVal parent As PNMLDocument)
        MyBase.New(parent)
        Me.Name = uniqueNonEmpty([name])
    End Sub
    Public Sub New(ByVal [name] As String, ByVal parent As PNMLDocument, ByVal [id] As String)
        MyBase.New(parent, [id])
        Me.Name = uniqueNonEmpty([name])
    End Sub

    ' RW property
    Dim _transitions As PNML.Collections.PNMLTransitions
    ''' <summary>
    ''' Built on first read from every transition whose PossibleRoles contains this role, then
    ''' cached.
    ''' </summary>
    Public ReadOnly Property Transitions() As Collections.IPNMLTransitionsCountableRO
        Get
            If _transitions IsNot Nothing Then Return _transitions
            _transitions = New PNML.Collections.PNMLTransitions
            For Each t As PNMLTransition In Me.Document.AllTransitions
                If t.PossibleRoles.Contains(Me) Then
                    _transitions.Add(t)
                End If
            Next

            Return _transitions
        End Get
    End Property
    Public Sub AddTransition(ByVal trans As PNMLTransition)
        ' Reading Transitions builds the cache when it does not exist yet. The Contains check
        ' makes a repeated call a no-op, so trans.AddRole runs once for each pairing.
        If Not Transitions.Contains(trans) Then
            _transitions.Add(trans)
            trans.AddRole(Me)
        End If
    End Sub
    Public Sub RemoveTransition(ByVal trans As PNMLTransition)
        If Transitions.Contains(trans) Then
            _transitions.Remove(trans)
            trans.RemoveRole(Me)
        End If
    End Sub

    Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As PNML.Collections.PNMLNetElementBijection)
        'Copy the role into the document of net
        If old2new.Of(Me) IsNot Nothing Then Return
        If old2new.Original(Me) IsNot Nothing Then Return

        'If this role belongs to the same document as net,
        If Me.Document Is net.Document Then
            'The copy of the role is the role
            old2new.SetOf(Me, Me)
            Return
        End If

        'The copy of the role within the document of net
        'has yet to be found. Look for an existing one or else create
        'a new role there with an identical name.
        Dim t As PNMLRole = net.Document.ExistingRoleNamed([Name])
        ' An existing role with the same name is reused as it is. Only a newly created role
        ' receives copies of this role's actor names.
        If t Is Nothing Then
            t = New PNMLRole([Name], net.Document)
            For Each a As IPNMLActor In _actors
                t.AddActor(a.Name)
            Next
        End If

        'The copy of this role within net
        'is the corresponding role there.
        old2new.SetOf(Me, t)
        Return
    End Sub

    Public Overrides Sub Accept(ByVal visitor As IVisitEPNML)
        visitor.visitRole(Me)
    End Sub
    ''' <summary>
    ''' Roles have no position (HasPosition is False), so Center is always Empty and assignments to
    ''' it are ignored.
    ''' </summary>
    Public Overrides Property Center() As System.Drawing.Point
        Get
            Return System.Drawing.Point.Empty
        End Get
        Set(ByVal value As System.Drawing.Point)
        End Set
    End Property

    Public Overrides Sub Delete()
        ' The role is unlinked from its transitions before the base deletion.
        deleteFromTransitions()
        MyBase.Delete()
    End Sub


#End Region

#Region "Role stuff"

    Private _actors As IList = New ArrayList

    Private Sub deleteFromTransitions()
        ' Iterates over a clone because RemoveTransition changes the cached list. Reading
        ' Transitions here also builds the cache, so RemoveTransition is not a no-op.
        For Each trans As PNMLTransition In Transitions.Clone()
            RemoveTransition(trans)
        Next

    End Sub

    Public Property Count() As Integer
        Get
            Return _actors.Count
        End Get
        Set(ByVal value As Integer)
            ' Negative values are ignored. Shrinking removes actors from the end; growing adds
            ' actors with empty names. For example, with 3 actors, setting 1 drops the last two.
            If value < 0 Then Return
            While value < Count
                _actors.RemoveAt(_actors.Count - 1)
            End While
            While value > Count
                AddActor("")
            End While
        End Set
    End Property

    Public Sub AddActor(ByVal name As String)
        _actors.Add(New PNMLActor(Me, name))
    End Sub
    Public ReadOnly Property Actors() As IPNMLActorEnumerable
        Get
            Return New PNMLRoleActorEnumerable(Me)
        End Get
    End Property

#End Region

End Class
End Namespace
