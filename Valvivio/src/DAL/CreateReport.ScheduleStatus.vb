' Declares a nested schedule status enum with on, off and unknown states.
Imports System.Data.SqlClient
Imports EPLEXKnownObjects
Imports Valvivio.BCL.SE.DTOObjects
Imports Valvivio.Enterprise.Configuration.Services.Common.Patch
Imports Valvivio.Modules.Reports.Logic
Imports LicenseKeyExtender

Namespace DAL
Partial Friend Class CreateReport

#Region " Schedules "

    Friend Enum ScheduleStatus
        ''' <summary>
        ''' Zero is the enum default, so an unassigned status reads as Unknown.
        ''' </summary>
        Unknown = 0
        IsOn = 1
        IsOff = 2
    End Enum

#End Region

End Class
End Namespace
