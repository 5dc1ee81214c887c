' Shared helpers for the web pages: code-to-name lookups, HTML and grid-row formatting, random
' strings, e-mail and SMS sending, and database routines. The database helpers pass an
' OleDbCommand to inc_conn.Execute_Select to get an adapter and fill a DataSet. Where they change
' data, they attach an OleDbCommandBuilder so that adapter.Update writes edited or added rows
' back. WriteFloatDiv is called in pairs, first to open a panel and then to close it.
Imports System.Web

Public Class pub_fun

 Public Const endl As String = vbCrLf

 ''' <summary>
 ''' Returns "" for any id other than 1–6 and 9.
 ''' </summary>
 Function Get_SoftnameFromId(ByVal id As Integer)
  Dim retname As String
  retname = ""
  Select Case id
   Case 1
    retname = "邮件-专业"
   Case 2
    retname = "信使群发"
   Case 3
    retname = "邮址搜寻"
   Case 4
    retname = "商务发布"
   Case 5
    retname = "短信助手"
   Case 6
    retname = "邮件-个人"
   Case 9
    retname = "其他汇款"
  End Select
  Return retname
 End Function

 Function Get_PayinfoFromId(ByVal id As Integer)
  Dim retname As String
  retname = ""
  Select Case id
   Case 11, 13
    retname = "续费"
   Case 12
    retname = "用户"
   Case 14
    retname = "月卡"
   Case 15
    retname = "年卡"
  End Select
  ' A matched code gets a leading "+" so it can be appended straight after the software names;
  ' unknown codes stay empty.
  If Len(retname) > 0 Then retname = "+" & retname
  Return retname
 End Function

 ''' <summary>
 ''' Decodes "softwareIds|paymentIds". For example, "1,2|12" gives "邮件-专业,信使群发" from the left part,
 ''' then appends "+用户" from the right. Without a "|", the whole value is treated as one software
 ''' id. With more than one "|", the result is "".
 ''' </summary>
 Function ExtractRegmoneySoftname(ByVal name As String)
  Dim ret As String
  ret = ""

  If name.IndexOf("|") >= 0 Then
   Dim retarr() As String
   Dim p1arr() As String
   Dim i As Integer

   retarr = name.Split("|")
   If retarr.Length = 2 Then
    p1arr = retarr(0).Split(",")
    For i = 0 To p1arr.Length - 1
     ' Commas are added by position, so a non-numeric or unknown id still leaves its separator.
     If i >= 1 Then
      ret = ret & ","
     End If
     If IsNumeric(p1arr(i)) Then
      ret = ret + Get_SoftnameFromId(Convert.ToInt32(p1arr(i)))
     End If
    Next
    If UBound(retarr, 1) >= 1 And retarr(1).Length > 0 Then
     Dim p2arr() As String
     p2arr = retarr(1).Split(",")
     If p2arr.Length >= 1 Then
      For i = 0 To p2arr.Length - 1
       If IsNumeric(p2arr(i)) Then
        ret = ret + Get_PayinfoFromId(Convert.ToInt32(p2arr(i)))
       End If
      Next
     End If
    End If
   End If
  Else
   ret = Get_SoftnameFromId(name)
  End If

  Return ret
 End Function


 ''' <summary>
 ''' Sets cl to LightBlue for today's date or GreenYellow for yesterday's and returns True.
 ''' Otherwise cl is left unchanged and False is returned, including for non-dates. Comparing
 ''' short-date strings ignores the time of day.
 ''' </summary>
 Function GetLineColor(ByVal db_date As Object, ByRef cl As System.Drawing.Color)
  Dim bret As Boolean = False
  If IsDate(db_date) = False Then
   Return False
  End If
  If FormatDateTime(db_date, DateFormat.ShortDate) = FormatDateTime(Now, DateFormat.ShortDate) Then
   cl = Drawing.Color.LightBlue
   bret = True
  End If
  If FormatDateTime(db_date, DateFormat.ShortDate) = FormatDateTime(Now.AddDays(-1), DateFormat.ShortDate) Then
   cl = Drawing.Color.GreenYellow
   bret = True
  End If
  Return bret
 End Function

 ''' <summary>
 ''' Hands out sequential ids per list name: it returns the current curid and stores curid+1, so
 ''' curid 7 yields 7 and then 8 on the next call. Returns 0 when the name has no row.
 ''' </summary>
 Function GetTabListId(ByVal tabname As String, ByVal conn As inc_conn)
  Dim oleCmd As OleDb.OleDbCommand
  Dim oleDr As OleDb.OleDbDataAdapter
  Dim newid As Integer = 0

  oleCmd = New OleDb.OleDbCommand
  oleCmd.CommandText = "SELECT name, curid FROM [sort_lists] WHERE name=?"
  oleCmd.Parameters.Add(New OleDb.OleDbParameter("@P1", OleDb.OleDbType.VarWChar, 20))
  oleCmd.Parameters.Item("@P1").Value = tabname

  oleDr = conn.Execute_Select(oleCmd)
  Dim dst As New DataSet
  oleDr.Fill(dst)
  If dst.Tables.Count > 0 Then
   If dst.Tables(0).Rows.Count > 0 Then
    Dim row As DataRow
    row = dst.Tables(0).Rows(0)

    newid = CType(row.Item("curid"), Integer)

    ' The builder derives from the SELECT the UPDATE statement that the adapter needs to save the
    ' incremented value.
    Dim oleBld As New OleDb.OleDbCommandBuilder(oleDr)
    row.BeginEdit()
    row.Item("curid") = newid + 1
    row.EndEdit()
    oleDr.Update(dst)
   End If
  End If
  Return newid
 End Function

 ''' <summary>
 ''' Each character comes from four cryptographic random bytes read as an unsigned integer, taken
 ''' mod 26 and then plus 97. For example, 29 mod 26 = 3, and 3 + 97 = 100, which is "d". An slen of
 ''' zero or less yields "".
 ''' </summary>
 Function GetRandStr(ByVal slen As Integer)
  Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
  Dim rbuf(3) As Byte
  Dim retStr As String = ""
  Dim i As Integer

  For i = 1 To slen
   rng.GetBytes(rbuf)
   retStr = retStr & Chr(CInt(BitConverter.ToUInt32(rbuf, 0) Mod 26UI) + 97)
  Next
  Return retStr
 End Function


 Function Send_Mail(ByVal cc As HttpContext, ByVal MailTo As String, ByVal Subject As String, ByVal Message As String, ByRef logs As String)
  ' Because errors are resumed, a failing COM call does not throw. The Err check at the end turns
  ' any failure into False and appends the error description to logs.
  On Error Resume Next
  Dim JMail
  JMail = CreateObject("JMail.Message")
  JMail.silent = True
  JMail.Logging = True
  JMail.Charset = "gb2312"          '邮件采用字符集
  JMail.Encoding = "base64"         '邮件采用传输方式
  JMail.ContentTransferEncoding = "base64"    '采用体编码格式
  JMail.FromName = "蓝鲸工作室"      '发件人名称
  JMail.AddRecipient(MailTo)          '收件人地址

  JMail.Subject = Subject          '邮件主题
  JMail.Body = Message             '邮件内容

  JMail.MailServerUserName = "YOUR_SMTP_USERNAME"
  JMail.MailServerPassword = "YOUR_SMTP_PASSWORD"
  JMail.From = "noreply@company.example"

  ' Send's flag becomes the result unless an error was recorded.
  Dim bsent As Boolean = JMail.Send("smtp.qq.com")           '发送邮件的SMTP服务器
  logs = JMail.Log

  JMail = Nothing

  Send_Mail = bsent
  If Err.Number <> 0 Then
   logs = logs + Err.Description & JMail.ToString
   Send_Mail = False
  End If
 End Function

 ''' <summary>
 ''' Sends the message with a fixed prefix through an HTTP GET gateway. The reply counts as success
 ''' if it contains "ok". The function returns a bracketed log line, with the reply appended on
 ''' failure.
 ''' </summary>
 Function Send_SMS(ByVal cc As HttpContext, ByVal atelno As String, ByVal asmstext As String)
  Dim log As String = ""
  Dim SMSxmlobj As Object
  Dim msg
  Dim url
  SMSxmlobj = cc.Server.CreateObject("Msxml2.ServerXMLHTTP.3.0")
  SMSxmlobj.setOption(2, 13056)
  msg = "蓝鲸工作室：" & asmstext
  url = "http://www.company.example/mobile/send_sms.aspx?how=sendsms"
  url = url & "&mobile=" & Trim(atelno)
  url = url & "&msg=" & cc.Server.UrlEncode(msg)
  SMSxmlobj.open("GET", url, False, "", "")
  SMSxmlobj.send()
  Send_SMS = SMSxmlobj.ResponseText
  If InStr(1, Send_SMS, "ok") > 0 Then
   log = "[短信发送成功]"
  Else
   log = "[短信发送失败]" & Send_SMS
  End If
  SMSxmlobj = Nothing
  Return log
 End Function

 ''' <summary>
 ''' Tops up a user's machine-id slots. It reads the allowed count and reg_name, counts the rows
 ''' already in the "_pcid" table, and inserts the difference as rows valid for 365 days. For
 ''' example, allowed 3, existing 1 and highest id 1005 add ids 1006 and 1007. Returns "" on
 ''' success, or error text otherwise.
 ''' </summary>
 Function process_add_pcidnum(ByVal cc As HttpContext, ByVal sinfo As ST_USERS_INFO, ByVal userid As Integer)
  Dim logs As String = ""
  Dim conn As New inc_conn(cc)
  Dim oleCmd As New OleDb.OleDbCommand
  Dim oleDr As OleDb.OleDbDataAdapter
  Dim dst As New DataSet
  Dim num_reg As Integer = 0

  oleCmd.CommandText = "SELECT reg_name, reg_serial_num FROM " & sinfo.tab_reg & " WHERE id=" & userid & ";"
  oleDr = conn.Execute_Select(oleCmd)
  oleDr.Fill(dst)
  If dst.Tables.Count > 0 Then
   If dst.Tables(0).Rows.Count > 0 Then
    num_reg = CInt(dst.Tables(0).Rows(0).Item("reg_serial_num"))
    sinfo.reg_name = dst.Tables(0).Rows(0).Item("reg_name")
   End If
  End If
  If num_reg <= 0 Then
   Return "无法获取用户信息，id:" & userid
  End If

  dst.Clear()
  oleCmd.CommandText = "SELECT count(id) as num_pcid FROM " & sinfo.tab_reg & "_pcid WHERE reg_name=?;"
  oleCmd.Parameters.AddWithValue("@P1", sinfo.reg_name)
  oleDr = conn.Execute_Select(oleCmd)
  oleDr.Fill(dst)
  oleCmd.Parameters.Clear()
  If dst.Tables.Count > 0 And dst.Tables(0).Rows.Count > 0 Then
   Dim i As Integer
   Dim row As DataRow
   row = dst.Tables(0).Rows(0)

   ' When the existing rows meet or exceed the allowance, i is zero or less and nothing is added.
   i = num_reg - row.Item("num_pcid")
   dst.Clear()
   oleCmd.CommandText = "SELECT MAX(id) as max_id FROM  " & sinfo.tab_reg & "_pcid;"
   oleDr = conn.Execute_Select(oleCmd)
   oleDr.Fill(dst)
   If dst.Tables.Count > 0 And dst.Tables(0).Rows.Count > 0 Then
    row = dst.Tables(0).Rows(0)

    ' An empty table has a NULL MAX(id), so numbering starts at 1001.
    Dim start_id As Integer = 1000
    If IsDBNull(row.Item("max_id")) = False Then
     start_id = row.Item("max_id")
    End If
    ' The single row is loaded only so that NewRow and the command builder get the table's schema.
    oleCmd.CommandText = "SELECT top 1 * FROM " & sinfo.tab_reg & "_pcid;"
    oleDr = conn.Execute_Select(oleCmd)
    dst.Clear()
    oleDr.Fill(dst)
    For k As Integer = 1 To i
     On Error Resume Next

     Dim oleBld As New OleDb.OleDbCommandBuilder(oleDr)
     Dim row_new As DataRow
     row_new = dst.Tables(0).NewRow()
     row_new.Item("id") = start_id + k
     row_new.Item("reg_name") = sinfo.reg_name
     row_new.Item("begindate") = Now()
     row_new.Item("invalid") = 0
     ' Round-tripping through long-date text drops the time, so the end date falls at midnight.
     row_new.Item("enddate") = Convert.ToDateTime(FormatDateTime(Now.AddDays(365), DateFormat.LongDate))
     dst.Tables(0).Rows.Add(row_new)

     ' Update inserts only the new row, because earlier rows were already accepted by previous
     ' updates.
     oleDr.Update(dst)

     ' The first failing insert stops the loop, and its description is returned.
     If Err.Number <> 0 Then
      logs = logs & Err.Description
      Exit For
     Else
      Err.Clear()
     End If
    Next
   End If
  End If
  Return logs
 End Function

 ''' <summary>
 ''' Builds one HTML table row per machine id of username, each with a button calling
 ''' showpcids(softid, id). Returns "" when haspcid is False.
 ''' </summary>
 Function GetPcids_table(ByVal conn As inc_conn, ByVal sinfo As ST_USERS_INFO, ByVal username As String)
  Dim strret As String = ""

  If sinfo.haspcid = True Then
   Dim oleCmd As OleDb.OleDbCommand
   oleCmd = New OleDb.OleDbCommand
   oleCmd.CommandText = "select id, pcid, begindate, enddate from " & sinfo.tab_reg & "_pcid " & _
                        "where reg_name=?;"
   oleCmd.Parameters.AddWithValue("@P1", username)

   Dim oleDr As OleDb.OleDbDataAdapter = conn.Execute_Select(oleCmd)
   Dim dst As New DataSet
   oleDr.Fill(dst)
   If dst.Tables.Count > 0 Then
    Dim row As DataRow
    For Each row In dst.Tables(0).Rows
     strret = strret & "<tr style=""height:20px;""><td>" & row.Item("id") & ":" & row.Item("pcid") & "</td><td>" & _
      FormatDateTime(CType(row.Item("begindate"), Date), DateFormat.ShortDate) & "</td><td>" & _
      row.Item("enddate") & "</td>"

     strret = strret & "<td><input type=""button"" value=""详细"" onclick=""javascript:showpcids(" & sinfo.softid & "," & row.Item("id") & ");""></td>"
     strret = strret & "</tr>" & vbCrLf

    Next
   End If
   dst.Dispose()
   oleCmd.Dispose()
  End If

  Return strret
 End Function

 ''' <summary>
 ''' btop True writes the opening markup of a hidden, draggable panel named name; btop False writes
 ''' the closing markup plus detail_win.js. The panel defaults to 388×20 px. The content cell gets h
 ''' minus the 20px title row, so ah 220 gives 200px.
 ''' </summary>
 Function WriteFloatDiv(ByVal name As String, ByVal btop As Boolean, Optional ByVal aw As Integer = 0, Optional ByVal ah As Integer = 0) As String
  Dim strret As String = ""

  Dim w, h As Integer
  w = 388
  h = 20
  If aw <> 0 Then
   w = aw
  End If
  If ah <> 0 Then
   h = ah
  End If
  If btop = True Then
   strret = strret & "<div id=""" & name & """ style=""position: absolute; left: 260px; top: 100px; width: " & w & "px;"
   strret = strret & "display: none; border:2px #3979ff solid; padding:0px;"">"

   strret = strret & "<table border=""0"" id=""table1"" cellspacing=""0"" cellpadding=""0"" style=""text-align: left;"
   strret = strret & "border: 3px LightSteelBlue solid; margin: auto; background-color: White; width: 100%;"
   strret = strret & "border-collapse: collapse; height: " & h & "px"">"

   strret = strret & "<tr style=""height:20px; cursor:pointer;"" id=""div_title"" onmousedown=""dt_mousedown('" & name & "', this);"" onmousemove=""dt_mousemove();"" onmouseup=""dt_mouseup();"" >"
   strret = strret & "<td colspan=""2"" style=""background-color: LightSteelBlue;"" class=""td_detail"">"
   strret = strret & "<span style=""margin-left: 5px; margin-top: 5px; line-height: 20px;""><b>详细信息</b></span>"
   ' Returning false keeps the image button from submitting the form.
   strret = strret & "<input style=""float: right"" type=""image"" src=""images/btclose.gif"" value=""X"" onclick=""document.getElementById('" & name & "').style.display='none';return false;"" />"
   strret = strret & "</td>"
   strret = strret & "</tr>"

   strret = strret & "<tr>"
   strret = strret & "<td style=""padding:1px; height:" & h - 20 & "px;"">"
  Else
   strret = strret & "</td>"
   strret = strret & "</tr>"
   strret = strret & "</table>"
   strret = strret & "</div>"

   strret = strret & "<script type=""text/javascript"" src=""js/detail_win.js""></script>"
  End If
  Return strret
 End Function

 Function GetBRString(ByVal text)
  If IsDBNull(text) Then
   Return ""
  End If
  Dim strText As String = CType(text, String)
  ' CRLF pairs are replaced first so that each pair yields one <br>, not two.
  strText = Replace(strText, endl, "<br>")
  strText = Replace(strText, vbCr, "<br>")
  strText = Replace(strText, vbLf, "<br>")
  Return strText
 End Function

 ''' <summary>
 ''' Paints the row whose key equals selid LightPink and saves its old colour in "lastbkcolor" as
 ''' R·65536 + G·256 + B. For example, 1,2,3 gives 66051. If no colour was set, it stores "NULL"
 ''' instead. Other rows get their colour back from that attribute.
 ''' </summary>
 Sub SetLineColor(ByRef grid As System.Web.UI.WebControls.GridView, ByVal selid As Integer)
  Dim i As Integer

  For i = 0 To grid.DataKeys.Count - 1
   If grid.DataKeys(i).Value = selid Then
    Dim cc_org As System.Drawing.Color
    cc_org = CType(grid.Rows(i).BackColor, System.Drawing.Color)
    ' An unset colour (Color.Empty) reports its Name as "0".
    If cc_org.Name = "0" Then
     grid.Rows(i).Attributes.Add("lastbkcolor", "NULL")
    Else
     grid.Rows(i).Attributes.Add("lastbkcolor", cc_org.R * 16 * 16 * 16 * 16 + cc_org.G * 16 * 16 + cc_org.B)
    End If
    grid.Rows(i).BackColor = Drawing.Color.LightPink
   Else
    If grid.Rows(i).Attributes.Item("lastbkcolor") = "NULL" Then
     grid.Rows(i).BackColor = Drawing.Color.Empty
    Else
     If grid.Rows(i).Attributes.Item("lastbkcolor") <> "" Then
      Dim cc_lastcolor As System.Drawing.Color
      cc_lastcolor = System.Drawing.Color.FromArgb(grid.Rows(i).Attributes.Item("lastbkcolor"))
      grid.Rows(i).BackColor = cc_lastcolor
     End If
    End If
   End If
  Next
 End Sub

 ''' <summary>
 ''' Longer text is cut to slen characters plus "…", so "abcdef" with 4 gives "abcd…".
 ''' </summary>
 Function GetStrWithMaxLen(ByVal aobj As Object, ByVal slen As Integer) As String
  Dim strret As String
  strret = aobj.ToString
  If strret.Length > slen Then
   Return Left(strret, slen) & "…"
  End If
  Return strret
 End Function
End Class
