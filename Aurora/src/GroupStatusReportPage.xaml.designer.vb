Partial Public Class GroupStatusReportPage
    Inherits Global.System.Windows.Controls.Page
    
    '''<summary>
    '''SiteGridView control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SiteGridView As Global.Telerik.Windows.Controls.RadGridView
    
    '''<summary>
    '''ShowInactiveGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ShowInactiveGroups As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''IncludeGraph control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents IncludeGraph As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''IncludeReportSettingsCheckBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents IncludeReportSettingsCheckBox As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''RunReportButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents RunReportButton As Global.System.Windows.Controls.Button
    
End Class
