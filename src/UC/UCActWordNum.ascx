<%@ Control Language="C#" AutoEventWireup="false" Inherits="UI.ActMixPay.Web.UC.UCActWordNum" %>
動支編號：<asp:Label ID="LBAcmWordNum" runat="server" />
