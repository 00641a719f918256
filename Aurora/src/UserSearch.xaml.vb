Imports System.Security
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports System.Threading

Partial Public Class UserSearch
  Inherits System.Windows.Controls.Page

  Private _userPage As Page

  Public Sub New(editPage As Page)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add and Delete later cast this DataContext to ValvivioPrincipalList. The cast here fails if
    ' the current principal is not a ValvivioPrincipal.
    DataContext = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Principals
    _userPage = editPage

    ' ** IF THE DATABASE DOES NOT EXIST, WE CANNOT OPEN THE APP.
    If DbExtensions.DatabaseState.CanConnect = False Then
      ' This only warns. The page is still built, and each action checks the connection again.
      MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
    End If
  End Sub

  Private Sub UserSearch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    UpdatePermissionBindings()

    ' We want the main grid to be focused in case user hits F1 to access
    ' Help. If focus is not assigned elsewhere, help file would not open.
    UserGridView.Focus()

  End Sub

  Private Sub UpdatePermissionBindings()
    ' Re-reads these bindings on every load, so the add button, the delete column and the count
    ' reflect the current principal.
    AddButton.GetBindingExpression(System.Windows.Controls.Control.VisibilityProperty).UpdateTarget()
    DeleteColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    UserGridCount.GetBindingExpression(Label.ContentProperty).UpdateTarget()
  End Sub

  Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click

    ' ** Make sure we can get to the database
    If (DbExtensions.DatabaseState.CanConnect() = False) Then
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    Try
      ' Create can return Nothing, in which case the page stays where it is.
      Dim newUser As ValvivioPrincipal = CType(DataContext, ValvivioPrincipalList).Create()

      ' Navigate to the user window
      If (newUser IsNot Nothing) Then
        ' The edit page is one shared instance. Its DataContext decides which user it edits, so it
        ' must be set before navigating.
        _userPage.DataContext = newUser
        NavigationService.Navigate(_userPage)
      End If

    Catch secEx As SecurityException
      MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NoPermissionToAdd")), CStr(ResourceTools.LocalizationExtension.GetResource("User"))), CStr(ResourceTools.LocalizationExtension.GetResource("User")), MessageBoxButton.OK, MessageBoxImage.Error)

    Catch ex As ValvivioDatabaseConnectionLostException
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
    End Try

  End Sub

  Private Sub DeleteUser(sender As Object, e As RoutedEventArgs)

    Dim caption As String = CStr(ResourceTools.LocalizationExtension.GetResource("User"))

    ' ensure we have a database connection
    If DbExtensions.DatabaseState.CanConnect = False Then
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    ' The user comes from the clicked element's DataContext, resolved at run time, not from the
    ' grid's selection. Anything that is not a ValvivioPrincipal gives Nothing, and then nothing
    ' is deleted.
    Dim selectedUser As ValvivioPrincipal = TryCast(e.OriginalSource.DataContext, ValvivioPrincipal)
    Try
      If selectedUser IsNot Nothing Then
        ' ** Make sure they haven't selected themselves
        If selectedUser.Equals(System.Threading.Thread.CurrentPrincipal) Then
          MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete")), selectedUser.Name), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
          ' No is the default button, so pressing Enter does not confirm the deletion.
          If MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("ConfirmUserDeletion")), selectedUser.Name), caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
            CType(DataContext, ValvivioPrincipalList).Delete(selectedUser)
          End If
        End If
      End If

    Catch secEx As SecurityException
      If selectedUser IsNot Nothing Then
        MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete")), selectedUser.Name), caption, MessageBoxButton.OK, MessageBoxImage.Error)
      Else
        MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete")), caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
      End If

      ' restore, e.g. if a required empty property was deleted
      If selectedUser IsNot Nothing Then
        selectedUser.RejectChanges()
      End If
    Catch ex As ValvivioDatabaseConnectionLostException
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)

      ' restore, e.g. if a required empty property was deleted
      If selectedUser IsNot Nothing Then
        selectedUser.RejectChanges()
      End If

    Catch ex As Exception
      MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)

      ' restore, e.g. if a required empty property was deleted
      If selectedUser IsNot Nothing Then
        selectedUser.RejectChanges()
      End If
    End Try
  End Sub

  Private Sub UserGridView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles UserGridView.MouseDoubleClick
    ' NavigationService is Nothing when the page is not hosted in a navigation container.
    If (NavigationService Is Nothing) Then
      Return
    End If

    Dim keyUser As ValvivioPrincipal = TryCast(UserGridView.SelectedItem, ValvivioPrincipal)

    If (keyUser Is Nothing) Then
      Return
    End If

    ' if can't edit, return
    If (Not(Thread.CurrentPrincipal.IsInRole("View-Users") OrElse Thread.CurrentPrincipal.IsInRole("Edit-Users"))) Then
      MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit")), CStr(ResourceTools.LocalizationExtension.GetResource("User"))), CStr(ResourceTools.LocalizationExtension.GetResource("User")), MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    _userPage.DataContext = keyUser
    ' Navigate returns False when navigation is cancelled, so the shared edit page is cleared
    ' rather than left holding this user.
    If (Not NavigationService.Navigate(_userPage)) Then
      _userPage.DataContext = Nothing
    End If

  End Sub

  Public Sub Refresh()
    CType(Thread.CurrentPrincipal, ValvivioPrincipal).Principals.Refresh(False)
  End Sub
End Class
