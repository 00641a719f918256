Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

Public Class Sound
    Inherits UniqueBase
    Implements IComparable(Of Sound)


#Region " Event Args "
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly SoundEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Sound")
#End Region

#Region " Custom Events "
    Public Shared Event SoundStarted()
    Public Shared Event SoundStopped()
    ''' <summary>
    ''' Raised when a Sound is removed from the system
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event SoundRejectedEvent(item As Sound)
#End Region

#Region " Deleting / Saving Field "
    'place holder saving field to be set by sound module
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
#End Region

#Region " Validation Contexts "
    Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private SoundValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Sound"}
#End Region

#Region " Constructors "
    Protected Friend Sub New(row As DataRow, parentSite As Site)
        MyBase.New(row, parentSite)
        Me.Parent = parentSite
        Parent = parentSite

        AddHandler Valvivio.DAL.Sound.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler

    End Sub

    Protected Friend Sub New(parentSite As Site, Optional soundName As String = Nothing)
        MyBase.New(DAL.Sound.Create, parentSite)
        Me._row("Site_ID") = parentSite.ID
        If String.IsNullOrWhiteSpace(soundName) Then
            Me.Name = String.Format("{0} # {1}", Utils.GetResource("Sound"), parentSite.Sounds.Count + 1)
        Else
            Me.Name = soundName
        End If
        AddHandler Valvivio.DAL.Sound.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub


#End Region

#Region " Properties "
    ''' <summary>
    ''' The alias of this sound. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Name() As String
        Get
            Return _row("Name").ToString()
        End Get
        Set(ByVal Value As String)
            Validator.ValidateProperty(Value, NameValidationContext)
            Me._propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
            _row("Name") = Value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    <Required(ErrorMessageResourceName:="RequiredSound", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Sound() As Byte()
        Get
            Return CType(_row("Contents"), Byte())
        End Get
        Private Set(ByVal Value As Byte())
            Validator.ValidateProperty(Value, SoundValidationContext)
            Me._propertyHistory.Add("Sound", Value, Me, False, "", False, Nothing)
            _row("Contents") = Value
            OnPropertyChanged(SoundEventArgs)
        End Set
    End Property

#End Region

#Region " Indexers "
    ''' <summary>
    ''' Retreives a validaiton message if the given property is invalid
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim message As String = String.Empty

            Select Case propertyName
                Case "Name", "Sound"
                    Try
                        Dim results As New List(Of ValidationResult)()
                        Dim context = New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName
                        Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, results)
                        If results.Count > 0 Then
                            Dim compositeResults As New System.Text.StringBuilder()
                            For Each result As ValidationResult In results
                                compositeResults.AppendLine(result.ErrorMessage)
                            Next
                            message = compositeResults.ToString()
                        End If
                    Catch ex As ArgumentException
                    End Try
                Case Else
                    message = MyBase.Item(propertyName)
            End Select

            Return message
        End Get
    End Property

#End Region

#Region " ReadOnly Properties "
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property
#End Region

#Region " Methods "
    Public Sub LoadSound(path As String)
        Dim fs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim soundBytes(fs.Length() - 1) As Byte
        fs.Read(soundBytes, 0, fs.Length)
        Sound = soundBytes
        fs.Close()
    End Sub

    Public Sub Play()
        If Sound IsNot Nothing Then
            Try
                My.Computer.Audio.Play(Sound, AudioPlayMode.BackgroundLoop)
                RaiseEvent SoundStarted()
            Catch ex As InvalidOperationException
                Throw New InvalidOperationException()
            End Try
        End If
    End Sub

    Public Sub [Stop]()
        My.Computer.Audio.Stop()
        RaiseEvent SoundStopped()
    End Sub

    Friend Overrides Sub PreSave()
        MyBase.PreSave()

        Valvivio.DAL.Sound.Add(_row)

    End Sub


    Protected Friend Overrides Sub Delete()

        'Add System Transaction to the Database
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, CType(Parent, Site), String.Empty, String.Empty)
        End If

        Valvivio.DAL.Sound.Delete(_row)

    End Sub

    Friend Shadows Sub Save(ByVal transaction As DbTransaction)
        Dim saveTransactionType As SystemTransactionType = Nothing
        If _row.RowState = DataRowState.Detached Then
            saveTransactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            saveTransactionType = SystemTransactionType.Deleted
        Else
            saveTransactionType = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
        End If

        Valvivio.DAL.Sound.Save(_row, transaction)

        'flush any saved System Transaction
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            ' Create a new system transaction
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(saveTransactionType, New List(Of Object) From {Me}, _propertyHistory, CType(Parent, Site), "", "")

            ' Save the System Transaction
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Shadows Sub AcceptChanges()

        Valvivio.DAL.Sound.AcceptChanges(_row)

        _propertyHistory.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As System.Int64)
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()

        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then
                RaiseEvent SoundRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If

        End If

        _propertyHistory.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

    End Sub

    Public Function IsAssigned() As Boolean

        Return DAL.Sound.IsAssigned(Me.ID)

    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function


    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        If Equals(row("ID"), ID) Then
            Me._row.Table.Rows.Remove(Me._row)
            Me._row = row
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(SoundEventArgs)
    End Sub

#End Region


#Region " Interface Implementations "
    Public Function CompareTo(other As Sound) As Integer Implements IComparable(Of Sound).CompareTo
        Return String.Compare(Name, other.Name)
    End Function

#End Region
End Class
