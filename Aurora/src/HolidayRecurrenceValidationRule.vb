' Validates a whole binding group that edits a Holiday. In the year-day recurrence mode, it reads
' the pending RecurrenceWeek, RecurrenceDay and RecurrenceMonth values and rejects them when the
' Holiday's ValidateRecurrencePattern check fails. Any other input, any other mode, and values the
' group cannot supply all pass.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.ResourceTools

Public Class HolidayRecurrenceValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As CultureInfo) As ValidationResult
        Dim bindingGroup As BindingGroup = TryCast(value, BindingGroup)

        If (bindingGroup IsNot Nothing AndAlso bindingGroup.Items.Count > 0) Then
            Dim holiday As Holiday = TryCast(bindingGroup.Items(0), Holiday)

            If (holiday IsNot Nothing) Then
                If (holiday.RecurrenceMode = Enums.HolidayRecurrenceMode.YearDay) Then
                    Try
                        ' BindingGroup.GetValue returns the proposed values from the group's
                        ' bindings, not the committed ones. This lets the check see the user's
                        ' edits before they reach the Holiday.
                        Dim recurrenceWeek As Int32 = CInt(bindingGroup.GetValue(holiday, "RecurrenceWeek"))
                        Dim recurrenceDay As FirstDayOfWeek = CType(CInt(bindingGroup.GetValue(holiday, "RecurrenceDay")), FirstDayOfWeek)
                        Dim recurrenceMonth As Int32 = CInt(bindingGroup.GetValue(holiday, "RecurrenceMonth"))

                        If (Not holiday.ValidateRecurrencePattern(recurrenceWeek, recurrenceDay, recurrenceMonth)) Then
                            ' Returning False blocks the group's commit and shows the localized
                            ' message looked up by resource key.
                            Return New ValidationResult(False, LocalizationExtension.GetResource("HolidayWithThisDateExists", Nothing))
                        End If
                    Catch ex As ValueUnavailableException
                        ' To handle when calendar selects a certain month (no need to raise property changed for RecurrenceWeek and RecurrenceDay to update)
                    End Try
                End If
            End If
        End If

        Return New ValidationResult(True, Nothing)
    End Function
End Class
