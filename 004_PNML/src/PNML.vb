Imports PNMLUtilities

Namespace PNML

    ''' <summary>
    ''' Pairs an id with a name. A default instance holds Nothing for both.
    ''' </summary>
    Public Structure PNMLObjectIdName

        Private _id As String
        Private _name As String

        Public Function Id() As String

            Return _id

        End Function

        Public Function Name() As String

            Return _name

        End Function

        Public Sub New(ByVal id As String, ByVal name As String)

            _id = id
            _name = name

        End Sub

    End Structure

    Public Class PNMLRole
        Inherits PNMLNetElement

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

        ''' <summary>
        ''' Returns str unchanged when no list entry equals it. Otherwise it swaps str for its
        ''' trailing-digit-stripped prefix plus a number, then rescans from the start until the
        ''' candidate is absent. Example: if "task7" is taken, the candidates are "task" followed by
        ''' each next id. An empty or all-digit str gets the prefix "r", and an empty str is first
        ''' tried as "r". Nothing entries in list are ignored.
        ''' </summary>
        Public Shared Function UniqueNonEmptyAmong(ByVal str As String, ByVal list As System.Collections.Specialized.StringCollection) As String
            Dim sPRFX As String = str.TrimEnd("0123456789".ToCharArray)
            If sPRFX = "" Then
                sPRFX = "r"
                If str = "" Then str = "r"
            End If
            ' A new IdFactory is made on every call, so numbering restarts with each call rather
            ' than continuing a shared counter.
            Dim idFactory As New IdFactory
