Imports System.Runtime.CompilerServices

Namespace HelperClasses

    ''' <summary>
    ''' ValidationHelper's checks called on the element itself (OptionalFieldSetup: Root.IsValid,
    ''' Root.RevalidateBindings).
    ''' </summary>
    Friend Module ValidationExtensions

        <Extension()>
        Public Function IsValid(ByVal element As FrameworkElement, ByVal errorMessages As List(Of String)) As Boolean
            Return ValidationHelper.IsValid(element, errorMessages)
        End Function

        <Extension()>
        Public Sub RevalidateBindings(ByVal element As DependencyObject, ByVal validationExceptions As List(Of ValvivioValidationError))
            ValidationHelper.RevalidateBindings(element, validationExceptions)
        End Sub

    End Module

End Namespace
