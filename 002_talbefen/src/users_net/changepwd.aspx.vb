Imports System.Data.OleDb
''' <summary>
''' Lets a logged-in user replace the registration code stored base64-encoded in their registration
''' row; some accounts get a generated code instead of a typed one.
''' </summary>
Public Class changepwd
    Inherits System.Web.UI.Page
    Public m_conn As inc_conn
    ''' <summary>
    ''' Releases the connection, adapter and dataset held by inc_conn when the page is disposed.
    ''' </summary>
    Private Sub changepwd_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    Public m_isent As Boolean = False
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()
        If m_conn.m_islogin Then
            ' When us_ver is true, the typed codes are ignored and a random code is generated.
            m_isent = m_conn.rs_users("us_ver")
            ' Only a form post with action=save changes anything; other loads just set m_isent.
            If Request.Form.Get("action") = "save" Then
                Dim oldseid As String
                Dim newseid As String
                oldseid = Request.Form.Get("mimaold")
                newseid = Request.Form.Get("mimanew")
                Dim msg As String = ""
                Dim issavenew As Boolean = False
                If m_isent Then
                    newseid = ""
                    Dim i As Integer
                    Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    Dim rndbyte(0) As Byte
                    ' Builds 20 lowercase letters. Bytes of 234 or more are redrawn because 234 =
                    ' 9 × 26, so 0 to 233 map evenly onto the 26 letters. For example, byte 30
                    ' gives 30 Mod 26 = 4, Chr(101), which is e.
                    For i = 1 To 20
                        Do
                            rng.GetBytes(rndbyte)
                        Loop While rndbyte(0) >= 234
                        newseid = newseid & Chr(rndbyte(0) Mod 26 + 97)
                    Next
                    rng.Dispose()
                    issavenew = True
                ElseIf Len(oldseid) > 0 And Len(newseid) > 0 Then
                    Dim bytes_oldseid() As Byte
                    ' The old code is encoded the same way it is stored (code page 936 bytes, then
                    ' base64) and compared case-sensitively with reg_code.
                    bytes_oldseid = System.Text.Encoding.GetEncoding(936).GetBytes(oldseid)
                    Dim oldseidbase64 As String
                    oldseidbase64 = System.Convert.ToBase64String(bytes_oldseid)
                    If StrComp(oldseidbase64, m_conn.rs_users("reg_code")) = 0 Then
                        ' New codes shorter than 8 characters are rejected with a message, and
                        ' nothing is saved.
                        If Len(newseid) >= 8 Then
                            issavenew = True
                        Else
                            msg = "新注册码的长度小于8，请至少输入8个字符！"
                        End If

                    Else
                        msg = "原注册码输入不正确！"
                    End If
                Else
                    msg = "请输入原注册码和新注册码！"
                End If
                If issavenew Then
                    Dim bytes_newseid() As Byte
                    bytes_newseid = System.Text.Encoding.GetEncoding(936).GetBytes(newseid)
                    Dim newseidbase64 As String
                    newseidbase64 = System.Convert.ToBase64String(bytes_newseid)
                    On Error Resume Next

                    Dim objectbuilder As OleDbCommandBuilder
                    ' The builder derives the UPDATE from the select on da_users and must exist
                    ' before Update is called.
                    objectbuilder = New OleDbCommandBuilder(m_conn.da_users)
                    m_conn.rs_users.BeginEdit()
                    m_conn.rs_users("reg_code") = newseidbase64
                    m_conn.rs_users.EndEdit()
                    ' Update errors are resumed past and shown in lb_result instead of being
                    ' thrown.
                    m_conn.da_users.Update(m_conn.ds_users)
                    If Err.Number <> 0 Then
                        msg = Err.Description
                    Else
                        msg = "新注册码保存完毕，请牢记新注册码！<br /><br />"
                        ' The new code is HTML-encoded because it may have been typed by the user.
                        msg = msg & "新注册码：<span style=""color:red"">" & Server.HtmlEncode(newseid) & "</span>"
                    End If
                    objectbuilder.Dispose()
                End If
                lb_result.Text = msg
            End If
        End If
    End Sub

End Class
