<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.FrmTrlPayForeignV1" %>
<%@ Register TagPrefix="uc" TagName="UCActWordNum" Src="~/UC/UCActWordNum.ascx" %>
<%@ Register TagPrefix="uc" TagName="UCAcpPayNoPrv" Src="~/UC/UCAcpPayNoPrv.ascx" %>
<%@ Register TagPrefix="uc" TagName="UCActPayMix" Src="~/UC/UCActPayMix.ascx" %>
<%@ Register TagPrefix="uc" TagName="UCActPayVisaMix" Src="~/UC/UCActPayVisaMix.ascx" %>
<%@ Register TagPrefix="uc" TagName="UCActPayTrl" Src="~/TrlMixPay/UC/UCActPayTrl.ascx" %>
<%@ Register TagPrefix="uc" TagName="UCActPayTrlDtl" Src="~/TrlMixPay/UC/UCActPayTrlDtl.ascx" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>混合支付</title>
<script src="Scripts/FrmTrlPayForeignV1.js"></script></head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hdfReportMenuActUrl" runat="server" Value="<%$ AppSettings:ReportMenuActUrl %>" />
<asp:HiddenField ID="hdfPayDtlDialogUrl" runat="server" Value="<%$ AppSettings:PayDtlDialogUrl %>" />
<asp:HiddenField ID="hdfTrlDataChooseUrl" runat="server" Value="<%$ AppSettings:TrlDataChooseUrl %>" />
<input type="hidden" id="hdfAcmActKind" runat="server" />
<input type="hidden" id="TBFindSql" runat="server" />
<input type="hidden" id="TBOrderTxt" runat="server" />
<input type="hidden" id="TBModFlag" runat="server" />
<input type="hidden" id="TBAbsenceNo" runat="server" />
<input type="hidden" id="TBPayDtlData" runat="server" />
<div>
  <asp:Button ID="BtnAdd" runat="server" Text="新增" />
  <asp:Button ID="BtnEdit" runat="server" Text="修改" />
  <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
  <asp:Button ID="BtnSave" runat="server" Text="存檔" />
  <asp:Button ID="BtnCancel" runat="server" Text="取消" />
  <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
  <input type="button" id="BtnPrint" runat="server" value="列印" />
  <input type="button" id="BtnPayDtlData" runat="server" value="付款明細" />
  <asp:Button ID="btnChooseTrlData" runat="server" Text="選擇差旅資料" />
  <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="true" Text="尋找動支編號" />
</div>
<div>
  月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="true">
    <asp:ListItem Value="0" Text="全部" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /><asp:ListItem Value="4" />
    <asp:ListItem Value="5" /><asp:ListItem Value="6" /><asp:ListItem Value="7" /><asp:ListItem Value="8" /><asp:ListItem Value="9" />
    <asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" /></asp:DropDownList>
  <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="true" />
  <asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="true">
    <asp:ListItem Value="0" Text="已審核" /><asp:ListItem Value="1" Text="待審核" /><asp:ListItem Value="" Text="全部" Selected="true" /></asp:DropDownList>
  <asp:Label ID="Label1" runat="server" Text="筆數：" /><asp:Label ID="LBRecordCnt" runat="server" />
</div>
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10" AllowSorting="true">
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:ButtonColumn CommandName="Select" Text="選" />
    <asp:TemplateColumn HeaderText="動支編號" SortExpression="acmWordNum"><ItemTemplate>
      <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />
      <asp:Label ID="LBdgAcmNo" runat="server" Text='<%# Eval("acmNo") %>' Visible="false" />
      <asp:Label ID="LBdgAcmNo1" runat="server" Text='<%# Eval("acmNo1") %>' Visible="false" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="acmNo1" HeaderText="分號" SortExpression="acmNo1" />
    <asp:BoundColumn DataField="acmDate" HeaderText="日期" SortExpression="acmDate" DataFormatString="{0:yyyy/MM/dd}" />
    <asp:BoundColumn DataField="acmMonth" HeaderText="月份" SortExpression="acmMonth" />
    <asp:BoundColumn DataField="acmWorkUnitName" HeaderText="執行單位" SortExpression="acmWorkUnitName" />
    <asp:BoundColumn DataField="acmMemo" HeaderText="事由" SortExpression="acmMemo" />
    <asp:BoundColumn DataField="acmMoney" HeaderText="金額" SortExpression="acmMoney" DataFormatString="{0:0.##}" />
    <asp:BoundColumn DataField="acmKidNum" HeaderText="種類" SortExpression="acmKidNum" />
    <asp:BoundColumn DataField="acmFormName" HeaderText="表單" SortExpression="acmFormName" />
  </Columns>
</asp:DataGrid>
<div><uc:UCActWordNum ID="UCActWordNum1" runat="server" /> <uc:UCAcpPayNoPrv ID="UCAcpPayNoPrv1" runat="server" /></div>
<table id="TablePass" runat="server">
  <tr><td><asp:Label ID="LBPassDate" runat="server" Text="審核日期" /></td>
      <td><asp:TextBox ID="TBAcmPassDate" runat="server" /><ComponentArt:Calendar ID="UCPassDate" runat="server" /></td>
      <td><asp:CheckBox ID="CBAcpUnitPassFlag" runat="server" Text="單位審核" /></td>
      <td><asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書審核" /></td>
      <td><asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計室審核" /></td></tr>
</table>
<div id="divdatamsg" runat="server"><asp:Label ID="LBDataMsg" runat="server" /></div>
<table id="tbType" runat="server">
  <tr><td><asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="津貼" /></td>
      <td><asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分開支付" /></td>
      <td><asp:CheckBox ID="CBEPayment" runat="server" Text="電子支付" /></td>
      <td><asp:CheckBox ID="CBDocFlag" runat="server" Text="附件" /></td>
      <td><asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動暫付" /></td></tr>
</table>
<uc:UCActPayMix ID="UCActPayMix1" runat="server" />
<uc:UCActPayTrl ID="UCActPayTrl1" runat="server" />
<uc:UCActPayTrlDtl ID="UCActPayTrlDtl1" runat="server" />
<uc:UCActPayVisaMix ID="UCActPayVisaMix1" runat="server" />
</form>
</body>
</html>
