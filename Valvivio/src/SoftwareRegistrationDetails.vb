''' <summary>
''' Holds the identifiers, registration date, key and last-update stamp of one software registration
''' as plain nullable properties, with no logic of its own, so any of them may be unset.
''' </summary>
Friend Class SoftwareRegistrationDetails
#Region " Properties "

    Public Property RegistrationBrandID As Guid?

    Public Property RegistrationProductID As Guid?

    Public Property RegistrationVersionID As Guid?

    Public Property RegistrationAccountID As Guid?

    Public Property RegistrationID As Guid?

    Public Property RegistrantID As Guid?

    Public Property RegistrantContactID As Guid?

    Public Property RegistrantAddressID As Guid?

    Public Property OperatingSystemID As Guid?

    Public Property DateRegistered As Date?

    Public Property RegistrationKey As String

    Public Property LastUpdate As Date?

    Public Property LastUpdateBy As Guid?

#End Region

End Class
