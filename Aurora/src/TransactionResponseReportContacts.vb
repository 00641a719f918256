''' <summary>
''' One contact row for the report, holding a person's value for one optional field. The person's
''' common fields are searched first, then the enrolled site that matches the instruction site.
''' </summary>
Friend Class TransactionResponseReportContacts

    Public ReadOnly Property PersonID() As Guid
    Public ReadOnly Property InstructionSite() As Site
    Public ReadOnly Property OptionalFieldName() As String
    Public ReadOnly Property OptionalFieldValue() As String

    Public Sub New(person As Person, optionalField As OptionalField, site As Site)
        ' Both person and optionalField are dereferenced here, so callers must pass values that
        ' are not Nothing.
        PersonID = person.ID
        OptionalFieldName = optionalField.Name
        InstructionSite = site
        ' Stays empty when neither lookup finds a value.
        OptionalFieldValue = String.Empty

        If person IsNot Nothing AndAlso optionalField IsNot Nothing Then

            'First check the person fields for the PersonOptionalField's value
            Try
                ' A KeyNotFoundException from either lookup is treated as "no value".
                If person.CommonFields.GetPersonOptionalField(optionalField) IsNot Nothing Then
                    OptionalFieldValue = person.CommonFields.GetPersonOptionalField(optionalField).Value
                End If
            Catch ex As KeyNotFoundException
            End Try

            'check each of the person's enrolledSites for the optionalField value
            If String.IsNullOrEmpty(OptionalFieldValue) Then
                'Loop through the sites, only including same instruction site & personOptionalValues
                For Each enrolledSite In person.EnrolledSites

                    Try
                        ' Without an instruction site, the site-level lookup is skipped.
                        If Me.InstructionSite IsNot Nothing Then
                            ' Sites match by reference identity, not by ID.
                            If enrolledSite.Site Is Me.InstructionSite Then
                                If enrolledSite.SiteFields.GetPersonOptionalField(optionalField) IsNot Nothing Then
                                    Me.OptionalFieldValue = enrolledSite.SiteFields.GetPersonOptionalField(optionalField).Value
                                    ' The first matching site wins.
                                    Exit For
                                End If
                            End If
                        End If
                    Catch ex As KeyNotFoundException
                    End Try
                Next
            End If
        End If
    End Sub

End Class
