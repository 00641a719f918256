' Declares two value types nested inside the partial Windows service class, which derives from
' ServiceBase, so other code reaches them as members of that class.
Option Explicit On
Option Infer Off

Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic

Imports System.ServiceProcess
Imports System.IO
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Net.WebRequestMethods
Imports File = System.IO.File
Imports System.Net.Sockets
Imports AuroraIntrusionComms.ValvivioAuroraIntrusionCommunications
Imports System.Data.Common

Partial Class ValvivioAuroraIntrusionCommunications
    Inherits ServiceBase

    Public Structure VALVIVIO_TIME_ZONE_INFORMATION
        Public DisplayName As String
        Public StandardName As String
    End Structure

    ''' <summary>
    ''' Because this is a structure, each assignment or list read makes a copy, so changing
    ''' CommsErrorCount or Status on a copy leaves the stored item unchanged.
    ''' </summary>
    Public Structure ICUListType
        Public ID As Guid
        Public Type As Integer
        Public AccountNumber As String
        Public Port As Integer
        Public IP As String

        Public Site_ID As Guid
        Public Name As String
        Public Number As Integer
        Public CommsErrorCount As Integer
        Public Status As Integer
    End Structure

End Class
