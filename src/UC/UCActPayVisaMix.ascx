<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.UC.UCActPayVisaMix" %>
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false" DataKeyField="acvNo">
  <Columns>
    <asp:BoundColumn DataField="acvNo" HeaderText="明細" />
    <asp:BoundColumn DataField="plaPlanCode" HeaderText="計畫" />
    <asp:TemplateColumn HeaderText="科目"><ItemTemplate><%# Eval("oulOutlayCode") %>
      <asp:Label ID="LBdgOulName" runat="server" Text='<%# Eval("oulOutlayName") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="acvBgtMoney" HeaderText="動支金額" DataFormatString="{0:0.##}" />
    <asp:BoundColumn DataField="acvFundAccDetailNo" HeaderText="基金明細" />
    <asp:TemplateColumn HeaderText="支付金額"><ItemTemplate>
      <asp:TextBox ID="TBdgAcvMoney" runat="server" Text='<%# Eval("acvMoney", "{0:0.##}") %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="傳票交換號"><ItemTemplate>
      <asp:TextBox ID="TBdlExchNo" runat="server" ReadOnly="true" Text='<%# Eval("acvExchNo") %>' /></ItemTemplate></asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
