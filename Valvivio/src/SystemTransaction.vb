Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A class that represents a transaction that occurs within a single second in the sytem.
''' </summary>
''' <remarks></remarks>
Public Class SystemTransaction
    Implements IEquatable(Of SystemTransaction), IDisposable


#Region " Fields "
    Private _ID As Guid
    Private _date As DateTime
    Private _type As SystemTransactionType
    Private _user As ValvivioPrincipal
    Private _workstation As String
    Private _site As Site
    Private _itemsInvolved As ReadOnlyCollection(Of Object)
    Private _descriptionFormat As String
    Private _objectType As String
    Private _objectTypeString As String
    Private _objectString As String

    Private _row As DataRow

    Private _itemRows As New List(Of DataRow)

#End Region

#Region " Properties "
    ''' <summary>
    ''' The ID of this SystemTransaction
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ID As Guid
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' The date and time when this SystemTransaction occured
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property [Date] As Date
        Get
            Return _date
        End Get
    End Property

    Public ReadOnly Property [Type] As SystemTransactionType
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property ObjectType() As String
        Get
            Return _objectType
        End Get
    End Property

    Public ReadOnly Property ObjectTypeString() As String
        Get
            Return _objectTypeString
        End Get
    End Property
    Public ReadOnly Property ObjectString() As String
        Get
            Return _objectString
        End Get
    End Property

    ''' <summary>
    ''' The ValvivioPrincipal that performed the System Transaction
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property User As ValvivioPrincipal
        Get
            Return _user
        End Get
    End Property

    ''' <summary>
    ''' The workstation that the System Transaction was performed on
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Workstation As String
        Get
            Return _workstation
        End Get
    End Property

    ''' <summary>
    ''' The site that this Transaction was performed on. Returns nothing if it was 
    '''     performed outside a site
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    ''' <summary>
    ''' Describes the System Transaction. This description indicates:
    ''' 
    ''' {UserName} [created/deleted/updated] {Object} {Field} from {originalValue} to {newValue}.
    ''' 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Description As String
        Get
            Return _descriptionFormat
        End Get
    End Property

    Public ReadOnly Property Item As Object
        Get
            Return ItemsInvolved(0)
        End Get
    End Property

    ''' <summary>
    ''' The ID's of the records that were created, saved or deleted in the system
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property ItemsInvolved As ReadOnlyCollection(Of Object)
        Get
            Return _itemsInvolved
        End Get
    End Property

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Create a New System Tranaction from a DataRow
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal dr As DataRow)
        MyBase.New()
        ' Insert code required on object creation below this point.
        _row = dr
        'Set Read-Only Fields
        _ID = _row("ID")
        _descriptionFormat = _row("DescriptionFormat")
        _date = Utils.ConvertDateFromUTCDate(_row("TransactionDate"))
        _type = _row("Type")
        _workstation = _row("Workstation")
        Dim typeString As String = Utils.GetResource(If(IsDBNull(_row("ObjectType")), String.Empty, _row("ObjectType")))
        _objectTypeString = typeString
        _objectType = If(IsDBNull(_row("ObjectType")), String.Empty, _row("ObjectType"))
        _objectString = If(IsDBNull(_row("ObjectString")), String.Empty, _row("ObjectString"))

        _user = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals.FirstOrDefault(Function(princ) Equals(princ.ID, _row("ValvivioPrincipal_ID")))
        If _user Is Nothing Then
            _user = DAL.ValvivioPrincipal.GetPrincipalForDisplay(_row("ValvivioPrincipal_ID"))
        End If

        Dim siteID As Guid = If(Not IsDBNull(_row("Site_ID")), _row("Site_ID"), Guid.Empty)
        If Not Equals(siteID, Guid.Empty) Then
            _site = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FirstOrDefault(Function(s) Equals(s.ID, _row("Site_ID")))
        End If
    End Sub

    ''' <summary>
    ''' Create a new System Transaction
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="descriptionFormat"></param>
    ''' <param name="itemsInvolved"></param>
    ''' <param name="site"></param>
    ''' <param name="principalID"></param>
    ''' <remarks></remarks>
    Public Sub New(type As SystemTransactionType, descriptionFormat As String, itemsInvolved As List(Of Object), Optional site As Site = Nothing, Optional ObjectName As String = "", Optional principalID As Guid? = Nothing)
        _descriptionFormat = descriptionFormat
        _objectString = If(String.IsNullOrEmpty(ObjectName), itemsInvolved(0).ToString(), ObjectName)
        If TypeOf (itemsInvolved(0)) IsNot Type Then
            _objectType = itemsInvolved(0).GetType.Name
        Else
            _objectType = CType(itemsInvolved(0), Type).Name
        End If

        'This block of code checks for something that has a number assigned to it, like a Panel, TimeZone or TimeZoneSettingsBySite.
        'It makes sure that the user sees that information in the histories.
        If _objectString = itemsInvolved(0).GetType.FullName Then
            _objectString = ""
        Else
            Dim item = itemsInvolved(0)
            If (Not TypeOf (item) Is Panel) And (Not TypeOf (item) Is TimeZone) And (Not TypeOf (item) Is TimeZoneSettingsBySite) Then
                Dim propInfos = item.GetType.GetProperties()
                Dim PropInfo = propInfos.FirstOrDefault(Function(x) x.Name = "Number")
                If PropInfo IsNot Nothing Then _objectString = String.Format("(#{0}) {1}", PropInfo.GetValue(item, Nothing), _objectString)
            End If
        End If

        If Not principalID.HasValue Then
            _row = DAL.SystemTransaction.Create(type, If(site Is Nothing, Guid.Empty, site.ID), _objectType, _objectString, _descriptionFormat)
        Else
            _row = DAL.SystemTransaction.Create(type, If(site Is Nothing, Guid.Empty, site.ID), _objectType, _objectString, _descriptionFormat, principalID.Value)
        End If

        _itemsInvolved = New ReadOnlyCollection(Of Object)(itemsInvolved)
        _ID = _row("ID")
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Save this System Transaction
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)
        DAL.SystemTransaction.Save(_row, transaction)

        'Create System Transaction Items for all items involved in this transaction
        For i As Integer = 0 To ItemsInvolved.Count - 1
            Dim ent As Base = CType(ItemsInvolved(i), Base)
            Dim itemRow As DataRow = Valvivio.DAL.SystemTransactionItems.Create(_row("ID"), ent.GetType.Name, ent.ID, i)
            DAL.SystemTransactionItems.Save(itemRow, transaction)
            Me._itemRows.Add(itemRow)
        Next

    End Sub

