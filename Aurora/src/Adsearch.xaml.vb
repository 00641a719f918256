' Searches domain or local machine user accounts using criteria typed into the form, lists the
' matches, and writes the chosen account's SID back into the data context before closing the
' hosting dialog. The constructor stores the search mode in a shared field, which Search_Click
' reads to pick the context and the fields it uses as criteria. Results are capped at
' MaximumFoundPrincipal, and above that cap nothing is listed. Double-click and the Select button
' apply the same type switch to the selected DSPrincipal.
Imports System.DirectoryServices.AccountManagement
Imports System.Windows
Imports System.Windows.Input

Public Class ADSearch

    ''' <summary>
    ''' Search_Click compares the result count against this cap, and the searcher's SizeLimit of 101
    ''' is set to one above it.
    ''' </summary>
    Private MaximumFoundPrincipal As Integer = 100 '' Maximal number of found principals. Helps to avoid extensibe resource loading

    ''' <summary>
    ''' Shared, so creating another ADSearch changes the mode seen by every instance. Only the
    ''' constructor writes it.
    ''' </summary>
    Private Shared _searchMode As Enums.IdentityType
    Public Shared ReadOnly Property SearchMode As Enums.IdentityType
        Get
            Return _searchMode
        End Get
    End Property

    Private Sub Search_Click(sender As Object, e As RoutedEventArgs)
        Try

            ' Clearing first means a failed or aborted search leaves the list empty rather than
            ' showing stale matches.
            ADUserList.Items.Clear()
            ' ADDS mode searches the domain; any other mode searches local machine
            ' accounts.
            Using pc As New PrincipalContext(If(SearchMode = Enums.IdentityType.ADDS, ContextType.Domain, ContextType.Machine))
                ' The UserPrincipal works as a query by example. Properties set on it before
                ' FindAll become match criteria, and properties left unset place no constraint on
                ' the search.
                Dim up As UserPrincipal = New UserPrincipal(pc)
                Using ps As New PrincipalSearcher(up)


                If SearchMode = Enums.IdentityType.ADDS Then
                    ' Populate the user principal object with the data entered in form
                    If Not String.IsNullOrWhiteSpace(GivenNametxt.Text) Then
                        up.GivenName = GivenNametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(MiddleNametxt.Text) Then
                        up.MiddleName = MiddleNametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(Surnametxt.Text) Then
                        up.Surname = Surnametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(Emailtxt.Text) Then
                        up.EmailAddress = Emailtxt.Text
                    End If
                    ' With 101 as the limit, at most one result more than the cap is fetched,
                    ' which is enough for the Count > 100 check to trip. For example, 150 matches
                    ' return 101 and produce the too-many message. If MaximumFoundPrincipal
                    ' changes, this limit must stay above it.
                    DirectCast(ps.GetUnderlyingSearcher, System.DirectoryServices.DirectorySearcher).SizeLimit = 101
                    '' Loading only necessary properties to search faster
                    DirectCast(ps.GetUnderlyingSearcher, System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("objectSid")
                    DirectCast(ps.GetUnderlyingSearcher, System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("samAccountName")
                    DirectCast(ps.GetUnderlyingSearcher, System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("userPrincipalName")
                    DirectCast(ps.GetUnderlyingSearcher, System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("name")
                Else
                    ' Populate the user principal object with the data entered in form
                    If Not String.IsNullOrWhiteSpace(Nametxt.Text) Then
                        ' In machine mode only Name and DisplayName act as criteria, and the given
                        ' name, middle name, surname and email fields are ignored.
                        up.Name = $"{Nametxt.Text}"
                    End If
                    If Not String.IsNullOrWhiteSpace(DisplayNametxt.Text) Then
                        up.DisplayName = $"{DisplayNametxt.Text}"
                    End If
                End If

                Using Principals As PrincipalSearchResult(Of Principal) = ps.FindAll()
                If Principals.Count > MaximumFoundPrincipal Then
                    SearchInfo.Text = CStr(ResourceTools.LocalizationExtension.GetResource("TooManyUsersMatchingSearchCriteria", Nothing))
                    ' Exit Sub inside the Using blocks still disposes the results, searcher and
                    ' context.
                    Exit Sub
                End If
                ' Each result is cast to UserPrincipal and wrapped in a DSPrincipal for the list.
                For Each foundPrincipal As UserPrincipal In Principals
                    ADUserList.Items.Add(New DSPrincipal(foundPrincipal))
                Next

                If ADUserList.Items.Count <= 0 Then SearchInfo.Text = CStr(ResourceTools.LocalizationExtension.GetResource("NoUsersFound", Nothing))
                End Using
                End Using
            End Using

        Catch ex As PrincipalServerDownException
            ' Both an unreachable server and a COM failure from the underlying directory searcher
            ' show the same not-connected message without logging.
            SearchInfo.Text = CStr(ResourceTools.LocalizationExtension.GetResource("PrincipalServerNotConnected", Nothing))
            Exit Sub
        Catch stdComEx As System.Runtime.InteropServices.COMException
            SearchInfo.Text = CStr(ResourceTools.LocalizationExtension.GetResource("PrincipalServerNotConnected", Nothing))
            Exit Sub
        Catch ex As Exception
            ' Any other failure is logged and shown to the user as an empty search result.
            ErrorManagement.LogError(ex.ToString)
            SearchInfo.Text = CStr(ResourceTools.LocalizationExtension.GetResource("NoUsersFound", Nothing))
        End Try
    End Sub


    Private Sub ADUserList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ADUserList.MouseDoubleClick
        Try
            ' When nothing is selected, or the selection is not a DSPrincipal, the double-click
            ' does nothing.
            Dim DSuser = TryCast(ADUserList.SelectedItem, DSPrincipal)
            If DSuser IsNot Nothing Then
                ' Matches the exact runtime type only, so a subclass of Person or
                ' ValvivioPrincipal falls through with no effect.
                Select Case DataContext.GetType()
                    Case GetType(Person)
                        Dim p = TryCast(DataContext, Person)
                        If p IsNot Nothing Then
                            p.SID = DSuser.Sid.ToString
                            ' Closing depends on this control being the direct content of a
                            ' ValvivioDialogWindow.
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case GetType(ValvivioPrincipal)
                        Dim p = TryCast(DataContext, ValvivioPrincipal)
                        If p IsNot Nothing Then
                            ' For ValvivioPrincipal the SID string is stored in Name, not in a SID
                            ' property.
                            p.Name = DSuser.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                End Select
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the same result as a double-click on the selected item.
    ''' </summary>
    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim DSuser = TryCast(ADUserList.SelectedItem, DSPrincipal)
            If DSuser IsNot Nothing Then
                Select Case DataContext.GetType
                    Case GetType(Person)
                        Dim p = TryCast(DataContext, Person)
                        If p IsNot Nothing Then
                            p.SID = DSuser.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case GetType(ValvivioPrincipal)
                        Dim p = TryCast(DataContext, ValvivioPrincipal)
                        If p IsNot Nothing Then
                            p.Name = DSuser.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                End Select
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Closes without touching the DataContext, so nothing is written back.
        TryCast(Me.Parent, ValvivioDialogWindow).Close()
    End Sub

    Public Sub New([Type] As Enums.IdentityType)

        ' The mode is set before InitializeComponent, so it is already in place when the XAML
        ' loads.
        _searchMode = [Type]

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
