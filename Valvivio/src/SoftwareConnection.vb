' Wraps one software-connection DataRow as a bindable object. Identity and display values are
' copied from the row when the object is built, while LastSeen, LastLogIn and PrincipalName read
' the row live. A lazily created 30-second timer runs UpdateConnection as a heartbeat, which
' raises ConnectionNoLongerValid when the row is detached, more than 20 minutes stale or hit by a
' concurrency conflict. StartHeartBeat and Delete act only for the thread principal that owns the
' row, and Dispose releases the timer.
Imports System.ComponentModel
Imports System.Timers

Public Class SoftwareConnection
    Inherits Base
    Implements INotifyPropertyChanged
    Implements IEquatable(Of SoftwareConnection)

#Region "Constructors"
    ''' <summary>
    ''' The identity columns are read once here: PrincipalID, MachineName, SoftwareName and
    ''' SoftwareVersion keep these values even if the row changes later, and only
    ''' RaisePropertyChangedEvents rebuilds Name.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _principalID = CType(_row("PrincipalID"), Guid)
        ' ToString turns a DBNull machine name into an empty string instead of failing a cast.
        _machineName = _row("MachineName").ToString
        _softwareName = _row("SoftwareName")
        _softwareVersion = _row("SoftwareVersion")
        ' Joins the given name and surname with one space; String.Format writes a DBNull column as
        ' nothing, so only the other part and the space remain.
        _name = String.Format("{0} {1}", _row("GivenName"), _row("Surname"))
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised whenever UpdateConnection returns False after its detached, age or concurrency
    ''' checks; the heartbeat timer discards that return value, so this event is how timer-driven
    ''' failures reach listeners.
    ''' </summary>
    Public Event ConnectionNoLongerValid()

#End Region

#Region "Private Members"
    Private _heartbeatTimer As Timer
#End Region

#Region "Properties"
    Private ReadOnly Property HeartBeatTimer As Timer
        Get
            ' The timer is created on first access, which StartHeartBeat makes; StopHeartBeat and
            ' Dispose check the field so they never create a timer just to discard it.
            If _heartbeatTimer Is Nothing Then
                _heartbeatTimer = New Timer(30000)
                ' VB relaxed delegate conversion lets the parameterless UpdateConnection handle
                ' Elapsed, every 30000 ms (30 s) on a thread-pool thread, with its Boolean result
                ' dropped.
                AddHandler _heartbeatTimer.Elapsed, AddressOf UpdateConnection
            End If
            Return _heartbeatTimer
        End Get
    End Property

    Private _principalID As Guid
    Public ReadOnly Property PrincipalID() As Guid
        Get
            Return _principalID
        End Get
    End Property

    Private _machineName As String
    Public ReadOnly Property MachineName() As String
        Get
            Return _machineName
        End Get
    End Property

    Public ReadOnly Property LastSeen() As DateTime
        Get
            ' For a detached row, Nothing becomes DateTime.MinValue, the default Date value.
            If _row.RowState = DataRowState.Detached Then
                Return Nothing
            Else
                Return ConvertDateFromUTCDate(CDate(_row("LastSeen")))
            End If
        End Get
    End Property

    Public ReadOnly Property LastLogIn() As DateTime
        Get
            If _row.RowState = DataRowState.Detached Then
                Return Nothing
            Else
                Return ConvertDateFromUTCDate(CDate(_row("LastLogIn")))
            End If
        End Get
    End Property

    Public ReadOnly Property PrincipalName() As String
        Get
            ' A detached row reports an empty name without reading the column.
            If _row.RowState = DataRowState.Detached Then
                Return String.Empty
            Else
                Return CType(_row("PrincipalName"), String)
            End If
        End Get
    End Property
    Private _name As String
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Private _softwareVersion As String
    Public ReadOnly Property SoftwareVersion() As String
        Get
            Return _softwareVersion
        End Get
    End Property
    Private _softwareName As String
    Public ReadOnly Property SoftwareName() As String
        Get
            Return _softwareName
        End Get
    End Property

#End Region

#Region "PublicMethods"
    ''' <summary>
    ''' Checks the row, then the caller, then the age, in that order, and only then writes through
    ''' the data layer; the result is the data layer's value, or False when a check or a concurrency
    ''' conflict ends the connection.
    ''' </summary>
    Public Function UpdateConnection() As Boolean
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent ConnectionNoLongerValid()
            Return False
        End If
        ' CType throws InvalidCastException if the thread principal is not a
        ' ValvivioPrincipal.
        If Not Object.Equals(_row("PrincipalID"), CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then Throw New InvalidOperationException("You cannot execute a heartbeat for a principal that is not running in the current thread.")
        ' LastSeen comes through ConvertDateFromUTCDate and is compared with local Now: last seen
        ' 10:00 and now 10:21 gives 21 minutes, which exceeds 20 and ends the connection, while
        ' exactly 20.0 minutes still passes.
        Dim timeDifference = Now - Me.LastSeen
        If timeDifference.TotalMinutes > 20 Then
            RaiseEvent ConnectionNoLongerValid()
            Return False
        End If
        Dim value As Boolean
        ' A DBConcurrencyException is handled like expiry; any other exception propagates.
        Try
            value = DAL.SoftwareConnections.UpdateConnection(_row)
        Catch e As DBConcurrencyException
            RaiseEvent ConnectionNoLongerValid()
            value = False
        End Try
        Return value
    End Function

    Public Sub StartHeartBeat()
        ' Uses the same detached and principal checks as UpdateConnection, but a failed check
        ' throws here instead of raising ConnectionNoLongerValid.
        If _row.RowState = DataRowState.Detached Then Throw New InvalidOperationException("Cannot start heartbeat because the software connection is no longer valid")
        If Not Object.Equals(_row("PrincipalID"), CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then Throw New InvalidOperationException("You cannot execute a heartbeat for a principal that is not running in the current thread.")
        HeartBeatTimer.Start()
    End Sub

    Public Sub StopHeartBeat()
        ' Tests the field, not the property, so stopping a heartbeat that never started creates no
        ' timer.
        If _heartbeatTimer IsNot Nothing Then HeartBeatTimer.Stop()
    End Sub

    Public Shared Function GetSoftwareConnections(ByVal userID As Guid, ByVal softwareName As String) As String
        Return DAL.SoftwareConnections.GetSoftwareConnections(userID, softwareName)
    End Function
#End Region

#Region "Protected Implementation"

    Protected Friend Overrides Sub Delete()
        Delete(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
    End Sub

    Friend Overloads Sub Delete(ByVal principal As ValvivioPrincipal)
        ' A row already detached or marked deleted means removal already happened, so repeated
        ' calls do nothing.
        If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Deleted Then Exit Sub

        Try
            ' Only the owning principal removes the connection; for any other principal the method
            ' returns without error or change, and the heartbeat keeps running.
            If Object.Equals(_row("PrincipalID"), principal.ID) Then
                ' The heartbeat stops before the row is removed, so no later tick updates the
                ' removed row.
                StopHeartBeat()
                DAL.SoftwareConnections.RemoveSoftwareConnection(_row)
            End If
        Catch ex As SqlClient.SqlException
            ' These three SQL Server error numbers, like the concurrency exception below, are
            ' logged as an already-removed connection and swallowed; Throw rethrows every other
            ' SqlException unchanged.
            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                LogInfo(String.Format("Software connection was already removed for '{0}', '{1}', '{2}'", _principalID, _machineName, _softwareName))
                Exit Sub
            End If
            Throw
        Catch ex As DBConcurrencyException
            LogInfo(String.Format("Software connection was already removed for '{0}', '{1}', '{2}'", _principalID, _machineName, _softwareName))
            Exit Sub
        End Try
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        ' The base signature always throws here; callers must use the parameterless overload.
        Throw New NotImplementedException("Software Connections do not have a row version. Please use the CheckForChanges method that takes no parameters.")
    End Sub

    Protected Friend Overloads Sub CheckForChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Name is the only cached value rebuilt from the row, so notifications for the other
        ' cached properties repeat their constructor values, while LastSeen and PrincipalName
        ' reread the row.
        _name = String.Format("{0} {1}", _row("GivenName"), _row("Surname"))
        OnPropertyChanged(PrincipalIDEventArgs)
        OnPropertyChanged(MachineNameEventArgs)
        OnPropertyChanged(LastSeenEventArgs)
        OnPropertyChanged(PrincipalNameEventArgs)
        OnPropertyChanged(SoftwareVersionEventArgs)
        OnPropertyChanged(SoftwareNameEventArgs)
        OnPropertyChanged(NameEventArgs)
    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Shared ReadOnly PrincipalIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("PrincipalID")
    Protected Shared ReadOnly MachineNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("MachineName")
    Protected Shared ReadOnly LastSeenEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("LastSeen")
    Protected Shared ReadOnly PrincipalNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("PrincipalName")
    Protected Shared ReadOnly SoftwareVersionEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SoftwareVersion")
    Protected Shared ReadOnly SoftwareNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SoftwareName")
    Protected Shared ReadOnly NameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly SecurityLevelEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SecurityLevel")
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is raised inside a lambda passed to MTDispatchHelper.BeginInvoke instead of
        ' directly, and the shared args instances above are reused for every notification.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub
#End Region

#Region "IDisposable"
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is disposed once, and only on the explicit dispose path; setting the field to
        ' Nothing makes later StopHeartBeat calls skip it, and the base Dispose still runs on
        ' every call.
        If Not disposedValue Then
            If disposing Then
                If _heartbeatTimer IsNot Nothing Then
                    _heartbeatTimer.Dispose()
                    _heartbeatTimer = Nothing
                End If
            End If
        End If
        MyBase.Dispose(disposing)
        disposedValue = True
    End Sub

#End Region

#Region "IEquitable"
    ''' <summary>
    ''' Version and row contents are not compared.
    ''' </summary>
    Public Overloads Function Equals(other As SoftwareConnection) As Boolean Implements IEquatable(Of SoftwareConnection).Equals
        If other Is Nothing Then Return False
        ' Two connections are equal only when principal, software name and machine name all match,
        ' so one user running the same software on two machines gives two unequal connections; VB
        ' string = treats Nothing and an empty string as equal.
        Return _principalID = other._principalID AndAlso _softwareName = other._softwareName AndAlso _machineName = other._machineName
    End Function
#End Region

End Class
