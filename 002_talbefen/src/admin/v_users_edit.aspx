<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_users_edit.aspx.vb" Inherits="talbefen.v_users_edit" %>
<html>
<head><title>用户修改</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="m_qform" runat="server">
<asp:DropDownList ID="q_soft_id" runat="server">
<asp:ListItem Value="1">邮件速递专家-专业版</asp:ListItem>
<asp:ListItem Value="2">超级信使群发机</asp:ListItem>
<asp:ListItem Value="3">超级邮址搜寻家</asp:ListItem>
<asp:ListItem Value="4">商务信息群发机</asp:ListItem>
<asp:ListItem Value="5">手机短信助手</asp:ListItem>
<asp:ListItem Value="6">邮件速递专家-个人版</asp:ListItem>
<asp:ListItem Value="7">邮件速递专家-月卡</asp:ListItem>
</asp:DropDownList>
<asp:TextBox ID="q_reg_name" runat="server" />
<asp:Button ID="bt_query" runat="server" Text="查找" />
</asp:Label>
<asp:ScriptManager ID="m_scriptmanager" runat="server" />
<asp:UpdatePanel ID="m_updatepanel" runat="server"><ContentTemplate>
<asp:DetailsView ID="m_detailsview" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateRows="false" DefaultMode="Edit">
<Fields>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="reg_name" HeaderText="用户名" />
<asp:TemplateField HeaderText="状态"><EditItemTemplate><asp:TextBox ID="o_state" runat="server" Text='<%# Bind("state") %>' /></EditItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="版本"><EditItemTemplate><asp:TextBox ID="o_us_ver" runat="server" Text='<%# Bind("us_ver") %>' /></EditItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="电脑数"><EditItemTemplate><asp:TextBox ID="o_reg_serial_num" runat="server" Text='<%# Bind("reg_serial_num") %>' /></EditItemTemplate></asp:TemplateField>
<asp:BoundField DataField="us_name" HeaderText="姓名" />
<asp:BoundField DataField="us_email" HeaderText="邮箱" />
<asp:BoundField DataField="us_inc" HeaderText="单位" />
<asp:BoundField DataField="up_date" HeaderText="到期" />
<asp:BoundField DataField="reg_serial" HeaderText="机器码" />
<asp:BoundField DataField="reg_tips" HeaderText="备注" />
<asp:TemplateField HeaderText="类型"><EditItemTemplate><asp:TextBox ID="o_reg_type" runat="server" Text='<%# Bind("reg_type") %>' /></EditItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="机器码类型"><EditItemTemplate><asp:TextBox ID="o_pcidtype" runat="server" Text='<%# Bind("pcidtype") %>' /></EditItemTemplate></asp:TemplateField>
</Fields>
<FooterTemplate><asp:Button ID="bt_update" runat="server" CommandName="Update" Text="更新" /></FooterTemplate>
</asp:DetailsView>
<asp:SqlDataSource ID="pub_dbserver" runat="server" SelectCommand="select 0 where 1=0"><SelectParameters /><UpdateParameters /></asp:SqlDataSource>
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
<asp:Label ID="m_qinfo" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
