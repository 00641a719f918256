' A user control, hosted as a window's content, that produces a new credential for a cardholder.
' It gets the credential either from the room search control's GuestCreated event or by creating
' an RFID credential in the card format chosen in the SelectCardFormatViewModel resource. Either
' path stores the credential, sets the parent window's DialogResult to True and closes it, so the
' caller reads NewCardCreated afterward. Both paths act only when the parent is a Window.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Enums

Public Class CreateBESTCardUC

    Private _cardholder As Person

    Public Property Cardholder() As Person
        Get
            Return _cardholder
        End Get
        Set(value As Person)
            ' Clearing the stored card first means NewCardCreated never returns a credential made
            ' for an earlier cardholder.
            _newCard = Nothing
            _cardholder = value
            RoomSearchCtrl.GuestPerson = value
        End Set
    End Property

    Dim _newCard As Credential
    Private _hasGSeriesLocks As Boolean

    Public ReadOnly Property NewCardCreated As Credential
        Get
            Return _newCard
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        AddHandler RoomSearchCtrl.GuestCreated, AddressOf GuestCreated
        _newCard = Nothing

        ' The door tab is shown and preselected only when the system has G-series locks; otherwise
        ' the BEST card tab starts selected.
        _hasGSeriesLocks = BestDoorGroup.SystemHasGSeriesLocks()
        If _hasGSeriesLocks Then
            CreateCardForDoorTab.Visibility = Visibility.Visible
            CreateCardForDoorTab.IsSelected = True
        Else
            CreateCardForDoorTab.Visibility = Visibility.Collapsed
            CreateBESTCardTab.IsSelected = True
        End If

    End Sub

    Private Sub GuestCreated(sender As Object, e As GuestCardEventArgs)
        If TypeOf Me.Parent Is Window Then
            _newCard = e.NewCard
            DirectCast(Me.Parent, Window).DialogResult = True
            DirectCast(Me.Parent, Window).Close()
        End If
    End Sub

    Private Sub okChoice_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf Me.Parent Is Window Then
            Try
                ' With no cardholder the dialog still closes with DialogResult True, but
                ' NewCardCreated stays Nothing.
                If Cardholder IsNot Nothing Then
                    Dim cardFormatVm As SelectCardFormatViewModel = Me.FindResource("SelectCardFormatViewModel")
                    Dim ValvivioCardFormat As CardFormat = cardFormatVm.SelectedCardFormat
                    _newCard = Cardholder.Credentials.Create(CredentialType.RFID, ValvivioCardFormat)
                End If
                DirectCast(Me.Parent, Window).DialogResult = True
                DirectCast(Me.Parent, Window).Close()
            Catch ex As ValidationException
                MessageBox.Show(ex.Message)
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    Private Sub cancelChoice_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf Me.Parent Is Window Then
            DirectCast(Me.Parent, Window).Close()
        End If
    End Sub
End Class
