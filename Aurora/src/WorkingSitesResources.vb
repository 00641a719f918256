Imports System.ComponentModel

''' <summary>
''' The working-sites pages' texts as an application resource ("WorkingSitesResources"): bindings
''' read Path=[Key]; LanguageChanged has them read every text again in the new language.
''' </summary>
Public Class WorkingSitesResources
    Inherits ResourceTools.LocalizationIndexer
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub LanguageChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Binding.IndexerName))
    End Sub

End Class