#Region " Private SystemTransaction Save "
    Friend Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If
        Using cn As DbConnection = DAL.Common.GetNewConnection()
            Try
                cn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
            If cn.State = ConnectionState.Open Then
                Using t As DbTransaction = cn.BeginTransaction

                    Try
                        DAL.SystemTransaction.Save(Me._row, t)
                        t.Commit()
                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        t.Rollback()
                    End Try
                End Using
            End If
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' Rejects changes made to this SystemTransaction object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges()
        If _row.RowState <> DataRowState.Detached Then
            _row.RejectChanges()
        End If
        If Me._itemRows.Count > 0 Then
            For Each itemRow In Me._itemRows
                If itemRow.RowState <> DataRowState.Detached Then
                    itemRow.RejectChanges()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Accept any changes to this item
    ''' </summary>
    ''' <remarks>Should only be called after a save to the database has occured</remarks>
    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            _row.AcceptChanges()
        End If
        If Me._itemRows.Count > 0 Then
            For Each itemRow In Me._itemRows
                If itemRow.RowState <> DataRowState.Detached Then
                    itemRow.AcceptChanges()
                End If
            Next
        End If
    End Sub

    Public Overloads Function Equals(ByVal other As SystemTransaction) As Boolean Implements System.IEquatable(Of SystemTransaction).Equals
        If other Is Nothing Then
            Return False
        End If

        Return Equals(Me.ID, other.ID)
    End Function

    Public Shared Function InsertNew(type As Integer, objectType As Enums.ObjectType, Optional ByRef logID As Guid = Nothing, Optional siteID As Guid = Nothing, Optional transactionDate As Date = Nothing, Optional userID As Guid = Nothing, Optional workStation As String = Nothing, Optional descriptionFormat As String = Nothing, Optional objectString As String = Nothing) As Integer
        Return DAL.SystemTransaction.InsertNew(type, objectType, logID, siteID, transactionDate, userID, workStation, descriptionFormat, objectString)
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me._user = Nothing
                Me._site = Nothing
                Me._itemsInvolved = Nothing
                Me._row.Table.Dispose()
                Me._row = Nothing
                _itemRows.Clear()
                _itemRows = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#End Region

End Class
