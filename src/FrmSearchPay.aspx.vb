' Fills the filter drop-downs of a payment search page from lookups keyed by the budget year and
' unit stored in session. Page_Load reads the query-string mode, unit and year on every request,
' but populates the department, account kind, budget source, work unit, plan and outlay lists only
' on first load. The two selection handlers rebuild dependent lists on postback, relying on the
' year field that Page_Load set earlier in the same request. Every lookup passes a business date
' derived from the budget year.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports MyLib
Imports MyLib.WebTool
Imports MyLib.WebMsgBox
Imports ComponentArt.Web.UI
Imports MyLib.SessionFun
Imports ToolsFun

Imports Sys.Standard

Partial Class FrmSearchPay
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from session in Page_Load on each request; the change handlers read it, which works
    ''' because Load runs before postback control events.
    ''' </summary>
    Dim intDefYear As Integer       '預設預算年度
    Dim intDefMonth As Integer      '預設執行月份
    Dim strDefDepNo As String       '預設執行機關
    Dim strDefUserNo As String      '登入人員單位代碼
    Dim strDefUserName As String    '登入人員名稱
    Dim strDefDepName As String     '登入人員單位名稱
    Dim strDefRankNo As String      '預設職務層級
    Dim BindFlag As Boolean = False

    Dim strAddYear As String
    Dim strAddNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String       '登入使用者所屬單位代碼
    Dim strLoginUserNo As String
    Dim strModFlag As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dt As DataTable

        ' Mode "5" limits the budget department list to the session unit, while "2", "3" and "5"
        ' open the work department list to all units.
        strModFlag = Request.QueryString("mod")
        strDefDepNo = Session("default_UnitNo")
        intDefYear = Session("Default_Year")

        Dim strBizDate As String
        ' The stored year plus 1911 gives the calendar year; if that is the current year the date
        ' is today, otherwise December 31 of that year, so a past year is looked up as of its year
        ' end.
        If (intDefYear + 1911) = DateTime.Today.Year Then
            strBizDate = (intDefYear + 1911) & "/" &
                                        DateTime.Today.Month & "/" &
                                        DateTime.Today.Day
        Else
            strBizDate = (intDefYear + 1911) & "/12/31"
        End If
        ' Lists are filled only on the first request so postbacks keep the user's choices.
        If Not IsPostBack Then
            If strModFlag = "5" Then
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, strBizDate, 0, False, Nothing, Nothing)
                WebDDListFun.SetItems(DDLBgtDep, dt, "......", Nothing, False, True)
            Else
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBizDate, 0, False, Nothing, Nothing)
                WebDDListFun.SetItems(DDLBgtDep, dt, "......", Nothing, False, True)

            End If

            If strModFlag = "2" OrElse strModFlag = "3" OrElse strModFlag = "5" Then
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strBizDate, 0, False, Nothing, Nothing)
                WebDDListFun.SetItems(DDLWorkDep, dt, "......", Nothing, False, True)
            Else
                ' Other modes list only the session unit with no leading blank item, so the work
                ' department is fixed to that unit.
                dt = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, strBizDate, 0, False, Nothing, Nothing)
                WebDDListFun.SetItems(DDLWorkDep, dt, Nothing, Nothing, False, True)

            End If

            dt = DB.BasicData.DAT.BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing)
            WebDDListFun.SetItems(DDLAccKind, dt, "......", Nothing, False, True)

            dt = DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing)
            WebDDListFun.SetItems(DDLBgtSource, dt, "......", Nothing, False, True)

            dt = DB.BasicData.DAT.BasicDataDT.GetBizNameDT("", intDefYear, Nothing, Nothing, Nothing, ":", Nothing, Nothing)
            WebDDListFun.SetItems(DDLWorkUnit, dt, "......", Nothing, False, True)

            ' Plans are filtered by whatever item the department list selects right after it is
            ' filled.
            dt = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, Nothing, strBizDate, Nothing, ":", False, 2, Nothing, Nothing, False, False)
            WebDDListFun.SetItems(DDLPlan, dt, "......", Nothing, False, True)

            ' Outlay values have the form version:code, matching the Code column built below; if
            ' the value does not split into exactly two parts, both pieces stay Nothing and are
            ' passed as Nothing.
            Dim aryOulCode() As String = DDLOul.SelectedValue.Split(":")
            Dim strCodeVer As String
            Dim strOulCode As String
            If UBound(aryOulCode) = 1 Then
                ' Val keeps only the leading numeric part, and Option Strict Off lets the number
                ' be stored in the string variable.
                strCodeVer = Val(aryOulCode(0))
                strOulCode = aryOulCode(1)
            End If
            ' The select list joins version and code with a colon so a chosen item splits back as
            ' above; DISTINCT drops repeated rows.
            dt = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                                 strCodeVer, DDLBgtDep.SelectedValue,
                                                                 strOulCode, Nothing, strBizDate, Nothing, ":", True, Nothing, Nothing, Nothing, True)
            WebDDListFun.SetItems(DDLOul, dt, "......", Nothing, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the plan list for the newly chosen department with the same business date rule; it
    ''' passes 1 where Page_Load passes 2 in the same argument position.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        Dim dt As DataTable

        Dim strBizDate As String
        If (intDefYear + 1911) = DateTime.Today.Year Then
            strBizDate = (intDefYear + 1911) & "/" &
                                        DateTime.Today.Month & "/" &
                                        DateTime.Today.Day
        Else
            strBizDate = (intDefYear + 1911) & "/12/31"
        End If

        dt = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, Nothing, strBizDate, Nothing, ":", False, 1, Nothing, Nothing, False, False)
        WebDDListFun.SetItems(DDLPlan, dt, "......", Nothing, False, True)
    End Sub
    ''' <summary>
    ''' Reruns the outlay query from Page_Load, filtered by the current outlay selection and budget
    ''' department; the plan value is not passed.
    ''' </summary>
    Protected Sub DDLPlan_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLPlan.SelectedIndexChanged
        Dim dt As DataTable

        Dim strBizDate As String
        If (intDefYear + 1911) = DateTime.Today.Year Then
            strBizDate = (intDefYear + 1911) & "/" &
                                        DateTime.Today.Month & "/" &
                                        DateTime.Today.Day
        Else
            strBizDate = (intDefYear + 1911) & "/12/31"
        End If
        Dim aryOulCode() As String = DDLOul.SelectedValue.Split(":")
        Dim strCodeVer As String
        Dim strOulCode As String
        If UBound(aryOulCode) = 1 Then
            strCodeVer = Val(aryOulCode(0))
            strOulCode = aryOulCode(1)
        End If
        dt = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                        strCodeVer, DDLBgtDep.SelectedValue, strOulCode,
                                                        Nothing, strBizDate, Nothing, ":", True, Nothing, Nothing, Nothing, True)
        WebDDListFun.SetItems(DDLOul, dt, "......", Nothing, False, False)
    End Sub
End Class
