' Runs a card scanner to add the scanned images to the current person. The name-reading scanner
' also overwrites the name and matching optional field values. The rest of the code handles page
' interactions: choosing a default photo from a menu, creating a credential from a transaction
' row, and keeping arrow-key moves inside a dropdown's range. Both scan routines follow the same
' shape: a license check, a null check on _person, a reader and wait cursor held for the scan, and
' RefreshPhotoBinding called with the index of the first new photo. The scan, photo and credential
' handlers report failures in message boxes and do not rethrow.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Input
Imports System.Runtime.InteropServices
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Valvivio.ImageTools
Imports Valvivio.ThirdParty.CSSN
Imports System.Collections.ObjectModel
Imports Valvivio.BaseDataValidationAttributes
Imports Valvivio.Filters

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page

#Region " Fields "

#End Region

#Region " Methods "

#Region "Business Card Scanning"

    ''' <summary>
    ''' Scans a business card and fills in the person's name and optional fields.
    ''' </summary>
    Private Sub ScanBusinessCard()
        ' The license check runs before _person is examined, so an unlicensed user gets this error
        ' even when no person is loaded.
        If Not SoftwareRegistration.IsLicensedFor(LicenseType.BusinessCardReader) Then
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation"), String), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Counts the photos this scan adds, so that the index of the first new one can be derived
        ' from the collection's size afterwards.
        Dim imagesAdded As Integer = 0
        If (Not _person Is Nothing) Then
            ' The outer handler only sees COM failures raised outside the inner Try, such as when
            ' the reader is created or disposed, because anything thrown during the scan itself is
            ' caught by the inner Catch.
            Try
                Using reader As New SS800NR
                    ' Nested inside the reader's Using, so the wait cursor is released before the
                    ' reader is disposed.
                    Using New WaitCursor
                        Try
                            reader.Scan()
                            If Not reader.ScannedImage Is Nothing Then
                                _person.Photos.Add(New ValvivioImage(_person, reader.ScannedImage, ImageType.Card, ImageExtension.Jpg))
                                imagesAdded += 1
                            End If
                            ' Photos.Count minus the number added gives the index of the first new
                            ' image; with three existing photos and one card added, the count
                            ' becomes four and index 3 is passed.
                            If imagesAdded > 0 Then
                                RefreshPhotoBinding(_person.Photos.Count - imagesAdded)
                            End If
                            ' The name parts are overwritten with whatever the reader returns,
                            ' even when no card image came back.
                            _person.GivenName = reader.GivenName
                            _person.MiddleName = reader.MiddleName
                            _person.Surname = reader.Surname
                            With reader
                                ' Each optional field is matched by its display name, and several
                                ' spellings map to one reader value; fields with any other name
                                ' keep their current value.
                                For Each field As PersonOptionalFieldViewModel In _personfieldVMs
                                    Select Case field.OptionalFieldName
                                        Case "Address"
                                            field.OptionalFieldValue = .Address
                                        Case "City"
                                            field.OptionalFieldValue = .City
                                        Case "Company"
                                            field.OptionalFieldValue = .Company
                                        Case "Country"
                                            field.OptionalFieldValue = .Country
                                        Case "Email", "E-mail", "Email Address", "E-mail Address"
                                            field.OptionalFieldValue = .Email
                                        Case "Fax", "Fax Number"
                                            field.OptionalFieldValue = .Fax
                                        Case "State", "Province"
                                            field.OptionalFieldValue = .State
                                        Case "Telephone", "Telephone Number"
                                            field.OptionalFieldValue = .Telephone
                                        Case "Title"
                                            field.OptionalFieldValue = .Title
                                        Case "Website"
                                            field.OptionalFieldValue = .Website
                                        Case "Zip", "Zip Code", "Postal Code"
                                            field.OptionalFieldValue = .ZipCode
                                    End Select
                                Next
                            End With
                        Catch ex As Exception
                            ' Any scan or mapping failure shows its message under the
                            ' scanning-error title, and values already assigned before the failure
                            ' stay in place.
                            MessageBox.Show(ex.Message, CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    End Using
                End Using
            Catch ex As COMException
                MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerMissingFiles", Nothing), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the photo-capable reader and adds up to two images, the photo first and then the card
    ''' image, without reading any name or field data; the license and person checks match
    ''' ScanBusinessCard.
    ''' </summary>
    Private Sub ScanImageOnly()
        Dim imagesAdded As Integer = 0
        If Not SoftwareRegistration.IsLicensedFor(LicenseType.BusinessCardReader) Then
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation"), String), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If (Not _person Is Nothing) Then
            Try
                Using reader As New SS800R
                    Using New WaitCursor
                        Try
                            reader.Scan()
                            If Not reader.ScannedPhoto Is Nothing Then
                                _person.Photos.Add(New ValvivioImage(_person, reader.ScannedPhoto, ImageType.Photo, ImageExtension.Jpg))
                                imagesAdded += 1
                            End If
                            If Not reader.ScannedImage Is Nothing Then
                                _person.Photos.Add(New ValvivioImage(_person, reader.ScannedImage, ImageType.Card, ImageExtension.Jpg))
                                imagesAdded += 1
                            End If
                            ' With two existing photos and both images returned, the count becomes
                            ' four and index 2, the new photo, is passed.
                            If imagesAdded > 0 Then
                                RefreshPhotoBinding(_person.Photos.Count - imagesAdded)
                            End If

                        Catch ex As Exception
                            HelperFunctions.DisplayErrorMessage(ex.Message, CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError", Nothing), String))
                        End Try
                    End Using
                End Using
            Catch ex As COMException
                ' Reports the same missing-files resource as the business card scan, but through
                ' HelperFunctions instead of a direct message box.
                HelperFunctions.DisplayErrorMessage(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScannerMissingFiles", Nothing), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ScanningError", Nothing), String))
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handles the default image menu item clicking operation.
    ''' </summary>
    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)

        ' Get image from the item clicked.
        Try

            ' The clicked item's data context is taken as the image and set as the page's person
            ' DefaultPhoto; a failed cast here lands in the general handler below.
            CType(Me.DataContext, Person).DefaultPhoto = CType(CType(e.Source, FrameworkElement).DataContext, ValvivioImage)

            ' Refreshing makes the selector re-render its items so they reflect the new default.
            PhotoSelector.Items.Refresh()
        Catch ex As ValidationException
            ' Validation and security exceptions show their own message, while any other exception
            ' is logged with its full text and stack trace and the user sees only the generic
            ' prompt.
            MessageBox.Show(ex.Message, Utils.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, Utils.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim strMessage = CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing), String)
            ErrorManagement.LogError($"Error Setting Default Photo{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(strMessage, CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub AddCredentialFromTransaction_Executed(ByVal Sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' The transaction comes from the data context of the element that raised the command, and
        ' the command parameter carries the credential type.
        Dim oTran As Transaction = CType(CType(e.OriginalSource, FrameworkElement).DataContext, Transaction)
        Dim fCredNumber As String = String.Empty
        Dim oCred As Credential = Nothing
        Dim eCredType As CredentialType = CType(e.Parameter, CredentialType)
        Dim oCredFormat As CardFormat = Nothing

        ' Smart ID credentials need a card format from GetSelectedCardFormat; if none is returned
        ' the command ends with nothing created, and all other types pass no format.
        If CType(e.Parameter, CredentialType) = CredentialType.SmartId Then
            oCredFormat = GetSelectedCardFormat(True)
            If oCredFormat Is Nothing Then
                Return
            End If
        Else
            oCredFormat = Nothing
        End If
        Try
            fCredNumber = oTran.GetFormattedCredentialNumber(CType(e.Parameter, CredentialType), oCredFormat)
            If _person IsNot Nothing Then
                If _person.Credentials IsNot Nothing Then
                    ' The flag is raised only around Create, marking that the credential
                    ' collection is changing because of this command.
                    _addingCredential = True
                    oCred = _person.Credentials.Create(CType(e.Parameter, CredentialType), fCredNumber, oCredFormat, Nothing)
                    _addingCredential = False
                End If
            End If
            ' The Credentials tab is selected only when a credential was actually created, not
            ' when _person or its collection is Nothing.
            If oCred IsNot Nothing Then
                PersonTabs.SelectedItem = CredentialsTab
            End If
        Catch ex As ValidationException
            ' RejectChanges runs only if Create had already returned a credential; if Create
            ' itself threw, oCred is still Nothing here.
            If oCred IsNot Nothing Then
                oCred.RejectChanges()
            End If
            ' The formatted number is prefixed for context, and it is empty if
            ' GetFormattedCredentialNumber itself failed.
            MessageBox.Show($"({fCredNumber}) {Valvivio.ResourceTools.LocalizationExtension.GetResource("AddCredentialFailed", Nothing)}{ex.Message}")
        Catch ex As Exception
            If oCred IsNot Nothing Then
                oCred.RejectChanges()
            End If
            MessageBox.Show($"{Valvivio.ResourceTools.LocalizationExtension.GetResource("AddCredentialFailed", Nothing)}{ex.Message}", CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ErrorPrompt", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub OtherCredentialTypes_KeyDown(sender As Object, e As KeyEventArgs)

        ' Members on sender are resolved at run time because it is typed Object, and both keys are
        ' marked handled so no other handler processes them.
        If e.Key = Key.Down Then
            ' Down stops at the last item: with five items and index 4 selected, 4 + 1 >= 5, so
            ' the index stays 4; with no items it becomes -1.
            If ((sender.dropdowncontent.SelectedIndex + 1) >= sender.dropdowncontent.Items.Count) Then
                sender.dropdowncontent.selectedindex = sender.dropdowncontent.items.count - 1
                e.Handled = True
            Else
                sender.dropdowncontent.SelectedIndex += 1
                e.Handled = True
            End If
        End If

        If e.Key = Key.Up Then
            ' Up stops at the first item: at index 0 the result -1 is not above -1, so the index
            ' is set back to 0.
            If ((sender.dropdowncontent.selectedindex - 1) > -1) Then
                sender.dropdowncontent.SelectedIndex -= 1
                e.Handled = True
            Else
                sender.dropdowncontent.selectedindex = 0
                e.Handled = True
            End If
        End If

    End Sub

    Private Sub DelayedFocus(ByVal uiElement As UIElement)
        uiElement.Dispatcher.BeginInvoke(New Action(
            Sub()

            End Sub))
    End Sub

#End Region

End Class
