<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.FrmSearchPay" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>查詢條件</title>
<script src="Scripts/FrmSearch.js"></script></head>
<body>
<form id="form1" runat="server">
<table>
  <tr><td>主辦單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" /></td>
      <td>執行單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
  <tr><td>會計科目別</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
      <td>經費來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
  <tr><td>業務單位</td><td><asp:DropDownList ID="DDLWorkUnit" runat="server" /></td>
      <td>月份</td><td><asp:DropDownList ID="DDLMonth" runat="server">
        <asp:ListItem Value="" Text="......" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /><asp:ListItem Value="4" />
        <asp:ListItem Value="5" /><asp:ListItem Value="6" /><asp:ListItem Value="7" /><asp:ListItem Value="8" /><asp:ListItem Value="9" />
        <asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" /></asp:DropDownList></td></tr>
  <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="true" /></td>
      <td>支出科目</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
  <tr><td>支付方式</td><td><asp:DropDownList ID="DDLPayKind" runat="server">
        <asp:ListItem Value="" Text="......" /><asp:ListItem Value="1" Text="匯款" /><asp:ListItem Value="2" Text="支票" /><asp:ListItem Value="3" Text="現金" /></asp:DropDownList></td>
      <td>承辦人</td><td><asp:TextBox ID="TBStaff" runat="server" /></td></tr>
  <tr><td>事由</td><td><asp:TextBox ID="TBMemo" runat="server" /></td>
      <td>動支金額</td><td><asp:TextBox ID="TBMoney" runat="server" /></td></tr>
  <tr><td>明細摘要</td><td><asp:TextBox ID="TBAcvMemo" runat="server" /></td>
      <td>明細金額</td><td><asp:TextBox ID="TBacvMoney" runat="server" /></td></tr>
  <tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
      <td>結案</td><td><asp:DropDownList ID="DDLFinalKind" runat="server">
        <asp:ListItem Value="" Text="......" /><asp:ListItem Value="1" Text="已結案" /><asp:ListItem Value="0" Text="未結案" /></asp:DropDownList></td></tr>
  <tr><td>階段</td><td><asp:DropDownList ID="DDLLevelKind" runat="server">
        <asp:ListItem Value="" Text="......" /><asp:ListItem Value="0" Text="請示" /><asp:ListItem Value="1" Text="再簽" /></asp:DropDownList></td>
      <td>受款人</td><td><asp:TextBox ID="TBAcmPayName" runat="server" /></td></tr>
</table>
<input type="button" id="BtnOK" runat="server" value="確定" onclick="fnSearchOK();" />
</form>
</body>
</html>
