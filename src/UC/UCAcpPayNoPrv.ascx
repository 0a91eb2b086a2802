<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.UC.UCAcpPayNoPrv" %>
付款：<asp:DropDownList ID="DDLAcpPayNoPrv" runat="server" AutoPostBack="true" />
