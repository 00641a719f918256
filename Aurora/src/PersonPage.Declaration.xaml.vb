Imports Valvivio.Aurora
Imports Valvivio.Aurora.Commands
Imports Valvivio.Aurora.CredentialEnrolmentTypes.CardTypes
Imports Valvivio.Aurora.CredentialEnrolmentTypes.FingerprintTypes
Imports Valvivio.Aurora.EnumEnrolmentStatus
Imports Valvivio.Aurora.EnumTransactionType
Imports Valvivio.Aurora.QueryObjects
Imports System.Data.Linq.SqlClient
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page
    Implements System.ComponentModel.INotifyPropertyChanged

End Class
