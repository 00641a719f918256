Partial Public Class UserSearch
    
    '''<summary>
    '''AddButton Control.
    '''</summary>
    Friend WithEvents AddButton As System.Windows.Controls.Button
    
    '''<summary>
    '''ShowPhotosCheckBox Control.
    '''</summary>
    Friend WithEvents ShowPhotosCheckBox As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''UserGridCount Control.
    '''</summary>
    Friend WithEvents UserGridCount As System.Windows.Controls.Label
    
    '''<summary>
    '''UserGridView Control.
    '''</summary>
    Friend WithEvents UserGridView As Telerik.Windows.Controls.RadGridView
    
    '''<summary>
    '''DeleteColumn Control.
    '''</summary>
    Friend WithEvents DeleteColumn As Telerik.Windows.Controls.GridViewColumn
End Class
