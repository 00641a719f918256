Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The elevator destination dispatch settings of a site: the address of its API, the client
''' certificate the requests are sent with, and the identity type of the credentials sent to it.
''' </summary>
Public Class JalvaroSettingsBySite
    Inherits UniqueBase

    Private _certificate As X509Certificate2
    Private _savedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Public Property APIUrl As String
        Get
            Return CStr(Value("APIUrl"))
        End Get
        Set(value As String)
            _propertyHistory.Add("APIUrl", APIUrl, Me)
            _row("APIUrl") = If(value, CObj(DBNull.Value))
            OnPropertyChanged(New PropertyChangedEventArgs("APIUrl"))
        End Set
    End Property

    ''' <summary>The certificate file (PKCS#12 or PEM).</summary>
    Public Property CertificateData As Byte()
        Get
            Return CType(Value("CertificateData"), Byte())
        End Get
        Set(value As Byte())
            _propertyHistory.Add("CertificateData", CertificateData, Me, False, "Certificate", False)
            _row("CertificateData") = If(value, CObj(DBNull.Value))
            _certificate = Nothing
            OnPropertyChanged(New PropertyChangedEventArgs("CertificateData"))
            OnPropertyChanged(New PropertyChangedEventArgs("Certificate"))
        End Set
    End Property

    ''' <summary>The certificate read from CertificateData; Nothing when there is none or it cannot be read.</summary>
    Public ReadOnly Property Certificate As X509Certificate2
        Get
            If _certificate Is Nothing AndAlso CertificateData IsNot Nothing AndAlso CertificateData.Length > 0 Then
                Try
                    _certificate = New X509Certificate2(CertificateData)
                Catch ex As Security.Cryptography.CryptographicException
                    _certificate = Nothing
                End Try
            End If
            Return _certificate
        End Get
    End Property

    ''' <summary>The identity type the credentials of this site are sent as.</summary>
    Public Property CredentialIdentity As Jalvaro.Enums.IdentityType
        Get
            Return CType(CInt(If(Value("CredentialIdentity"), 0)), Jalvaro.Enums.IdentityType)
        End Get
        Set(value As Jalvaro.Enums.IdentityType)
            _propertyHistory.Add("CredentialIdentity", CredentialIdentity, Me)
            _row("CredentialIdentity") = CInt(value)
            OnPropertyChanged(New PropertyChangedEventArgs("CredentialIdentity"))
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        If _row.RowState = DataRowState.Detached Then DAL.JalvaroSettingsBySite.Add(_row)
        DAL.JalvaroSettingsBySite.Save(_row, transaction)
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site))
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.JalvaroSettingsBySite.AcceptChanges(_row)
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _propertyHistory.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _certificate = Nothing
        _propertyHistory.Clear()
        RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.JalvaroSettingsBySite.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            _certificate = Nothing
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Saves the settings in a transaction of their own; a row changed by someone else since it was
    ''' read raises ValvivioConcurrencyException.
    ''' </summary>
    Public Sub Save()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException()
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch dbx As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using
        AcceptChanges()
    End Sub

    ''' <summary>Reloads the settings of the site; keepChanges keeps the unsaved edits.</summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim previousVersion As Long = OriginalRowVersion
        DAL.JalvaroSettingsBySite.Populate(Parent.ID, keepChanges)
        CheckForChanges(previousVersion)
    End Sub

    ''' <summary>True when the API answers that it is available; a failed request throws.</summary>
    Public Function CheckAvailability() As Boolean
        Return Jalvaro.Endpoints.Availability(Me).availability
    End Function

    ''' <summary>
    ''' Adds the access templates of the API that the site does not hold yet (matched by name) to the
    ''' site's JalvaroAccessTemplates and saves them.
    ''' </summary>
    Public Sub GetJalvaroAccessTemplates()
        Dim site = CType(Parent, Site)
        Dim known = site.JalvaroAccessTemplates.Select(Function(t) t.Name).ToList()
        Dim added As New List(Of JalvaroAccessTemplate)
        Dim rows As New List(Of DataRow)
        For Each dto In Jalvaro.Endpoints.AccessTemplate(Me)
            If String.IsNullOrEmpty(dto.name) OrElse known.Contains(dto.name) Then Continue For
            Dim row As DataRow = DAL.JalvaroAccessTemplate.Create()
            row("Site_ID") = site.ID
            row("Name") = dto.name
            DAL.JalvaroAccessTemplate.Add(row)
            Dim template As New JalvaroAccessTemplate(row, site)
            template.PreSave()
            added.Add(template)
            rows.Add(row)
            known.Add(dto.name)
        Next
        If added.Count = 0 Then Return
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction()
                DAL.JalvaroAccessTemplate.Save(rows.ToArray(), transaction)
                transaction.Commit()
            End Using
        End Using
        DAL.JalvaroAccessTemplate.AcceptChanges(rows.ToArray())
        For Each template In added
            site.JalvaroAccessTemplates.Add(template)
        Next
    End Sub

    ''' <summary>The IDs of the access objects (lifts, floors, zones) the API lists.</summary>
    Public Function GetJalvaroAccessObjects() As List(Of String)
        Return Jalvaro.Endpoints.AccessObject(Me).Select(Function(o) o.id).ToList()
    End Function

    ''' <summary>Sends every person of the site to the API.</summary>
    Public Sub SendAllPeople()
        Jalvaro.Endpoints.SendAllPeople(Me)
    End Sub

End Class
