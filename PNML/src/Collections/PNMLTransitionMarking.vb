' Maps transitions to the bags of jobs pending for them and serves as one time slot of a timed
' marking. A bag is created on the first Add for its transition. Its entry is removed when
' RemoveSomeMatch or Clear empties it. Enumeration yields only transitions with a non-empty bag,
' so the queries here see only transitions that have work. Jobs can be looked up by transition or
' by the token case they work on.
Namespace PNML.Collections
#Region "Transition marking"
Public Class PNMLTransitionMarking
    Implements IPNMLTransitionEnumerable, IRecursivelyClearable

    Private _trans2jobs As New Hashtable

    ''' <summary>
    ''' Returns Nothing when trans has no entry, which callers treat as having no jobs.
    ''' </summary>
    Private Function item(ByVal trans As PNMLTransition) As IPNMLJobBagCountable
        If _trans2jobs.Contains(trans) Then
            Return CType(_trans2jobs(trans), IPNMLJobBagCountable)
        End If
        Return Nothing
    End Function
    Private Function itemToAdd(ByVal trans As PNMLTransition) As IPNMLJobBagCountable
        Dim ret As IPNMLJobBagCountable = item(trans)
        If ret Is Nothing Then
            ret = New PNMLJobBag
            _trans2jobs.Add(trans, ret)
        End If
        Return ret
    End Function

    Public Function JobsFor(ByVal trans As PNMLTransition) As IPNMLJobEnumerable
        ' Returns a new empty bag when there is no entry, and otherwise the stored bag itself, so
        ' callers can enumerate without checking for Nothing.
        If item(trans) Is Nothing Then Return New PNMLJobBag
        Return item(trans)
    End Function

    Public Function Count(ByVal trans As PNMLTransition) As Integer
        Dim ret As IPNMLJobBagCountable = item(trans)
        If ret Is Nothing Then Return 0
        Return ret.Count()
    End Function


    Public ReadOnly Property HasNoJobs() As Boolean
        Get
            ' Enumeration yields only transitions with non-empty bags, so any transition yielded
            ' means jobs exist.
            For Each trans As PNMLTransition In Me
                If item(trans) IsNot Nothing Then Return False
            Next
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns the first job in the bag's enumeration order, or Nothing when trans has none.
    ''' </summary>
    Public Function SomeJobFor(ByVal trans As PNMLTransition) As PNMLJob
        For Each job As PNMLJob In JobsFor(trans)
            Return job
        Next
        Return Nothing
    End Function
    Public Function AnyJobFor(ByVal trans As PNMLTransition, ByVal gen As PNMLUtilities.IUniform01RandomGenerator) As PNMLJob
        Dim ibag As IPNMLJobBagCountable = item(trans)
        If ibag Is Nothing Then Return Nothing
        Return ibag.Any(gen)
    End Function
    ''' <summary>
    ''' Compares token cases by reference and returns the first matching job found across all
    ''' transitions.
    ''' </summary>
    Public Function SomeJobFor(ByVal tokenCase As PNMLCase) As PNMLJob
        For Each trans As PNMLTransition In Me
            For Each job As PNMLJob In JobsFor(trans)
                If job.Work.tokenCase Is tokenCase Then Return job
            Next
        Next
        Return Nothing
    End Function


    Public Overridable Sub Add(ByVal trans As PNMLTransition, ByVal job As PNMLJob)
        itemToAdd(trans).Add(job)
    End Sub

    ''' <summary>
    ''' Takes the first job in bag order that jobSpec matches. The transition's entry is removed
    ''' once its bag is empty, so it stops counting as having jobs.
    ''' </summary>
    Public Overridable Function RemoveSomeMatch(ByVal trans As PNMLTransition, ByVal jobSpec As IPNMLJobSpec) As PNMLJob
        Dim ret As PNMLJob = Nothing
        Dim ibag As IPNMLJobBagCountable = item(trans)
        If ibag Is Nothing Then Return Nothing
        For Each job As PNMLJob In ibag
            If jobSpec.Matches(job) Then
                ret = job : Exit For
            End If
        Next
        ibag.Remove(ret)
        If ibag.IsEmpty Then _trans2jobs.Remove(trans)
        Return ret
    End Function

    Public Sub RecursivelyClear() Implements IRecursivelyClearable.RecursivelyClear
        For Each ibag As IPNMLJobBagCountable In _trans2jobs.Values
            ibag.RecursivelyClear()
        Next
        _trans2jobs.Clear()
    End Sub

    Public Sub Clear(ByVal trans As PNMLTransition)
        If item(trans) Is Nothing Then
            Return
        End If
        item(trans).RecursivelyClear()
        _trans2jobs.Remove(trans)
    End Sub

    'workers are not cloned in a marking. 
    Function CloneTo(ByVal doc As PNMLDocument) As PNMLTransitionMarking
        ' Transitions are matched in doc by Id. Any transition absent from doc, or not a
        ' PNMLTransition there, loses its jobs in the copy.
        Dim ret As New PNMLTransitionMarking()
        For Each trans As PNMLTransition In Me
            Dim t2 As PNMLNetElement = doc.NetElementByID(trans.Id)
            If t2 IsNot Nothing AndAlso TypeOf (t2) Is PNMLTransition Then
                For Each job As PNMLJob In item(trans)
                    ret.Add(CType(t2, PNMLTransition), job.CloneTo(doc))
                Next
            End If
        Next
        Return ret
    End Function

    Function GetEnumerator() As IPNMLTransitionEnumerator Implements IPNMLTransitionEnumerable.GetEnumerator
        Return New PNMLTransitionWithNonemptyMarkingEnumerator(Me)
    End Function

    Private Class PNMLTransitionWithNonemptyMarkingEnumerator
        Implements IPNMLTransitionEnumerator

        Private _tm As PNMLTransitionMarking
        Private _tEnumerator As IEnumerator

        Sub New(ByVal tm As PNMLTransitionMarking)
            _tm = tm
            _tEnumerator = _tm._trans2jobs.GetEnumerator
        End Sub
        Public ReadOnly Property Current() As PNMLTransition Implements IPNMLTransitionEnumerator.Current
            Get
                Return CType(CType(_tEnumerator.Current, DictionaryEntry).Key, PNMLTransition)
            End Get
        End Property
        Function MoveNext() As Boolean Implements IPNMLTransitionEnumerator.MoveNext
            While (_tEnumerator.MoveNext())
                ' Values are created as PNMLJobBag by itemToAdd, so this cast holds; transitions
                ' whose bag is empty are skipped.
                If Not CType(CType(_tEnumerator.Current, DictionaryEntry).Value, PNMLJobBag).IsEmpty() Then
                    Return True
                End If
            End While
            Return False
        End Function

        Sub Reset() Implements IPNMLTransitionEnumerator.Reset
            _tEnumerator.Reset()
        End Sub
    End Class
End Class
#End Region

End Namespace
