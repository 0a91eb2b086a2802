// The search dialogs' OK: hands the chosen criteria (the filled-in lists' and boxes' ids and values, as a query
// string) to the page that opened the dialog, whose list query makes them its where text with parameters, runs
// that page's search and closes.
var aryCriteria = ["DDLBgtDep", "DDLWorkDep", "DDLAccKind", "DDLBgtSource", "DDLWorkUnit", "DDLMonth", "DDLPlan", "DDLOul", "DDLPayKind",
    "TBStaff", "TBMemo", "TBMoney", "TBAcvMemo", "TBacvMoney", "TBAcmWordNum", "DDLFinalKind", "DDLLevelKind", "TBAcmPayName"];
function fnGetValue(strID) {
    var obj = document.getElementById(strID);
    return obj ? obj.value.replace(/^\s+|\s+$/g, "") : "";
}
function fnSearchOK() {
    var strFind = "", x;
    for (var i = 0; i < aryCriteria.length; i++)
        if ((x = fnGetValue(aryCriteria[i]))) strFind += (strFind ? "&" : "") + aryCriteria[i] + "=" + encodeURIComponent(x);
    var objOpener = window.opener;
    if (objOpener && !objOpener.closed) {
        objOpener.document.getElementById("TBFindSql").value = strFind;
        objOpener.__doPostBack("BtnSearch", "");
    }
    window.close();
}
