<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.TrlMixPay.UC.UCActPayTrlDtl" %>
<asp:DataGrid ID="DGTrlDtl" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:TemplateColumn HeaderText="日期"><ItemTemplate>
      <asp:TextBox ID="TBdgTrlDate" runat="server" Text='<%# MyExtensionsTools.ExtenDate.ToMyChineseDate(Eval("acdTrlDate")) %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="起點"><ItemTemplate>
      <asp:TextBox ID="TBdgTrlAddrS" runat="server" Text='<%# Eval("acdTrlAddrS") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="訖點"><ItemTemplate>
      <asp:TextBox ID="TBdgTrlAddrE" runat="server" Text='<%# Eval("acdTrlAddrE") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="金額"><ItemTemplate>
      <asp:TextBox ID="TBdgMoney" runat="server" Text='<%# Eval("acdMoney", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
