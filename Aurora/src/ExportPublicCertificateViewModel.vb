Imports Microsoft.Win32
Imports Valvivio.Commands

''' <summary>
''' The certificate export dialog (ApplicationUtilities): the file the certificate is written to,
''' chosen with Browse; Close confirms (DialogResult True), Cancel drops it.
''' </summary>
Friend Class ExportPublicCertificateViewModel
    Inherits DialogViewModel

    ''' <summary>The dialog window; its DialogResult is set when the dialog closes.</summary>
    Public Property ParentVisual As Window
        Get
            Return TryCast(Parent, Window)
        End Get
        Set(value As Window)
            Parent = value
        End Set
    End Property

    Public Property FilePath As String

    Public Property Browse As RelayCommand = New RelayCommand(Sub() BrowseChoice())

    Protected Overridable ReadOnly Property FileFilter As String
        Get
            Return "Certificate (*.cer)|*.cer|*.*|*.*"
        End Get
    End Property

    Private Sub BrowseChoice()
        Dim dialog As New SaveFileDialog With {.Filter = FileFilter, .FileName = FilePath}
        If dialog.ShowDialog(ParentVisual) = True Then FilePath = dialog.FileName
    End Sub

End Class
