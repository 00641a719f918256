Imports System.Windows

''' <summary>
''' The details of a BEST door group (its DataContext): its name, lock type and doors. Showing
''' another group raises DoorGroupChanged with the old and the new group.
''' </summary>
Public Class BestDoorGroupSetup

    Public Event DoorGroupChanged(ByVal sender As Object, ByVal e As BESTDoorGroupChangedEventArgs)

    Private Sub BestDoorGroupSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        RaiseEvent DoorGroupChanged(Me, New BESTDoorGroupChangedEventArgs(TryCast(e.OldValue, BestDoorGroup), TryCast(e.NewValue, BestDoorGroup)))
    End Sub

    ''' <summary>Reads the shown group's values again.</summary>
    Public Sub RefreshElement()
        NameTextBox.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateTarget()
        BestListBox.Items.Refresh()
    End Sub

End Class
