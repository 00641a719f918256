' Code-behind for a magnetic card encoding view. Every handler and the CredentialSettingsBySite
' property fetch the same MagneticCardEncodingVM from the view's resources by key and pass the
' work to it. Before encoding, it decides whether the card's issue code should be incremented,
' asking the user when the format uses an issue code, unless the view model already holds that
' answer. It calls Encode only if the user did not cancel. Disposing the control disposes the view
' model.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

Public Class EncodeMagneticCard
    Implements IDisposable

    ''' <summary>
    ''' This property is typed as Object, so members such as IssueCodeBelongsToCredential below are
    ''' resolved late, at run time.
    ''' </summary>
    Friend Property CredentialSettingsBySite As Object
        Get
            Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
            Return encodingVM.CredentialSettingsBySite
        End Get
        Set(value As Object)
            Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
            encodingVM.CredentialSettingsBySite = value
        End Set
    End Property

    Private Sub SaveEncoderSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
        encodingVM.SaveEncoderSettings()
    End Sub

    Private Sub EncodeCard_Click(sender As Object, e As RoutedEventArgs)
        Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
        Dim incrementIssueCode As Boolean? = Nothing
        Dim cancel As Boolean = False

        ' When the issue code does not belong to this credential, the question is preceded by a
        ' warning that the card was previously owned by someone else.
        Dim noIssuecodeSet As Boolean = Not CredentialSettingsBySite.IssueCodeBelongsToCredential
        Dim warning As String = String.Empty
        If noIssuecodeSet Then warning = LocalizationExtension.GetResource("ICUpdateMagCardPreviouslyOwnedBySomeoneElse")
        warning = $"{warning} {LocalizationExtension.GetResource("IssueCodeUpdateQuestion")}"

        ' An answer the view model already holds is reused. A cancelled prompt stores Nothing, so
        ' the next click asks again.
        If Not encodingVM.IncrementIssueCode.HasValue Then
            If encodingVM.CardFormat.GuestTokenFormat Then
                ' For guest token formats, a negative issue code increments without asking; for
                ' example, IssueCode -1 gives True with no dialog.
                If encodingVM.CredentialSettingsBySite.IssueCode < 0 Then
                    incrementIssueCode = True
                Else
                    Dim result = MessageBox.Show(warning, LocalizationExtension.GetResource("EncodeCard"), MessageBoxButton.YesNoCancel)
                    If result = MessageBoxResult.Yes Then
                        incrementIssueCode = True
                    ElseIf result = MessageBoxResult.No Then
                        incrementIssueCode = False 'If the user decided to abort, don't increment
                    Else
                        cancel = True
                    End If
                End If
            ElseIf encodingVM.CardFormat.IssueCodeOrder > 0 Then
                Dim result = MessageBox.Show(warning, LocalizationExtension.GetResource("EncodeCard"), MessageBoxButton.YesNoCancel)
                If result = MessageBoxResult.Yes Then
                    incrementIssueCode = True
                ElseIf result = MessageBoxResult.No Then
                    incrementIssueCode = False 'If the user decided to abort, don't increment
                Else
                    cancel = True
                End If
            Else
                incrementIssueCode = False
            End If
            encodingVM.IncrementIssueCode = incrementIssueCode
        End If

        ' Choosing Cancel in either dialog leaves the card unencoded.
        If Not cancel Then
            encodingVM.Encode()
        End If

    End Sub

    Private Sub ReaderCard_Click(sender As Object, e As RoutedEventArgs)
        Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
        encodingVM.Read()
    End Sub

    Private Sub EraseCard_Click(sender As Object, e As RoutedEventArgs)
        Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
        encodingVM.EraseAccessControlTrack()
    End Sub

    Private Sub ResetEncoder_Click(sender As Object, e As RoutedEventArgs)
        Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
        encodingVM.ResetEncoder()
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The view model is disposed only on the first call made with disposing True;
        ' disposedValue is set either way, so repeated calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Dim encodingVM As MagneticCardEncodingVM = Me.FindResource("MagneticCardEncodingVM")
                If encodingVM IsNot Nothing Then
                    encodingVM.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
