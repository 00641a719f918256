Namespace Enums
Public Enum ImageType
    Photo
    Device
    BusinessCard
    ID
    Template
    Background
    PersonImage
    DeviceStatus
    Card
    DriversLicense
    Other
End Enum
End Namespace
