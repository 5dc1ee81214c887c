' Plain data holders: FillSessionInfo fills ST_USERS_INFO for one product, and the admin pages
' read it, chiefly tab_reg as a table-name prefix; ST_SETTING holds connection settings.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.Web.UI.WebControls

Public Class ST_USERS_INFO
        Public reg_name As String
        Public softid As Integer
        Public tab_reg As String
        Public title_user As String
        Public softname As String
        ''' <summary>
        ''' A bound of 2 gives three elements, indexes 0 to 2.
        ''' </summary>
        Public fname(2) As String
        Public isserialcanchg As Boolean
        Public haspcid As Boolean
        Public iscard As Boolean

End Class
Public Class ST_SETTING
    Public is_usebackupdb As Integer = 0
    Public StrServer = ""
    Public StrSaPwd = ""
    Public StrDbName = ""
    Public StrUid = ""
End Class
