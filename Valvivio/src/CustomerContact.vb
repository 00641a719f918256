' Maps a customer contact, loaded from a DataRow through the ApplicationContact base, to and from
' the registration service's Registrant type. ToOnlineRegistrationServiceRegistrant builds an
' outgoing Registrant from the name, the address fields and a contact block.
' FromOnlineRegistrationServiceRegistrant copies a returned Registrant back onto those same
' properties.
Imports System.Data
Imports Registration.PublicRegistration.Client.NetFramework

Public Class CustomerContact
    Inherits ApplicationContact

#Region " Constructors "

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Returns contact information in a structure the RegistrantService expects
    ''' </summary>
    Public Function ToOnlineRegistrationServiceRegistrant() As Registration.PublicRegistration.Client.NetFramework.Registrant
        Dim registrant As New Registration.PublicRegistration.Client.NetFramework.Registrant
        ' Every registrant built here gets the same fixed client type, so the service receives it
        ' as the customer kind.
        registrant.ClientTypeID = New System.Nullable(Of System.Guid)(System.Guid.Parse("d5fb41bd-8538-4760-82b8-8915b8e64def")) ' Customer
        registrant.Name = Name
        registrant.Contact = ToOnlineRegistrationServiceContact()
        registrant.Address = New Registration.PublicRegistration.Client.NetFramework.Address
        registrant.Address.Street = Address
        registrant.Address.City = City
        registrant.Address.Province_State = Province
        registrant.Address.Postal_Zip = PostalCode
        registrant.Address.CountryCode = Country

        Return registrant
    End Function

    ''' <summary>
    ''' Fills class with information returned from RegistrantService
    ''' </summary>
    ''' <param name="registrant"></param>
    ''' <remarks></remarks>
    Public Sub FromOnlineRegistrationServiceRegistrant(ByVal registrant As Registration.PublicRegistration.Client.NetFramework.Registrant)
        ' A Nothing registrant leaves every property unchanged rather than clearing it.
        If registrant IsNot Nothing Then
            Name = registrant.Name
            ' Only the phone number is read back from the contact block; a missing Contact or
            ' Address leaves its properties as they were.
            If registrant.Contact IsNot Nothing Then
                PhoneNumber = registrant.Contact.Phone
            End If
            If registrant.Address IsNot Nothing Then
                Address = registrant.Address.Street
                City = registrant.Address.City
                Province = registrant.Address.Province_State
                PostalCode = registrant.Address.Postal_Zip
                Country = registrant.Address.CountryCode
            End If
        End If
    End Sub
#End Region

End Class
