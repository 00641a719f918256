' Validates a credential's card number for a whole binding group by taking the first bound item as
' a Credential and reading the batch and number from two text boxes found by name under
' OwnerParent. A static check runs first, and the instance check runs only on an empty result. The
' first error found becomes the failure message.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.ResourceTools

Public Class CardNumberValidationRule
  Inherits ValidationRule

  ''' <summary>
  ''' This must be set before validation and must contain TextBoxes named CardNumber and CardBatch,
  ''' or reading their Text fails.
  ''' </summary>
  Public Property OwnerParent As FrameworkElement

  Public Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As CultureInfo) As ValidationResult
    Dim bindingGroup = TryCast(value, BindingGroup)
    If bindingGroup IsNot Nothing AndAlso bindingGroup.Items.Count > 0 Then
      Dim invalidList As New List(Of FrameworkElement)

      Dim cred As Credential = TryCast(bindingGroup.Items.Item(0), Credential)
      If cred IsNot Nothing Then
        Dim err As String = "", cardNum2 As String = ""

        Dim cardNumber As String = CType(OwnerParent.FindName("CardNumber"), TextBox).Text
        Dim cardBatch As String = CType(OwnerParent.FindName("CardBatch"), TextBox).Text
        Dim valErrors = Credential.ValidateCardNumber(cred.Type, cred.CardFormat, cardBatch, cardNumber, err, cardNum2)

        ' If the static check returns Nothing, this step is skipped and the result is valid.
        If valErrors IsNot Nothing AndAlso valErrors.Count = 0 Then valErrors = cred.ValidateCardNumber(err, cred.CardFormat)

        If valErrors IsNot Nothing AndAlso valErrors.Count > 0 Then
          Dim errMessage As String
          ' The err text is left out of the message when either field is blank.
          If String.IsNullOrEmpty(cardNumber) Or String.IsNullOrEmpty(cardBatch) Then
            errMessage = $"{LocalizationExtension.GetEnumResource("Credential", Nothing)}: {valErrors.Item(0).Message}"
          Else
            errMessage = $"{LocalizationExtension.GetEnumResource("Credential", Nothing)}: ({err}) {valErrors.Item(0).Message}"
          End If

          Return New ValidationResult(False, errMessage)
        End If
      End If
    End If

    Return ValidationResult.ValidResult
  End Function
End Class
