Partial Public Class ctrlAssumptionCombination
    
    '''<summary>
    '''chkSelect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkSelect As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''lblSelect control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblSelect As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''rectCC control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rectCC As Global.Check3Dcore.ctrlTick
    
    '''<summary>
    '''lblCC control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblCC As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''rectRadial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rectRadial As Global.Check3Dcore.ctrlTick
    
    '''<summary>
    '''lblRadial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblRadial As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''rectTang control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rectTang As Global.Check3Dcore.ctrlTick
    
    '''<summary>
    '''lblTang control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblTang As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblProjError control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblProjError As Global.System.Windows.Controls.Label
End Class
