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

End Class
