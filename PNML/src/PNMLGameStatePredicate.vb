Option Strict On

Imports PNMLUtilities
Imports PNML.Collections

Namespace PNML

    ''' <summary>
    ''' prototype function to test whether a PNMLGameState holds
    ''' </summary>
    ''' <param name="gs">PNMLGameState the game state to test</param>
    ''' <returns>Boolean whether holds</returns>
    Public Delegate Function PNMLGameStatePredicate(ByVal gs As PNMLGameState) As Boolean

End Namespace
