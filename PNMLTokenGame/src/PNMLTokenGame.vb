' Defines a predicate delegate that tests one PNMLCase and returns a Boolean.
Imports System


Imports PNML
Imports PNMLUtilities

Public Delegate Function PNMLCasePropertyDelegate(ByVal tokenCase As PNMLCase) As Boolean
