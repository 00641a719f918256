Partial Class ApplicationUtilities
    Inherits System.Windows.Controls.Page
    
    '''<summary>
    '''CommsServerAddButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CommsServerAddButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''CommsServerDeleteButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CommsServerDeleteButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SelectedServer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SelectedServer As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''CommsServerGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CommsServerGrid As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''EncryptionTypeComboBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents EncryptionTypeComboBox As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''EncryptionKeyTextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents EncryptionKeyTextBox As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''AddPathButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AddPathButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SMTPServerSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SMTPServerSettings As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''DeleteSMTPButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents DeleteSMTPButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SMTPSetup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SMTPSetup As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''UseNonDefaultCredentialsCheckBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UseNonDefaultCredentialsCheckBox As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''CredentialTypeLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CredentialTypeLabel As Global.System.Windows.Controls.Label
    
    '''<summary>
    '''CredentialTypeComboBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents CredentialTypeComboBox As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''Credentials control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents Credentials As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''UsernameTextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UsernameTextBox As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''SMTPPasswordBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SMTPPasswordBox As Global.System.Windows.Controls.PasswordBox
    
    '''<summary>
    '''AddressTo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AddressTo As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''TestButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents TestButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''GatewayTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents GatewayTab As Global.System.Windows.Controls.TabItem
    
    '''<summary>
    '''GatewaySettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents GatewaySettings As Global.System.Windows.Controls.GroupBox
    
    '''<summary>
    '''GatewayTypeButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents GatewayTypeButton As Global.Telerik.Windows.Controls.RadSplitButton
    
    '''<summary>
    '''DeleteGateway control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents DeleteGateway As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''SelectedGateway control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SelectedGateway As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''GatewayDock control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents GatewayDock As Global.System.Windows.Controls.DockPanel
    
    '''<summary>
    '''GatewaySetup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents GatewaySetup As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''Channels control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents Channels As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''AllChannels control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents AllChannels As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''EPlexUtilities control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents EPlexUtilities As Global.System.Windows.Controls.TabItem
    
    '''<summary>
    '''MultiSegmentFirmwareItemsControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents MultiSegmentFirmwareItemsControl As Global.System.Windows.Controls.ItemsControl
    
    '''<summary>
    '''LegacyFirmwareItemsControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents LegacyFirmwareItemsControl As Global.System.Windows.Controls.ItemsControl
    
    '''<summary>
    '''OfflineAudits control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents OfflineAudits As Global.System.Windows.Controls.Button
End Class
