''' <summary>
''' Enrols a range of cards in one pass (BlockLoadViewModel): one person per card number, named
''' after it, with the card and the chosen sites and groups, saved through ImportPeople.
''' </summary>
Public Class BlockLoadPage

    Private ReadOnly Property ViewModel As BlockLoadViewModel
        Get
            Return TryCast(DataContext, BlockLoadViewModel)
        End Get
    End Property

    Private Sub BlockLoadPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If ViewModel IsNot Nothing Then Return
        PersonTypes.ItemsSource = ApplicationSettings.PersonTypes
        CredentialTypes.ItemsSource = [Enum].GetValues(GetType(Enums.CredentialType))
        CardFormats.ItemsSource = ApplicationSettings.CardFormats
        DataContext = New BlockLoadViewModel
    End Sub

    Private Sub Groups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim site As BlockAddSiteViewModel = TryCast(DirectCast(sender, FrameworkElement).DataContext, BlockAddSiteViewModel)
        If site Is Nothing Then Return
        For Each group As Group In e.AddedItems
            If Not site.AssignedGroups.Contains(group) Then site.AssignedGroups.Add(group)
        Next
        For Each group As Group In e.RemovedItems
            site.AssignedGroups.Remove(group)
        Next
    End Sub

    Private Sub BlockLoadButton_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As BlockLoadViewModel = ViewModel
        Dim validationErrors As New List(Of ValvivioValidationError)
        If vm Is Nothing OrElse Not vm.Validate(validationErrors) Then
            MessageBox.Show(String.Join(Environment.NewLine, validationErrors.Select(Function(v) v.ErrorMessage)), ResourceTools.GetResource("BlockLoad"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim assigned As List(Of BlockAddSiteViewModel) = vm.BlockSitePossibilities.Where(Function(s) s.IsAssigned).ToList()
        Dim sites As List(Of Site) = assigned.Select(Function(s) s.Site).ToList()
        Dim people As New List(Of ImportPerson)
        For cardNumber As Integer = vm.CardNumberStart.Value To If(vm.CardNumberStop, vm.CardNumberStart).Value
            Dim number As String = If(vm.BatchNumber.HasValue, $"{vm.BatchNumber.Value}-{cardNumber}", CStr(cardNumber))
            Dim person As New ImportPerson(vm.ToString(), number, vm.ExtendedEntry, vm.Type, sites, vm.Active)
            Dim importCredential As New ImportCredential(person, vm.CredentialType, vm.CardFormat, number, Credential.FormatCredentialToRawHex(number, vm.CredentialType, vm.CardFormat), 0, Nothing, vm.Active, vm.HasLockdownAccess, sites, vm.Temporary, vm.LimitedUses, vm.ValidFrom, vm.ValidTo, vm.EnablePresent2DoorToggle, vm.DeadboltOverrideEnabled)
            For Each site In assigned
                importCredential.CredentialSiteGroups.Add(New ImportCredentialSiteGroups(site.Site, importCredential, site.AssignedGroups.ToList()))
            Next
            person.Credentials.Add(importCredential)
            people.Add(person)
        Next
        Using New WaitCursor()
            If ImportPeople.Save(people, sites) Then
                MessageBox.Show(ResourceTools.GetResource("BlockLoadComplete"), ResourceTools.GetResource("BlockLoad"), MessageBoxButton.OK, MessageBoxImage.Information)
                DataContext = New BlockLoadViewModel
            Else
                MessageBox.Show(ResourceTools.GetResource("ImportError"), ResourceTools.GetResource("BlockLoad"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Using
    End Sub

End Class
