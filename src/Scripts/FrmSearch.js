// The search dialogs' OK: builds the where text of the chosen criteria over the payment page's list
// query (documents M, their sub-numbers M1, budget lines and payments), hands it to the page that
// opened the dialog, runs that page's search and closes.
function fnSqlText(strValue) { return "N'" + strValue.replace(/'/g, "''") + "'"; }
function fnGetValue(strID) {
    var obj = document.getElementById(strID);
    return obj ? obj.value.replace(/^\s+|\s+$/g, "") : "";
}
function fnSearchOK() {
    var strWhere = "", x;
    var strLine = " AND EXISTS (SELECT 1 FROM actVisa V WHERE V.acmYear = M.acmYear AND V.acmNo = M.acmNo";
    if ((x = fnGetValue("DDLBgtDep"))) strWhere += " AND M.acmBgtUnitNo = " + fnSqlText(x);
    if ((x = fnGetValue("DDLWorkDep"))) strWhere += " AND ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = " + fnSqlText(x);
    if ((x = fnGetValue("DDLAccKind"))) strWhere += " AND M.acmAccKind = " + fnSqlText(x);
    if ((x = fnGetValue("DDLBgtSource"))) {
        x = x.split(":");
        strWhere += " AND M.acmYear = " + (parseInt(x[0], 10) || 0) + " AND M.acmBgtUnitNo = " + fnSqlText(x[1] || "");
    }
    if ((x = fnGetValue("DDLWorkUnit"))) strWhere += " AND M.acmBizNo = " + fnSqlText(x);
    if ((x = fnGetValue("DDLMonth"))) strWhere += " AND M.acmMonth = " + (parseInt(x, 10) || 0);
    if ((x = fnGetValue("DDLPlan"))) strWhere += strLine + " AND V.plaPlanCode = " + fnSqlText(x) + ")";
    if ((x = fnGetValue("DDLOul"))) {
        x = x.split(":");
        strWhere += strLine + " AND V.codCodeVer = " + (parseInt(x[0], 10) || 0) + " AND V.oulOutlayCode = " + fnSqlText(x[1] || "") + ")";
    }
    if ((x = fnGetValue("DDLPayKind"))) strWhere += " AND M.acmPayKind = " + fnSqlText(x);
    if ((x = fnGetValue("TBStaff"))) strWhere += " AND ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) LIKE " + fnSqlText("%" + x + "%");
    if ((x = fnGetValue("TBMemo"))) strWhere += " AND M.acmMemo LIKE " + fnSqlText("%" + x + "%");
    if ((x = fnGetValue("TBMoney"))) strWhere += " AND ISNULL(M1.acmMoney, M.acmMoney) = " + (parseFloat(x) || 0);
    if ((x = fnGetValue("TBAcvMemo"))) strWhere += strLine + " AND V.acvMemo LIKE " + fnSqlText("%" + x + "%") + ")";
    if ((x = fnGetValue("TBacvMoney"))) strWhere += strLine + " AND V.acvMoney = " + (parseFloat(x) || 0) + ")";
    if ((x = fnGetValue("TBAcmWordNum"))) strWhere += " AND M.acmWordNum LIKE " + fnSqlText(x + "%");
    if ((x = fnGetValue("DDLFinalKind"))) strWhere += " AND ISNULL(M.acmFinalFlag, '0') = " + fnSqlText(x);
    if ((x = fnGetValue("DDLLevelKind"))) strWhere += " AND ISNULL(M1.acmNo1, 0) " + (x == "1" ? "> 0" : "= 0");
    if ((x = fnGetValue("TBAcmPayName")))
        strWhere += " AND EXISTS (SELECT 1 FROM actPay P WHERE P.acmYear = M.acmYear AND P.acmNo = M.acmNo AND P.acpPayName LIKE " + fnSqlText("%" + x + "%") + ")";
    var objOpener = window.opener;
    if (objOpener && !objOpener.closed) {
        objOpener.document.getElementById("TBFindSql").value = strWhere;
        objOpener.__doPostBack("BtnSearch", "");
    }
    window.close();
}
