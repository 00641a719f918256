Namespace Enums
''' <summary>The kind of a logging filter's time zone mode (LoggingSettings.Type).</summary>
Public Enum LoggingFilterType
    Standard = 0
End Enum
End Namespace
