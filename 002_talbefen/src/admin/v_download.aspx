<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_download.aspx.vb" Inherits="talbefen.v_download" %>
<html>
<head><title>下载</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="m_info" runat="server" />
<asp:Button ID="bt_insertfile" runat="server" CommandName="InsertDownID" Text="添加今日下载" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateColumns="false">
<Columns>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="softname" HeaderText="软件" />
<asp:BoundField DataField="softdate" HeaderText="日期" />
<asp:BoundField DataField="url" HeaderText="下载号" />
<asp:BoundField DataField="softver" HeaderText="版本" />
<asp:CommandField ButtonType="Button" ShowEditButton="true" ShowDeleteButton="true" />
<asp:TemplateField><ItemTemplate><asp:Button ID="bt_rand" runat="server" CommandName="RandFile" CommandArgument='<%# Eval("softdate") %>' Text="随机" /></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="pub_dbserver" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
</form>
</body>
</html>
