' Holds the net being edited and the selection within it, and supports backup and restore: Clone
' deep-copies the net, keeping element IDs, and re-finds the selected elements by ID in the copy,
' while Restore adopts a backup's net instance directly without copying.
Option Explicit On
Option Strict On

Imports PNMLUtilities

Namespace PNML


Public Class PNMLEditState
    Implements IRestorable
    ' Implementation
    Private _net As PNMLNet = New PNMLDocument
    Private _selection As PNMLSelection = New PNMLSelection(_net)


    ' A (new) net is ipso facto the root of a "document".

    Public Property Net() As PNMLNet
        Get
            Return _net
        End Get
        Set(ByVal value As PNMLNet)
            ' Assigning the current net again keeps the selection and raises no event; a null net
            ' becomes a new empty document.
            If _net Is value Then Exit Property
            If value Is Nothing Then
                value = New PNMLDocument
            End If
            Dim old_net As PNMLNet = _net
            _net = value
            ' A selection belongs to one net, so a new, empty one is built before listeners hear
            ' of the change.
            _selection = New PNMLSelection(_net)
            RaiseEvent NetChanged(old_net, value)
        End Set
    End Property


    Public Event NetChanged(ByVal oldnet As PNMLNet, ByVal newNet As PNMLNet)


    Public Sub ShallowlyBecome(ByVal s As PNMLEditState)
        Me.Net = s.Net ' Net is Public
        ' If s holds this same net, the current selection is kept and s's elements are added to
        ' it.
        Me.Selection.AddRange(s.Selection) 'Selection IS Public.
    End Sub

    Private Sub deeplyBecome(ByVal s As IPNMLSelection)
        Me.Net = s.Net.Clone()
        For Each o As PNMLNetElement In s
            Try
                ' Elements are matched by ID because the clone keeps IDs; a failed lookup or add
                ' just leaves that element unselected.
                Me.Selection.Add(Me.Net.Document.NetElementByID(o.Id))
            Catch e As Exception
                ' Not found in the document: may happen...(e.g. Layout commands only...)
            End Try
        Next
    End Sub

    Public Function Clone() As PNMLEditState
        Dim backup As New PNMLEditState
        backup.deeplyBecome(Me.Selection)
        Return backup

    End Function

    Public Function Backup() As Object Implements IRestorable.Backup
        Return Clone()
    End Function

    Public Sub Restore(ByVal backup As Object) Implements IRestorable.Restore
        ShallowlyBecome(CType(backup, PNMLEditState))
    End Sub


    Public Property Selection() As IPNMLSelection
        Get
            Return _selection
        End Get
        Set(ByVal value As IPNMLSelection)
            _selection.Clear()
            _selection.AddRange(value)
        End Set
    End Property
End Class
End Namespace
