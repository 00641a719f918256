' Exposes shared functions that Telerik Reporting expressions can call, registered by
' FunctionAttribute under the "My" namespace, to turn raw report values into display text. Most of
' them look text up through GetResource or GetEnumResource and place report values around the
' result. ConvertDateFromUTCDate is the exception and only shifts a UTC value into local time. The
' functions keep no state, so a report can call them in any order.
Imports System.ComponentModel
Imports Telerik.Reporting.Expressions

Public NotInheritable Class LocalizationFunctions

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns localized string")>
    Public Shared Function Localize([field] As String) As String
        ' Blank or whitespace input gives an empty string, so no lookup is attempted.
        If String.IsNullOrWhiteSpace([field]) Then Return String.Empty

        Dim result = GetResource([field])

        ' When the lookup gives Nothing, the key itself is shown. Report text then never comes out
        ' blank just because a translation is missing.
        If result Is Nothing Then result = [field]

        Return result
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns localized field name and field value")>
    Public Shared Function Localize(fieldName As String, [field] As String) As String
        If String.IsNullOrWhiteSpace([field]) Then Return String.Empty

        ' Blank values suppress the whole label. For example, ("Name", "Bob") gives "<lookup of
        ' Name>: Bob". A Nothing lookup is formatted as an empty string, giving ": Bob".
        Return String.Format("{0}: {1}", GetResource(fieldName), [field])
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns Aurora version")>
    Public Shared Function SoftwareVersion() As String
        ' The "Version" resource is used as the composite format string, and the assembly version
        ' fills placeholder {0}.
        Return String.Format(GetResource("Version"), FileAttributes.AssemblyVersion)
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns page number of pages")>
    Public Shared Function ReportPages(pageNumber As Integer, numberOfPages As Integer) As String
        ' For example, (3, 10) gives "3 <of1 text> 10", with single spaces between the parts.
        Return String.Format("{0} {1} {2}", pageNumber, GetResource("of1"), numberOfPages)
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns active or inactive")>
    Public Shared Function ActiveInactive([field] As Boolean) As String
        If [field] Then
            Return GetResource("Active")
        Else
            Return GetResource("Inactive")
        End If
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns date converted from UTC time")>
    Public Shared Function ConvertDateFromUTCDate([field] As Object) As String
        If [field] IsNot Nothing Then
            ' SpecifyKind marks the value as UTC, because ConvertTimeFromUtc throws for a value
            ' whose Kind is Local. CStr then formats the local time with the current culture.
            Return CStr(TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(CDate([field]), DateTimeKind.Utc), TimeZoneInfo.Local))
        Else
            Return Nothing
        End If
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns reader direction: In, Out or Unknown")>
    Public Shared Function DirectionInOutUnknown([field] As Object) As String
        If [field] Is Nothing Then
            Return GetEnumResource("Unknown")
        ElseIf [field] = 1 Then
            Return GetEnumResource("Out")
        Else
            Return GetEnumResource("In1")
        End If
    End Function

    <Telerik.Reporting.Expressions.FunctionAttribute(Category:="My Functions", [Namespace]:="My", Description:="Returns localized transaction type")>
    Public Shared Function TransactionType([field] As Integer) As String
        Dim result As String = GetEnumResource(CType([field], Enums.TransactionType))

        ' Long names are capped at 45 characters: 42 kept plus "...". A 50-character name becomes
        ' 45 characters, while one of exactly 45 is left as it is.
        If result.Length > 45 Then
            result = result.Substring(0, 42) + "..."
        End If

        Return result
    End Function
End Class
