' Declares two callback shapes: one receives an id together with a name, and one judges a half
' firing and returns a Boolean verdict.
Option Explicit On
Option Strict On

Imports PNML.Collections

Namespace PNML

    Public Delegate Sub IDNamer(ByVal id As String, ByVal name As String)

    ''' <summary>
    ''' Returns a Boolean for each half firing it is applied to, so one delegate can act as a test
    ''' or as a step that reports success.
    ''' </summary>
    Public Delegate Function PNMLHalfFiringApplier(ByVal hf As PNMLHalfFiring) As Boolean

End Namespace
