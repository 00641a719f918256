Imports System.Windows.Controls

''' <summary>
''' Interaction logic for HardwareSetup.xaml
''' </summary>
Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

    Private Delegate Sub ClosePopupDelegate()

    ''' <summary>
    ''' These delegates take no parameters, so handlers get no sender or event data.
    ''' </summary>
    Public Delegate Sub DetailsDisplayedEventHandler()

    Public Delegate Sub SearchDisplayedEventHandler()

End Class
