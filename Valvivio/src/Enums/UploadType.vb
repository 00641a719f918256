' Kinds of upload, each labelled through a localized description whose resource key matches the
' member name.
Namespace Enums
Public Enum UploadType
    ''' <summary>
    ''' Values are implicit, starting at 0 here and rising by one, so inserting a member shifts
    ''' every later value.
    ''' </summary>
    <LocalizedDescription("FullUpload", GetType(My.Resources.EnumResource))> FullUpload
    <LocalizedDescription("HardwareSettingsUpload", GetType(My.Resources.EnumResource))> HardwareSettingsUpload
    <LocalizedDescription("AllCredentialsUpload", GetType(My.Resources.EnumResource))> AllCredentialsUpload
    <LocalizedDescription("SchedulesUpload", GetType(My.Resources.EnumResource))> SchedulesUpload
    <LocalizedDescription("AllUsersUpload", GetType(My.Resources.EnumResource))> AllUsersUpload
    <LocalizedDescription("TestUpload", GetType(My.Resources.EnumResource))> TestUpload
    <LocalizedDescription("SensorReset", GetType(My.Resources.EnumResource))> SensorReset
End Enum
End Namespace
