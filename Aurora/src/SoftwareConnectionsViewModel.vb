' Exposes a collection view over a SoftwareConnectionsList that is built on first read and then
' reused.
Imports System.ComponentModel
Imports System.Windows.Data

Friend Class SoftwareConnectionsViewModel
    Public Property Title

    Private _softwareConnectionsCVS As CollectionViewSource
    Public ReadOnly Property SoftwareConnectionsCVS As ICollectionView
        Get
            ' The source is built only once, so later reads return the same view, and its current
            ' item persists between reads.
            If _softwareConnectionsCVS Is Nothing Then
                _softwareConnectionsCVS = New CollectionViewSource With {.Source = New SoftwareConnectionsList}
                ' Makes the first connection current. On an empty list no item becomes current.
                _softwareConnectionsCVS.View.MoveCurrentToFirst()
            End If
            Return _softwareConnectionsCVS.View
        End Get
    End Property
End Class
