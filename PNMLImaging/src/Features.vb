Imports PNML

''' <summary>
''' These are module-level, so every diagram rendered in the process shares one setting of each
''' switch.
''' </summary>
Public Module Features
    ' One of these needs to be set to draw the name of an aliased object
    Public DrawAssignedNames As New PNMLUtilities.BooleanObservable(True)
    ''' <summary>
    ''' By default an element is labelled by its assigned name only.
    ''' </summary>
    Public DrawIdentifiers As New PNMLUtilities.BooleanObservable(False)

    ' Turning off DrawStores, DrawBeginAndEndChannels or DrawCapacityChannels
    ' will affect the Node and Channel PNML sets that are created over all 
    ' of PNML, such as HasNoInputCardinalityRestrictedChannels.
    Public DrawStores As New PNMLUtilities.BooleanObservable(True)
    Public DrawBeginAndEndChannels As New PNMLUtilities.BooleanObservable(True)
    Public DrawCapacityChannels As New PNMLUtilities.BooleanObservable(True)
    Public DrawOneToOneChannels As New PNMLUtilities.BooleanObservable(True)
    Public DrawJoinAndSplitChannels As New PNMLUtilities.BooleanObservable(True)

    Public DrawResetterArcs As New PNMLUtilities.BooleanObservable(True)
    Public DrawInhibitorArcs As New PNMLUtilities.BooleanObservable(True)
    Public DrawBiflows As New PNMLUtilities.BooleanObservable(True)
    Public DrawOneToOneTransitions As New PNMLUtilities.BooleanObservable(True)

    Public DrawArcsAsSplines As New PNMLUtilities.BooleanObservable(False)
    Public DrawConnectionTypeArrows As New PNMLUtilities.BooleanObservable(False)

    Public MarkTimednessOnUntimedTransitions As New PNMLUtilities.BooleanObservable(False)

    Public ReadOnly Property NameToDisplay(ByVal obj As PNMLObject) As String
        Get
            ' Both switches are read on every call, so a change shows on the next label lookup
            ' without rebuilding anything here.
            Return obj.NameToDisplay(DrawAssignedNames.Value, DrawIdentifiers.Value)
        End Get
    End Property
End Module
