' Declares the state of a transaction report page: the current report, tables of door readers and
' searched credentials, a list of transaction types, one Boolean flag per category, and a timer
' with a manual-search flag.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Global Variables"

    Private CurrentReport As TransactionReport
    Private DoorReaders As DataTable
    Private SearchedReportCredentials As DataTable
    Private TransactionTypes As List(Of TransTypes)

    ''' <summary>
    ''' Each of these flags starts False as a Boolean field default.
    ''' </summary>
    Private UpdatingTransactions As Boolean
    ''' <summary>
    ''' Being ReadOnly, this flag can change only in a constructor, unlike the flags around it.
    ''' </summary>
    Private ReadOnly UpdatingPeople As Boolean
    Private UpdatingCredentials As Boolean
    Private UpdatingPanels As Boolean
    Private UpdatingDoors As Boolean
    Private UpdatingEPlexDoors As Boolean
    Private UpdatingBestDoors As Boolean
    Private UpdatingAuxiliaryOutputs As Boolean
    Private UpdatingInputs As Boolean
    Private UpdatingIOCBs As Boolean
    Private UpdatingFloors As Boolean
    Private UpdatingElevatorCabs As Boolean
    Private UpdatingPartitions As Boolean
    Private UpdatingAreas As Boolean
    Private UpdatingZones As Boolean
    Private UpdatingSchedules As Boolean
    Private UpdatingSites As Boolean
    Private UpdatingCommonOptionalFields As Boolean

    ''' <summary>
    ''' WithEvents lets methods handle this timer's events through Handles clauses. Timer resolves
    ''' to System.Timers.Timer from the imports.
    ''' </summary>
    Protected WithEvents WaitTimer As Timer
    Private ManualSearch As Boolean

#End Region

End Class
