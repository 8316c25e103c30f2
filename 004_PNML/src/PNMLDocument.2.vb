Imports PNML.Collections
Imports System.IO
Imports System.Drawing
Imports PNMLUtilities

Namespace PNML
    ''' <summary>
    ''' Root of the net hierarchy. It owns the id registry for every object it creates, the role set
    ''' and the game state, and it is its own Document.
    ''' </summary>
    Public Class PNMLDocument
        Inherits PNMLNet
        Implements IPNMLObjectEnumerable

#Region "IEnumerable implementation"

        ''' <summary>
        ''' enumerate over the set of PNMLObjects.
        ''' </summary>
        ''' <returns> An IPNMLObjectEnumerator</returns>
        ''' <remarks></remarks>
        Public Shadows Function GetEnumerator() As IPNMLObjectEnumerator Implements IPNMLObjectEnumerable.GetEnumerator
            ' Enumerates every object registered through DocIDFor, the document itself included.
            Return _obj2id.GetEnumerator()
        End Function

#End Region

        ''' <summary>
        ''' provide the keyword for the pnml objects
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property kind() As String
            Get
                Return "document"
            End Get
        End Property

        ''' <summary>
        ''' prefix for generated ids of documents
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property IdPrefix() As String
            Get
                Return "dc"
            End Get
        End Property

        ''' <summary>
        ''' the PNMLDocument contains roles on it's own while all other net objects 
        ''' just see the roles found in the document. So there are no supernets for
        ''' the document.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Roles() As IPNMLRolesCountable
            Get
                Return _roles
            End Get
        End Property

        ''' <summary>
        ''' true if any role is assigned to a transition. This is an O(#assignements) operation.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasAssignedRoles() As Boolean
            Get
                ' With no roles there can be no assignment.
                If _roles.IsEmpty Then Return False
                Dim role As PNMLRole
                Dim e As IPNMLRoleEnumerator = _roles.GetEnumerator
                Do While e.MoveNext
                    role = e.Current
                    If Not role.Transitions.IsEmpty Then Return True
                Loop
                Return False
            End Get
        End Property

        ''' <summary>
        ''' the set of roles assigned to the document and its nets
        ''' </summary>
        ''' <remarks></remarks>
        Public Function AssignedRoles() As IPNMLRolesRO
            ' Returns a new collection that holds only roles assigned to at least one transition.
            Dim result As New PNMLRoles
            Dim role As PNMLRole
            Dim e As IPNMLRoleEnumerator = Roles.GetEnumerator()

            Do While e.MoveNext
                role = e.Current
                If Not role.Transitions.IsEmpty Then
                    result.Add(role)
                End If
            Loop

            Return result
        End Function

        ''' <summary>
        ''' gets the existing role with the given name or nothing.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <value>The role with the given name or nothing</value>
        ''' <remarks></remarks>
        Public Shadows Default ReadOnly Property ExistingRoleNamed(ByVal name As String) As PNMLRole
            Get
                Dim role As PNMLRole
                Dim e As IPNMLRoleEnumerator = Roles.GetEnumerator()

                ' Linear scan; with duplicate names the first role found is returned.
                Do While e.MoveNext
                    role = e.Current
                    If role.Name = name Then
                        Return role
                    End If
                Loop

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' gets the existing role with the given name or creates a new one if there is none yet.
        ''' </summary>
        ''' <param name="name"></param>
        ''' <value>The role with the given name</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ExistingOrNewRoleNamed(ByVal name As String) As PNMLRole
            Get
                '
                ' Check if there is a role with the given name
                '
                Dim role As PNMLRole = ExistingRoleNamed(name)
                ' The new role is not added to _roles here.
                If role IsNot Nothing Then Return role

                ' Make a new role for our database with the given name.
                ' role registers itself at it's document
                Return New PNMLRole(name, Me)
            End Get
        End Property

        ''' <summary>
        ''' Does the net have a parent net? This means we test here if the parents net belongs to the
        ''' document already.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property IsRecursivelyIn(ByVal net As PNMLNet) As Boolean
            Get
                ' The document is the root, so it never counts as being inside another net.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' gets the existing netElement with the given ID or nothing.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <value>The net element with the given name or nothing.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property NetElementByID(ByVal id As String) As PNMLNetElement
            Get
                ' The registry holds objects of every kind, so an id belonging to another kind
                ' yields Nothing, the same as an unknown id.
                Dim o As Object = _obj2id.Obj(id)
                If o IsNot Nothing AndAlso TypeOf o Is PNMLNetElement Then
                    Return CType(_obj2id.Obj(id), PNMLNetElement)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' gets the existing net with the given ID or nothing.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <value>The net with the given ID.</value>
        ''' <remarks></remarks>
        Public ReadOnly Property NetByID(ByVal id As String) As PNMLNet
            Get
                Dim o As Object = _obj2id.Obj(id)
                If o IsNot Nothing AndAlso TypeOf o Is PNMLNet Then
                    Return CType(_obj2id.Obj(id), PNMLNet)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' For persistent IDs all of our objects need to be known to the PNMLDocument.
        ''' </summary>
        ''' <remarks></remarks>
        Private _obj2id As New PNMLObject2Id

        ''' <summary>
        ''' Gives obj a document-wide unique id and registers it. An empty idToUse gets a generated
        ''' one. A requested id is kept only if no live object already has it; otherwise ids of
        ''' IdPrefix plus the next factory id are drawn until a free one is found. The id is
        ''' registered before Adding fires, so handlers can already look the object up by id.
        ''' </summary>
        Friend Function DocIDFor(ByVal obj As PNMLObject, ByVal idToUse As String) As String
            If idToUse = "" Then idToUse = obj.IdPrefix & objIdFactory.NextId
            Do While _obj2id.Obj(idToUse) IsNot Nothing
                idToUse = obj.IdPrefix & objIdFactory.NextId
            Loop

            _obj2id.Obj(idToUse) = obj

            ' Lets onDelete clear the registry entry once the object is deleted, which frees the
            ' id for reuse.
            AddHandler obj.Deleting, AddressOf onDelete
            RaiseEvent Adding(obj)

            Return idToUse
        End Function

        Public Event Adding(ByVal obj As PNMLObject)

        ''' <summary>
        ''' I am the document
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Document() As PNMLDocument
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' the document knows well which file it came from...
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FilePath() As String
            Get
                ' Without an explicit file name, the name is used with separator and invalid path
                ' characters replaced by "_", so it forms one file name rather than a path.
                ' Example: "a/b:c" becomes "a_b_c". Nothing and "" both give "".
                If _fileName Is Nothing OrElse _fileName = "" Then Return removeIllegalFilenameCharacters(removeIllegalPathsepCharacters(_name))
                Return _fileName
            End Get
            Set(ByVal value As String)
                ' Only invalid path characters are replaced here, so an assigned value may still
                ' contain directories.
                _fileName = removeIllegalFilenameCharacters(value)
            End Set
        End Property

        Private Shared ReadOnly Property pathSeparatorChars() As Char()
            Get
                ' Built once and shared, covering both separator styles plus the path-list and
                ' volume separators.
                Static result As Char() = {IO.Path.DirectorySeparatorChar, _
                                            IO.Path.AltDirectorySeparatorChar, _
                                            IO.Path.PathSeparator, _
                                            IO.Path.VolumeSeparatorChar}

                Return result
            End Get

        End Property

        Private Shared Function removeIllegalFilenameCharacters(ByVal filename As String) As String
            ' VB string comparison treats Nothing as "", so Nothing also returns "" rather than
            ' Nothing.
            If filename = "" Then Return ""
            For Each c As Char In invalidPathChars()
                filename = filename.Replace(CType(c, String), "_")
            Next
            Return filename
        End Function

        Private Shared Function invalidPathChars() As Char()
            Return IO.Path.InvalidPathChars
        End Function

        Private Shared Function removeIllegalPathsepCharacters(ByVal filename As String) As String
            If filename = "" Then Return ""
            For Each c As Char In pathSeparatorChars
                filename = filename.Replace(CType(c, String), "_")
            Next c
            Return filename
        End Function

        ''' <summary>
        ''' can be used for tooltips of the net
        ''' </summary>
        ''' <remarks></remarks>
        Private _name As String

        ''' <summary>
        ''' can be used for documentation of the document
        ''' </summary>
        ''' <remarks></remarks>
        Private _description As String

        ''' <summary>
        ''' The file name this document was loaded from/written to. This is used for getters/setters
        ''' primarily.
        ''' </summary>
        ''' <remarks></remarks>
        Private _fileName As String

        ''' <summary>
        ''' the net name is a valid XML_NAME and unique to the document
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' may be used to provide more information for the net
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                _description = Value
            End Set
        End Property

        ''' <summary>
        ''' the state including state graph
        ''' </summary>
        ''' <remarks></remarks>
        Private _gameState As New PNMLGameState(Me)

        ''' <summary>
        ''' contains the set of roles the document knows about.
        ''' </summary>
        ''' <remarks></remarks>
        Private _roles As New PNMLRoles

        ''' <summary>
        ''' keeps the current state
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GameState() As PNMLGameState
            Get
                Return _gameState
            End Get
        End Property

        ''' <summary>
        ''' factory for generating unique object ids
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property objIdFactory() As IdFactory
            Get
                ' A Static local in an instance property is kept per instance, so each document
                ' numbers its ids on its own.
                Static result As New IdFactory
                Return result
            End Get
        End Property

        ''' <summary>
        ''' id
        ''' </summary>
        ''' <remarks></remarks>
        Private _id As String

        ''' <summary>
        ''' General ID access per default using the element's and netele's name (or the generated
        ''' id).
        ''' Some plugins hwever may override this property to provide the name of the place in the form of SomeName<,uniqueid>
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As String
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' An empty id makes DocIDFor generate one.
        ''' </summary>
        Public Sub New()
            Me.New("")
        End Sub
        Public Sub New(ByVal id As String)
            ' Field initializers have already run, so _obj2id exists when the document registers
            ' itself under its own id.
            _id = DocIDFor(Me, id)
            ' Creating is Shared, so its handlers see every document constructed, clones included.
            RaiseEvent Creating(Me)
        End Sub

        Public Shared Shadows Event Creating(ByVal doc As PNMLDocument)

        ''' <summary>
        ''' remove deleted itmes from our lookup tables
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <remarks></remarks>
        Private Sub onDelete(ByVal obj As IDeletable)
            ' Only blanks the entry, so later lookups of this id return Nothing and DocIDFor may
            ' hand it out again.
            _obj2id.Obj(CType(obj, PNMLObject).Id) = Nothing
        End Sub

        ''' <summary>
        ''' The base class does not know about roles, so they are cleared here too.
        ''' </summary>
        Public Overrides Sub Clear()
            MyBase.Clear()
            Roles.Clear()
        End Sub

        ''' <summary>
        ''' A document counts as empty only with no net content and no roles.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                If Not MyBase.IsEmpty Then Return False
                If Not Roles.IsEmpty Then Return False

                Return True
            End Get
        End Property


        ''' <summary>
        ''' copy the document including the roles and the file path.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Clone() As PNMLNet
            ' The new document has its own empty registry, so the same id is free there and is
            ' kept.
            Dim result As New PNMLDocument(Id)
            result.Name = Name
            result.Description = Description
            ' Reading FilePath may return the name-derived fallback, which then becomes the
            ' clone's explicit file name and no longer follows later renames.
            result.FilePath = FilePath

            ' The copied roles below must be the only roles in result.
            result.Roles.Clear()

            ' create copies of any role keeping it's id
            Dim newRole, role As PNMLRole
            Dim e As IPNMLRoleEnumerator = Roles.GetEnumerator
            Do While e.MoveNext
                role = e.Current
                ' Keeping the role id lets objects copied by id refer to the matching role in the
                ' clone.
                newRole = New PNMLRole(role.Name, result, role.Id)
                result.Roles.Add(newRole)
                For Each actor As IPNMLActor In role.Actors
                    ' do not register the newRole at the result document here! This has happened already
                    ' during construction of the newRole object
                    newRole.AddActor(actor.Name)
                Next
            Loop

            result.SqlSchema = SqlSchema
            result.Mcrl2Prelude = Mcrl2Prelude

            ' Runs after the roles exist in result and before the game state is restored.
            Me.CloneKeepingIDs(result)

            ' restore the state
            CType(result._gameState, IRestorable).Restore(_gameState)
            Return result
        End Function

        ''' <summary>
        ''' Counts only links through case-sensitive places. It maps each transition feeding such a
        ''' place to the transitions taking from it, then searches breadth-first from emitters that
        ''' have such a successor. It returns True at the first collector reached.
        ''' </summary>
        Private ReadOnly Property someEmitterHasCasedPathToSomeCollector() As Boolean
            Get
                ' generate a hashtable containing all pre transitions as keys and associate a set of post transitions 
                ' with them.
                Dim emitters2Collectors As New Hashtable
                For Each place As PNMLPlace In AllPlaces()
                    If place.IsCaseSensitive Then
                        ' if this happens to be the outgoing of a multiset, then we must make sure
                        ' that we have one role on both sides (and by semantics, one token
                        ' production works on one role too)
                        Dim post As IPNMLTransitionBagRO = place.PostDerefBag
                        Dim pre As IPNMLTransitionEnumerator = place.PreDerefBag.GetEnumerator()
                        Dim posti As IPNMLTransitionEnumerator

                        Do While pre.MoveNext
                            Dim transi As PNMLTransition = CType(pre.Current, PNMLTransition)
                            posti = post.GetEnumerator

                            Do While posti.MoveNext
                                Dim transOutOfStep As PNMLTransition = CType(posti.Current, PNMLTransition)
                                ' Keys are created lazily, so only transitions with a successor
                                ' through a case-sensitive place appear.
                                If Not emitters2Collectors.ContainsKey(transi) Then
                                    emitters2Collectors.Add(transi, New PNMLTransitions) ' empty set
                                End If

                                CType(emitters2Collectors(transi), PNMLTransitions).Add(transOutOfStep)
                            Loop
                        Loop
                    End If
                Next place

                ' enumerate all transitions...
                Dim frontier As New PNMLTransitions
                For Each pre As PNMLTransition In emitters2Collectors.Keys
                    ' ... and all potential successors of an emitter for transitions
                    If pre.IsEmitter Then frontier.Add(pre)
                Next pre

                Dim frontier2 As PNMLTransitions = frontier.Clone
                Do
                    Dim frontier3 As New PNMLTransitions
                    For Each transition As PNMLTransition In frontier2
                        If emitters2Collectors.ContainsKey(transition) Then
                            For Each t_post As PNMLTransition In CType(emitters2Collectors(transition), PNMLTransitions)
                                ' Each transition enters frontier at most once, so cycles cannot
                                ' keep the loop running. It ends when a round adds nothing new.
                                If Not frontier.Contains(t_post) Then
                                    If t_post.IsCollector Then
                                        ' oha! we find a collector below an emitter cased by something incoming...
                                        Return True
                                    End If
                                    frontier.Add(t_post)
                                    frontier3.Add(t_post)
                                End If
                            Next t_post
                        End If
                    Next transition
                    frontier2 = frontier3
                Loop While Not frontier2.IsEmpty

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Depth-first search over every place, case-sensitive or not. The collector test comes
        ''' before the visited test, so a collector is found even when reached a second time.
        ''' visited holds both transitions and places, and recursion depth grows with path length.
        ''' </summary>
        Private Shared Function findCollector(ByVal visited As PNMLNodes, ByVal trans As PNMLTransition) As PNMLTransition
            If trans.IsCollector Then
                Return trans
            End If
            If visited.Contains(trans) Then
                Return Nothing
            End If
            visited.Add(trans)
            For Each place As PNMLPlace In trans.PostDerefBag
                If Not visited.Contains(place) Then
                    visited.Add(place)
                    For Each t_post As PNMLTransition In place.PostDerefBag
                        Dim result As PNMLTransition = findCollector(visited, t_post)
                        If result IsNot Nothing Then
                            Return result
                        End If
                    Next t_post
                End If
            Next
            Return Nothing
        End Function

        Private Shared ReadOnly Property hasCasedPathToSomeCollector(ByVal trans As PNMLTransition) As Boolean
            Get
                Return findCollector(New PNMLNodes, trans) IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasCasedPathFromEmitterToCollector() As Boolean
            Get
                ' count the emitters and the collectors; without both there is no path.
                Dim emitterCount As Integer = 0
                Dim collectorCount As Integer = 0
                For Each trans As PNMLTransition In AllTransitions
                    ' ElseIf counts a transition that is both emitter and collector only as an
                    ' emitter. A net whose only collector is also an emitter returns False.
                    If trans.IsEmitter Then
                        emitterCount += 1
                    ElseIf trans.IsCollector Then
                        collectorCount += 1
                    End If
                Next trans
                If emitterCount = 0 OrElse collectorCount = 0 Then Return False

                ' This check follows only case-sensitive places, unlike IsValid4WE, which uses
                ' findCollector over all places.
                Return Me.someEmitterHasCasedPathToSomeCollector
            End Get
        End Property


        ''' <summary>
        ''' Check for a valid whiteElephant situation. This is composed of 
        ''' 1) All transitions have pre conditions 
        '''       OR have some roles to be done by (role-less transitions cannot be 
        '''       handled unambiguously)
        ''' 2) There is some emitter connected to some collector by 
        ''' 3) There is at least one transition with a role
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValid4WE() As Boolean
            Get
                ' Every emitter must reach a collector; one emitter without a path makes the
                ' result False. Any transition with neither an input nor a possible role also
                ' fails. A net with no emitter or no role-bearing transition returns False, the
                ' empty net included.
                Dim hasPathFromSomeEmitterToSomeCollector As Boolean = False
                Dim hasRolesWithTransitions As Boolean = False
                ' check for any transition without pre-conditions and without roles
                For Each trans As PNMLTransition In AllTransitions
                    If trans.PreDerefBag.IsEmpty AndAlso trans.PossibleRoles.IsEmpty Then Return False
                    If trans.IsEmitter Then
                        If Not hasCasedPathToSomeCollector(trans) Then Return False

                        hasPathFromSomeEmitterToSomeCollector = True
                    End If
                    If Not trans.PossibleRoles.IsEmpty Then hasRolesWithTransitions = True
                Next trans

                ' An emitter and a collector and a role have to be there
                If (Not hasPathFromSomeEmitterToSomeCollector) OrElse (Not hasRolesWithTransitions) Then Return False

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Sets the left top coordinate of all nets and of their content to zero
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ShiftOriginsToLeftTop()
            Dim content As IPNMLSelection
            For Each net As PNMLNet In Document.AllNets
                content = net.ContentAsSelection

                ' Example: a bounding box at (40,25) is offset by (-40,-25), putting its top-left
                ' at (0,0).
                Dim oldTopLeft As Point = content.BoundingBox.Location
                content.Offset(New Point(-oldTopLeft.X, -oldTopLeft.Y))
            Next
        End Sub


        ''' <summary>
        ''' Sets the center of all net contents to  zero
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ShiftOriginsToCenter()
            For Each net As PNMLNet In Document.AllNets
                ' Point.Empty is (0,0).
                net.Center = Point.Empty
            Next
        End Sub

        ''' <summary>
        ''' default the schema is the empty string
        ''' </summary>
        ''' <remarks></remarks>
        Private _sqlSchema As String = ""

        ''' <summary>
        ''' schema to use for SQL
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SqlSchema() As String
            Get
                Return _sqlSchema
            End Get
            Set(ByVal value As String)
                _sqlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' default the prelude is the empty string
        ''' </summary>
        ''' <remarks></remarks>
        Private _mcrl2Prelude As String = ""

        ''' <summary>
        ''' prelude to use for MCRL2
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Mcrl2Prelude() As String
            Get
                Return _mcrl2Prelude
            End Get
            Set(ByVal value As String)
                _mcrl2Prelude = value
            End Set
        End Property
    End Class
End Namespace
