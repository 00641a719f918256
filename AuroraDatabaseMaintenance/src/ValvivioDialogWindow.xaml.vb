' Password dialog: the OK button sets DialogResult to whether the trimmed text passes
' ValidatePassword. That check requires at least eight characters and at least three of four
' character classes: upper case, lower case, digit and other.
Imports System.Text.RegularExpressions

Public Class ValvivioDialogWindow

    ''' <summary>
    ''' Trimmed, so leading and trailing spaces neither count toward the length nor as special
    ''' characters.
    ''' </summary>
    Public ReadOnly Property Answer() As String
        Get
            Answer = UserPassword.Text.Trim
        End Get
    End Property

    Private Sub ValvivioDialogWindow_ContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        With UserPassword
            .SelectAll()
            .Focus()
        End With
    End Sub

    Private Sub OKDialogButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKDialogButton.Click
        'Validate Password:
        If ValidatePassword() = True Then
            ' Assigning DialogResult on a window shown with ShowDialog closes it and returns this
            ' value to the caller.
            DialogResult = True
        Else
            DialogResult = False
        End If
    End Sub

    Private Function ValidatePassword() As Boolean
        'Rules:
        '------------------
        'Minimum of 8 chars
        'At least three of the following:
        'One Upper Case
        'One Lower Case
        'One digit
        'One special char
        Dim UpperCaseRegularExpression As New Regex("[A-Z]")
        Dim LowerCaseRegularExpression As New Regex("[a-z]")
        Dim DigitRegularExpression As New Regex("[0-9]")
        ' Anything outside ASCII letters and digits counts here, including spaces inside the text
        ' and accented letters.
        Dim SpecialCharRegularExpression As New Regex("[^a-zA-Z0-9]")

        Dim ruleCounter As Integer

        'Minimum of 8 chars
        If Len(Answer) < 8 Then
            ValidatePassword = False
            Exit Function
        End If

        'One Upper Case
        If UpperCaseRegularExpression.Matches(Answer).Count >= 1 Then
            ruleCounter += +1
        End If

        'One Lower Case
        If LowerCaseRegularExpression.Matches(Answer).Count >= 1 Then
            ruleCounter += +1
        End If

        'One digit
        If DigitRegularExpression.Matches(Answer).Count >= 1 Then
            ruleCounter += +1
        End If

        'One Special Char
        If SpecialCharRegularExpression.Matches(Answer).Count >= 1 Then
            ruleCounter += +1
        End If

        ' Example: Passw0rd has 8 chars plus upper, lower and digit, so 3 rules pass; password1
        ' scores only 2 and fails.
        If ruleCounter < 3 Then
            ValidatePassword = False
        Else
            ValidatePassword = True
        End If

    End Function

End Class
