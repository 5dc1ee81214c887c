Partial Public Class how_use

    '''<summary>
    '''lb_title control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_title As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_regname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_regname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_serial_num control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_serial_num As Global.System.Web.UI.WebControls.Label
End Class
