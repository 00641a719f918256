Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class ApplicationUtilities
    Inherits Page
    Implements INotifyPropertyChanged, IComponentConnector

End Class
