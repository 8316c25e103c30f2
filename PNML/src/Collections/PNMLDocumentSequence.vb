' Stores documents in an ArrayList in insertion order and supplies the read and write operations
' the other collections build on. Add, Remove and Clear are overridable, and AddRange and
' RemoveRange go through Add and Remove, so a subclass rule also applies to every bulk operation.
' Enumeration goes through a private wrapper around the ArrayList's own enumerator.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Namespace PNML.Collections
#Region "Basis Collection Class"
Public Class PNMLDocumentSequence

    Inherits PNMLDocumentEnumerable

    Implements IPNMLDocumentsCountable

#Region "Implementation"

    Private m_list As ArrayList

#End Region 'Implementation

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        m_list = New ArrayList
    End Sub 'New

#End Region 'Constructors

#Region "IDocumentSequence"
    ''' <summary>
    ''' Exposed to subclasses so they can index and trim the storage directly, as the stacks do.
    ''' </summary>
    Protected Friend ReadOnly Property list() As ArrayList
        Get
            Return m_list
        End Get
    End Property 'list

    Public Overridable Sub Add(ByVal value As PNMLDocument) Implements IPNMLDocumentsWO.Add
        ' Null and deleted documents are silently skipped; duplicates are allowed here.
        If value Is Nothing Then Return
        If value.Deleted() Then Return
        list.Add(value)
    End Sub 'Add

    Public Overridable Sub Remove(ByVal value As PNMLDocument) Implements IPNMLDocumentsWO.Remove
        ' ArrayList.Remove drops only the first equal entry and does nothing if none is found.
        list.Remove(value)
    End Sub 'Remove

    Protected Friend Sub RemoveAt(ByVal i As Integer)
        list.RemoveAt(i)
    End Sub 'RemoveAt

#End Region 'IDocumentSequence

#Region "IDocumentsRO"
    Public ReadOnly Property One() As PNMLDocument Implements IPNMLDocumentsRO.One
        Get
            ' Returns the first document in insertion order, or Nothing when empty.
            Dim v As PNMLDocument
            Dim e As IPNMLDocumentEnumerator = GetEnumerator()
            Do While e.MoveNext()
                v = e.Current
                Return v
            Loop
            Return Nothing
        End Get
    End Property 'One

    ''' <summary>
    ''' Picks the index Floor(r * Count) with r from gen.NextDouble; for example, r = 0.6 with 4
    ''' elements gives Floor(2.4) = 2. An empty list returns Nothing, and a single element is
    ''' returned without consulting gen.
    ''' </summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLDocument Implements IPNMLDocumentsRO.Any
        Select Case list.Count
            Case 0
                Return Nothing
            Case 1
                Return CType(list.Item(0), PNMLDocument)
            Case Else
                Dim index As Integer
                index = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
                Return CType(list.Item(index), PNMLDocument)
        End Select
    End Function 'Any

    Public Function Contains(ByVal value As PNMLDocument) As Boolean Implements IPNMLDocumentsRO.Contains
        ' Membership uses Equals, as ArrayList.Contains does.
        Return list.Contains(value)
    End Function 'Contains

    Public Function IsEmpty() As Boolean Implements IPNMLDocumentsRO.IsEmpty
        Return (list.Count = 0)
    End Function 'IsEmpty

    Public Function IsSingleton() As Boolean Implements IPNMLDocumentsRO.IsSingleton
        Return (list.Count = 1)
    End Function 'IsSingleton

    Public Function Count() As Integer Implements IPNMLDocumentsCountableRO.Count
        Return list.Count
    End Function 'Count

#End Region 'IDocumentsRO

#Region "Enrichment"
    ''' <summary>
    ''' Each item goes through the overridable Add, so nulls, deleted documents and any subclass
    ''' rule are filtered per item.
    ''' </summary>
    Public Sub AddRange(ByVal items As IPNMLDocumentEnumerable) Implements IPNMLDocumentsWO.AddRange
        Dim i As PNMLDocument
        Dim e As IPNMLDocumentEnumerator = items.GetEnumerator()
        Do While e.MoveNext()
            i = e.Current
            Add(i)
        Loop
    End Sub 'AddRange

    ''' <summary>
    ''' Passing this same sequence would change the ArrayList while its own enumerator walks it,
    ''' which makes that enumerator throw.
    ''' </summary>
    Public Sub RemoveRange(ByVal items As IPNMLDocumentEnumerable) Implements IPNMLDocumentsWO.RemoveRange
        Dim i As PNMLDocument
        Dim e As IPNMLDocumentEnumerator = items.GetEnumerator()
        Do While e.MoveNext()
            i = e.Current
            remove(i)
        Loop
    End Sub 'RemoveRange

#End Region 'Enrichment

#Region "Library"
    ''' <summary>
    ''' The copy is a PNMLDocuments, whose Add drops repeats, so a sequence holding the same
    ''' document twice clones to a single entry.
    ''' </summary>
    Public Function Clone() As PNMLDocuments Implements IPNMLDocumentsRO.Clone
        Dim s As PNMLDocuments = New PNMLDocuments()
        s.AddRange(Me)
        Return s
    End Function 'Clone

    Public Overridable Sub Clear() Implements IPNMLDocumentsWO.Clear
        list.Clear()
    End Sub 'Clear

    Public Overrides Function GetEnumerator() As IPNMLDocumentEnumerator
        Return New PNMLDocumentEnumeratorFromElements(Me)
    End Function 'GetEnumerator

#End Region 'Library
    ''' <summary>
    ''' Adapts the ArrayList's untyped enumerator to IPNMLDocumentEnumerator by casting each entry
    ''' as it is read.
    ''' </summary>
    Private Class PNMLDocumentEnumeratorFromElements
        Implements IPNMLDocumentEnumerator
        Private uEnumerator As IEnumerator
        Public Sub New(ByVal nodes As PNMLDocumentSequence)
            uEnumerator = nodes.list.GetEnumerator()
        End Sub 'New
        Public Overridable Function MoveNext() As Boolean Implements IPNMLDocumentEnumerator.MoveNext
            Return uEnumerator.MoveNext()
        End Function 'MoveNext

        Public Sub Reset() Implements IPNMLDocumentEnumerator.Reset
            uEnumerator.Reset()
        End Sub 'Reset

        Public ReadOnly Property Current() As PNMLDocument Implements IPNMLDocumentEnumerator.Current
            Get
                Return CType(uEnumerator.Current, PNMLDocument)
            End Get
        End Property 'Current

    End Class 'PNMLDocumentEnumeratorFromElements
End Class 'PNMLDocumentSequence
#End Region 'Basis Collection Class
End Namespace
