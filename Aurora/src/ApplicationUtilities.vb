' Declares part of a page class that raises property-change notifications and holds byte, integer,
' gateway-type and background-worker state.
Option Explicit On
Option Strict On
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls


Partial Public Class ApplicationUtilities

    Inherits Page
    Implements INotifyPropertyChanged

#Region "Public Properties"

#Region "RoutedCommands"

#End Region

#End Region

#Region "Variable Declarations"

    Private _ivFile As Byte()
    Private RefreshTimerValue As Integer

    Private _gatewayTypes As GatewayTypeVM

#End Region

#Region "Numeric Validations"


#End Region

#Region "Property Changed"

    ''' <summary>
    ''' Handlers receive the changed property's name through the event args.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Asynchronous Data Loading"

    ''' <summary>
    ''' BackgroundWorker runs its DoWork handler on a thread-pool thread, away from the page's UI
    ''' thread.
    ''' </summary>
    Private _backgroundWorker As System.ComponentModel.BackgroundWorker

#End Region


End Class
