Imports System.ComponentModel
Imports System.Windows.Forms
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' Summary description for HolidaySummarySchedules.
''' </summary>
Partial Public Class HolidaySummarySchedules
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Keeps only rows whose HolidayID, TimeZoneID and DoorID, as strings, equal the parameters;
    ''' status 2 shows green, others red.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class

''' <summary>
''' Summary description for HolidaySummaryDetails.
''' </summary>
Partial Public Class HolidaySummaryDetails
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
