Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' A communication server: a comms service location that panels are polled from.
''' </summary>
Public Class CommunicationServer
    Inherits UniqueBase

    Private NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

    Protected Friend Sub New()
        MyBase.New(DAL.CommunicationServer.Create)
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("CommunicationServer"), ApplicationSettings.CommunicationServers.Count + 1)
        _row("ListenPort") = 0
        _row("KeepPackageHistory") = False
        _row("OutputFilePath") = String.Empty
    End Sub

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return If(IsDBNull(_row("Name")), Nothing, CStr(_row("Name")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me)
            _row("Name") = value
            OnPropertyChanged(New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    ''' <summary>
    ''' The file that the output module of this server writes to.
    ''' </summary>
    Public Property OutputFilePath As String
        Get
            Return If(IsDBNull(_row("OutputFilePath")), String.Empty, CStr(_row("OutputFilePath")))
        End Get
        Set(value As String)
            _propertyHistory.Add("OutputFilePath", OutputFilePath, Me)
            _row("OutputFilePath") = value
            OnPropertyChanged(New PropertyChangedEventArgs("OutputFilePath"))
        End Set
    End Property

    ''' <summary>
    ''' The key length in bits, chosen as the encryption type; the key has a quarter as many hex digits.
    ''' </summary>
    Public Property EncryptionLength As Integer?
        Get
            Return If(IsDBNull(_row("EncryptionLength")), CType(Nothing, Integer?), CInt(_row("EncryptionLength")))
        End Get
        Set(value As Integer?)
            _propertyHistory.Add("EncryptionLength", EncryptionLength, Me)
            _row("EncryptionLength") = If(value.HasValue, CObj(value.Value), DBNull.Value)
            OnPropertyChanged(New PropertyChangedEventArgs("EncryptionLength"))
        End Set
    End Property

    ''' <summary>
    ''' The key in hex digits, typed or made by GenerateEncryptionKey.
    ''' </summary>
    Public Property EncryptionKey As String
        Get
            Return If(IsDBNull(_row("EncryptionKey")), String.Empty, CStr(_row("EncryptionKey")))
        End Get
        Set(value As String)
            _propertyHistory.Add("EncryptionKey", EncryptionKey, Me)
            _row("EncryptionKey") = value
            OnPropertyChanged(New PropertyChangedEventArgs("EncryptionKey"))
        End Set
    End Property

    ''' <summary>
    ''' Fills EncryptionKey with a new random key of EncryptionLength bits, in hex (a 256-bit key has
    ''' 64 digits; the column holds 64). The comms server reads both columns.
    ''' </summary>
    Public Sub GenerateEncryptionKey()
        Dim length As Integer = If(IsDBNull(_row("EncryptionLength")), 256, CInt(_row("EncryptionLength")))
        Dim bytes(Math.Max(1, Math.Min(length, 256) \ 8) - 1) As Byte
        Using generator As New Security.Cryptography.RNGCryptoServiceProvider
            generator.GetBytes(bytes)
        End Using
        _propertyHistory.Add("EncryptionKey", If(IsDBNull(_row("EncryptionKey")), String.Empty, CStr(_row("EncryptionKey"))), Me)
        _row("EncryptionKey") = String.Concat(bytes.Select(Function(b) b.ToString("X2")))
        OnPropertyChanged(New PropertyChangedEventArgs("EncryptionKey"))
    End Sub

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    ''' <summary>True when a panel is polled from this server.</summary>
    Public Function IsAssigned() As Boolean
        Return DAL.CommunicationServer.IsAssigned(ID)
    End Function

    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.CommunicationServer.Add(_row)
        If _row.RowState <> DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.CommunicationServer.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
