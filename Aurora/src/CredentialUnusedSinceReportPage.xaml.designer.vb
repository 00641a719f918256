Partial Public Class CredentialUnusedSinceReportPage
    
    '''<summary>
    '''PeopleGroupBoxHeader Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PeopleGroupBoxHeader As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''PeopleGridView Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PeopleGridView As Global.Telerik.Windows.Controls.RadGridView
    
    '''<summary>
    '''SiteGridView Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SiteGridView As Global.Telerik.Windows.Controls.RadGridView
    
    '''<summary>
    '''ReportPeriodComboBox Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ReportPeriodComboBox As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''ShowPhotosCheckBox Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ShowPhotosCheckBox As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''SearchButton Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SearchButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''ClearButton Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ClearButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''RunReportButton Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents RunReportButton As Global.System.Windows.Controls.Button
End Class
