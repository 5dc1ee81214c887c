Option Strict On
Option Explicit On

Partial Public Class v_logs

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ScriptManager1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''UpdatePanel1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''m_info 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents m_info As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bt_delsel 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents bt_delsel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GridView1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pub_dbserver 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents pub_dbserver As Global.System.Web.UI.WebControls.SqlDataSource

    '''<summary>
    '''UpdateProgress1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents UpdateProgress1 As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''UpdatePanel3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents UpdatePanel3 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''DetailsView_Edit 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DetailsView_Edit As Global.System.Web.UI.WebControls.DetailsView

    '''<summary>
    '''m_db_edit 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请将字段声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents m_db_edit As Global.System.Web.UI.WebControls.SqlDataSource
End Class
