Imports System.Drawing

Namespace PNML
Public Class PNMLRole
    Inherits PNMLNetElement

    '______________ IPNMLNetElement _________________

    Overrides ReadOnly Property kind() As String
        Get
            Return "role"
        End Get
    End Property

    '______________ PNMLElement _________________

    Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "rl"
        End Get
    End Property

    '_______________ initialization ______________________
    Shared Function UniqueNonEmptyAmong(ByVal [str] As String, _
      ByVal list As System.Collections.Specialized.StringCollection) As String
        'assures the uniqueness of [str] among [list]
        Dim prefix As String = [str].TrimEnd("0123456789".ToCharArray())
        ' Trailing digits are stripped to form the retry prefix. If nothing is left, "r" is used
        ' and an empty name becomes "r". Example: "clerk2" keeps the prefix "clerk", while "42"
        ' gets the prefix "r".
        If prefix = "" Then
            prefix = "r"
            If [str] = "" Then [str] = "r"
        End If
        Dim idFct As New PNMLUtilities.IdFactory
        Dim success As Boolean
        ' After each replacement the scan restarts from the start of the list, so the result
        ' differs from every non-Nothing entry. The loop ends only when a full pass finds no
        ' match.
        Do
            success = True
            For Each s As Object In list
                If Not (s Is Nothing) AndAlso (s.ToString() = [str]) Then
                    [str] = prefix & idFct.NextId
                    success = False
                    Exit For
                End If
            Next
          Loop Until success
        UniqueNonEmptyAmong = [str]
    End Function

    Private Function uniqueNonEmpty(ByVal name As String) As String 'called from constructor
        Dim existingNames As New System.Collections.Specialized.StringCollection
        For Each r As PNMLRole In document.Roles
            existingNames.Add(r.name)
        Next
        uniqueNonEmpty = UniqueNonEmptyAmong(name, existingNames)
    End Function

    '*** this constructor is internal because a PNMLRole
    '*** cannot be created or destroyed alone
    Friend Sub New(ByVal name As String, ByVal parent As PNMLDocument)
        MyBase.New(parent)
        ' The base constructor must run first, because uniqueNonEmpty reads document.Roles.
        MyBase.name = uniqueNonEmpty(name)
    End Sub

    Public Sub New(ByVal name As String, ByVal parent As PNMLDocument, ByVal id As String)
        MyBase.New(parent, id)
        MyBase.name = uniqueNonEmpty(name)
    End Sub

    '_______________ transitions ______________________

    Private _transitions As PNML.Collections.IPNMLTransitionsCountableRW
    Public ReadOnly Property Transitions() As PNML.Collections.IPNMLTransitionsCountableRO
        Get
            ' The list is built once, on first read, from the transitions whose PossibleRoles hold
            ' this role. After that it changes only through AddTransition and RemoveTransition.
            If _transitions Is Nothing Then
                _transitions = New PNML.Collections.PNMLTransitions
                For Each t As PNMLTransition In document.AllTransitions()
                    If t.PossibleRoles.Contains(Me) Then
                        _transitions.Add(t)
                    End If
                Next
            End If
            Return _transitions
        End Get
    End Property

    Public Sub AddTransition(ByVal trans As PNMLTransition)
        ' adds the transition to the roles' list of transitions and viceversa
        ' The roles' list cannot have been already instanced
        If _transitions Is Nothing Then Exit Sub
        ' The list is updated before trans.AddRole, so if AddRole calls back into this method it
        ' finds the transition already present and stops.
        If Not _transitions.Contains(trans) Then
            _transitions.Add(trans)
            trans.AddRole(Me)
        End If
    End Sub

    Public Sub RemoveTransition(ByVal trans As PNMLTransition)
        ' removes the transition from the roles' list of transitions and viceversa
        ' The transition's list cannot have been already instanced
        If _transitions Is Nothing Then Exit Sub
        If _transitions.Contains(trans) Then
            _transitions.Remove(trans)
            trans.RemoveRole(Me)
        End If
    End Sub

    '______________________ copying ___________________________________-
    Overrides Sub _copyTo(ByVal net As PNMLNet, _
     ByVal old2new As PNML.Collections.PNMLNetElementBijection)
        'copy -as a whole- ALL THE ELEMENTS OF THE SUBNET(s) to the NEW one
        'and set up the corresponding maps in old2new
        If Not (old2new.Of(Me) Is Nothing) Then
            'this netElement has been already cloned: the clone and the association pair are in old2new
            Exit Sub
        ElseIf Not (old2new.Original(Me) Is Nothing) Then
            ' don't process the clones: These have been created on purpose taking their originals into account
            Exit Sub
        ElseIf document Is net.document Then
            ' In the same document the role maps to itself instead of being copied.
            old2new.Of(Me) = Me
            Exit Sub
        End If
        ' A role of the same name in the target document is reused and keeps its own actors.
        ' Actors are copied only into a newly created role.
        Dim r As PNMLRole = net.document.ExistingRoleNamed(name)
        If r Is Nothing Then
            r = New PNMLRole(name, net.document)
            'copy the actors
            For Each a As IPNMLActor In _actors
                r.AddActor(a.Name)
            Next
        End If
        old2new.Of(Me) = r
    End Sub

    Public Overrides Sub accept(ByVal visitor As IVisitEPNML)
        visitor.visitRole(Me)
    End Sub

    'center can't be moved
    Overrides Property Center() As Point
        Get
            Return Point.Empty
        End Get
        Set(ByVal value As Point)
            ' don't do anything
        End Set
    End Property

    'deletion _____________________________
    Overrides Sub Delete()
        deleteFromTransitions()
        MyBase.Delete()
    End Sub

    Private Sub deleteFromTransitions()
        ' Reading Transitions builds the list, so RemoveTransition is not skipped. Iterating a
        ' clone keeps the removals from changing the list being enumerated.
        For Each t As PNMLTransition In CType(Transitions.Clone(), PNML.Collections.PNMLTransitionSequence)
            RemoveTransition(t)
        Next
    End Sub

    ' For compatibility with version 1.2 and below
    Public Property Count() As Integer
        Get
            Count = _actors.Count
        End Get
        Set(ByVal value As Integer)
            ' Negative counts are ignored. Shrinking drops actors from the end and growing appends
            ' unnamed ones. Example: setting 1 on 3 actors removes the last two.
            If value < 0 Then Exit Property
            Do While value < Count
                _actors.RemoveAt(_actors.Count - 1)
            Loop
            Do While value > Count
                AddActor("")
            Loop
        End Set
    End Property

    Private Class PNMLActor
        Implements IPNMLActor

        ''' <summary>
        ''' Members are private, so callers reach them only through IPNMLActor.
        ''' </summary>
        Private ReadOnly Property Role() As PNMLRole Implements IPNMLActor.Role
            Get
                Return _role
            End Get
        End Property
        Private _role As PNMLRole

        Private ReadOnly Property Name() As String Implements IPNMLActor.Name
            Get
                Return _name
            End Get
        End Property
        Private _name As String

        Public Sub New(ByVal role As PNMLRole, ByVal name As String)
            _role = role
            _name = name
        End Sub
    End Class

    Private _actors As New ArrayList
    ''' <summary>
    ''' Empty names are accepted as well, and the Count setter adds such actors as placeholders.
    ''' </summary>
    Public Sub AddActor(ByVal name As String) 'not unique
        _actors.Add(New PNMLActor(Me, name))
    End Sub

    Public ReadOnly Property Actors() As IPNMLActorEnumerable
        Get
            ' A new wrapper is returned on each read, and it enumerates the live actor list, not a
            ' snapshot.
            Return New PNMLRoleActorEnumerable(Me)
        End Get
    End Property

    Private Class PNMLRoleActorEnumerable
        Implements IPNMLActorEnumerable

        Public Sub New(ByVal role As PNMLRole)
            _role = role
        End Sub

        Private _role As PNMLRole
        Public Function GetEnumerator() As IPNMLActorEnumerator Implements IPNMLActorEnumerable.GetEnumerator
            Return New PNMLRoleActorEnumerator(_role)
        End Function
    End Class

    Private Class PNMLRoleActorEnumerator
        Implements IPNMLActorEnumerator

        Public Sub New(ByVal role As PNMLRole)
            ' This wraps the ArrayList enumerator, so adding or removing actors during enumeration
            ' makes MoveNext throw InvalidOperationException.
            _uEnumerator = role._actors.GetEnumerator
        End Sub

        Private _uEnumerator As IEnumerator

        Public ReadOnly Property Current() As IPNMLActor Implements IPNMLActorEnumerator.Current
            Get
                Return _uEnumerator.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IPNMLActorEnumerator.MoveNext
            Return _uEnumerator.MoveNext
        End Function

        Public Sub Reset() Implements IPNMLActorEnumerator.Reset
            _uEnumerator.Reset()
        End Sub
    End Class
End Class
End Namespace
