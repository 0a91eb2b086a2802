// The payment page's client calls: the search dialog, and the larger program's report menu,
// payment-detail and travel-choice pages, whose addresses are settings in Web.config.
function fnOpenSetting(strSettingID, strQuery) {
    var strUrl = document.getElementById(strSettingID).value;
    window.open(strUrl + (strUrl.indexOf("?") < 0 ? "?" : "&") + strQuery.replace(/^&/, ""), strSettingID);
}
function fnCallSearchDialog() {
    // The search runs when the dialog hands back its criteria, not on this click.
    if (window.event) window.event.preventDefault();
    window.open("FrmSearchPay.aspx?mod=" + document.getElementById("TBModFlag").value, "FrmSearchPay", "width=760,height=520");
}
function fnCallReportMenuAct(strQuery) { fnOpenSetting("hdfReportMenuActUrl", strQuery); }
function fnCallPayDtlDialog(strQuery) { fnOpenSetting("hdfPayDtlDialogUrl", strQuery); }
function fnOpenTrlDataChoose() {
    fnOpenSetting("hdfTrlDataChooseUrl", "");
}
function DisableAfterSubmit() {
    var objBtn = document.getElementById("BtnSave");
    window.setTimeout(function () { objBtn.disabled = true; }, 0);
}
