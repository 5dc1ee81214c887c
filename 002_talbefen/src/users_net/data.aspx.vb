Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb

Public Class userdata
    Inherits System.Web.UI.Page

    Public m_conn As inc_conn
    Public m_saveresult As String
    
    ''' <summary>
    ''' Releases the connection wrapper when the page object is disposed; m_conn is also disposed at
    ''' the end of Page_Load.
    ''' </summary>
    Private Sub this_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub

    Protected Sub Page_Load ( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles MyBase.Load

        ' The wrapper is built from the current request context, and InitLogindata fills
        ' m_islogin, m_userinfo and the user's record rs_users that the rest of this method reads
        ' and edits.
        m_conn = New inc_conn(me.Context)

        m_conn.InitLogindata()

        If m_conn.m_islogin Then
            lb_title.Text = m_conn.m_userinfo.title_user
            lb_regname.Text = m_conn.m_userinfo.reg_name
        End If
        
        If m_conn.m_islogin Then
            ' A posted action of "save" writes the form into the user's record; any other request
            ' fills the form from the stored values.
            If Request.Form.Get("action") = "save" Then
                ' With Resume Next, a failing statement in this block is skipped instead of ending
                ' the request; the Err check after Update turns any such error into the message
                ' shown to the user.
                On Error Resume Next
                ' OleDbCommandBuilder builds the update command from the adapter's SelectCommand,
                ' so that command needs a live connection before Update runs.
                m_conn.da_users.SelectCommand.Connection = m_conn.m_conn
                Dim cmdbuilder As OleDbCommandBuilder
                cmdbuilder = New OleDbCommandBuilder(m_conn.da_users)
                Dim usr_address, usr_name, usr_inc, usr_email, usr_telephone, usr_url As String
                usr_name = Request.Form.Get("usr_name").ToString()
                usr_inc = Request.Form.Get("usr_inc").ToString()
                usr_email = Request.Form.Get("usr_email").ToString()
                usr_telephone = Request.Form.Get("usr_telephone").ToString()
                usr_address = Request.Form.Get("usr_address").ToString()
                usr_url = Request.Form.Get("usr_url").ToString()
                
                m_conn.rs_users.BeginEdit()
                If usr_name <> "" Then 
                    m_conn.rs_users("us_name") = usr_name
                End If
                ' A leading asterisk in us_inc marks the company as hidden, so ticking hideinc
                ' prefixes the posted value.
                If Request.Form.Get("hideinc") = "on" Then
                    usr_inc = "*" & usr_inc
                End If
                ' A bare "*" means the box was ticked with no new company, so the stored value is
                ' kept and only its marker changes below. For example, "abc" becomes "*abc".
                If usr_inc <> "" And usr_inc <> "*" Then
                    m_conn.rs_users("us_inc") = usr_inc
                End If
                
                if usr_inc = "*" then
                    if not IsDBNull(m_conn.rs_users("us_inc")) then
                        if InStr(1,m_conn.rs_users("us_inc"),"*") <> 1 then
                            m_conn.rs_users("us_inc") = "*" & m_conn.rs_users("us_inc")
                        end if
                    end if
                end if
                
                ' With the box unticked and no new company, the marker is removed. Replace strips
                ' every asterisk in the value, so "*abc" becomes "abc".
                if usr_inc = "" then
                    if not IsDBNull(m_conn.rs_users("us_inc")) then
                        if InStr(1,m_conn.rs_users("us_inc"),"*") = 1 then
                            m_conn.rs_users("us_inc") = Replace(m_conn.rs_users("us_inc"),"*","")
                        end if 
                    end if
                end if
                
                ' Unlike name and company, these four fields are always overwritten, so an empty
                ' input clears the stored value.
                m_conn.rs_users("us_email") = usr_email
                m_conn.rs_users("us_telephone") = usr_telephone
                m_conn.rs_users("us_address") = usr_address
                m_conn.rs_users("us_url") = usr_url

                m_conn.rs_users.EndEdit()

                ' Sends the edited row of ds_users back to the database through the commands the
                ' builder generated.
                m_conn.da_users.Update(m_conn.ds_users)

                If Err.Number <> 0 Then
                    m_saveresult = Err.Description
                Else
                    m_saveresult = "客户信息保存完毕"
                End If
                lb_saveresult.Text = m_saveresult
                cmdbuilder.Dispose()
            Else
                ' Name and company are never sent back to the page. The label only shows that a
                ' value exists, and the checkbox shows whether the stored company starts with the
                ' hidden marker.
                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_name")) Then
                    usr_name.Text = ""
                    lb_name.Text = "[已设置]"
                End If
            
                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_inc")) Then
                    If Left(m_conn.rs_users("us_inc"), 1) <> "*" Then
                        usr_inc.Text = ""
                        hideinc.Checked = False
                    Else
                        usr_inc.Text = ""
                        hideinc.Checked = True
                    End If
                    lb_inc.Text = "[已设置]"
                End If
            
                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_url")) Then
                    usr_url.Text = m_conn.rs_users("us_url")
                End If

                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_telephone")) Then
                    usr_telephone.Text = m_conn.rs_users("us_telephone")
                End If

                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_address")) Then
                    usr_address.Text = m_conn.rs_users("us_address")
                End If

                If Not System.DBNull.Value.Equals(m_conn.rs_users("us_email")) Then
                    usr_email.Text = m_conn.rs_users("us_email")
                End If
            End If
        End If
        
        m_conn.Dispose()
    End Sub
    
End Class
