Partial Public Class ctrlTick
    
    '''<summary>
    '''imgMain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents imgMain As Global.System.Windows.Controls.Image
End Class
