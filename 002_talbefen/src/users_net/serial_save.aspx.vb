' Handles a posted form that saves a machine code and remark for one list record owned by the
' logged-in user, and answers with an HTML and script fragment for the parent frame. Page_Load
' checks the login and the numeric inputs, then calls SavePCID and passes its message, or any
' error raised inside it, to Outputmsg. SavePCID loads the record, checks ownership and a same-day
' change rule, and writes changes back through a command builder. Outputmsg shows the message as
' an alert, re-enables the parent's submit button and reloads the parent after a machine-code
' save.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Data
Imports System.Data.OleDb

Partial Public Class serial_save
    Inherits System.Web.UI.Page

    Public m_conn As inc_conn

    ''' <summary>
    ''' CR LF pair used between lines of the emitted fragment and as the alert's line break.
    ''' </summary>
    Public endl As String = Chr(13) & Chr(10)
    Private Sub this_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_conn.Dispose()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        m_conn = New inc_conn(Context)
        m_conn.InitLogindata()

        If m_conn.m_islogin Then
            Dim alistid As String = Request.Form("listid").ToString
            Dim apcid As String = Request.Form("pcid").ToString
            Dim aremark As String = Request.Form("remark").ToString

            ' A non-numeric list id yields id 0, so Outputmsg skips re-enabling any parent button.
            If IsNumeric(alistid) Then
                If IsNumeric(apcid) Then
                    ' Any error from SavePCID becomes its description in the alert instead of
                    ' failing the page.
                    On Error Resume Next
                    Dim amsg As String = Me.SavePCID(m_conn.m_userinfo.reg_name, alistid, apcid, aremark)
                    If Err.Number Then
                        Outputmsg(Err.Description, CInt(alistid))
                    Else
                        Outputmsg(amsg, CInt(alistid))
                    End If
                    Err.Clear()
                Else
                    Outputmsg("机器码是数字，请勿随意填写！", CInt(alistid))
                End If
            Else
                Outputmsg("参数错误！", 0)
            End If
        Else
            Outputmsg(m_conn.m_errmsg, 0)
        End If
        m_conn.Dispose()

    End Sub

    Function SavePCID(ByVal areg_name As String, ByVal alistid As String, ByVal apcid As String, ByVal aremark As String) As String
        SavePCID = ""

        Dim dbcmd As OleDbCommand = New OleDbCommand
        dbcmd.Parameters.Add(New OleDbParameter("@P1", OleDbType.WChar, 20))
        dbcmd.Parameters("@P1").Value = alistid
        ' The table name is the user's tab_reg plus "_pcid", e.g. "abc" gives "abc_pcid"; only the
        ' id is a bound parameter.
        dbcmd.CommandText = "SELECT * FROM " & Me.m_conn.m_userinfo.tab_reg & "_pcid WHERE id=?;"
        Dim mAdapter As OleDbDataAdapter = Me.m_conn.Execute_Select(dbcmd)
        Dim dst As New DataSet
        mAdapter.Fill(dst)

        ' Only the first matching row is used.
        If dst.Tables.Count = 1 And dst.Tables(0).Rows.Count > 0 Then
            Dim drest As DataRow = dst.Tables(0).Rows(0)
            If StrComp(CStr(drest("reg_name")), areg_name, CompareMethod.Text) = 0 Then
                Dim amodifydate As Date
                ' A null edit date counts as 24 hours ago, so it never falls on today.
                If DBNull.Value.Equals(drest("editdate")) Then
                    amodifydate = Date.FromOADate(Now.ToOADate() - 1)
                Else
                    amodifydate = CDate(drest("editdate"))
                End If
                Dim adrestpcid As String = ""
                If Not DBNull.Value.Equals(drest("pcid")) Then
                    adrestpcid = CStr(drest("pcid"))
                End If
                If StrComp(adrestpcid, apcid, CompareMethod.Binary) <> 0 Then
                    Dim asave As Boolean = True
                    ' A non-empty stored code edited today may change again only if there has been
                    ' no login since that edit. Example: edited 09:00 today with last login 10:00
                    ' is blocked; with last login yesterday it is allowed. "Today" compares short
                    ' date strings.
                    If Len(adrestpcid) > 0 And FormatDateTime(amodifydate, DateFormat.ShortDate) = FormatDateTime(Now, DateFormat.ShortDate) Then
                        asave = False
                        If Not DBNull.Value.Equals(drest("lastlogin")) Then
                            If amodifydate > drest("lastlogin") Then
                                asave = True
                            End If
                        Else
                            asave = True
                        End If
                    End If
                    If asave = False Then
                        ' The literal \r\n pairs become real line breaks in Outputmsg.
                        SavePCID = "此机器码今天已经修改过了，并且已经成功登录软件。\r\n\r\n修改时间：" & amodifydate & "\r\n登录时间：" & drest("lastlogin")
                    Else
                        On Error Resume Next
                        ' The builder derives the UPDATE from the SELECT, so the table's key must
                        ' be among the selected columns.
                        Dim mCmdBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(mAdapter)
                        drest.BeginEdit()
                        drest("pcid") = apcid
                        drest("remark") = aremark
                        ' Setting the edit date to now restarts the same-day rule.
                        drest("editdate") = Now
                        drest.EndEdit()
                        mAdapter.Update(dst)
                        mCmdBuilder.Dispose()
                        If Err.Number = 0 Then
                            SavePCID = "机器码[" & apcid & "]保存完毕！"
                        Else
                            SavePCID = "保存失败！" & Err.Description
                        End If
                        Err.Clear()
                    End If
                Else
                    ' The code is unchanged, so only the remark is saved and the edit date stays
                    ' as it was.
                    Dim adrestremark As String = ""
                    If Not DBNull.Value.Equals(drest("remark")) Then
                        adrestremark = CStr(drest("remark"))
                    End If
                    If StrComp(adrestremark, aremark, CompareMethod.Binary) <> 0 Then
                        On Error Resume Next
                        Dim mCmdBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(mAdapter)
                        drest.BeginEdit()
                        drest("remark") = aremark
                        drest.EndEdit()
                        mAdapter.Update(dst)
                        mCmdBuilder.Dispose()
                        If Err.Number = 0 Then
                            SavePCID = "备注信息[" & aremark & "]保存完毕！"
                        Else
                            SavePCID = "备注信息保存失败！" & Err.Description
                        End If
                        Err.Clear()
                    Else
                        SavePCID = "提交信息与原始信息一致，无需保存！"
                    End If
                End If
            Else
                SavePCID = "用户名与记录不一致！"
            End If
        Else
            SavePCID = "未找到记录！"
        End If

        ' Adapter, dataset and command are released together through the connection helper.
        m_conn.DBObjDispose(mAdapter, dst, dbcmd)
    End Function

    Sub Outputmsg(ByVal atext As String, ByVal alid As Integer)
        Dim ahtml As String = ""
        Dim ascript As String = ""
        ' The text is HTML-encoded, then encoded <br /> tags are turned back into markup so only
        ' they break lines.
        ahtml = ahtml & "<p align=left><font color=white>" & Replace(HttpUtility.HtmlEncode(atext), HttpUtility.HtmlEncode("<br />"), "<br />") & "</font></p>" & endl
        ahtml = ahtml & "<script language=""javascript"">" & endl

        ' For the alert, <br /> and literal \r and \n sequences become real CR and LF characters
        ' before JavaScript encoding.
        ascript = Replace(atext, "<br />", endl)
        ascript = Replace(ascript, "\r", Chr(13))
        ascript = Replace(ascript, "\n", Chr(10))
        ascript = HttpUtility.JavaScriptStringEncode(ascript)
        ahtml = ahtml & "window.alert(""" & ascript & """);" & endl
        ' A nonzero id targets the parent form named by it, e.g. 12 gives fm_ssave12.
        If alid Then
            ahtml = ahtml & "window.parent.document.fm_ssave" & alid & ".bt_submit.disabled=false;" & Chr(13) & Chr(10)
        End If
        ahtml = ahtml & "</script>" & endl
        ' The successful machine-code message contains both markers; the remark-only message lacks
        ' the first unless the remark text contains it.
        If InStr(atext, "保存完毕") > 0 And InStr(atext, "机器码") > 0 Then
            ahtml = ahtml & "<script type=""text/javascript"">" & endl
            ahtml = ahtml & "window.parent.location.reload();" & endl
            ahtml = ahtml & "</script>" & endl
        End If
        ' The whole fragment is placed into the output label.
        lb_output.Text = ahtml

    End Sub
End Class
