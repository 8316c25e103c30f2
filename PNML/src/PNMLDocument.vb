Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.IO
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNML
''' <summary>
''' The root of a net hierarchy. Besides its nets it owns the map from id to every registered
''' object, the roles and the game state. Its Document property returns itself.
''' </summary>
Partial Public Class PNMLDocument
    Inherits PNMLNet
    Implements IPNMLObjectEnumerable

    ' Implementation
    Private _obj2id As New PNMLObject2Id
    ''' <summary>
    ''' Built with Me because Restore clones the markings into this document.
    ''' </summary>
    Private _gameState As New PNMLGameState(Me)
    Private _roles As New PNMLRoles


    ' Interface IPNMLObjectEnumerable
    Function GetEnumerator() As IPNMLObjectEnumerator Implements IPNMLObjectEnumerable.GetEnumerator
        Return _obj2id.GetEnumerator
    End Function


    ' Version E
    ' Documents may contain information about a set of roles fixed for this document...


    Public ReadOnly Property Roles As IPNMLRolesCountable
        Get
            Return _roles
        End Get
    End Property

    ''' <summary>
    ''' A role counts as assigned when at least one transition is attached to it. An empty role set
    ''' gives False without enumerating.
    ''' </summary>
    Public ReadOnly Property HasAssignedRoles As Boolean
        Get
            If _roles.IsEmpty() Then Return False
            Dim role As PNMLRole
            Dim roleEnumerator As IPNMLRoleEnumerator = _roles.GetEnumerator()
            Do While (roleEnumerator.MoveNext)
                role = roleEnumerator.Current
                If Not role.Transitions.IsEmpty Then
                    Return True
                End If
            Loop
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds a new collection on each call and leaves out roles without transitions, so later role
    ''' changes are not reflected in it.
    ''' </summary>
    Public Function AssignedRoles() As IPNMLRolesRO
        Dim assignedRoles_ As New PNMLRoles
        Dim role As PNMLRole
        Dim roleEnumerator As IPNMLRoleEnumerator = Roles.GetEnumerator()
        Do While (roleEnumerator.MoveNext)
            role = roleEnumerator.Current
            If Not role.Transitions.IsEmpty Then
                assignedRoles_.Add(role)
            End If
        Loop
        Return assignedRoles_
    End Function

    ''' <summary>
    ''' Returns the first role whose Name equals name, or Nothing when none does.
    ''' </summary>
    Public Function ExistingRoleNamed(name As String) As PNMLRole

        Dim role As PNMLRole
        Dim roleEnumerator As IPNMLRoleEnumerator = Roles.GetEnumerator
        Do While (roleEnumerator.MoveNext)
            role = roleEnumerator.Current
            If role.Name = name Then
                Return role
            End If
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' This method does not itself add a newly created role to Roles.
    ''' </summary>
    Public Function ExistingOrNewRoleNamed(name As String) As PNMLRole
        Dim role As PNMLRole = ExistingRoleNamed(name)
        If role Is Nothing Then
            role = New PNMLRole(name, Me)
        End If
        Return role
    End Function

    ''' <summary>
    ''' A document is always a root, so it is never contained in another net.
    ''' </summary>
    Public Overrides Function IsRecursivelyIn(net As PNMLNet) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Gives Nothing for an unknown or deleted id and also for an id whose object is not a net
    ''' element.
    ''' </summary>
    Function NetElementByID(id As String) As PNMLNetElement
        Dim netElement As Object = _obj2id.Obj(id)
        If netElement IsNot Nothing AndAlso TypeOf (netElement) Is PNMLNetElement Then
            Return CType(_obj2id.Obj(id), PNMLNetElement)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup for nets. The document is registered in its own map, so its Id finds it here.
    ''' </summary>
    Function NetByID(id As String) As PNMLNet
        Dim net As Object = _obj2id.Obj(id)
        If net IsNot Nothing AndAlso TypeOf (net) Is PNMLNet Then
            Return CType(_obj2id.Obj(id), PNMLNet)
        Else
            Return Nothing
        End If
    End Function

    ' Caveats:(important, because otherwise we get orphan object connected to some net in memory
    '  but not in the net, hence not editable and deletable)!
    '
    ' Any command that replaces an object by another as done in a reduction
    ' MUST make sure that:
    '  1. the new object is registered to the older one
    '  therefore a call to X.newObject(id) must be done, wherever X may be, not here.
    '  Doing it here perpetuates whatever these commands may contain as classes.
    '  Idea : Command classes should provide a DoReplace(orig, new) method which
    '  does this, this method being rather used by commands that perform reductions
    '  instead of CloneKeepingIDs (or the Replace contained within this function)
    '  2. they must erase it from the document, else memory becomes polluted by these
    '  orphan objects
    '
    ' So these commands, which currently only apply to transcendant reductions must
    '   replace the original object by another object, either through resurection
    ' (not yet implemented in PNMLObject with a live document pointing to the object
    '  (and not to PNMLInvalid)
    '  we must consider resurrection for the latter...


    ' Installs or retains an object with a given ID in the live document
    ' with the given idToUse (prefix will be fixed if necessary, id may be changed if necessary
    ' or semantics asks for it.
    ' returns the actual ID used in the document
    Friend Function DocIDFor(ByVal obj As PNMLObject, ByVal idToUse As String) As String
        If idToUse = "" Then
            idToUse = obj.IdPrefix & objIdFactory.NextId
        End If
        ' A supplied id that is free is kept as given. A taken one is replaced by the object's
        ' prefix plus a fresh counter value, so no two objects share an id in one map.
        Do While _obj2id.Obj(idToUse) IsNot Nothing
            idToUse = obj.IdPrefix & objIdFactory.NextId
        Loop
        ' At this point, idToUse is different from any id currently used in doc

        _obj2id.SetObj(idToUse, obj)
        ' When the object is deleted its entry is cleared, so it is no longer found by id and
        ' DocIDFor treats that id as free again.
        AddHandler obj.Deleting, AddressOf onDelete
        ' Raised after registration, so handlers can already resolve obj by its id.
        RaiseEvent Adding(obj)
        Return idToUse
    End Function

    Public Overrides ReadOnly Property Document As PNMLDocument
        Get
            Return Me
        End Get
    End Property

    ' See PNMLImporter for the best way to do:
    ' multiple inheritence from PNMLNet, PNMLTypeDocumented, PNMLIDedObject...

    Private Shared ReadOnly Property pathSeparatorChars As Char()
        Get
            ' A Static local, so the array is built once and shared by all documents.
            Static chars As Char() = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar, Path.PathSeparator, Path.VolumeSeparatorChar}
            Return chars
        End Get
    End Property

    ''' <summary>
    ''' Replaces each invalid path character with "_". Nothing and "" both give "".
    ''' </summary>
    Private Shared Function removeIllegalFilenameCharacters(ByVal filename As String) As String
        If filename = "" Then Return ""
        For Each c As Char In invalidPathChars()
            filename = filename.Replace(c, "_")
        Next
        Return filename
    End Function


    Private Shared Function invalidPathChars() As Char()
        Return Path.GetInvalidPathChars()
    End Function

    ''' <summary>
    ''' Replaces directory, alternate directory, path-list and volume separators too, so a document
    ''' name cannot yield a subdirectory or a drive part.
    ''' </summary>
    Private Shared Function removeIllegalPathsepCharacters(ByVal filename As String) As String
        If filename = "" Then Return ""
        For Each c As Char In pathSeparatorChars
            filename = filename.Replace(c, "_")
        Next
        Return filename
    End Function

    Public Property FilePath As String
        Get
            ' Without an explicit file name, the name is used with separators and invalid
            ' characters turned into "_". On Windows "Plan/v2:a" gives "Plan_v2_a".
            If _fileName Is Nothing OrElse _fileName = "" Then
                Return removeIllegalFilenameCharacters(removeIllegalPathsepCharacters(_name))
            Else
                Return _fileName
            End If
        End Get
        Set(value As String)
            ' Only invalid path characters are replaced and separators are kept, so an assigned
            ' value may contain directories.
            _fileName = removeIllegalFilenameCharacters(value)
        End Set
    End Property
    Private _fileName As String

    ' TypeDocumented Members
    Public Overloads Overrides Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Private _name As String

    Public Overloads Overrides Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value

        End Set
    End Property
    Private _description As String

    Public Overloads ReadOnly Property GameState As PNMLGameState
        Get
            Return _gameState
        End Get
    End Property

    ''' <summary>
    ''' A Static local in an instance member, so each document has its own counter.
    ''' </summary>
    Private ReadOnly Property objIdFactory As IdFactory  'for objects
        Get
            Static objIdGen As New IdFactory
            Return objIdGen
        End Get
    End Property

    '  Since the (objIDGen-based) Ids stored in documents
    '   fit for any unique object of the document, these counters
    '   can be used for LastAssignedID and FreshlyAssignedID too.
    Public Overrides ReadOnly Property Id As String
        Get
            Return _id
        End Get
    End Property
    Private _id As String


    Public Overrides ReadOnly Property IdPrefix As String
        Get
            Return "dc"
        End Get
    End Property

    ' Implementation of IPNMLKind (must be overloaded, see PNMLObject for correct template)
    Public Overrides ReadOnly Property kind As String
        Get
            Return "document"
        End Get
    End Property


    ' Specifics
    Sub New() ' a new doc builds its own Id
        ' The empty id makes DocIDFor generate one with prefix "dc".
        Me.New("")
    End Sub

    Sub New(ByVal id As String)
        ' The document registers itself in its own map like any other object.
        _id = DocIDFor(Me, id)
        RaiseEvent Creating(Me)
    End Sub


    Public Event Adding(ByVal obj As PNMLObject)
    ''' <summary>
    ''' Shared, so a handler attached once sees every document created, after its id is set.
    ''' </summary>
    Public Shared Event Creating(ByVal obj As PNMLObject)

    Private Sub onDelete(ByVal obj As IDeletable)
        ' The entry is set to Nothing rather than removed. Obj then yields Nothing for this id.
        _obj2id.SetObj(CType(obj, PNMLObject).Id, Nothing)
    End Sub


    ' Implemenation of PNMLNet
    Public Overrides Sub Clear()
        MyBase.Clear()
        ' Roles are part of the document content, so they are cleared along with the net.
        Roles.Clear()
    End Sub


    ' Version E (extended with roles)
    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            ' Empty only when there is neither net content nor any role.
            If Not MyBase.IsEmpty Then Return False
            If Not Roles.IsEmpty Then Return False
            Return True
        End Get
    End Property

    ' Copies the content keeping IDs with elements of another net (which can live in a document)
    ' sources net must be the root of a document like this...
    Public Overrides Function Clone() As PNMLNet
        ' The copy keeps this Id, which is free because the new document has its own map.
        Dim canvas As New PNMLDocument(Id)  ' new object
        canvas.Name = Name
        canvas.Description = Description
        ' When no file name was set, the copy receives the derived name as an explicit file name.
        canvas.FilePath = FilePath


        ' copy the rolesRemark the Roles have no ID distinct from their name.
        canvas.Roles.Clear()
        Dim cloneRole As PNMLRole
        Dim role As PNMLRole
        Dim cloneActor As IPNMLActor
        For Each role In Roles
            ' Roles keep their name and Id. Actors are recreated from their names only.
            cloneRole = New PNMLRole(role.Name, canvas, role.Id)
            canvas.Roles.Add(cloneRole)
            For Each cloneActor In role.Actors
                cloneRole.AddActor(cloneActor.Name)
            Next
        Next

        canvas.SqlSchema = SqlSchema
        canvas.Mcrl2Prelude = Mcrl2Prelude
        CloneKeepingIDs(canvas)
        ' Runs after CloneKeepingIDs, so the markings are cloned into a document that already
        ' holds the copied elements.
        CType(canvas._gameState, IRestorable).Restore(_gameState)
        Return canvas
    End Function

    ' Helper for HasCasedPathFromEmitterToCollector
    ' A case sensitive path from an emitter to a receiver does exist iff
    '   there exists a place with
    ' Applications use it for establishing the validity of a workflow graph (see below)
    '   both at edit time (authoring) and use time (player).
    ' it is actually equivalent to determine: does some emitter, extended by a transitive closure
    ' following its post-places, contain a receiver? (and return/ends as soon as this is verified)
    ' Factorization: this property is not in fact subject to the nb of emitters and collectors,
    ' which is not easy to turn into a membership property (may be 0 or more...)
    Private ReadOnly Property someEmitterHasCasedPathToSomeCollector As Boolean
        Get
            ' If the pre-ref list of a place has more than one element, those elements
            ' do not meet their post-dereferenced list, but this is ignored here.
            Dim netTrans As Hashtable = New Hashtable
            ' netTrans maps each transition to the transitions one case-sensitive place away, e.g.
            ' T1 -> P -> T2 gives T1 -> {T2}. Places without IsCaseSensitive contribute nothing.
            Dim trans As PNMLTransition
            Dim postBag As IPNMLTransitionBagRO
            Dim preTrans As PNMLTransition
            Dim postTrans As PNMLTransition
            Dim preEnum As IPNMLTransitionEnumerator
            Dim postEnum As IPNMLTransitionEnumerator
            Dim place As PNMLPlace
            Dim placeEnum As IPNMLPlaceEnumerator = AllPlaces.GetEnumerator()
            Dim reachedEnum As IPNMLTransitionEnumerator
            Dim successorEnum As IPNMLTransitionEnumerator

            While (placeEnum.MoveNext())
                place = placeEnum.Current
                If place.IsCaseSensitive Then
                    postBag = place.PostDerefBag
                    preEnum = place.PreDerefBag.GetEnumerator()
                    While (preEnum.MoveNext())
                        preTrans = preEnum.Current
                        postEnum = postBag.GetEnumerator()
                        While (postEnum.MoveNext())
                            postTrans = postEnum.Current
                            If Not netTrans.ContainsKey(preTrans) Then
                                netTrans.Add(preTrans, New PNMLTransitions) ' May speed up a little.
                            End If
                            CType(netTrans.Item(preTrans), PNMLTransitions).Add(postTrans)
                        End While
                    End While
                End If
            End While

            ' Only emitters that start some case-sensitive step are taken, since any other emitter
            ' has no entry in netTrans.
            Dim emitters As New PNMLTransitions
            For Each trans In netTrans.Keys
                If trans.IsEmitter Then
                    emitters.Add(trans)
                End If
            Next
            Dim reached As PNMLTransitions = emitters.Clone
            Dim newReached As PNMLTransitions
            Dim newTrans As PNMLTransition
            ' Breadth-first, one layer per round. emitters doubles as the visited set, so each
            ' transition is expanded at most once and cycles end the loop. For T1 -> T2 -> T3 with
            ' T3 a collector, round 1 adds T2 and round 2 meets T3 and returns True.
            Do
                newReached = New PNMLTransitions
                reachedEnum = reached.GetEnumerator()
                While (reachedEnum.MoveNext())
                    trans = reachedEnum.Current
                    If netTrans.ContainsKey(trans) Then
                        successorEnum = CType(netTrans.Item(trans), PNMLTransitions).GetEnumerator
                        While (successorEnum.MoveNext())
                            newTrans = successorEnum.Current
                            ' A collector that is also an emitter is already in the set and is
                            ' never reported here.
                            If Not emitters.Contains(newTrans) Then ' avoids useless iterations
                                If newTrans.IsCollector Then
                                    Return True
                                Else
                                    emitters.Add(newTrans)
                                    newReached.Add(newTrans)
                                End If
                            End If
                        End While
                    End If
                End While
                reached = newReached
            Loop Until reached.IsEmpty
            Return False
        End Get
    End Property


    ' Returns the first transition reached through a case sensitive path
    ' starting next to the pre-ref of trans, which is a collector (or itself).
    '
    ' Background: the future of a token maily depends on the socre of 
    ' the first collector that it meets.
    Private Shared Function findCollector(ByVal visited As PNMLNodes, ByVal trans As PNMLTransition) As PNMLTransition
        ' A collector ends the search at once, trans itself included.
        If trans.IsCollector Then
            Return trans
        End If
        ' visited holds both transitions and places and is shared across branches, so nothing is
        ' explored twice and a cycle yields Nothing.
        If visited.Contains(trans) Then
            Return Nothing
        End If
        visited.Add(trans)
        Dim place As PNMLPlace
        Dim postTrans As PNMLTransition
        Dim foundCollector As PNMLTransition
        ' Depth-first through every case sensitive post-place. The first collector found is
        ' returned, so the result depends on enumeration order.
        Dim placeEnum As IPNMLPlaceEnumerator = trans.PostDerefBag.GetEnumerator()
        Dim postTransEnum As IPNMLTransitionEnumerator
        While (placeEnum.MoveNext())
            place = placeEnum.Current
            If place.IsCaseSensitive AndAlso Not visited.Contains(place) Then 'optimization
                visited.Add(place)
                postTransEnum = place.PostDerefBag.GetEnumerator()
                While (postTransEnum.MoveNext())
                    postTrans = postTransEnum.Current
                    foundCollector = findCollector(visited, postTrans)
                    If foundCollector IsNot Nothing Then
                        Return foundCollector
                    End If
                End While
            End If
        End While
        Return Nothing
    End Function

    ' Returns whether there exists a (case sensitive) path starting next to the pre-ref of trans
    '  which leads to a collector (or itself)
    Private Shared Function hasCasedPathToSomeCollector(ByVal trans As PNMLTransition) As Boolean
        ' Each call starts with a fresh visited set.
        Return findCollector(New PNMLNodes, trans) IsNot Nothing
    End Function

    ' Answers the question whether the workflow graph has some case-sensitive path from an emitter to some collector.
    ' As this is a property of the document/layout, the answer is not affected by the state of the document/layout
    '
    ' Applications use it for establishing the value of a workflow graph (see below)
    '   both at edit time (authoring) and use time (player).
    ' it is actually equivalent to determine: does some emitter, extended by a transitive closure
    ' using its post-places, contain a receiver? (and return/ends as soon as this is verified)
    ' Factorization: this property is not in fact subject to the nb of emitters and collectors,
    ' which is not easy to turn into a membership property (may be 0 or more...)

    Public ReadOnly Property HasCasedPathFromEmitterToCollector As Boolean
        Get
            ' Special cases eliminate most of cases quickly:
            '     some emitter is to be found
            '     some collector is to be found.
            Dim emitters As Integer = 0
            ' Because of the ElseIf, a transition that is both emitter and collector is counted
            ' only as an emitter.
            Dim collectors As Integer = 0
            Dim trans As PNMLTransition
            Dim transEnum As IPNMLTransitionEnumerator = AllTransitions().GetEnumerator
            While (transEnum.MoveNext())
                trans = transEnum.Current
                If trans.IsEmitter Then
                    emitters += 1
                ElseIf trans.IsCollector Then
                    collectors += 1
                End If
            End While

            ' A cheap exit before the successor map is built.
            If emitters = 0 OrElse collectors = 0 Then
                Return False
            End If

            Return someEmitterHasCasedPathToSomeCollector
        End Get
    End Property


    'Returns whether the net is adequate to build a valid workflow graph.
    '
    ' A transition without pre-places must have some possible role,
    ' each emitter must have some case-sensitive path to a collector,
    ' there must be at least one emitter and at least one transition with some possible role.
    Public ReadOnly Property IsValid4WE As Boolean
        Get
            Dim emitter As Boolean = False
            Dim someRolesPossible As Boolean = False
            Dim trans As PNMLTransition
            Dim transEnum As IPNMLTransitionEnumerator = AllTransitions().GetEnumerator
            While (transEnum.MoveNext())
                trans = transEnum.Current
                ' A transition without input places must have some possible role.
                If trans.PreDerefBag.IsEmpty AndAlso trans.PossibleRoles.IsEmpty Then
                    Return False
                End If
                If trans.IsEmitter Then
                    ' Each emitter runs its own search, so the cost grows with the number of
                    ' emitters.
                    If Not hasCasedPathToSomeCollector(trans) Then
                        Return False
                    End If
                    emitter = True ' expensive. :-
                End If
                If Not trans.PossibleRoles.IsEmpty Then
                    someRolesPossible = True
                End If
            End While
            ' An empty net fails here because no emitter was seen.
            If Not emitter OrElse Not someRolesPossible Then
                Return False
            End If
            Return True
        End Get
    End Property

    Sub ShiftOriginsToLeftTop()
        Dim net As PNMLNet
        Dim selection As IPNMLSelection
        Dim nw As Point

        ' Each net is moved on its own so that the bounding box of its content starts at (0,0). A
        ' box at (40,25) is offset by (-40,-25).
        For Each net In Document.AllNets
            selection = net.ContentAsSelection
            nw = selection.BoundingBox.Location
            selection.Offset(New Point(-nw.X, -nw.Y))
        Next
    End Sub

    Sub ShiftOriginsToCenter()
        Dim net As PNMLNet
        For Each net In Document.AllNets
            ' Point.Empty is (0,0).
            net.Center = Point.Empty
        Next
    End Sub


End Class
End Namespace
