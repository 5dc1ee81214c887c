Option Strict On
Option Explicit On


Partial Public Class changepwd

    '''<summary>
    '''lb_result 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lb_result As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''form_chgpwd 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form_chgpwd As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''mimaold 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents mimaold As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''mimanew 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents mimanew As Global.System.Web.UI.WebControls.TextBox
End Class
