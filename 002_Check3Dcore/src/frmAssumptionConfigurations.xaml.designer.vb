Partial Public Class frmAssumptionConfigurations
    
    '''<summary>
    '''stpContainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents stpContainer As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''chkIsThreeParameterRadialDistortionModel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkIsThreeParameterRadialDistortionModel As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''chkUseConsoleMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkUseConsoleMode As Global.System.Windows.Controls.CheckBox
    
    '''<summary>
    '''stpMaxIterations control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents stpMaxIterations As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''txtMaxIterations control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtMaxIterations As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''cmdCalibrate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents cmdCalibrate As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''cmdCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents cmdCancel As Global.System.Windows.Controls.Button
End Class
