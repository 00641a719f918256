' Shared UI helpers: a depth-first search of the WPF visual tree, switches of a RadGridView's
' validation mode that rebind the grid afterwards, a check that a string holds only numeric
' characters, and localized Yes/No delete confirmations and OK message boxes. The confirmation
' text comes from resource format strings filled with the item's type and name. One helper also
' writes the exception to the error log before showing the message box.
Imports Valvivio.ResourceTools
Imports System.Windows
Imports Telerik.Windows.Controls
''' <summary>
''' Gets a child control from the main form
''' </summary>
Friend Module HelperFunctions
    ''' <summary>
    ''' Searches depth-first in child order and returns the first match, or Nothing if no match is
    ''' found. A null or empty name matches the first child of type T found anywhere in the tree.
    ''' </summary>
    Public Function FindChildByName(Of T As System.Windows.DependencyObject)(parent As DependencyObject, childName As String) As T
        If parent Is Nothing Then
            Return Nothing
        End If

        Dim foundChild As T = Nothing
        Dim childrenCount As Integer = Media.VisualTreeHelper.GetChildrenCount(parent)

        For i As Integer = 0 To childrenCount - 1
            Dim child As DependencyObject = Media.VisualTreeHelper.GetChild(parent, i)
            Dim childType As T = TryCast(child, T)

            ' The search goes into children that are not of type T, and into a T whose name
            ' doesn't match.
            If childType Is Nothing Then
                foundChild = FindChildByName(Of T)(child, childName)
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            ElseIf Not String.IsNullOrEmpty(childName) Then
                Dim element As FrameworkElement = TryCast(child, FrameworkElement)
                If element IsNot Nothing AndAlso element.Name = childName Then
                    foundChild = DirectCast(child, T)
                    Exit For
                End If
                foundChild = FindChildByName(Of T)(child, childName)
                If foundChild IsNot Nothing Then
                    Exit For
                End If
            Else
                foundChild = DirectCast(child, T)
                Exit For
            End If
        Next
        Return foundChild
    End Function

    ''' <summary>
    ''' Displays the current validation errors (If Any)
    ''' </summary>
    Public Sub DisplayDependentValidationErrors(gridView As RadGridView)
        ' Each of these four methods sets one validation mode and then calls Rebind, so the rows
        ' already displayed are refreshed under that mode.
        gridView.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.InViewMode
        gridView.Rebind()
    End Sub
    ''' <summary>
    ''' Displays the current validation errors (If Any)
    ''' </summary>
    Public Sub DisplayValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.Default
        gridView.Rebind()
    End Sub

    Public Sub ResetValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.InEditMode
        gridView.Rebind()
    End Sub

    Public Sub ResetDependentValidationErrors(gridView As RadGridView)
        gridView.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.None
        gridView.Rebind()
    End Sub

    ''' <summary>
    ''' Char.IsNumber also accepts non-ASCII digits and other Unicode numeric characters, and
    ''' rejects signs and decimal points. An empty string returns True because the loop never runs.
    ''' </summary>
    Function IsNumericOnly(checkMe As String) As Boolean
        For Each c As Char In checkMe
            If Not Char.IsNumber(c) Then
                Return False
            End If
        Next

        Return True
    End Function

    Function ConfirmDeleteType(type As String, Optional title As String = Nothing) As Boolean
        If title Is Nothing Then
            title = type
        End If
        ' No is the default button, so only an explicit Yes click returns True.
        Dim resultMB As MessageBoxResult = MessageBox.Show(String.Format(Utils.GetResource("ConfirmDeletionOfType"), type), title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
        If resultMB = MessageBoxResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Function ConfirmDelete(type As String, name As String, Optional title As String = Nothing, Optional toLower As Boolean = True) As Boolean
        ' The title is taken before type is lowercased, so it keeps the caller's casing while the
        ' sentence uses lowercase.
        If title Is Nothing Then
            title = type
        End If
        If toLower Then
            type = type.ToLower()
        End If

        Dim resultMB As MessageBoxResult = MessageBox.Show(String.Format(Utils.GetResource("ConfirmDeletionOfTypeAndName"), type, name), title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
        If resultMB = MessageBoxResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Function ConfirmInstantDelete(type As String, name As String, Optional title As String = Nothing) As Boolean
        If title Is Nothing Then
            title = type
        End If
        ' Unlike the two methods above, this one always lowercases the type, and it reads its text
        ' through LocalizationExtension.
        Dim resultMB As MessageBoxResult = MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmDeletion", Nothing), type.ToLower(), name), title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
        If resultMB = MessageBoxResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Sub DisplayInfoMessage(messageBoxText As String, title As String)
        Call MessageBox.Show(messageBoxText, title, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Friend Sub DisplayWarningMessage(messageBoxText As String, title As String)
        Call MessageBox.Show(messageBoxText, title, MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

    Friend Sub DisplayErrorMessage(messageBoxText As String, title As String)
        Call MessageBox.Show(messageBoxText, title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Friend Sub DisplayExceptionMessage(message As String, title As String, ex As Exception)
        ' Produces the message, one blank line, and then the exception's own message.
        Call MessageBox.Show(String.Format("{0}{1}{1}{2}", message, Environment.NewLine, ex.Message), title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Friend Sub DisplayExceptionMessageLogError(logTitle As String, message As String, title As String, ex As Exception)
        ' The log entry contains the log title, a newline, the full exception text, a newline and
        ' the stack trace; the user sees only the short form below.
        Call ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", logTitle, Environment.NewLine, ex.ToString, ex.StackTrace))
        Call MessageBox.Show(String.Format("{0}{1}{1}{2}", message, Environment.NewLine, ex.Message), title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Friend Sub DisplayDatabaseConnectionRunFailMessage()
        ' All four connection-failure messages share the DatabaseConnectionLost title and differ
        ' only in the body resource.
        DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionAddFailMessage()
        DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionDeleteFailMessage()
        DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseConnectionSaveFailMessage()
        DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)))
    End Sub

    Friend Sub DisplayDatabaseNotFoundMessage()
        DisplayErrorMessage(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle)
    End Sub
End Module
