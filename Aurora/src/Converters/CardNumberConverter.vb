Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Keeps the last card number seen, so ConvertBack rebuilds the full number from that value.
    ''' Convert must run on the same instance before an edit.
    ''' </summary>
    Public Class CardNumberConverter : Implements IValueConverter
        'we need to keep the original Card number in memory 
        'so that when the back conversion is done, we can compare the old and the new card numbers and change that part will the new info
        'cardnumber formatting is done by creating different text boxes for the different parts of the card number
        'the xaml for this can be seen in SharedResources Style
        Private _originalCardNumber As String = String.Empty
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            'takes value (the string repesentation of the full cardnumber)
            'return the part of the string that is asked for byt the parameter
            _originalCardNumber = If(value Is Nothing, String.Empty, DirectCast(value, String))
            ' Dots are removed before splitting on the dash. For example, ".12-53", the form
            ' ConvertBack writes, splits into "12" and "53".
            Dim splitCardNum As String() = _originalCardNumber.Replace(".", String.Empty).Split("-")

            ' This ensures the BackConversion at minimum can process a null populated string
            If _originalCardNumber <> String.Empty Then
                'if we get 12.0-53 then we want either 12 or 53 depending on what is asked for
                Select Case CStr(parameter)
                    ' Without a dash, the whole string is the card number.
                    Case "CardNumber"
                        'this means the card number is in the form 12.0-53
                        If splitCardNum.Length > 1 Then
                            Return splitCardNum(1)
                        ElseIf splitCardNum.Length > 0 Then
                            Return splitCardNum(0)
                        Else
                            Return String.Empty
                        End If

                    ' A batch exists only when there is a dash.
                    Case "CardBatch"
                        'they ask just for the batch and if it exists return it, if not return an empty string
                        If splitCardNum.Length > 1 Then
                            Return splitCardNum(0)
                        End If
                        Return String.Empty
                    ' Any other parameter gets the full value, unsplit.
                    Case Else
                        'We might have a split point that does not use - or . 
                        'such as (Card * Batch)
                        Return value
                End Select
            End If
            ' An empty or Nothing value is returned unchanged.
            Return value
        End Function
        ''' <summary>
        ''' The edited part comes from the new value and the other part from the stored number. For
        ''' example, with ".12-53", editing CardNumber to "77" gives ".12-77", and clearing
        ''' CardBatch gives ".53".
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            'Save a copy of the original card number to work with
            Dim lOutVal As String = _originalCardNumber
            'break out the new value assigned to the control being edited, remove special formats
            Dim splitCardNum As String() = _originalCardNumber.Replace(".", String.Empty).Split("-")
            Dim splitNewValue As String() = value.ToString().Replace(".", String.Empty).Split("-")
            Dim cardBatch = String.Empty
            Dim cardNumber = String.Empty
            Select Case CStr(parameter)
                Case "CardNumber"
                    If (splitCardNum.Length > 1) Then
                        cardBatch = splitCardNum(0)
                    ElseIf splitCardNum.Length > 0 Then
                        cardBatch = String.Empty
                    Else
                        cardBatch = String.Empty
                    End If

                    If (splitNewValue.Length > 1) Then
                        cardNumber = splitNewValue(1)
                    ElseIf splitNewValue.Length > 0 Then
                        cardNumber = splitNewValue(0)
                    Else
                        cardNumber = String.Empty
                    End If

                Case "CardBatch"
                    If (splitCardNum.Length > 1) Then
                        cardNumber = splitCardNum(1)
                    ElseIf splitCardNum.Length > 0 Then
                        cardNumber = splitCardNum(0)
                    Else
                        cardNumber = String.Empty
                    End If

                    If (splitNewValue.Length > 0) Then
                        cardBatch = splitNewValue(0)
                    Else
                        cardBatch = String.Empty
                    End If
                Case Else
                    ' Any other parameter edits the full value, unsplit.
                    Return value
            End Select
            ' Output always starts with a dot. A dash is written only when there is a batch.
            If Not String.IsNullOrEmpty(cardBatch) Then
                lOutVal = String.Format(".{0}-{1}", cardBatch, cardNumber)
            Else
                lOutVal = String.Format(".{0}", cardNumber)
            End If
            ' Stored so that a following edit of the other part builds on this result.
            _originalCardNumber = lOutVal
            Return lOutVal
        End Function
    End Class
End Namespace
