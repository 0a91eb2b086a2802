<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.UC.UCActPayMix" %>
<table>
  <tr><td>受款人</td><td><asp:TextBox ID="TBAcpPayName" runat="server" /></td>
      <td>金額</td><td><asp:TextBox ID="ctl_AcpMoney" runat="server" /></td>
      <td>組別</td><td><asp:TextBox ID="ctl_AcpGroupNo" runat="server" /></td></tr>
  <tr id="trActBuyKind" runat="server"><td>採購類別</td><td colspan="5">
      <asp:DropDownList ID="DDLAcpBuyKind" runat="server">
        <asp:ListItem Value="" Text="" /><asp:ListItem Value="1" Text="採購" /><asp:ListItem Value="2" Text="非採購" />
      </asp:DropDownList></td></tr>
</table>
