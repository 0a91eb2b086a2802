' Builds the search page's drop-down filters. On the first request Page_Load fills the budget
' department, work department, account kind, budget source, business unit, plan and outlay lists,
' and later postbacks refill the plan and outlay lists when a selection changes. Every fill goes
' through ToolsFun.WebDDListFun.SetItems with a data table from the DB layer. Page_Load must run
' first on each request, because it sets the mode flag, the default unit and the year that the
' change handlers also read. The plan and outlay queries use the budget department selection, so
' that list has to be filled before them.
Imports ToolsFun.ConvertFun
Public Class FrmSearch
    Inherits System.Web.UI.Page
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim BindFlag As Boolean = False
    Dim strAddYear, strAddNo As String
    Dim strLoginDepName, strLoginUserName, strLoginDepNo, strLoginUserNo As String
    Dim strModFlag As String 'mod=1:申請 mod=2:出納付款作業 mod=3:會計業務 mod=4:審核  5 申請 可以查詢全部單位 不預設值


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The mod query value decides which department lists are narrowed to the default unit; any
        ' value not tested below falls to the Else branches.
        strModFlag = Request.QueryString("mod")
        strDefDepNo = Session("default_UnitNo")
        intDefYear = Session("Default_Year")
        Dim strdate As String
        ' Date cutoff for the lists: the session year plus 1911 is compared with today's year, so
        ' session year 112 on a day in 2023 gives today as "2023/5/7" (month and day not padded),
        ' and any other year gives that year's "/12/31".
        If intDefYear + 1911 = Date.Today.Year Then
            strdate = intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            strdate = intDefYear + 1911 & "/" & "12/31"
        End If
        ' Lists are filled only on the first request, so postbacks keep the user's selections.
        If Not IsPostBack Then


            '主辦單位
            If strModFlag = "5" Then '申請

                ToolsFun.WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , strdate), "......")

            Else

                ToolsFun.WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strdate), "......")
            End If


            'strModFlag = "1" 申請單位
            If strModFlag = "2" OrElse strModFlag = "3" OrElse strModFlag = "5" Then     ' 出帳單位 審核單位  '銷帳作業 可以查詢微調單位
                ToolsFun.WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , strdate), "......")
            Else
                ' Other modes see only the default unit, and SetItems is called without the
                ' placeholder text argument that the other lists pass.
                ToolsFun.WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , strdate))
            End If

            ToolsFun.WebDDListFun.SetItems(DDLAccKind, DB.BasicData.DAT.BasicDataDT.GetAccKindDT(), "......")


            '-----------------------------------------------
            '       經費來源
            '+ 選項值：預算年度、預算主辦部門編號
            '+ 選項顯示：單位名稱 
            '-----------------------------------------------
            ToolsFun.WebDDListFun.SetItems(DDLBgtSource, DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(, intDefYear), "......")

            '-----------------------------------------------
            '       業務單位
            '+ 選項值：單位編號
            '+ 選項顯示：單位名稱 
            '-----------------------------------------------
            ToolsFun.WebDDListFun.SetItems(DDLWorkUnit, DB.BasicData.DAT.BasicDataDT.GetBizNameDT("", intDefYear), "......")




            ' Reads DDLBgtDep's current selection, so this must come after that list is filled.
            ToolsFun.WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intDefYear, DDLBgtDep.SelectedValue, , strdate, , , False, 2), "......")

            '支出科目
            Dim strAryOul() As String
            Dim strCodeVer As String
            Dim stroulCode As String
            strAryOul = DDLOul.SelectedValue.Split(":")

            ' Only a value with exactly two colon-separated parts is split into a code version and
            ' an outlay code; otherwise both stay Nothing and reach the query unset.
            If UBound(strAryOul) = 1 Then
                strCodeVer = Val(strAryOul(0))
                stroulCode = strAryOul(1)
            End If

            ' The select fragment builds each item value as version:code, the same shape that the
            ' split above expects.
            ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", strCodeVer, DDLBgtDep.SelectedValue, stroulCode, , strdate, , , True, , , , True), "......", , , False)


        End If


    End Sub

    ''' <summary>
    ''' Relies on Page_Load having set intDefYear earlier in the same postback, and recomputes the
    ''' same date cutoff before refilling the plan list.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        '須抓科目計畫 所以參數少了一個 多傳 strdate
        Dim strdate As String
        If intDefYear + 1911 = Date.Today.Year Then
            strdate = intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            strdate = intDefYear + 1911 & "/" & "12/31"
        End If

        ToolsFun.WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(, intDefYear, DDLBgtDep.SelectedValue, , strdate, , , False, 1), "......")

    End Sub

    Protected Sub DDLPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        '須抓支出科目計畫 參數少了一個 多傳 strdate
        Dim strdate As String
        If intDefYear + 1911 = Date.Today.Year Then
            strdate = intDefYear + 1911 & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            strdate = intDefYear + 1911 & "/" & "12/31"
        End If

        Dim strAryOul() As String
        Dim strCodeVer As String
        Dim stroulCode As String
        ' The outlay list's own previous selection is read before its items are replaced, so the
        ' old choice feeds the filter of the new query.
        strAryOul = DDLOul.SelectedValue.Split(":")

        If UBound(strAryOul) = 1 Then
            strCodeVer = Val(strAryOul(0))
            stroulCode = strAryOul(1)
        End If

        ToolsFun.WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", strCodeVer, DDLBgtDep.SelectedValue, stroulCode, , strdate, , , True, , , , True), "......", , , False)
    End Sub
End Class
