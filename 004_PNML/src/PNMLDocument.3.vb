Imports System.Drawing

Namespace PNML
Public Class PNMLDocument
    Inherits PNMLNet

    Overrides ReadOnly Property kind() As String
        Get
            Return "document"
        End Get
    End Property

    '______________ PNMLElement _________________
    Overrides ReadOnly Property IdPrefix() As String
        Get
            Return "dc"
        End Get
    End Property

    ' the roles of this document
    Private _roles As New PNML.Collections.PNMLRoles
    Public ReadOnly Property Roles() As PNML.Collections.IPNMLRoles
        Get
            Return _roles
        End Get
    End Property

    ' Finds the role with the given name if it exists, 
    ' otherwise returns Nothing
    Default Public ReadOnly Property ExistingRoleNamed(ByVal name As String) As PNMLRole
        Get
            ' The first matching role wins, and the result is Nothing when no role has this name.
            ExistingRoleNamed = Nothing
            For Each role As PNMLRole In Roles
                If role.name = name Then Return role
            Next
        End Get
    End Property

    ' Finds the role with the given name if it exists, 
    ' otherwise creates a new role and with given name and returns it
    Public ReadOnly Property ExistingOrNewRoleNamed(ByVal name As String) As PNMLRole
        Get
            ExistingOrNewRoleNamed = ExistingRoleNamed(name)
            If ExistingOrNewRoleNamed Is Nothing Then
                ' The new role's name may differ from the request. An empty name becomes "r", or
                ' "r" plus a generated suffix if "r" is taken.
                ExistingOrNewRoleNamed = New PNMLRole(name, Me)
            End If
        End Get
    End Property
    ' Read-only override of PNMLNet.IsRecursivelyIn
    Public Overrides ReadOnly Property IsRecursivelyIn(ByVal net As PNMLNet) As Boolean
        Get
            ' A document is the outermost net, so it is never inside another.
            Return False
        End Get
    End Property

    ' ID referring to a net element. If there is no element with the given ID, Nothing is returned
    ' If there is already another element with the given ID, another one is given
    ' The id argument has to be a valid PNMLNetElement id
    Public Property NetElementByID(ByVal id As String) As PNMLNetElement
        Get
            ' Any exception from the lookup or the conversion yields Nothing, so a missing id and
            ' an id of another kind of object look the same.
            Try
                NetElementByID = _obj2id.Obj(id)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal elem As PNMLNetElement)
            ' Failures of the store are ignored, and the setter gives no sign that the id was not
            ' bound.
            Try
                _obj2id.Obj(id) = elem
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property NetByID(ByVal id As String) As PNMLNet
        Get
            ' As in NetElementByID, any lookup or conversion failure returns Nothing.
            Try
                NetByID = _obj2id.Obj(id)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal [net] As PNMLNet)
            Try
                _obj2id.Obj(id) = [net]
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Overrides ReadOnly Property document() As PNMLDocument
        Get
            Return Me
        End Get
    End Property

    '_______________ document file and name read/write propertise

    Private Shared ReadOnly Property pathSeparatorChars() As Char()
        Get
            ' The Static array is built once and shared by every call, so callers must not change
            ' its elements.
            Static l As Char() = New Char() {System.IO.Path.DirectorySeparatorChar, _
           System.IO.Path.AltDirectorySeparatorChar, _
           System.IO.Path.PathSeparator, _
           System.IO.Path.VolumeSeparatorChar}
            pathSeparatorChars = l
        End Get
    End Property

    Private Shared Function removeIllegalFilenameCharacters(ByVal filename As String) As String
        If filename = "" Then Return ""
        For Each c As Char In System.IO.Path.InvalidPathChars
            filename = filename.Replace(c, "_")
        Next
        Return filename
    End Function

    Private Shared Function removeIllegalPathsepCharacters(ByVal filename As String) As String
        If filename = "" Then Return ""
        For Each c As Char In pathSeparatorChars
            filename = filename.Replace(c, "_")
        Next
        Return filename
    End Function

    Private _fileName As String
    Public Property FilePath() As String
        Get
            ' With no stored file path the name is used, with separators and invalid path
            ' characters turned into "_". Example: name "a/b:c" gives "a_b_c".
            If _fileName Is Nothing OrElse _fileName = "" Then
                Return removeIllegalFilenameCharacters( _
                   removeIllegalPathsepCharacters(_name))
            Else
                Return _fileName
            End If
        End Get
        Set(ByVal value As String)
            ' Only invalid path characters are replaced here, so directory separators in a given
            ' path are kept.
            _fileName = removeIllegalFilenameCharacters(value)
        End Set
    End Property

    Overrides Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    ' the real name of the document is stored in _name

    Overrides Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    '_______________ petri net game ______________________
    Private _gameState As PNMLGameState
    Public ReadOnly Property GameState() As PNMLGameState
        Get
            Return _gameState
        End Get
    End Property

    Public ReadOnly Property CurrentFiringSequence() As PNML.Collections.PNMLFiringSequence
        Get
            Return New PNML.Collections.PNMLFiringSequence
        End Get
    End Property

    Public Overrides ReadOnly Property id() As String
        Get
            Dim s As String = _obj2id.Id(Me)
            ' When no id is registered yet, a new one is taken from the shared factory and stored
            ' before returning.
            If s = "" Then
                _obj2id.Id(Me) = IdPrefix & objIdFactory.NextId
            End If
            Return _obj2id.Id(Me)
        End Get
    End Property

    ' ** ANY DOCUMENT MUST BE USED to refer to an object... ** 
    ' even if the object does not belong o the document.
    ' ** ANY DOCUMENT-ELEMENT ASSOCIATION MUST BE PRIVATE ** 
    ' Otherwise, two elements of separate documents
    ' could be at the same moment associated to the same id in different documents.
    Private ReadOnly _obj2id As PNML.Collections.PNMLObject2Id
    ''' <summary>
    ''' The factory is shared by all documents, so generated ids come from one sequence across them.
    ''' </summary>
    Private Shared objIdFactory As New PNMLUtilities.IdFactory
    Public Sub New(ByVal obj2id As PNML.Collections.PNMLObject2Id)
        If obj2id Is Nothing Then
            _obj2id = New PNML.Collections.PNMLObject2Id
        Else
            _obj2id = obj2id
        End If

        ' _obj2id has to be set first, because document returns Me and NetByID writes into
        ' _obj2id.
        document.NetByID(IdPrefix & objIdFactory.NextId) = Me
        description = ""
        _gameState = New PNMLGameState(Me)
    End Sub
    Public Sub New()
        Me.New(New PNML.Collections.PNMLObject2Id)
    End Sub
    Public Sub New(ByVal id As String)
        Me.New(New PNML.Collections.PNMLObject2Id)
        ' Clone passes the source id here, so the copy is also reachable under the original id.
        document.NetByID(id) = Me
    End Sub

    Public Sub OnAdd(ByVal obj As PNMLObject)
    End Sub

    Public Sub OnDelete(ByVal obj As PNMLObject)
        _obj2id.Obj(id) = Nothing
    End Sub

    Public Overrides Sub Clear()
        MyBase.Clear()
        Roles.Clear()
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' A document with roles but no elements is not empty.
            Return MyBase.IsEmpty AndAlso Roles.IsEmpty
        End Get
    End Property

    ' clone. features:
    ' (1) keep ids: no change of id
    '(!!) each time a clone document is generated, the scope (its pnmlobjects and those of its canonical subnets)
    '     is replaced by a new one
    Overrides Function Clone() As PNMLNet
        Dim newDoc As PNMLDocument = New PNMLDocument(id)
        newDoc.name = name
        newDoc.description = description
        newDoc.FilePath = FilePath

        ' copy the rolss
        newDoc.Roles.Clear()
        ' Roles are copied with their ids and actors before the elements. When a role's _copyTo
        ' runs against newDoc, it then finds the role by name and does not create another.
        For Each r As PNMLRole In Roles
            Dim newR As PNMLRole = New PNMLRole(r.name, newDoc, r.id)
            newDoc.Roles.Add(newR)
            For Each a As IPNMLActor In r.Actors
                newR.AddActor(a.Name)
            Next
        Next

        _cloneKeepingIDs(newDoc)

        ' copy the game (marking and firing)
        newDoc.GameState.DeeplyBecome(GameState.BackupTo(newDoc))
        Return newDoc
    End Function
    'verification
    Private ReadOnly Property someEmitterHasCasedPathToSomeCollector() As Boolean
        Get
            'create a dictionary source->targets for transitions (those connected via places)
            Dim hashT As New Hashtable
            ' This builds a map from each transition that feeds a case-sensitive place to every
            ' transition that place feeds. Other places are ignored.
            For Each tr As PNMLPlace In AllPlaces()
                If tr.IsCaseSensitive Then
                    Dim t2 As PNML.Collections.IPNMLTransitionBagRO = tr.PostDerefBag()
                    For Each pr As PNMLTransition In tr.PreDerefBag()
                        For Each t As PNMLTransition In t2
                            If Not hashT.ContainsKey(pr) Then
                                hashT.Add(pr, New PNML.Collections.PNMLTransitions)
                            End If
                            DirectCast(hashT.Item(pr), PNML.Collections.PNMLTransitions).Add(t)
                        Next
                    Next
                End If
            Next
            ' initial transitions are those emittting at least one token
            Dim lTransInOut As New PNML.Collections.PNMLTransitions
            ' Only emitters that feed some case-sensitive place can start a path.
            For Each t As PNMLTransition In hashT.Keys
                If t.IsEmitter Then lTransInOut.Add(t)
            Next
            Dim nextTrans As PNML.Collections.PNMLTransitions = lTransInOut.Clone
            'add initial transitions to the actual one
            ' On each step:
            '    nextTrans = targets (as to the current hashtable) of transitions in nextTrans that haven't yet been added
            '    add to lTransInOut nextTrans and those added to it
            Do
                ' This is a breadth-first search in which each transition joins lTransInOut once,
                ' so the loop ends. Example: E to place p to T to place q to C, with p and q
                ' case-sensitive, gives {E: T, T: C}. The first pass adds T, and the second
                ' reaches C and returns True.
                Dim newTrans As New PNML.Collections.PNMLTransitions
                For Each t As PNMLTransition In nextTrans
                    If hashT.ContainsKey(t) Then
                        For Each t2 As PNMLTransition In DirectCast(hashT.Item(t), PNML.Collections.PNMLTransitions)
                            If Not lTransInOut.Contains(t2) Then
                                ' A collector counts only when reached as a successor, so an
                                ' emitter that is also a collector does not satisfy the check by
                                ' itself.
                                If t2.IsCollector Then
                                    Return True
                                End If
                                lTransInOut.Add(t2)
                                newTrans.Add(t2)
                            End If
                        Next
                    End If
                Next
                nextTrans = newTrans
                'until no more transitions are added to lTransInOut
            Loop Until nextTrans.IsEmpty
            Return False
        End Get
    End Property

    Private Shared Function findCollector(ByVal visited As PNML.Collections.PNMLNodes, _
            ByVal trans As PNMLTransition) As PNMLTransition
        ' The collector test comes before the visited test, so a collector is found along any
        ' path.
        If trans.IsCollector Then Return trans
        ' visited is shared across branches and holds both transitions and places, so each node
        ' expands once. Unlike the map above, every place is followed whatever its IsCaseSensitive
        ' value.
        If visited.Contains(trans) Then Return Nothing
        visited.Add(trans)
        For Each place As PNMLPlace In trans.PostDerefBag()
            If Not visited.Contains(place) Then
                visited.Add(place)
                For Each postTr As PNMLTransition In place.PostDerefBag()
                    ' Recursion depth grows with the length of the path explored.
                    Dim t As PNMLTransition = findCollector(visited, postTr)
                    If Not t Is Nothing Then Return t
                Next
            End If
        Next
        Return Nothing
    End Function

    Private Shared ReadOnly Property hasCasedPathToSomeCollector(ByVal trans As PNMLTransition) As Boolean
        Get
            Return Not (findCollector(New PNML.Collections.PNMLNodes, trans) Is Nothing)
        End Get
    End Property

    'FOR WE
    Public ReadOnly Property MayTransportTokensFromEmitterToCollector() As Boolean
        Get
            Dim nEmitters As Integer = 0
            Dim nCollectors As Integer = 0
            For Each t As PNMLTransition In AllTransitions()
                ' A transition that is both emitter and collector is counted only as an emitter.
                If t.IsEmitter Then
                    nEmitters += 1
                ElseIf t.IsCollector Then
                    nCollectors += 1
                End If
            Next
            ' Without at least one emitter and one collector, no path search is done.
            If nEmitters = 0 OrElse nCollectors = 0 Then Return False
            Return someEmitterHasCasedPathToSomeCollector
        End Get
    End Property

    Public ReadOnly Property IsValid4WE() As Boolean
        Get
            Dim hasEmitters As Boolean = False
            Dim hasRoles As Boolean = False
            For Each t As PNMLTransition In AllTransitions()
                ' Validation fails as soon as any transition has neither input places nor possible
                ' roles.
                If t.PreDerefBag.IsEmpty AndAlso t.PossibleRoles.IsEmpty Then Return False
                If t.IsEmitter Then
                    ' Every emitter, not just one, must reach a collector.
                    If Not hasCasedPathToSomeCollector(t) Then Return False
                    hasEmitters = True
                End If
                If Not t.PossibleRoles.IsEmpty Then hasRoles = True
            Next
            ' A net with no transitions fails here, since it has no emitters.
            If Not hasEmitters OrElse Not hasRoles Then Return False
            Return True
        End Get
    End Property
    Public Sub ShiftOriginsToLeftTop()
        For Each n As PNMLNet In document.AllNets
            Dim s As IPNMLSelection = n.ContentAsSelection
            ' Each net is shifted separately so that its own content's bounding box starts at
            ' (0,0). Example: a box at (40,25) is offset by (-40,-25).
            Dim c As Point = s.BoundingBox.Location
            s.Offset(New System.Drawing.Point(-c.X, -c.Y))
        Next
    End Sub

    Public Sub ShiftOriginsToCenter()
        For Each n As PNMLNet In document.AllNets
            n.Center = Point.Empty
        Next
    End Sub
End Class
End Namespace
