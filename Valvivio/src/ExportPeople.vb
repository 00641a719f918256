' Checks that the caller may export people and that the export settings are valid, then passes the
' request to the data layer, which returns a table or data set. The settings object's own
' GetExportDataSet calls the shared method, so both entry points run the same checks. The
' formatting helpers each put a leading comma before their value, so an export line is built by
' appending one cell after another. ProcessOptionalFieldExport uses these conventions to add one
' cell for each configured optional field, with common fields before site fields.
Imports System.Security
Imports System.Text

Public Class ExportPeople

    Public Sub New()

    End Sub

    Public Shared Function GetPeopleForExport(ByVal psc As PersonSearchCriteria) As DataTable
        ' The caller must hold Master or Administrator and must also hold CanExport. If either
        ' test fails, a SecurityException with no message is thrown before any argument is
        ' checked.
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") OrElse Not ValvivioPrincipal.PrincipalIsInRole("CanExport") Then
            Throw New SecurityException()
        End If

        If psc Is Nothing Then
            Throw New ArgumentException("Please provide a person search criteria", "Person search criteria")
        End If

        ' A site is required unless NoSite is set. Without NoSite, a missing WorkingSite is
        ' rejected here before the data layer is called.
        If Not psc.NoSite AndAlso psc.WorkingSite = Nothing Then
            Throw New ArgumentException("Please select a site", "Person search criteria")
        End If

        Return DAL.ExportPeople.GetPeopleForExport(psc)
    End Function

    Public Shared Function GetExportDataSet(ByVal exportSettings As ExportPeopleSettings) As DataSet
        ' These are the same role rules as GetPeopleForExport. Failures in the checks that follow
        ' raise InvalidOperationException, not ArgumentException.
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") OrElse Not ValvivioPrincipal.PrincipalIsInRole("CanExport") Then
            Throw New SecurityException()
        End If

        If exportSettings Is Nothing Then
            Throw New InvalidOperationException("Please provided the export people settings")
        End If

        ' Setting NoSite allows the export to run with no ExportSite at all.
        If Not exportSettings.NoSite AndAlso exportSettings.ExportSite Is Nothing Then
            Throw New InvalidOperationException("You must specify the site you are exporting the people from.")
        End If

        'here we are dealing with permissions access to optional fields. If the user can view them they should be able to export the values too
        If exportSettings.IncludeSiteOptionalFields OrElse exportSettings.IncludeCommonOptionalFields Then
            If Not ValvivioPrincipal.PrincipalIsInRole("View-OptionalFieldValues") Then
                Throw New InvalidOperationException("You are not permitted to view optional field information: you cannot export it")
            End If
        End If

        'here we are dealing with permissions access to credentials. If the user can view them they should be able to export the
        If exportSettings.IncludeCredentials Then
            If Not ValvivioPrincipal.PrincipalIsInRole("View-Credentials") Then
                Throw New InvalidOperationException("You are not permitted to view credential information: you cannot export it")
            End If
        End If

        ' Every gate has passed at this point, including the extra role checks for optional fields
        ' and credentials that apply only when those sections are requested.
        Return DAL.ExportPeople.GetExportDataSet(exportSettings)
    End Function

    ''' <summary>
    ''' The value is wrapped in double quotes and each inner quote is doubled. For example, say "hi"
    ''' becomes ,"say ""hi""". The leading comma separates it from the previous cell.
    ''' </summary>
    Private Shared Function FormatExportString(ByVal exportValue As String) As String
        Return String.Format(",""{0}""", exportValue.Replace("""", """"""))
    End Function

    ''' <summary>
    ''' Only the exact string "True" gives the localized Yes resource. "False", "true", an empty
    ''' string or any other text gives No.
    ''' </summary>
    Private Shared Function FormatExportBoolean(ByVal exportValue As String) As String
        If exportValue = "True" Then
            Return String.Format(",{0}", Utils.GetResource("Yes"))
        End If

        Return String.Format(",{0}", Utils.GetResource("No"))
    End Function

    ''' <summary>
    ''' The value is appended as it is, after the comma, with no quoting or escaping, unlike
    ''' FormatExportString.
    ''' </summary>
    Private Shared Function FormatExport(ByVal exportValue As String) As String
        Return String.Format(",{0}", exportValue)
    End Function

    ''' <summary>
    ''' Each configured optional field adds exactly one cell, so every row gets the same number of
    ''' cells. When paddRow is True, or when the value table has no rows, every field gets an empty
    ''' cell. Otherwise each field gets its quoted value or an empty cell.
    ''' </summary>
    Private Shared Sub ProcessOptionalFieldExport(ByVal personID As Guid, ByVal exportSettings As ExportPeopleSettings, ByVal commonOptionalFieldsTable As DataTable, ByVal siteOptionalFieldsTable As DataTable, ByVal exportLine As StringBuilder, ByVal paddRow As Boolean)
        If exportSettings.IncludeCommonOptionalFields Then
            If Not exportSettings.CommonOptionalFields Is Nothing AndAlso exportSettings.CommonOptionalFields.Count > 0 Then
                If commonOptionalFieldsTable.Rows.Count > 0 Then
                    If paddRow = True Then
                        For Each commonOptionalField As OptionalField In exportSettings.CommonOptionalFields
                            exportLine.Append(",")
                        Next

                    Else
                        For Each commonOptionalField As OptionalField In exportSettings.CommonOptionalFields
                            Dim valueFound As Boolean = False
                            ' The filter matches rows for this person and this field. Only the
                            ' first matching row is used, because of Exit For. For example, with
                            ' three fields and a value only for the second, the output is ,,"v",
                            For Each commonOptionalFieldsValuesRow As DataRow In commonOptionalFieldsTable.Select(String.Format("Person_ID='{0}' And OptionalField_ID='{1}'", personID, commonOptionalField.ID))
                                valueFound = True
                                exportLine.Append(FormatExportString(commonOptionalFieldsValuesRow.Item("Value").ToString))
                                Exit For
                            Next

                            ' No matching row means the person has no value for this field, so a
                            ' bare comma keeps the later cells in their columns.
                            If valueFound = False Then
                                exportLine.Append(",")
                            End If
                        Next

                    End If
                Else
                    For Each commonOptionalField As OptionalField In exportSettings.CommonOptionalFields
                        exportLine.Append(",")
                    Next

                End If
            End If
        End If

        ' The site section tests in a different order. It checks that the list exists, then that
        ' the table has rows, and only then that the list is non-empty. An empty list adds nothing
        ' in either branch.
        If exportSettings.IncludeSiteOptionalFields Then
            If Not exportSettings.SiteOptionalFields Is Nothing Then
                If siteOptionalFieldsTable.Rows.Count > 0 Then
                    If exportSettings.SiteOptionalFields.Count > 0 Then
                        If paddRow = True Then
                            For Each siteOptionalField As OptionalField In exportSettings.SiteOptionalFields
                                exportLine.Append(",")
                            Next

                        Else
                            For Each siteOptionalField As OptionalField In exportSettings.SiteOptionalFields
                                Dim valueFound As Boolean = False
                                For Each siteOptionalFieldsValuesRow As DataRow In siteOptionalFieldsTable.Select(String.Format("Person_ID='{0}' And OptionalField_ID='{1}'", personID, siteOptionalField.ID))
                                    valueFound = True
                                    exportLine.Append(FormatExportString(siteOptionalFieldsValuesRow.Item("Value").ToString()))
                                    Exit For
                                Next

                                If valueFound = False Then
                                    exportLine.Append(",")
                                End If
                            Next

                        End If
                    End If
                Else
                    For Each siteOptionalField As OptionalField In exportSettings.SiteOptionalFields
                        exportLine.Append(",")
                    Next

                End If
            End If
        End If
    End Sub

End Class

''' <summary>
''' Marked Serializable so a whole settings instance can be serialized, for example to be stored or
''' passed between layers.
''' </summary>
<Serializable()>
Public Class ExportPeopleSettings
    ''' <summary>
    ''' This list is created empty by the constructor, so callers can add IDs without a Nothing
    ''' check.
    ''' </summary>
    Public Property PeopleIDs() As List(Of Guid)
    Public Property ExportSite() As Site
    Public Property NoSite() As Boolean

    Public Property IncludePersonMiddleName() As Boolean
    Public Property IncludePersonType() As Boolean
    Public Property IncludePersonActive() As Boolean
    Public Property IncludeCustomPersonID() As Boolean
    Public Property IncludePersonExtendedEntry() As Boolean
    Public Property IncludePersonEmail() As Boolean
    Public Property IncludePersonPictures() As Boolean

    Public Property IncludeCredentials() As Boolean
    Public Property IncludeCredentialNumber() As Boolean
    Public Property IncludeCredentialPIN() As Boolean
    Public Property IncludeCredentialDescription() As Boolean
    Public Property IncludeCredentialType() As Boolean
    Public Property IncludeCredentialGroups() As Boolean
    Public Property IncludeCredentialActive() As Boolean
    Public Property IncludeCredentialHasLockdown() As Boolean
    Public Property IncludeCredentialIsTemporary() As Boolean
    Public Property IncludeCredentialLimitedUses() As Boolean
    Public Property IncludeCredentialValidFrom() As Boolean
    Public Property IncludeCredentialValidTo() As Boolean

    Public Property IncludeCommonOptionalFields() As Boolean
    Public Property CommonOptionalFields() As List(Of OptionalField)
    Public Property IncludeSiteOptionalFields() As Boolean
    Public Property SiteOptionalFields() As List(Of OptionalField)

    ''' <summary>
    ''' Both counters start at 0 and are not changed anywhere in this class.
    ''' </summary>
    Public Property PersonColumnsNo() As Integer = 0
    Public Property CredentialColumnsNo() As Integer = 0
    Public Property PhotoPath() As String

    ''' <summary>
    ''' When this runs, both Include flags still hold their default False. So CommonOptionalFields
    ''' and SiteOptionalFields stay Nothing until a caller assigns them, and
    ''' ProcessOptionalFieldExport checks for that.
    ''' </summary>
    Public Sub New()
        PeopleIDs = New List(Of Guid)
        If IncludeCommonOptionalFields Then
            CommonOptionalFields = New List(Of OptionalField)
        End If
        If IncludeSiteOptionalFields Then
            SiteOptionalFields = New List(Of OptionalField)
        End If
    End Sub

    ''' <summary>
    ''' A shortcut that passes this instance to the shared method, so the same role and settings
    ''' checks apply.
    ''' </summary>
    Public Function GetExportDataSet() As DataSet
        Return ExportPeople.GetExportDataSet(Me)
    End Function

End Class
