Option Strict On
Option Explicit On

Partial Public Class NodeManager
    Inherits Global.WpfDialogs.DialogBase
    
    '''<summary>
    '''UltraListViewNodes name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UltraListViewNodes As Global.Infragistics.Windows.DataPresenter.XamDataGrid
    
    '''<summary>
    '''UltraDropDownButtonAdd name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UltraDropDownButtonAdd As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''UltraButtonEdit name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UltraButtonEdit As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''UltraButtonDelete name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UltraButtonDelete As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''UltraButtonClose name field.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents UltraButtonClose As Global.System.Windows.Controls.Button
End Class
