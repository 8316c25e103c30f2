Namespace PNML.Observation
''' <summary>
''' Keeps one observatory per PNMLObject type, each linked to its base type's observatory, so a
''' notification also reaches the observers of every base type.
''' </summary>
Public Class PNMLObjectAdditionObservatoryPerType
  Private _doc As PNMLDocument

  Private _type2obs As IDictionary = New Hashtable
  Sub New(ByVal doc As PNMLDocument, ByVal includeExistingObjects As Boolean)
    ' With no document, a fresh one is used and no Adding handler is attached, so nothing is ever
    ' reported.
    If doc Is Nothing Then
      Me._doc = New PNMLDocument
    Else
      Me._doc = doc
      ' Existing objects are replayed before subscribing to Adding.
      If includeExistingObjects Then
        For Each obj As PNMLObject In doc
          Me.onAdding(obj)
        Next
      End If
      AddHandler doc.Adding, AddressOf onAdding
    End If
  End Sub
  Private Function observatoryIfAny(ByVal t As Type) As IPNMLObjectObservatory
    If Me._type2obs.Contains(t) Then Return CType(Me._type2obs.Item(t), PNMLObjectObservatory) Else Return Nothing
  End Function
  ''' <summary>
  ''' Types outside PNMLObject's hierarchy fall through and yield Nothing. Asking creates the chain
  ''' for t.
  ''' </summary>
  Public Function Observable(ByVal t As Type) As IPNMLObjectObservable
    Static casi As Type = GetType(PNMLObject)
    If t Is casi OrElse t.IsSubclassOf(casi) Then Return Me.observatoryWithChain(t)
  End Function
  Protected Sub update(ByVal obj As PNMLObject)
    Me.observatoryWithChain(obj.GetType).Updater.Invoke(obj)
  End Sub


  Protected Overridable Sub onAdding(ByVal obj As PNMLObject)
    ' Subscribing here lets onDeleting unsubscribe the same handler later.
    AddHandler obj.Deleting, AddressOf onDeleting
    Me.update(obj)
  End Sub
  Protected Overridable Sub onDeleting(ByVal obj As IDeletable)
    RemoveHandler obj.Deleting, AddressOf onDeleting
  End Sub

  Private Function onDeletingHandler() As IDeletable.DeletingEventHandler
    Static h As IDeletable.DeletingEventHandler = AddressOf onDeleting
    Return h
  End Function


  Private Function observatoryWithChain(ByVal t As Type) As IPNMLObjectObservatory
    'if there is a chain to upload, all ascendant types of t must be available.
    'look for the smallest super type of t for that there is already a an observable,
    'add a an observable for each non existing super type of t
    '[ when adding a super type there must be a chain connecting it from the observable of t ]
    'interlong the chain: add each type of it an observer of the abstract type wth observable of corresponding type.
    Dim retval As IPNMLObjectObservatory = Me.observatoryIfAny(t)
    If retval IsNot Nothing Then Return retval

    retval = New PNMLObjectObservatory
    ' Registered before the walk, so later lookups of t find it.
    Me._type2obs.Add(t, retval) 'assure that the chain will stop at this time
    Dim asked As IPNMLObjectObservatory = retval

    Static casi As Type = GetType(PNMLObject)

    ' Each observatory attaches its base type's updater. The walk stops at PNMLObject or at the
    ' first base that already has one, since that base is already chained upward.
    While Not t Is casi  'construct the chain
      Dim bt As Type = t.BaseType
      Dim ob As IPNMLObjectObservatory = Me.observatoryIfAny(bt)
      If ob Is Nothing Then
        ob = New PNMLObjectObservatory
        Me._type2obs.Add(bt, ob)
        retval.Attach(ob.Updater)
      Else 'the chain already exists
        retval.Attach(ob.Updater)
        'leave the loop because the chain already existed
        Exit While
      End If
      'try with next element of the chain
      t = bt
      retval = ob
    End While
    ' retval walked up the chain; the observatory of t itself is returned.
    Return asked
  End Function
End Class
Public MustInherit Class PNMLObjectObservable
  Implements IPNMLObjectObservable
  Protected obss As New ArrayList

  Private Sub Attach(ByVal obs As PNMLObjectObserver) Implements IPNMLObjectObservable.Attach
    ' The same observer is never attached twice.
    If Not Me.obss.Contains(obs) Then Me.obss.Add(obs)
  End Sub
  Private Sub Detach(ByVal obs As PNMLObjectObserver) Implements IPNMLObjectObservable.Detach
    If Me.obss.Contains(obs) Then Me.obss.Remove(obs)
  End Sub
End Class
Public Class PNMLObjectObservatory
  Inherits PNMLObjectObservable
  Implements IPNMLObjectObservatory
  Private Sub update(ByVal obj As PNMLObject)
    ' Observers run in the order they were attached.
    For Each o As PNMLObjectObserver In Me.obss
      o.Invoke(obj)
    Next
  End Sub

  Private Function Updater() As PNMLObjectObserver Implements IPNMLObjectObserverProvider.Updater
    ' Static gives the same delegate on every call, so Attach's duplicate check and Detach can
    ' match it.
    Static u As New PNMLObjectObserver(AddressOf Me.update)
    Return u
  End Function

End Class
End Namespace
