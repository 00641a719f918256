' Numbers twenty-two person and account fields as consecutive values 0 to 21, running from SID and
' names through contact, address and job details to Custom and SiteID.
Namespace Enums
Public Enum ADAgentProperties
    SID = 0
    GivenName = 1
    Surname = 2
    FullName = 3
    AccountName = 4
    Email = 5
    UserPrincipalName = 6
    CredentialNumber = 7
    WorkNumber = 8
    StreetAddress = 9
    City = 10
    Province = 11
    PostalCode = 12
    Country = 13
    HomePhone = 14
    Mobile = 15
    Info = 16
    Title = 17
    Department = 18
    Company = 19
    Custom = 20
    SiteID = 21
End Enum
End Namespace
