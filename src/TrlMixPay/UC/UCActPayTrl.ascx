<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.TrlMixPay.UC.UCActPayTrl" %>
<table>
  <tr><td>出差單位</td><td><asp:TextBox ID="TBacpTrlDepName" runat="server" /></td>
      <td>出差人</td><td><asp:TextBox ID="TBacpTrlEmpName" runat="server" /></td>
      <td>員工代碼</td><td><asp:TextBox ID="TBacpTrlEmpCode" runat="server" /></td></tr>
  <tr><td>職等</td><td><asp:TextBox ID="TBacpTrlRankLevelName" runat="server" /></td>
      <td>職稱</td><td><asp:TextBox ID="TBacpTrlRankName" runat="server" /></td>
      <td>出差事由</td><td><asp:TextBox ID="TBacpTrlMemo" runat="server" /></td></tr>
</table>
