' Distinguishes cases by a sequence number drawn from one shared generator at creation, optionally
' records the transition that emitted them, and orders them by that number.
Namespace PNML
''' <summary>
''' Class able to distinguishing cases. 
''' Useful for printing and Petri net execution engines.
''' </summary>
Public NotInheritable Class PNMLCase
  Inherits Deletable
  Implements IComparable

  Private Shared seqNrGenerator As New PNMLUtilities.IdFactory
  ''' <summary>
  ''' Assigned as each instance is created, from the generator shared by all cases.
  ''' </summary>
  Private _seqNr As Long = seqNrGenerator.NextId
  ReadOnly Property SeqNr() As Long
    Get
      Return Me._seqNr
    End Get
  End Property
  Private _source As PNMLTransition
  ''' <summary>
  ''' The transition that emitted the case, or Nothing.
  ''' </summary>
  ReadOnly Property source() As PNMLTransition
    Get
      Return Me._source
    End Get
  End Property
  Public Sub New()
  End Sub
  Public Sub New(ByVal source As PNMLTransition)
    Me._source = source
  End Sub
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    ' Anything that is not a case sorts after this one.
    If obj Is Nothing Then Return -1
    If TypeOf obj Is PNMLCase = False Then Return -1
    Dim c2 As PNMLCase = CType(obj, PNMLCase)
    Return Compare(Me, c2)
  End Function
  Public Shared Function Compare(ByVal c1 As PNMLCase, ByVal c2 As PNMLCase) As Integer
    If c1 Is Nothing Then
      If c2 Is Nothing Then Return 0
      ' Nothing sorts after any case, and two Nothings compare equal.
      Return 1
    End If
    If c2 Is Nothing Then Return -1
    Return c1.SeqNr.CompareTo(c2.SeqNr)
  End Function
  Public Overrides Function ToString() As String
    Return Me.SeqNr.ToString
  End Function
End Class
End Namespace
