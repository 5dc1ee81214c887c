Option Strict On
Option Explicit On

Partial Public Class login

    '''<summary>
    '''fm_user 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents fm_user As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''reg_name 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents reg_name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''reg_code 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents reg_code As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''softid 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents softid As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ext_code 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ext_code As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''submit 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此项需要将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents submit As Global.System.Web.UI.WebControls.ImageButton
End Class
