' Gives a scan-type picker its list of enum values and a SelectedType that raises change notices
' for binding.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class PersonPage
  Inherits Page

  Public Class ScanTypeVM
    Implements INotifyPropertyChanged

    Private _selectedType As Enums.ScanType = Nothing

    Public Property SelectedType As Enums.ScanType
      Get
        Return _selectedType
      End Get
      Set(value As Enums.ScanType)
        _selectedType = value
        ' This is raised on every set, even when the value is unchanged.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedType"))
      End Set
    End Property

    Public ReadOnly Property Options As ICollectionView
      Get
        ' Each get wraps a new array, so each call gives a separate default view with its own
        ' current item.
        Return CollectionViewSource.GetDefaultView([Enum].GetValues(GetType(Enums.ScanType)))
      End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  End Class

  Private Delegate Sub AddVisitDelegate(ByVal isVisitee As Boolean)
  Private Delegate Sub ClosePopupDelegate()
End Class
