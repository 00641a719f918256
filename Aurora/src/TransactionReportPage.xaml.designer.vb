Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page
    
    Friend WithEvents AllTransactionsCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents QuickActionComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents TransactionGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents IncludeSimilarTransactions As System.Windows.Controls.CheckBox
    
    Friend WithEvents PeopleContent As System.Windows.Controls.DockPanel
    
    Friend WithEvents AllPeopleCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents ClearPeopleSearchButton As System.Windows.Controls.Button
    
    Friend WithEvents SearchButton As System.Windows.Controls.Button
    
    Friend WithEvents NameFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents GroupNameFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents SiteNameFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents OptionalFieldFilterText As System.Windows.Controls.TextBox
    
    Friend WithEvents PersonTypeFilterComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents PeopleSortComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents SearchSelectAll As System.Windows.Controls.CheckBox
    
    Friend WithEvents PeopleGrid As System.Windows.Controls.ListBox
    
    Friend WithEvents AddPeopleButton As System.Windows.Controls.Button
    
    Friend WithEvents RemovePeopleButton As System.Windows.Controls.Button
    
    Friend WithEvents SelectedPeopleSortComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents ReportPeopleSelectAll As System.Windows.Controls.CheckBox
    
    Friend WithEvents SelectedPeopleGrid As System.Windows.Controls.ListBox
    
    Friend WithEvents CredentialContent As System.Windows.Controls.DockPanel
    
    Friend WithEvents AllCredentialsCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents CredentialNumberFilter As System.Windows.Controls.TextBox
    
    Friend WithEvents PersonNameFilter As System.Windows.Controls.TextBox
    
    Friend WithEvents CredentialSiteFilterComboBox As System.Windows.Controls.ComboBox
    
    Friend WithEvents PINNumberFilter As System.Windows.Controls.TextBox
    
    Friend WithEvents GroupNameFilter As System.Windows.Controls.TextBox
    
    Friend WithEvents ActiveCredentialsOnlyCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents IncludeDeletedCredentialsCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents ClearCredentialsButton As System.Windows.Controls.Button
    
    Friend WithEvents SearchCredentialsButton As System.Windows.Controls.Button
    
    Friend WithEvents CredentialGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents AllDevicesCheckBox As System.Windows.Controls.CheckBox
    
    Friend WithEvents FilterOptionsList As System.Windows.Controls.ListBox
    
    Friend WithEvents PanelGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents DoorGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents EPlexDoorGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents BestDoorGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents AuxiliaryOutputGridView As Telerik.Windows.Controls.RadGridView
    
    Friend WithEvents InputGridView As Telerik.Windows.Controls.RadGridView
End Class