uniquify:
            Dim shd_be_unique As Boolean = True
            Dim i As Object
            For Each i In list
                If i IsNot Nothing AndAlso i.ToString = str Then
                    str = sPRFX & CStr(idFactory.NextId)
                    shd_be_unique = False
                    Exit For
                End If
            Next
            If Not shd_be_unique Then GoTo uniquify
            Return str
        End Function
        Private Function uniqueNonEmpty(ByVal name As String) As String

            Dim role_name_list As New System.Collections.Specialized.StringCollection
            Dim role As PNMLRole
            For Each role In Document.Roles
                role_name_list.Add(role.Name)
            Next
            Return UniqueNonEmptyAmong(name, role_name_list)

        End Function
        Friend Sub New(ByVal name As String, ByVal parent As PNMLDocument)

            MyBase.New(parent)

            Name = uniqueNonEmpty(name)

        End Sub

        Public Sub New(ByVal name As String, ByVal parent As PNMLDocument, ByVal id As String)

            MyBase.New(parent, id)

            Name = uniqueNonEmpty(name)

        End Sub

        ''' <summary>
        ''' The cache is built lazily on first read by scanning every transition's PossibleRoles.
        ''' After that it changes only through AddTransition and RemoveTransition.
        ''' </summary>
        Public ReadOnly Property Transitions() As Collections.IPNMLTransitionsCountableRO
            Get
                If _transitions Is Nothing Then
                    _transitions = New Collections.PNMLTransitions
                    Dim trans As PNMLTransition
                    For Each trans In Document.AllTransitions
                        If trans.PossibleRoles.Contains(Me) Then _transitions.Add(trans)
                    Next
                End If
                Return _transitions
            End Get
        End Property

        ''' <summary>
        ''' This does nothing until Transitions has been read once, because the cache is only built
        ''' there. The Contains check makes adding the same transition twice a no-op, and
        ''' trans.AddRole is then not called again.
        ''' </summary>
        Public Sub AddTransition(ByVal trans As PNMLTransition)
            If _transitions Is Nothing Then Exit Sub
            If Not _transitions.Contains(trans) Then
                _transitions.Add(trans)
                trans.AddRole(Me)
            End If
        End Sub
        ''' <summary>
        ''' Like AddTransition, this has no effect while the cache is unbuilt.
        ''' </summary>
        Public Sub RemoveTransition(ByVal trans As PNMLTransition)
            If _transitions Is Nothing Then Exit Sub
            If _transitions.Contains(trans) Then
                _transitions.Remove(trans)
                trans.RemoveRole(Me)
            End If
        End Sub

        Public Overrides Sub CopyToUsing(ByVal net As PNMLNet, ByVal old2new As Collections.PNMLNetElementBijection)

            ' The role is already mapped, either as an original or as a copy, so copying it again
            ' would create a second role.
            If old2new.Of(Me) IsNot Nothing Then Exit Sub
            If old2new.Original(Me) IsNot Nothing Then Exit Sub
            ' Within one document a role is shared, not copied.
            If Document Is net.Document Then
                old2new.Of(Me) = Me
                Exit Sub
            End If
            ' A role with the same name in the target document is reused as is. Actors are copied
            ' only into a newly created role.
            Dim newRole As PNMLRole = net.Document(Me.Name)
            If newRole Is Nothing Then
                newRole = New PNMLRole(Me.Name, net.Document)
                For Each actor As IPNMLActor In _actors
                    newRole.AddActor(actor.Name)
                Next
            End If
            old2new.Of(Me) = newRole

        End Sub

        Public Overrides Sub accept(ByVal visitor As IVisitEPNML)
            visitor.visitRole(Me)
        End Sub

        ''' <summary>
        ''' Roles have no position. The getter always returns Point.Empty and the setter ignores the
        ''' value.
        ''' </summary>
        Public Overrides Property Center() As System.Drawing.Point
            Get
                Return System.Drawing.Point.Empty
            End Get
            Set(ByVal value As System.Drawing.Point)
            End Set
        End Property

        Public Overrides Sub Delete()
            deleteFromTransitions()
            MyBase.Delete()
        End Sub
        Private Sub deleteFromTransitions()
            ' Each trans shoud remove itself from roles
            'according to all the appropriate collections' Remove-... methods.
            'Delete objects to be deleted from to-be-deleted collections.
            'Each role collection (by itself and within transitions too)
            'and the role variable itself cease representing deleted object
            Dim trans As PNMLTransition
            ' Reading Transitions builds the cache, so RemoveTransition does not exit early. The
            ' clone is walked because RemoveTransition changes the collection being removed from.
            For Each trans In Transitions.Clone
                RemoveTransition(trans)
            Next
        End Sub

        Private _transitions As Collections.PNMLTransitions

        Private Class PNMLRoleActorEnumerable
            Implements IPNMLActorEnumerable
            Private _role As PNMLRole
            Public Sub New(ByVal role As PNMLRole)
                _role = role
            End Sub
            Public Function GetEnumerator() As IPNMLActorEnumerator Implements IPNMLActorEnumerable.GetEnumerator
                Return New PNMLRoleActorEnumerator(_role)
            End Function
        End Class
        Private Class PNMLRoleActorEnumerator
            Implements IPNMLActorEnumerator

            Public Sub New(ByVal role As PNMLRole)
                ' This enumerates the live actor list. An ArrayList enumerator throws
                ' InvalidOperationException if actors are added or removed while enumerating.
                _uEnumerator = role._actors.GetEnumerator
            End Sub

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

            Private _uEnumerator As System.Collections.IEnumerator

        End Class
        Private _actors As New ArrayList
        ''' <summary>
        ''' Negative values are ignored. Shrinking drops actors from the end, and growing appends
        ''' actors with empty names. Example: with 3 actors, setting Count = 1 removes the last two.
        ''' </summary>
        Public Property Count() As Integer
            Set(ByVal cnt As Integer)
                If cnt < 0 Then Exit Property
                Do While Count > cnt
                    _actors.RemoveAt(_actors.Count - 1)
                Loop
                Do While cnt > Count
                    AddActor("")
                Loop
            End Set
            Get
                Return _actors.Count
            End Get
        End Property
        Public Sub AddActor(ByVal name As String)
            _actors.Add(New PNMLActor(Me, name))
        End Sub
        Public ReadOnly Property Actors() As IPNMLActorEnumerable
            Get
                Return New PNMLRoleActorEnumerable(Me)
            End Get
        End Property
        Private Class PNMLActor
            Implements IPNMLActor


            ''' <summary>
            ''' Private members that implement the interface are reachable only through IPNMLActor.
            ''' </summary>
            Private ReadOnly Property Role() As PNMLRole Implements IPNMLActor.Role
                Get
                    Return _role
                End Get
            End Property

            Private ReadOnly Property Name() As String Implements IPNMLActor.Name
                Get
                    Return _name
                End Get
            End Property

            Public Sub New(ByVal role As PNMLRole, ByVal name As String)
                _role = role
                _name = name
            End Sub

            Private _role As PNMLRole
            Private _name As String
        End Class
    End Class

    Public Class PNMLDocument
        Inherits PNMLNet


        Public Overrides ReadOnly Property kind() As String
            Get
                Return "document"
            End Get
        End Property
        Public Overrides ReadOnly Property IdPrefix() As String
            Get
                Return "dc"
            End Get
        End Property

        Public ReadOnly Property Roles() As Collections.IPNMLRoles
            Get
                Return _roles
            End Get
        End Property

        Public ReadOnly Property HasAssignedRoles() As Boolean
            Get
                ' Reading role.Transitions builds each role's cache from AllTransitions as a side
                ' effect.
                If _roles.IsEmpty Then
                    Return False
                End If
                Dim role As PNMLRole
                For Each role In _roles
                    If Not role.Transitions.IsEmpty Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property
        Public Function AssignedRoles() As Collections.IPNMLRolesRO
            Dim result As New Collections.PNMLRoles
            Dim role As PNMLRole
            For Each role In Roles
                If Not role.Transitions.IsEmpty Then
                    result.Add(role)
                End If
            Next
            Return result
        End Function
        Default Public ReadOnly Property ExistingRoleNamed(ByVal name As String) As PNMLRole
            Get
                Dim role As PNMLRole

                For Each role In Roles
                    ' The first role whose name matches wins. Returns Nothing when none matches.
                    If role.Name = name Then Return role
                Next
                Return Nothing

            End Get
        End Property

        Public ReadOnly Property ExistingOrNewRoleNamed(ByVal name As String) As PNMLRole
            Get
                Dim role As PNMLRole = ExistingRoleNamed(name)
                ' A new role's name is made unique among the document's roles, and an empty name
                ' becomes "r".
                If role Is Nothing Then role = New PNMLRole(name, Me)
                Return role
            End Get
        End Property

        Public Overrides ReadOnly Property IsRecursivelyIn(ByVal net As PNMLNet) As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property NetElementByID(ByVal id As String) As PNMLNetElement
            Get
                ' Returns Nothing when the id maps to an object that is not a PNMLNetElement.
                Dim obj As Object = _obj2id.Obj(id)
                If obj IsNot Nothing AndAlso TypeOf obj Is PNMLNetElement Then
                    Return _obj2id.Obj(id)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal elem As PNMLNetElement)
                ' Each registered object gets the onDelete handler, so its id slot is cleared when
                ' it is deleted.
                _obj2id.Obj(id) = elem
                AddHandler elem.Deleted, AddressOf onDelete
            End Set
        End Property
        Public Property NetByID(ByVal id As String) As PNMLNet
            Get
                Dim obj As Object = _obj2id.Obj(id)
                If obj IsNot Nothing AndAlso TypeOf obj Is PNMLNet Then
                    Return _obj2id.Obj(id)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal net As PNMLNet)
                _obj2id.Obj(id) = net
                AddHandler net.Deleted, AddressOf onDelete
            End Set
        End Property

        Public Overrides ReadOnly Property Document() As PNMLDocument
            Get
                Return Me
            End Get
        End Property

        Private Shared ReadOnly Property pathSeparatorChars() As Char()
            Get
                ' A Static local, so the array is built on first use and shared by every later
                ' call. PathSeparator and VolumeSeparatorChar are included, so those characters
                ' are replaced too.
                Static pSepChrs() As Char = {System.IO.Path.DirectorySeparatorChar, _
                                             System.IO.Path.AltDirectorySeparatorChar, _
                                             System.IO.Path.PathSeparator, _
                                             System.IO.Path.VolumeSeparatorChar _
                                            }
                Return pSepChrs
            End Get
        End Property

        ''' <summary>
        ''' InvalidPathChars does not hold the directory, path-list or volume separators, so those
        ''' survive here. FilePath replaces them separately when it derives a name.
        ''' </summary>
        Private Shared Function removeIllegalFilenameCharacters(ByVal filename As String) As String
            'This function removes all bad chars by replacing them with
            'underscores. It is assumed here that we could not have bad chars
            'in the path because the file dialog will have prevented us
            'from choosing such a path by automatically removing all
            'bad characters.
            If filename = "" Then Return ""
            Dim c As Char
            For Each c In invalidPathChars()
                filename = filename.Replace(c, "_")
            Next
            Return filename
        End Function
        Private Shared Function invalidPathChars() As Char()
            Return System.IO.Path.InvalidPathChars
        End Function
        Private Shared Function removeIllegalPathsepCharacters _
            (ByVal filename As String) As String
            'This function removes all path separator chars from both name and extension.
            If filename = "" Then Return ""
            Dim c As Char
            For Each c In pathSeparatorChars
                filename = filename.Replace(c, "_")
            Next
            Return filename
        End Function

        ''' <summary>
        ''' With no file name set, the document name is used with separators and invalid characters
        ''' replaced by underscores. A Nothing name gives "" because VB "=" treats Nothing as an
        ''' empty string. The setter replaces only invalid path characters, so a value with
        ''' directory separators keeps them and stays a full path.
        ''' </summary>
        Public Property FilePath() As String
            Get
                'sanitize the name here
                If _fileName Is Nothing OrElse _fileName = "" _
                    Then Return removeIllegalFilenameCharacters _
                            (removeIllegalPathsepCharacters(_name))
                Return _fileName
            End Get
            Set(ByVal value As String)
                _fileName = removeIllegalFilenameCharacters(value)
            End Set
        End Property

        Public Overrides Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
        Public Overrides Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property
        Public ReadOnly Property GameState() As PNMLGameState
            Get
                Return _gameState
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As String
            Get
                Dim docID As String = _obj2id.Id(Me)
                If docID = "" Then
                    ' objIdFactory is Shared, so ids generated here come from one sequence across
                    ' all documents in the process.
                    _obj2id.Id(Me) = IdPrefix & objIdFactory.NextId
                End If
                Return _obj2id.Id(Me)
            End Get
        End Property

        Public Sub New(ByVal obj2id As Collections.PNMLObject2Id)
            MyBase.New()
            ' Nothing gets a fresh map. A map passed in is stored by reference and shared with the
            ' caller.
            If obj2id Is Nothing Then
                _obj2id = New Collections.PNMLObject2Id
            Else
                _obj2id = obj2id
            End If
            Document.NetByID(IdPrefix & objIdFactory.NextId) = Me
            Description = ""
        End Sub
        Public Sub New()
            Me.New(New Collections.PNMLObject2Id)
        End Sub
        Public Sub New(ByVal id As String)
            Me.New(New Collections.PNMLObject2Id)
            Document.NetByID(id) = Me
        End Sub

        Public Sub OnAdded(ByVal obj As PNMLObject)

        End Sub
        Private Sub onDelete(ByVal obj As IDeletable)
            If TypeOf obj Is PNMLObject Then _obj2id.Obj(DirectCast(obj, PNMLObject).Id) = Nothing
        End Sub


        Public Overrides Sub Clear()
            MyBase.Clear()
            Roles.Clear()
        End Sub

        ''' <summary>
        ''' The document is empty only when both the net content and the roles are empty.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean
            Get
                If Not MyBase.IsEmpty OrElse Not Roles.IsEmpty Then Return False
                Return True
            End Get
        End Property

        Public Overrides Function Clone() As PNMLNet

            ' The clone gets a fresh id map and is registered under this document's id.
            Dim cln As New PNMLDocument(Id)
            cln.Name = Name
            cln.Description = Description
            cln.FilePath = FilePath
            Dim role As PNMLRole
            ' Roles are cleared, then rebuilt with the same names and ids, and actors are copied
            ' by name. Transitions are not assigned to roles here.
            cln.Roles.Clear()
            For Each role In Roles
                Dim clnr As New PNMLRole(role.Name, cln, role.Id)
                cln.Roles.Add(clnr)
                Dim actor As IPNMLActor
                For Each actor In role.Actors
                    clnr.AddActor(actor.Name)
                Next
            Next

            cln.SqlSchema = SqlSchema
            cln.Mcrl2Prelude = Mcrl2Prelude

            ' must be done AFTER CloneKeepingIds
            ' which is called within NetElement
            CloneKeepingIDs(cln)

            ' Game state is restored last, after roles and net content exist in the clone.
            CType(cln._gameState, IRestorable).Restore(_gameState)

            Return cln

        End Function

        Private ReadOnly Property someEmitterHasCasedPathToSomeCollector() As Boolean
            Get
                'find every cased transition reachable from any emitter
                'That is, only traverse cased trans from the start BUT
                'allow for the first trans to be a  place (probably with MANY tokens).
                'thus, for every CUR-trans we compute POST-cur-trans as a set of
                'reachable cased trans  and then include that in the set of trans
                'to check for emitters at the next iteration (check AFTER adding, of course).
                'stop when we hit a case where cur-POST-trans set changes nothing

                'Uses property "isCased" for transitions. The property determines whether
                'the trans is visible by the token bearer (emitter or collector) when the
                'token is placed at any input of the trans. Therefore it suffices to
                'only check cased trans (instead of entire flow trel).

                'This algorithm is very similar to "co-reachability":
                'carry information about who can force emitters to triggers
                'Basically, one does what is in the Flightplan, not the other way around.

                ' -----computation----
                'determine the map of which triggers are visible form which ones
                'InitialCasedPostTransitionsMap
                Dim initialPostTransitions As New Hashtable
                'for every place, for each direct trigger that can grab a token in the place
                'see and add each such a trigger as a post-transition of each place's pre-transition
                Dim place As PNMLPlace
                Dim bag As Collections.IPNMLTransitionBagRO
                Dim preTrans, postTrans As PNMLTransition
                For Each place In AllPlaces()
                    If place.IsCaseSensitive Then
                        bag = place.PostDerefBag
                        For Each preTrans In place.PreDerefBag
                            For Each postTrans In bag
                                If Not initialPostTransitions.ContainsKey(preTrans) _
                                    Then initialPostTransitions.Add(preTrans, New Collections.PNMLTransitions)
                                CType(initialPostTransitions(preTrans), _
                                      Collections.PNMLTransitions).Add(postTrans)
                            Next 'direct post trans of place
                        Next 'direct pre trans of place
                    End If 'is case-sensitive
                Next 'place

                'final iteration may contain emitters but they have no collectors in their path
                'we must be ready to cope with an empty final set
                Dim emitters As New Collections.PNMLTransitions
                Dim itr As PNMLTransition
                ' Only transitions that feed some case-sensitive place become keys, so an emitter
                ' whose outputs are all case-insensitive never seeds the search and cannot make
                ' this return True.
                For Each itr In CType(initialPostTransitions.Keys(), ICollection)
                    If itr.IsEmitter Then emitters.Add(itr)
                Next

                'indirect post trans, by iteration, computed as union
                'of direct post transes of current indirect post trans.
                Dim iterationDelta As Collections.PNMLTransitions = emitters.Clone
                Dim nextIter As Collections.PNMLTransitions
                Dim iterinti As PNMLTransition, itritr As PNMLTransition
                Do
                    nextIter = New Collections.PNMLTransitions
                    For Each iterinti In iterationDelta
                        If initialPostTransitions.ContainsKey(iterinti) Then
                            For Each itritr In CType(initialPostTransitions(iterinti), Collections.PNMLTransitions)
                                ' A seed emitter that is also a collector is already in the set,
                                ' so it is never tested here.
                                If Not emitters.Contains(itritr) Then
                                    If itritr.IsCollector Then
                                        Return True 'found a path to collector... quit algorithm
                                    End If
                                    emitters.Add(itritr)
                                    nextIter.Add(itritr)
                                End If
                            Next 'indirect post trans
                        End If
                    Next 'iteration element
                    iterationDelta = nextIter
                Loop While Not iterationDelta.IsEmpty

                Return False

            End Get
        End Property
        Private Shared Function findCollector _
         (ByVal visited As PNML.Collections.PNMLNodes, _
          ByVal trans As PNMLTransition) As PNMLTransition
            ' The collector test comes before the visited test, so the starting transition counts
            ' when it is a collector itself.
            If trans.IsCollector Then
                Return trans
            ElseIf visited.Contains(trans) Then
                Return Nothing
            End If
            visited.Add(trans)
            Dim place As PNMLPlace
            Dim result As PNMLTransition
            Dim w As PNMLTransition
            ' This search follows every output place whatever its IsCaseSensitive value. Visited
            ' holds both places and transitions, so each is entered once and cycles end. Recursion
            ' depth grows with the length of the path being explored.
            For Each place In trans.PostDerefBag
                If Not visited.Contains(place) Then
                    visited.Add(place)
                    For Each w In place.PostDerefBag
                        result = findCollector(visited, w)
                        If result IsNot Nothing Then Return result
                    Next
                End If
            Next
            Return Nothing
        End Function
        Private Shared ReadOnly Property hasCasedPathToSomeCollector _
            (ByVal trans As PNMLTransition) As Boolean
            Get
                Return findCollector(New Collections.PNMLNodes, trans) IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property _
            HasCasedPathFromEmitterToCollector() As Boolean
            Get
                Dim numEmits As Integer = 0
                Dim numCols As Integer = 0
                Dim trans As PNMLTransition
                For Each trans In AllTransitions()
                    ' Because of the ElseIf, a transition that is both emitter and collector
                    ' counts only as an emitter, so on its own it cannot satisfy numCols.
                    If trans.IsEmitter Then
                        numEmits += 1
                    ElseIf trans.IsCollector Then
                        numCols += 1
                    End If
                Next
                ' With no emitter or no collector no path can exist, so the reachability walk is
                ' skipped.
                If numEmits = 0 OrElse numCols = 0 Then Return False
                Return someEmitterHasCasedPathToSomeCollector

            End Get
        End Property

        Public ReadOnly Property IsValid4WE() As Boolean
            Get
                Dim hasEmitter As Boolean = False
                Dim hasRestricted As Boolean = False
                Dim trans As PNMLTransition
                For Each trans In AllTransitions()
                    ' A transition with no input places and no possible roles makes the net
                    ' invalid at once. The loop returns on the first failing transition.
                    If trans.PreDerefBag.IsEmpty AndAlso _
                       trans.PossibleRoles.IsEmpty Then _
                        Return False
                    If trans.IsEmitter Then
                        If Not hasCasedPathToSomeCollector(trans) Then Return False
                        hasEmitter = True
                    End If
                    If Not trans.PossibleRoles.IsEmpty Then _
                        hasRestricted = True
                Next
                ' The per-transition checks alone pass on a net with no transitions, so at least
                ' one emitter and one role-restricted transition are also required.
                If Not hasEmitter OrElse Not hasRestricted Then Return False
                Return True
            End Get
        End Property

        Public Sub ShiftOriginsToLeftTop()
            Dim sel As IPNMLSelection
            Dim tl As System.Drawing.Point
            Dim net As PNMLNet
            For Each net In Document.AllNets
                sel = net.ContentAsSelection
                tl = sel.BoundingBox.Location
                ' Moves each net's content so its bounding box starts at (0,0). A box at (40, -10)
                ' is offset by (-40, 10).
                sel.Offset(New System.Drawing.Point(-tl.X, -tl.Y))
            Next
        End Sub
        Public Sub ShiftOriginsToCenter()
            Dim net As PNMLNet
            For Each net In Document.AllNets
                net.Center = System.Drawing.Point.Empty
            Next
        End Sub

        Private _fileName As String
        Private _name As String
        Private _description As String
        Private _gameState As New PNMLGameState(Me)
        Private _obj2id As Collections.PNMLObject2Id
        Private Shared objIdFactory As New IdFactory
        Private _roles As New Collections.PNMLRoles
        Private _sqlSchema As String = ""
        Private _mcrl2Prelude As String = ""


        Public Property SqlSchema() As String
            Get
                Return _sqlSchema
            End Get
            Set(ByVal value As String)
                _sqlSchema = value
            End Set
        End Property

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
