' Rewrites a transition as a page centred on a new place, and holds feature switches as observable
' booleans reachable through one shared default configuration. Xor4Trans reconnects every place of
' the transition to the new place, then repeats the remaining arc kinds on each transition that
' place ends up feeding.
Namespace PNML
''' <summary>
''' In these utilities the zoom factor has no effect.
''' </summary>
Public Module Converting
  Public Function Xor4Trans(ByVal trans As PNMLTransition) As PNMLPage
    Dim page As New PNMLPage(trans.Center, PNMLNode.DefaultSize, trans.Container)
    page.Name = trans.Name
    page.Description = trans.Description

    ' Each side counts at most once: 2 means both preset and postset hold a case-sensitive place,
    ' while a case-sensitive preplace alone gives 1 and the place is built with False as its
    ' second argument.
    Dim possibleSharedPlaces As Integer = 0
    For Each place As PNMLPlace In trans.PreDerefSet
      If place.IsCaseSensitive Then
        possibleSharedPlaces += 1
        Exit For
      End If
    Next
    For Each place As PNMLPlace In trans.PostDerefSet
      If place.IsCaseSensitive Then
        possibleSharedPlaces += 1
        Exit For
      End If
    Next
    Dim xorPlace As New PNMLPlace(False, possibleSharedPlaces = 2, Point.Empty, PNMLRefOrPlace.DefaultSize, page.net)

    For Each arc As PNMLTransPlaceArc In trans.ConnectingArcs
      Select Case arc.FullType
        Case "inflow"
          'the place becomes postplace of xorPlace
          Connect(arc.placeNode, xorPlace, "outflow")
        Case "outflow"
          'the transition becomes behind the place of xorPlace
          'with the same weight as the original transition
          Dim transInflow As PNMLTransition = Connect(arc.placeNode, xorPlace, "inflow").ArcsVirtual.One.Pin.Preset.One
          transInflow.Weight = trans.OutputWeight(arc.placeNode)
        Case "biflow"
          'the place becomes postplace of xorPlace and the transition becomes behind 
          Connect(arc.placeNode, xorPlace, "outflow")
          Dim transInflow As PNMLTransition = Connect(arc.placeNode, xorPlace, "inflow").ArcsVirtual.One.Pin.Preset.One
          transInflow.Weight = trans.OutputWeight(arc.placeNode)
      End Select
    Next

    'the place is copied in all cases (whether shared or not).
    Dim xorTrans As Collections.IPNMLTransitionsRO = xorPlace.Postset
    
    For Each arc As PNMLTransPlaceArc In trans.ConnectingArcs
      Select Case arc.FullType
        ' Only other arc kinds, such as read arcs, are copied, once to every transition of the new
        ' place.
        Case "inflow", "outflow", "biflow"
          'do nothing with in and out flows
        Case Else
          'read arcs are duplicated
          For Each transition As PNMLTransition In xorTrans
            Connect(arc.placeNode, transition, arc.FullType)
          Next
      End Select
    Next
    Return page
  End Function

End Module

Public Class Configuration
  Public ReadOnly Property NetsAppearTimeless() As PNMLUtilities.BooleanObservable
    Get
      ' A Static local in an instance property keeps one observable per Configuration object, so
      ' later reads see the same switch and its observers.
      Static retval As New PNMLUtilities.BooleanObservable(False)
      Return retval
    End Get
  End Property
  Public ReadOnly Property NewPlacesAreCaseSensitive() As PNMLUtilities.BooleanObservable
    Get
      ' The only switch that starts True.
      Static retval As New PNMLUtilities.BooleanObservable(True)
      Return retval
    End Get
  End Property
  Public ReadOnly Property NewTransitionsAreTimed() As PNMLUtilities.BooleanObservable
    Get
      Static retval As New PNMLUtilities.BooleanObservable(False)
      Return retval
    End Get
  End Property
  Public ReadOnly Property SupportSubnetXors() As PNMLUtilities.BooleanObservable
    Get
      Static retval As New PNMLUtilities.BooleanObservable(False)
      Return retval
    End Get
  End Property
  Public ReadOnly Property Mcrl2Support() As PNMLUtilities.BooleanObservable
    Get
      Static retval As New PNMLUtilities.BooleanObservable(False)
      Return retval
    End Get
  End Property
  Public ReadOnly Property WorkflowEngineSupport() As PNMLUtilities.BooleanObservable
    Get
      Static retval As New PNMLUtilities.BooleanObservable(False)
      Return retval
    End Get
  End Property
End Class
Public Module DefaultConfiguration
  Public ReadOnly Property Features() As Configuration
    Get
      ' One Configuration for the whole program, created on first access.
      Static retval As New Configuration
      Return retval
    End Get
  End Property
End Module
End Namespace
