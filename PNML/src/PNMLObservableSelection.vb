' Selection that raises Adding, Removing or Clearing before each base change, and Changed after
' it.
Imports PNML.Collections
Namespace PNML
''' <summary>
''' A selection that notifies other services using events about selection state changes.
''' </summary>
Public Class PNMLObservableSelection : Inherits PNMLSelection
    Public Event Adding(elem As PNMLNetElement)
    Public Event Removing(elem As PNMLNetElement)
    Public Event Clearing(all As IPNMLNetElementEnumerable)
    Public Event Changed()
    Public Sub New(net As PNMLNet)
        MyBase.New(net)
    End Sub
    Public Overrides Sub Add(elem As PNMLNetElement)
        RaiseEvent Adding( elem )
        MyBase.Add( elem )
        RaiseEvent Changed
    End Sub
    Public Overrides Sub Remove(elem As PNMLNetElement)
        RaiseEvent Removing( elem )
        MyBase.Remove( elem )
        RaiseEvent Changed
    End Sub
    Public Overrides Sub Clear()
        ' Passes itself before clearing, so handlers can still enumerate the elements about to go.
        RaiseEvent Clearing( Me )
        MyBase.Clear()
        RaiseEvent Changed
    End Sub
End Class
End Namespace
