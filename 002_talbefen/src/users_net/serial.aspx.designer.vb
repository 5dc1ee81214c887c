Partial Public Class serial

    '''<summary>
    '''lb_title 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段声明。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lb_title As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_regname 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段声明。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lb_regname As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_result 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段声明。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lb_result As Global.System.Web.UI.WebControls.Label
End Class
