Option Strict On
Namespace PNML
    ''' <summary>
    ''' prototype function to process a token entering a place
    ''' </summary>
    ''' <param name="job">PNMLJob the job entering the place</param>
    ''' <param name="trans">PNMLTransition the transition of entry</param>
    ''' <param name="processingTime">Gets the time from firing the transition to the job landing in the place</param>
    Public Delegate Sub PNMLJobObserverDelegate(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal processingTime As Double)
End Namespace
