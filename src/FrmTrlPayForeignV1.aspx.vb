Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Threading.Thread
Imports MyLibrary.StringExt
Imports MyExtensionsTools
Imports DB.BaseSql.DAT.BaseFun
Imports BL.Act.WS
Imports BL.ActBudgetCheck.Biz
Imports cePageAction = MyCoreTools.EnumFun.PageAction

Public Class FrmTrlPayForeignV1
    Inherits MyCoreTools.MyBasePage

    ''' <summary>
    ''' intDefYear and intDefMonth are copied from the session defaults on every Load. The year is
    ''' the acmYear and acpPayYear in most database calls below, and the month picks the initial
    ''' DDLSortMonth position.
    ''' </summary>
    Private intDefYear As Integer
    Private intDefMonth As Integer

    ''' <summary>
    ''' Set by BindGrid1Data once it has assigned a new DataSource. The actual DataGrid1.DataBind is
    ''' deferred to PreRender, so filter, sort and button handlers that run later in the same
    ''' request all work against one final binding.
    ''' </summary>
    Private BindFlag As Boolean = False
    ''' <summary>
    ''' Read from the "acppayno" query string on every Load. Val turns a missing or non-numeric
    ''' value into 0.
    ''' </summary>
    Private intDefAcpPayNo As Integer
    Private intDefAcmNo1 As Integer
    Private strMenuID As String
    ''' <summary>
    ''' Query-string "acmwordnum". When it is not empty, LoadGrid1Data clears the month filter and
    ''' limits the grid to rows whose top, source or own word number equals it. It keeps the same
    ''' search active across postbacks.
    ''' </summary>
    Private strAcmWordNum As String
    ''' <summary>
    ''' Set by BtnSave_Click to the saved record's word number. LoadGrid1Data then ORs in rows with
    ''' that word number, so the just-saved record stays visible even when the current filters would
    ''' exclude it.
    ''' </summary>
    Private strLoadAddMe As String = ""
    ''' <summary>
    ''' Key of the record just saved, set by BtnSave_Click. PreRender moves the grid to this
    ''' acmNo/acmNo1 through MoveToCurrentData and then resets it to 0 (Nothing) so the jump happens
    ''' once.
    ''' </summary>
    Private intAddAcmNo As Integer
    Private intAddAcmNo1 As Integer
    Private intAddAcmYear As Integer
    ''' <summary>
    ''' When True, the next SetAllCtrlVariable calls SetUCData on the pay-sequence control and then
    ''' clears the flag. It is raised whenever the selected grid row or the bound data changes, so
    ''' that control reloads its pay numbers for the new keys.
    ''' </summary>
    Private bolReLoadAcpPayNoPrv As Boolean = False
    Private objUCAcpPayNoPrv As UC.UCAcpPayNoPrv
    Private objUCAcmWordNum As UC.UCActWordNum
    Private objUCActPay As UC.UCActPayMix
    Private objUCActPayVisaMix As UC.UCActPayVisaMix

    Private objUCActPayTrl As TrlMixPay.UC.UCActPayTrl
    Private objUCActPayTrlDtl As TrlMixPay.UC.UCActPayTrlDtl

    Public strDefAcmActKind As String
    ''' <summary>
    ''' Val turns a missing AppSettings entry into 0, so the flag is "0" unless the setting is
    ''' numeric. Only the value "1" turns on the calls that delete and re-export the
    ''' accounting-system visa data during save, delete and approval.
    ''' </summary>
    Private strSentFlag As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "").ToString
    Private intUsrNo As Integer = 0
    Private intUsePowerNo As Integer = 0
    ''' <summary>
    ''' Menu-mode key "chkPower". When it is "1", add, edit and delete first call
    ''' CheckActNotPowerCnt and refuse when it reports any row.
    ''' </summary>
    Private strchkPowerFlag As String
    Private strPayFormName As String

#Region " Web 表單設計工具產生的程式碼 "

    Private Sub FrmTrlPayForeignV1_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' These flags are set in Init so that MyBasePage can apply authentication, session and
        ' no-cache checks before Load runs.
        Me.CheckAuthentication = True
        Me.CheckSession = True
        Me.AddMetaNoCache = True
    End Sub

#End Region

    Private Sub FrmTrlPayForeignV1_InitComplete(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.InitComplete

    End Sub

    Private Sub FrmTrlPayForeignV1_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreInit

    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The `& ""` turns a missing query-string value (Nothing) into an empty string. Because of
        ' this, strAcmWordNum <> "" can be tested safely later.
        strAcmWordNum = Request.QueryString("acmwordnum") & ""
        intDefAcmNo1 = Val(Request.QueryString("acmno1") & "")
        intDefAcpPayNo = Val(Request.QueryString("acppayno") & "")

        ' The menu mode's "acmActKind" decides the page layout. The value "1" shows the travel
        ' controls (UCActPayTrl/UCActPayTrlDtl) and hides the department filter and tbType. It
        ' also copies the value into hdfAcmActKind for client script.
        strDefAcmActKind = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("acmActKind")
        Call MyLibrary.WebControlExt.SetControlValue(Me, "hdfAcmActKind", strDefAcmActKind)

        intDefYear = MySessionTools.SessionManager.Default_Year
        intDefMonth = MySessionTools.SessionManager.Default_Month

        ' The user controls are assigned to typed fields on every request, because instance fields
        ' do not survive a postback. SetAllCtrlVariable and the save and delete routines use these
        ' references.
        objUCAcpPayNoPrv = Me.UCAcpPayNoPrv1
        objUCAcmWordNum = Me.UCActWordNum1

        objUCActPay = Me.UCActPayMix1
        objUCActPayVisaMix = Me.UCActPayVisaMix1

        objUCActPayTrl = Me.UCActPayTrl1
        objUCActPayTrlDtl = Me.UCActPayTrlDtl1

        intUsrNo = ToolsFun.StrFun.atoi(System.Web.HttpContext.Current.Session("default_UserSysNo"))
        intUsePowerNo = ToolsFun.StrFun.atoi(DB.sysMenu.DAT.sysMenuBZ.Request("usePowerNo", True))

        ' The detail control raises GetAcpTrlNo to ask the page for its keys. SetAcpTrlNo answers
        ' through ByRef arguments. The handler is added on every request because event wiring is
        ' not kept across postbacks.
        AddHandler objUCActPayTrlDtl.GetAcpTrlNo, AddressOf SetAcpTrlNo
        If Not IsPostBack Then
            ' The month drop-down is positioned by index, so item n of DDLSortMonth must be month
            ' n. For example, a default month of 3 selects the fourth item.
            Me.DDLSortMonth.SelectedIndex = intDefMonth


            ' Delete asks for confirmation twice. The postback goes ahead only if both confirms
            ' return true.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The client script disables the button to block double submits. The postback
            ' reference is appended so that the BtnSave click still posts back after the button
            ' has been disabled.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & Me.GetPostBackEventReference(BtnSave) & ";")
            btnChooseTrlData.Attributes.Add("onclick", "fnOpenTrlDataChoose();")

            ' In travel mode the department filter is hidden. In modes "2" and "3" the list shows
            ' all departments with a "......" first item and the user's unit pre-selected. In
            ' other modes it holds only the user's own unit.
            If strDefAcmActKind = "1" Then
                Me.DDLSortDep.Visible = False
            Else
                Me.DDLSortDep.Visible = True
                If objParamBox.Get_Mode = "2" OrElse objParamBox.Get_Mode = "3" Then
                    Call ToolsFun.WebDDListFun.SetItems(Me.DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , Today), "......")
                    Me.DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLSortDep.Items, MySessionTools.SessionManager.Default_UnitNo)
                Else
                    Call ToolsFun.WebDDListFun.SetItems(Me.DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, MySessionTools.SessionManager.Default_UnitNo, , Today))
                End If
            End If

            ' On the first request the page starts in browse state. BindGrid1Data only sets the
            ' DataSource here, and PreRender performs the bind.
            Call BtnSaveStatus()
            Call BindGrid1Data()

        End If

        ' Called here so that control events raised after Load see user controls that already
        ' carry the selected row's keys. PreRender calls it again once the selection is final.
        Call SetAllCtrlVariable()

        ' The mode is copied into a hidden field so client script can read it.
        Me.TBModFlag.Value = objParamBox.Get_Mode
        strchkPowerFlag = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("chkPower")
    End Sub

    Private Sub FrmTrlPayForeignV1_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' This is the deferred bind requested by BindGrid1Data. bolReLoadAcpPayNoPrv is raised so
        ' the pay-sequence control reloads for whatever row is selected after the new binding.
        If BindFlag Then
            Me.DataGrid1.DataBind()
            BindFlag = False
            bolReLoadAcpPayNoPrv = True
        End If

        ' Set by BtnSearch_Click. The grid is rebound with the search text held in TBFindSql, and
        ' the page returns to defPage. The first row is selected because ClearGrid1Index reset the
        ' index to -1 and CheckGrid1IndexValide raises it to 0.
        If Me.PageAction = cePageAction.txtSearch Then

            Call BindGrid1Data(parWhereTxt:=TBFindSql.Value)
            Me.PageAction = cePageAction.defPage
            Me.DataGrid1.DataBind()
            bolReLoadAcpPayNoPrv = True

            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()

                'grid keys
                Dim intAcmNo As Integer
                Dim intAcmNo1 As Integer
                Dim strAcmWordNum As String = Nothing

                ' The keys come from the Label controls in the selected row's template. A label
                ' that cannot be found leaves its key at 0 or Nothing.
                With Me.DataGrid1.Items(DataGrid1.SelectedIndex)

                    Dim lbdgAcmNo As Label = .FindControl("LBdgAcmNo")
                    If lbdgAcmNo IsNot Nothing Then intAcmNo = lbdgAcmNo.Text

                    Dim lbdgAcmNo1 As Label = .FindControl("LBdgAcmNo1")
                    If lbdgAcmNo1 IsNot Nothing Then intAcmNo1 = lbdgAcmNo1.Text

                    Dim LBdgAcmWordNum As Label = .FindControl("LBdgAcmWordNum")
                    If LBdgAcmWordNum IsNot Nothing Then strAcmWordNum = LBdgAcmWordNum.Text

                End With
                Call GetCurrentData(intAcmNo, intAcmNo1, strAcmWordNum)
                ' The first cell of the selected row shows "V" as the selection marker. It is
                ' written after the bind, because binding would overwrite it.
                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"

            Else
                TxtClear()
            End If

        ElseIf Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate Then

            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If

        Else

            If Me.DataGrid1.Items.Count > 0 Then
                Call CheckGrid1IndexValide()
                ' After a save, intAddAcmNo holds the saved record's key. MoveToCurrentData
                ' rebinds and jumps to that record's page and row. Without a saved record, the
                ' current row's main data is reloaded instead.
                If intAddAcmNo <> 0 Then
                    Call MoveToCurrentData(Me.intAddAcmNo, Nothing, Nothing, Nothing, Me.intAddAcmNo1)
                    Me.intAddAcmNo = Nothing
                Else
                    Dim intAcmNo As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo")
                    Dim intAcmNo1 As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1")
                    Dim strAcmWordNum As String = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmWordNum")
                    Call GetCurrentData(intAcmNo, intAcmNo1, strAcmWordNum)
                End If
                Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                TxtClear()
            End If

            Me.PageAction = cePageAction.defPage
        End If

        ' Runs again after the selection is final. The user controls now receive the keys of the
        ' row that will actually render, which may differ from the row seen in Page_Load.
        Call SetAllCtrlVariable()

        ' The pass and absence fields are reloaded from the database only outside create and
        ' update, so values typed during editing are not overwritten.
        If Me.PageAction <> cePageAction.txtCreate AndAlso Me.PageAction <> cePageAction.txtUpdate Then
            Call LoadPassData()
            Call LoadAbsenceNo()
        End If

        Call SetControlsVisible()
        Call SetControlsEnable()
        ' The order matters. SetControlsEnable sets the button states first, and ChkActDataInCash
        ' can then disable edit and delete on top of them.
        Call ChkActDataInCash()

    End Sub

    Private Sub FrmTrlPayForeignV1_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Dim intAcmNo As Integer = 0, intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        ' The pay number is looked up from the pay-sequence control's acpPayNoPrv. When the grid
        ' is empty, intAcmNo stays 0.
        Dim intAcpPayNo As Integer = DB.ActMixPay.DAT.ActMixPayFun.GetAcpPayNoByAcpPayNoPrv(intDefYear, intAcmNo, intDefYear, Me.objUCAcpPayNoPrv.acpPayNoPrv)

        Dim strCallReportMenuAct As String
        If Me.strDefAcmActKind = "1" Then
            ' This builds the query fragment that the print menu script receives. It carries the
            ' year, record keys, word number, pay numbers, kid number, act kind and the
            ' PageDataQty parameter.
            strCallReportMenuAct = "&acmYear=" & intDefYear & "&acmNo=" & intAcmNo & "&acmwordnum=" & Me.objUCAcmWordNum.AcmWordNum & "&acmNo1=" & intAcmNo1 & "&acpPayYear=" & intDefYear & "&acpPayNo=" & intAcpPayNo & "&acpPayNoPrv=" & Me.objUCAcpPayNoPrv.acpPayNoPrv & "&acmkidnum=" & objParamBox.Get_AcmKidNum & "&acmActKind=" & Me.strDefAcmActKind & "&PageDataQty=" & objParamBox.Item("PageDataQty").ToString
            Me.BtnPrint.Attributes.Add("onclick", "fnCallReportMenuAct('" & strCallReportMenuAct & "');")
        Else
            strCallReportMenuAct = "&acmYear=" & intDefYear & "&acmNo=" & intAcmNo & "&acmwordnum=" & Me.objUCAcmWordNum.AcmWordNum & "&acmNo1=" & intAcmNo1 & "&acpPayYear=" & intDefYear & "&acpPayNo=" & intAcpPayNo & "&acpPayNoPrv=" & Me.objUCAcpPayNoPrv.acpPayNoPrv & "&acmkidnum=" & objParamBox.Get_AcmKidNum & "&acmActKind=" & Me.strDefAcmActKind & "&PageDataQty=" & objParamBox.Item("PageDataQty").ToString
            Me.BtnPrint.Attributes.Add("onclick", "fnCallReportMenuAct('" & strCallReportMenuAct & "');")
        End If

        ' The pay-detail dialog gets the same fragment without acmActKind. The button is looked up
        ' with FindControl because the page may not contain it.
        strCallReportMenuAct = "&acmYear=" & intDefYear & "&acmNo=" & intAcmNo & "&acmwordnum=" & Me.objUCAcmWordNum.AcmWordNum & "&acmNo1=" & intAcmNo1 & "&acpPayYear=" & intDefYear & "&acpPayNo=" & intAcpPayNo & "&acpPayNoPrv=" & Me.objUCAcpPayNoPrv.acpPayNoPrv & "&acmkidnum=" & objParamBox.Get_AcmKidNum & "&PageDataQty=" & objParamBox.Item("PageDataQty").ToString
        Dim btnShowPayDtlData As HtmlControls.HtmlInputButton = Me.FindControl("BtnPayDtlData")
        If btnShowPayDtlData IsNot Nothing Then
            btnShowPayDtlData.Attributes.Add("onclick", "fnCallPayDtlDialog('" & strCallReportMenuAct & "');")
        End If

        ' Runs in PreRenderComplete, after all PreRender work. It re-evaluates BtnAdd from the
        ' final contents of the visa-mix grid.
        Call SetControlsEnable2()

    End Sub

    ''' <summary>
    ''' Handler for UCActPayTrlDtl.GetAcpTrlNo. It fills the caller's ByRef arguments with the
    ''' session year, the pay control's acmNo/acmNo1, and the travel control's AcpTrlNo.
    ''' </summary>
    Private Sub SetAcpTrlNo(ByRef parAcmYear As Integer, ByRef parAcmNo As Integer, ByRef parAcmNo1 As Integer, ByRef parAcpPayYear As Integer, ByRef parAcpTrlNo As Integer)

        parAcmYear = MySessionTools.SessionManager.Default_Year
        parAcmNo = objUCActPay.AcmNo
        parAcmNo1 = objUCActPay.AcmNo1
        parAcpPayYear = MySessionTools.SessionManager.Default_Year
        parAcpTrlNo = objUCActPayTrl.AcpTrlNo

    End Sub

    ''' <summary>
    ''' Pushes the selected row's keys and the current PageAction into every user control. The
    ''' pay-sequence control is set first because the later controls read its acpPayNoPrv. With an
    ''' empty grid all keys are 0.
    ''' </summary>
    Private Sub SetAllCtrlVariable()

        Dim acmno As Integer = 0
        Dim acmno1 As Integer = 0

        If Me.DataGrid1.Items.Count > 0 Then
            acmno = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            acmno1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        ' tbType is shown only when the act kind is not "1", which is the opposite of the travel
        ' controls' visibility.
        tbType.Visible = (strDefAcmActKind <> "1")

        With Me.objUCAcmWordNum
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1
        End With

        With Me.objUCAcpPayNoPrv
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1

            If bolReLoadAcpPayNoPrv Then
                .SetUCData()
                bolReLoadAcpPayNoPrv = False
            End If
            ' The foreign actions come from BtnAdd_Click and BtnEdit_Click. Each control is told
            ' to enter add or edit mode. The last block then changes PageAction into
            ' txtCreate/txtUpdate, so later calls in the same request do not run AddData or
            ' EditData again.
            Select Case PageAction
                Case cePageAction.foreignCreate
                    Call .AddData()
                Case cePageAction.foreignUpdate
                    Call .EditData()
            End Select
        End With

        With Me.objUCActPay
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1

            .acpPayYear = MySessionTools.SessionManager.Default_Year
            Dim intAcpPayNoPrv As Integer = objUCAcpPayNoPrv.acpPayNoPrv
            ' An acpPayNoPrv of 0 is passed to the pay control as -1, while the other controls
            ' receive 0. UpdateAcmReadyFlag later reads this control's acpPayNoPrv, so it also
            ' sees -1 in that case.
            .acpPayNoPrv = IIf(intAcpPayNoPrv = 0, -1, intAcpPayNoPrv)

            .acmActKind = strDefAcmActKind

            .TrActBuyKindVisible = True
            Select Case PageAction
                Case cePageAction.foreignCreate
                    Call .AddData()
                Case cePageAction.foreignUpdate
                    Call .EditData()
            End Select
        End With

        With Me.objUCActPayVisaMix
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1

            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv
            .acmActKind = strDefAcmActKind
            ' Comes from the page parameter "ShowFundAccDetailNo". The `& ""` turns a missing
            ' value into an empty string.
            .strShowFundAccDetailNo = objParamBox.Item("ShowFundAccDetailNo") & ""
            Select Case PageAction
                Case cePageAction.foreignCreate
                    Call .AddData()
                Case cePageAction.foreignUpdate
                    Call .EditData()
            End Select
        End With

        With Me.objUCActPayTrl
            ' The travel controls exist on every page but are shown only in travel mode. The same
            ' test decides whether the save and delete routines touch their data.
            .Visible = (strDefAcmActKind = "1")
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1

            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv
            Select Case PageAction
                Case cePageAction.foreignCreate
                    Call .AddData()
                Case cePageAction.foreignUpdate
                    Call .EditData()
            End Select
        End With

        With Me.objUCActPayTrlDtl
            .Visible = (strDefAcmActKind = "1")
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = acmno
            .AcmNo1 = acmno1

            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv
            Select Case PageAction
                Case cePageAction.foreignCreate
                    Call .AddData()
                Case cePageAction.foreignUpdate
                    Call .EditData()
            End Select
        End With

        ' Converts the one-shot foreign action into the steady editing state. PreRender, the save
        ' handler and the grid handlers all test for txtCreate/txtUpdate.
        Select Case PageAction
            Case cePageAction.foreignCreate
                Me.PageAction = cePageAction.txtCreate
            Case cePageAction.foreignUpdate
                Me.PageAction = cePageAction.txtUpdate
        End Select
    End Sub

    ''' <summary>
    ''' Reads one main record by year, kid number, acmNo, word number and acmNo1. ShowGridSelectData
    ''' copies its flags into the checkboxes. An empty result leaves the checkboxes unchanged, and
    ''' the table is disposed afterwards.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        Dim tmpdt As DataTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, objParamBox.Get_AcmKidNum, 0,
                            parAcmNo, parAcmWordNum, "1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0,
                            parAcmNo1, Nothing, parWhereTxt, parOrderTxt, 2, "", Nothing, "1", "1")
        With tmpdt
            If .Rows.Count > 0 Then

                Call ShowGridSelectData(.Rows(0))

            End If
            .Dispose()
        End With

    End Sub

    ''' <summary>
    ''' Reloads the grid with the current department and find filters and looks for a record. It
    ''' searches by acmNo (plus acmNo1 when positive), or by word number when parAcmNo is not
    ''' positive. It then binds the page that holds the record. If no row matches, it shows a
    ''' message instead.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parAcmNo1 As Integer = 0)

        Dim tmpdt As DataTable
        If objParamBox.Get_LoadSortDepFlag = "0" Then
            tmpdt = LoadGrid1Data(parWorkUnitNo:=Me.DDLSortDep.SelectedValue, parWhereTxt:=TBFindSql.Value)
        Else
            tmpdt = LoadGrid1Data(parBgtUnitNo:=Me.DDLSortDep.SelectedValue, parWhereTxt:=TBFindSql.Value)
        End If

        Dim FindedIdx As Integer = -1
        With tmpdt
            If .Rows.Count > 0 Then
                If parAcmNo > 0 Then
                    'primary key
                    If parAcmNo1 > 0 Then
                        ' DataView.Find with a key array needs the sort to list the columns in the
                        ' same order as the keys. Here that means acmNo first, then acmNo1.
                        Dim RowKeys() As String = {parAcmNo, parAcmNo1}
                        .DefaultView.Sort = "acmNo Desc, acmNo1 Desc"
                        FindedIdx = .DefaultView.Find(RowKeys)
                    Else
                        'find a row
                        .DefaultView.Sort = "acmNo Desc"
                        FindedIdx = .DefaultView.Find(parAcmNo)
                    End If
                ElseIf parAcmWordNum <> Nothing Then
                    Dim strAcmWordNum() As String

                    'find a row
                    strAcmWordNum = parAcmWordNum.Split("-")

                    Select Case UBound(strAcmWordNum)
                        Case 0
                            .DefaultView.Sort = "acmWordNum Desc "
                            FindedIdx = .DefaultView.Find(strAcmWordNum)
                        Case 1
                            .DefaultView.Sort = "acmWordNum Desc, acmNo1 Desc "
                            FindedIdx = .DefaultView.Find(strAcmWordNum)
                    End Select
                End If
            End If
        End With

        If FindedIdx > -1 Then
            With Me.DataGrid1
                .DataSource = tmpdt.DefaultView
                ' The view index is turned into a grid page and row. For example, with PageSize 10
                ' and FindedIdx 23, the grid shows page 2 (23 \ 10) and selects row 3 (23 Mod 10).
                .SelectedIndex = FindedIdx Mod DataGrid1.PageSize
                .CurrentPageIndex = FindedIdx \ DataGrid1.PageSize
                .DataBind()
                Call ShowGridSelectData(tmpdt.DefaultView(FindedIdx).Row)
            End With
        Else
            Dim ErrMsg As String = "來源資料被過濾，無法移到該筆資料。" & vbCrLf & "可能原因：" & vbCrLf & "1.請示階段尚未審核。" & vbCrLf & "2.再簽階段尚未審核。"
            ToolsFun.WebMsgFun.Show(ErrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Copies the record's acmProdVisaKind and acmEtcPayment into the CBAllowanceFlag and
    ''' CBEPayment checkboxes through SetCtrlVal.
    ''' </summary>
    Private Sub ShowGridSelectData(parRow As DataRow)
        MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBAllowanceFlag", parRow("acmProdVisaKind"))
        MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBEPayment", parRow("acmEtcPayment"))
    End Sub

    Protected Sub TBSearchSql_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        If Trim(TBSearchSql.Text) <> "" Then
            Dim strSearchParts() As String
            Dim strAcmWordNum As String, intAcmExchNo As Integer
            ' The search box takes "word number" or "word number-exchange number". For example,
            ' "A12-3" gives strAcmWordNum "A12" and intAcmExchNo 3. Without a dash, the exchange
            ' number stays 0.
            strSearchParts = Trim(Me.TBSearchSql.Text).Split("-")
            strAcmWordNum = strSearchParts(0)
            If UBound(strSearchParts) >= 1 Then intAcmExchNo = ToolsFun.StrFun.atoi(strSearchParts(1))

            Dim strDefUnitNo As String = ""
            Dim strDefPassFlag As String = ""
            Dim intSmonth As Integer = 0
            ' ChkSearchAcmWordNumP returns "OK" when the record can be shown under the current
            ' mode and unit. It also returns, through its arguments, the unit, start month and
            ' pass flag the filters must use to include the record. Any other return is a message
            ' for the user.
            Dim strSearchMsg As String = DB.CDCTrl.DAT.CoreFun.ChkSearchAcmWordNumP(intDefYear, strAcmWordNum, intAcmExchNo,
                                                                      objParamBox.Get_Mode, MySessionTools.SessionManager.Default_UnitNo,
                                                                      objParamBox.Get_AcmKidNum,
                                                                      "", "M", objParamBox.Get_LoadSortDepFlag, objParamBox.Get_ShowNotUnitPassData,
                                                                      strDefUnitNo, intSmonth, strDefPassFlag, objParamBox.Item("HisListFlag").ToString)

            If strSearchMsg = "OK" Then

                TBFindSql.Value = ""
                ' Each selection is set to -1 before it is set to the returned value. FindIdx
                ' works on the item lists, so an unknown value leaves nothing selected.
                Me.DDLSortDep.SelectedIndex = -1
                Me.DDLSortMonth.SelectedIndex = -1
                Me.DDLSortPassFlag.SelectedIndex = -1

                Me.DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLSortDep.Items, strDefUnitNo & "")
                Me.DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLSortMonth.Items, intSmonth)
                Me.DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLSortPassFlag.Items, strDefPassFlag)

                ' Searches by word number, with "-exchange number" appended only when it is
                ' positive, so "A12-3" is passed back as it was typed. The find text was just
                ' cleared, so only the reset filters apply.
                Call MoveToCurrentData(-1, strAcmWordNum & IIf(intAcmExchNo > 0, "-" & intAcmExchNo, ""), Me.TBFindSql.Value)
                bolReLoadAcpPayNoPrv = True
            Else
                Call ToolsFun.WebMsgFun.Show(strSearchMsg)
            End If
        End If
        ' The box is reset to its prompt text after every change, whether or not a search ran.
        Me.TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' Fills the pass date and the two approval checkboxes from the actPayMix row of the selected
    ''' record and pay sequence. Each tooltip holds "time│user", which AccPassProcess later parses.
    ''' </summary>
    Private Sub LoadPassData()
        '取得 Datagrid data key
        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        Dim dt As DataTable = DB.ActMixPay.DAT.DAL.actPayMix.GetSelectDT(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, objUCAcpPayNoPrv.acpPayNoPrv)
        With dt
            If .Rows.Count > 0 Then

                TBAcmPassDate.Text = MyExtensionsTools.ExtenDate.ToMyChineseDate(.Rows(0)("acpPassDate").ToString)

                CBAccPassFlag.Checked = .Rows(0)("acpPassFlag").ToString.ToMyBoolean()
                CBAccPassFlag.ToolTip = .Rows(0)("acpPassDTime") & "│" & .Rows(0)("acpPassUser")
                CBAcpUnitPassFlag.Checked = .Rows(0)("acpUnitPassFlag").ToString.ToMyBoolean()
                CBAcpUnitPassFlag.ToolTip = .Rows(0)("acpUnitPassDTime") & "│" & .Rows(0)("acpUnitPassUser")
            Else

                ' With no pay row yet, the approval boxes take the mode defaults. Mode "2"
                ' pre-checks the accounting approval and mode "5" pre-checks the unit approval.
                TBAcmPassDate.Text = ""

                If objParamBox.Get_Mode = "2" Then
                    CBAccPassFlag.Checked = True
                Else
                    CBAccPassFlag.Checked = False
                End If

                If objParamBox.Get_Mode = "5" Then
                    CBAcpUnitPassFlag.Checked = True
                Else
                    CBAcpUnitPassFlag.Checked = False
                End If

                CBAccPassFlag.ToolTip = ""
                CBAcpUnitPassFlag.ToolTip = ""
            End If
        End With
    End Sub

    Private Sub LoadAbsenceNo()
        '取得 Datagrid data key
        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        ' The absence number for the selected record and pay sequence is stored in a hidden field.
        ' The save and delete routines pass it on to UpdateRelActTrlData.
        Dim strAbsenceNo As String = DB.CDCTrl.DAT.relActTrlDataFun.GetAbsenceNo(intDefYear, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, 0, objUCAcpPayNoPrv.acpPayNoPrv)
        Me.TBAbsenceNo.Value = strAbsenceNo
    End Sub

    ''' <summary>
    ''' Loads the grid rows and stores them as DataSource without binding, then sets BindFlag. The
    ''' end month falls back to the DDLSortMonth value when parEMonth is 0. The department value is
    ''' sent as the work unit or the budget unit, depending on the LoadSortDepFlag parameter.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0,
                              Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)

        Dim tmpdt As DataTable
        If objParamBox.Get_LoadSortDepFlag = 0 Then
            tmpdt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, Me.DDLSortMonth.SelectedValue), parWorkUnitNo:=Me.DDLSortDep.SelectedValue, parField:=parField, parWhereTxt:=TBFindSql.Value, parOrderTxt:=TBOrderTxt.Value)
        Else
            tmpdt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth,
                                  IIf(parEMonth <> 0,
                                  parEMonth,
                                  Me.DDLSortMonth.SelectedValue),
                                  parBgtUnitNo:=Me.DDLSortDep.SelectedValue,
                                  parField:=parField, parWhereTxt:=TBFindSql.Value, parOrderTxt:=TBOrderTxt.Value)
        End If

        ' The record count label shows every loaded row, not only the rows on the current grid
        ' page.
        LBRecordCnt.Text = tmpdt.Rows.Count
        Me.DataGrid1.DataSource = tmpdt
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds the extra WHERE text from the page state and then calls GetAllActMainDT. Sources:
    ''' query-string word number, history-list mode, kid numbers, unit approval, act kind, pass-flag
    ''' filter, user search, payment form names and the saved-record override.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = 0, Optional ByVal parEMonth As Integer = 0,
                              Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable

        '補搜尋過濾條件
        '************************************************************************************************
        Dim strWhereBaseTxt As String = ""

        '1.搜尋文號時，月份歸零
        If strAcmWordNum <> "" Then
            ' When the page was opened for one word number, the month and (in modes 2 and 3) unit
            ' filters are cleared so they cannot hide that record. The pass filter moves to its
            ' last item.
            Me.DDLSortMonth.SelectedIndex = -1
            Me.DDLSortPassFlag.SelectedIndex = Me.DDLSortPassFlag.Items.Count - 1

            parSMonth = 0
            parEMonth = 0
            If objParamBox.Get_Mode = "2" OrElse objParamBox.Get_Mode = "3" Then
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
                Me.DDLSortDep.SelectedIndex = -1
            End If
        End If

        '2. Qry User Process Data
        Dim strHisListFlag As String = objParamBox.Get_HisListFlag & ""
        ' History-list flag "9" keeps records whose work user and unit match the session, or that
        ' have a matching actMain1Ass assignment row. Flag "2" keeps only the user's team code.
        ' Other values add no filter.
        Select Case strHisListFlag
            Case "9" 'mySision
                strWhereBaseTxt += " AND ( ( ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo)= '" & MySessionTools.SessionManager.Default_UserName & "' And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & MySessionTools.SessionManager.Default_UnitNo & "')  " & vbCrLf &
                    "       OR " & vbCrLf &
                    "       (SELECT COUNT(*) " & vbCrLf &
                    "               FROM actMain1Ass MA " & vbCrLf &
                    "                   WHERE MA.acmYear = M.acmYear And MA.acmNo = M.acmNo And MA.acmNo1 = ISNULL(M1.acmNo1, 0)" & vbCrLf &
                    "                       AND IsNull(MA.assWorkUnitNo, '" & MySessionTools.SessionManager.Default_UnitNo & "')='" & MySessionTools.SessionManager.Default_UnitNo & "' AND MA.assWorkUserNo='" & MySessionTools.SessionManager.Default_UserName & "'" & vbCrLf &
                    "       ) > 0" & vbCrLf &
                    "    )     " & vbCrLf
            Case "2"
                strWhereBaseTxt += " And M.acmTeaCode='" & MySessionTools.SessionManager.Default_TeamNo & "'" '一般文書承辦員只能看到自己的分組編號的單
        End Select

        '3.
        Dim strAcmKidNum As String = objParamBox.Get_AcmKidNum
        If objParamBox.Get_AcmKidNum IsNot Nothing Then
            ' A comma list of kid numbers becomes a quoted IN list. For example, "A,B" is joined
            ' to "A','B", which the next line wraps as IN ('A','B'). A missing kid number leaves
            ' strAcmKidNum as Nothing, which adds an empty string.
            Dim strArray As String() = objParamBox.Get_AcmKidNum.Split(New String() {","}, StringSplitOptions.None)
            strAcmKidNum = String.Join("','", strArray)
        End If
        strWhereBaseTxt += " And IsNull(M.acmKidNum,'') IN ('" & strAcmKidNum & "') " & vbCrLf

        ' In accounting mode "2", rows without unit approval are left out unless the
        ' ShowNotUnitPassData parameter allows them.
        If objParamBox.Get_Mode = "2" AndAlso objParamBox.Get_ShowNotUnitPassData = False Then
            strWhereBaseTxt += "  And IsNull(M.acmUnitPassFlag,'0')='1' "
        End If
        If objParamBox.Item("acmActKind").ToString <> "" Then
            strWhereBaseTxt += " And IsNull(M.acmActKind, '0')='" & objParamBox.Item("acmActKind").ToString & "'" & vbCrLf
        End If

        'sortpassflag
        Select Case Me.DDLSortPassFlag.SelectedValue
            Case "0" '已審核
                strWhereBaseTxt += " And dbo.fn_GetSortPassFlagByMixPay(IsNull(M1.acmYear, M.acmYear), IsNull(M1.acmNo, M.acmNo),IsNull(M1.acmNo1,0),'" & Me.DDLSortPassFlag.SelectedValue & "') ='" & Me.DDLSortPassFlag.SelectedValue & "'"
            Case "1" '待審核
                strWhereBaseTxt += " And dbo.fn_GetSortPassFlagByMixPay(IsNull(M1.acmYear, M.acmYear), IsNull(M1.acmNo, M.acmNo),IsNull(M1.acmNo1,0),'" & Me.DDLSortPassFlag.SelectedValue & "') ='" & Me.DDLSortPassFlag.SelectedValue & "'"
        End Select

        Dim lstFindPars As New List(Of Object)
        ' GetFindWhereTxt rewrites the user's find text into a WHERE fragment and adds its
        ' parameter values to lstFindPars. That list goes to the final query as its parameter
        ' array.
        parWhereTxt = DB.ActMixPay.DAT.ActMixPayFun.GetFindWhereTxt(parWhereTxt, lstFindPars)
        parWhereTxt += strWhereBaseTxt

        strPayFormName = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("PayFormName")
        Dim strPayForm As String = ""
        Dim strAndPayFn As String = ""


        If ((strPayFormName & "") <> "") Then

            ' The PayFormName menu value is turned into a Unicode literal list. For example,
            ' "F1,F2" becomes N'F1',N'F2', and rows are then limited to those acmFormName values.
            Dim strArray As String() = strPayFormName.Split(",")
            For i As Integer = 0 To UBound(strArray)
                strPayForm += ("N'" & strArray(i) & "'")
                If (i <> UBound(strArray)) Then
                    strPayForm += ","
                End If
            Next

            strAndPayFn += " And ISNULL(M.acmFormName,'') IN (" & strPayForm & ")"

            parWhereTxt += strAndPayFn
        End If


        '4. Qry Data By AcmWordNum
        '************************************************************************************************
        ' 第四段針對加入分號後的數筆資料在表單重建後仍嘗試查詢，若有，則仍嘗試維持原查詢條件
        ' 故於數筆資料時，直接查詢處理編號
        '************************************************************************************************
        If strAcmWordNum <> "" Then
            parWhereTxt += " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & strAcmWordNum.Replace("'", "''") & "'" & vbCrLf
            If intDefAcmNo1 > 0 Then
                parWhereTxt += " And IsNull(M1.acmNo1, 0) =" & intDefAcmNo1
            End If
        End If
        ' The saved record is added with OR, but only when its word number differs from the
        ' query-string one, which the earlier condition already covers.
        If strLoadAddMe <> "" Then
            If strLoadAddMe <> strAcmWordNum Then
                parWhereTxt += " Or IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & strLoadAddMe.Replace("'", "''") & "'" & vbCrLf
            End If
        End If

        ' The year comes from the session, not from intDefYear. The month passed is the current
        ' DDLSortMonth value, and -1 is passed for acmNo1 so all sequence rows are returned.
        Return DB.ActMixPay.DAT.ActMixPayFun.GetAllActMainDT(MySessionTools.SessionManager.Default_Year, objParamBox.Get_AcmKidNum, 0, parAcmNo, parAcmWordNum, "1", parSMonth, DDLSortMonth.SelectedValue, Nothing, parWorkUnitNo, parBgtUnitNo,
                                                          -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, 2,
                                                          Nothing, Nothing, "1", "0", lstFindPars.ToArray)

    End Function

    '--------------------------------------------------------------------------
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row spans 10 columns, so the grid's column layout must stay at that width.
            DirectCast(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 10)
        End If
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' Column 3 is reformatted through WDateToCDate for each data row. Changing the column
            ' order would reformat the wrong cell.
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(e.Item.Cells(3).Text)
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While editing or searching, a row click is undone by restoring the index saved by
        ' GetCurrentIndex. Otherwise the new row is accepted and the pay-sequence control is
        ' reloaded.
        If Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate OrElse Me.PageAction = cePageAction.txtSearch Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        Else
            bolReLoadAcpPayNoPrv = True
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        If Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate OrElse Me.PageAction = cePageAction.txtSearch Then
            Exit Sub
        End If

        ' The data is rebound immediately so that PageCount is current. A requested page past the
        ' end is clamped to the last page. For example, with 3 pages a request for page 5 shows
        ' index 2.
        Call BindGrid1Data()
        Me.DataGrid1.DataBind()
        If Me.DataGrid1.PageCount - 1 >= e.NewPageIndex Then
            Me.DataGrid1.CurrentPageIndex = e.NewPageIndex
        Else
            Me.DataGrid1.CurrentPageIndex = Me.DataGrid1.PageCount - 1
        End If
    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim i As Integer
        Dim strOrderTxt As String
        Dim strSortTag As String
        ' The first click on a column sorts ascending. Clicking the column that is already in
        ' TBOrderTxt toggles direction, so "acmNo ASC" becomes "acmNo DESC" with "▼". A different
        ' column starts again at ascending.
        If TBOrderTxt.Value = "" Then
            strOrderTxt = e.SortExpression & " ASC"
            strSortTag = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderTxt = e.SortExpression & " DESC"
                    strSortTag = "▼"
                Else
                    strOrderTxt = e.SortExpression & " ASC"
                    strSortTag = "▲"
                End If
            Else
                strOrderTxt = e.SortExpression & " ASC"
                strSortTag = "▲"
            End If
        End If

        ' Every header loses its old arrow, and only the clicked column gets the new one. This
        ' keeps exactly one direction marker visible.
        For i = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▼", "")
            DataGrid1.Columns(i).HeaderText = Replace(DataGrid1.Columns(i).HeaderText, "▲", "")
            If DataGrid1.Columns(i).SortExpression = e.SortExpression Then
                DataGrid1.Columns(i).HeaderText &= strSortTag
            End If
        Next

        ' The order text is kept in a hidden field, so later binds (paging, filters, saves) keep
        ' the sort through the parOrderTxt argument.
        TBOrderTxt.Value = strOrderTxt

        Call BindGrid1Data()
    End Sub

    ''' <summary>
    ''' Saves the current page and row to ViewState before editing starts.
    ''' DataGrid1_SelectedIndexChanged uses it to undo row clicks made during editing.
    ''' </summary>
    Private Sub GetCurrentIndex()

        'Get ReccoNum&pageNum
        ViewState("intPageNo") = Me.DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = Me.DataGrid1.SelectedIndex
    End Sub

    Private Sub ClearGrid1Index()
        '************************************************************************************************
        ' 新增資料時清空Grid的index
        ' 原因：當資料筆數變為0，移到該index會出現錯誤訊息
        '************************************************************************************************
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The select link is assumed to be the first control in cell 0 of each row. The links are
    ''' usable only outside create, update and search.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()

        Dim i As Integer
        With Me.DataGrid1
            Dim blnDataGridEnable As Boolean = False
            If Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate OrElse Me.PageAction = cePageAction.txtSearch Then
                blnDataGridEnable = False
            Else
                blnDataGridEnable = True
            End If
            For i = 0 To .Items.Count - 1
                CType(.Items(i).Cells(0).Controls(0), LinkButton).Enabled = blnDataGridEnable
            Next
        End With
    End Sub

    ''' <summary>
    ''' Disables the header sort links starting at column parBColIndex. Controls(0) is the grid's
    ''' inner table and Controls(1) the row scanned here. The empty Catch skips any cell whose first
    ''' child is not a LinkButton.
    ''' </summary>
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim i As Integer
        With Me.DataGrid1
            Dim Item As System.Web.UI.Control = .Controls(0).Controls(1)
            For i = parBColIndex To Item.Controls.Count - 1
                Try
                    CType(Item.Controls(i).Controls(0), LinkButton).Enabled = False
                Catch ex As Exception
                End Try
            Next
        End With
    End Sub

    ''' <summary>
    ''' Clamps the selection to the rows present. For example, with 5 rows an index of 7 becomes 4
    ''' and -1 becomes 0. Callers check that the grid is not empty first, because with 0 rows the
    ''' result would be -1.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
            Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
        ElseIf Me.DataGrid1.SelectedIndex < 0 Then
            Me.DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Enters editing state. Save and Cancel are enabled and navigation is disabled. Only the
    ''' approval box for the current mode stays usable, and the approval boxes stop auto-posting so
    ''' a click does not start a separate approval during editing.
    ''' </summary>
    Private Sub BtnAddStatus()
        '************************************************************************************************
        ' 新增或修改時才啟用
        '************************************************************************************************
        Me.BtnAdd.Enabled = False
        Me.BtnEdit.Enabled = False
        Me.BtnDelete.Enabled = False
        Me.BtnSave.Enabled = True
        Me.BtnCancel.Enabled = True
        Me.BtnSearch.Enabled = False
        Me.BtnPrint.Disabled = True

        Me.btnChooseTrlData.Enabled = True

        Dim btnShowPayDtlData As HtmlControls.HtmlInputButton = Me.FindControl("BtnPayDtlData")
        If btnShowPayDtlData IsNot Nothing Then btnShowPayDtlData.Disabled = True

        CBAccPassFlag.AutoPostBack = False
        CBSecrearyFlag.AutoPostBack = False
        CBAcpUnitPassFlag.AutoPostBack = False

        If objParamBox.Get_Mode = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            ' When AutoPassByModify is set in accounting mode, the approval box is pre-checked, so
            ' saving an edit also records the accounting approval.
            If objParamBox.Get_AutoPassByModify Then CBAccPassFlag.Checked = True

            Me.TBAcmPassDate.Enabled = True
        ElseIf objParamBox.Get_Mode = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.TBAcmPassDate.Enabled = False
        ElseIf objParamBox.Get_Mode = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = True
            Me.TBAcmPassDate.Enabled = False
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.TBAcmPassDate.Enabled = False
        End If

        Dim tmpCB As CheckBox
        tmpCB = Me.FindControl("CBAllowanceFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = True

        tmpCB = Me.FindControl("CBDocFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBSeparateFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBEPayment")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = True

        tmpCB = Me.FindControl("CBAutoTempPay")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = True

        Me.DDLSortMonth.Enabled = False
        Me.DDLSortDep.Enabled = False
        Me.DDLSortPassFlag.Enabled = False

        Me.TBSearchSql.Enabled = False
        Call DisableGrid1Caption(False, 2)
        ' Must run after the grid is bound with the current selection. The saved index is what
        ' DataGrid1_SelectedIndexChanged restores.
        Call GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Returns to browse state. Only the approval box of the current mode is enabled, and it
    ''' auto-posts, so a click there approves immediately through its CheckedChanged handler.
    ''' </summary>
    Private Sub BtnSaveStatus()
        Me.BtnAdd.Enabled = True
        Me.BtnEdit.Enabled = True
        Me.BtnDelete.Enabled = True
        Me.BtnSave.Enabled = False
        Me.BtnCancel.Enabled = False
        Me.BtnSearch.Enabled = True
        Me.BtnPrint.Disabled = False

        Me.btnChooseTrlData.Enabled = False

        Dim btnShowPayDtlData As HtmlControls.HtmlInputButton = Me.FindControl("BtnPayDtlData")
        If btnShowPayDtlData IsNot Nothing Then btnShowPayDtlData.Disabled = False

        If objParamBox.Get_Mode = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.CBAccPassFlag.AutoPostBack = True
            Me.TBAcmPassDate.Enabled = True
        ElseIf objParamBox.Get_Mode = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.CBSecrearyFlag.AutoPostBack = True
            Me.TBAcmPassDate.Enabled = False

        ElseIf objParamBox.Get_Mode = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = True
            Me.CBAcpUnitPassFlag.AutoPostBack = True
            Me.TBAcmPassDate.Enabled = False

        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.TBAcmPassDate.Enabled = False

        End If


        Dim tmpCB As CheckBox
        tmpCB = Me.FindControl("CBAllowanceFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBDocFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBSeparateFlag")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBEPayment")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        tmpCB = Me.FindControl("CBAutoTempPay")
        If tmpCB IsNot Nothing Then tmpCB.Enabled = False

        Me.DDLSortMonth.Enabled = True
        Me.DDLSortDep.Enabled = True
        Me.DDLSortPassFlag.Enabled = True

        Me.TBSearchSql.Enabled = True

    End Sub

    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

        Dim CBEPayment As CheckBox = Me.FindControl("CBEPayment")
        If CBEPayment IsNot Nothing Then
            With CBEPayment
                .Checked = False
                .ToolTip = ""
            End With
        End If

    End Sub

    Private Sub ClearMasterData()

        Dim tmpCB As CheckBox = Me.FindControl("CBAllowanceFlag")
        If tmpCB IsNot Nothing Then
            With tmpCB
                .Checked = False
                .ToolTip = ""
            End With
        End If
        tmpCB = Me.FindControl("CBSeparateFlag")
        If tmpCB IsNot Nothing Then
            With tmpCB
                .Checked = False
                .ToolTip = ""
            End With
        End If

        tmpCB = Me.FindControl("CBEPayment")
        If tmpCB IsNot Nothing Then
            With tmpCB
                .Checked = False
                .ToolTip = ""
            End With
        End If

        tmpCB = Me.FindControl("CBDocFlag")
        If tmpCB IsNot Nothing Then
            With tmpCB
                .Checked = False
                .ToolTip = ""
            End With
        End If
        tmpCB = Me.FindControl("CBAutoTempPay")
        If tmpCB IsNot Nothing Then
            With tmpCB
                .Checked = False
                .ToolTip = ""
            End With
        End If
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' A new pay sequence is always added under an existing grid row, so a valid selection is
        ' required. The row's keys and word number become the parent of the new sequence.
        If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            MyWebTools.WebMsgBox.Show("請點選一筆資料。")
            Exit Sub
        End If

        If strchkPowerFlag = "1" Then
            ' When the power check is on, a usePowerNo of 0 is sent as 1. Any count above 0 blocks
            ' the change.
            Dim intCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, Me.objUCAcmWordNum.AcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
            If intCnt > 0 Then
                Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                Exit Sub
            End If
        End If

        ' foreignCreate is set before SetAllCtrlVariable so that every user control runs AddData.
        ' SetAllCtrlVariable then changes PageAction into txtCreate.
        PageAction = cePageAction.foreignCreate

        Call BtnAddStatus()
        Call SetAllCtrlVariable()

        Me.CBAccPassFlag.ToolTip = ""
        Me.CBSecrearyFlag.ToolTip = ""
        Me.CBAcpUnitPassFlag.ToolTip = ""

        ' The new sequence starts with only the current mode's approval box checked. For example,
        ' mode "3" checks only CBSecrearyFlag.
        If objParamBox.Get_Mode = "2" Then
            Me.CBAccPassFlag.Checked = True
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = False
        ElseIf objParamBox.Get_Mode = "3" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = True
            Me.CBAcpUnitPassFlag.Checked = False
        ElseIf objParamBox.Get_Mode = "5" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = True
        Else
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = False
        End If

        '帶入前一筆資料
        Dim acmno As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo")
        Dim acmno1 As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1")
        Dim strAcmWordNum As String = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmWordNum")
        Dim tmpdt As DataTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, objParamBox.Get_AcmKidNum, 0,
                                                       acmno, strAcmWordNum, "1", 0, 0, Nothing, Nothing, Nothing, -1, 0, 0,
                                                       acmno1, Nothing, Nothing, Nothing, 2, "", Nothing, "1", "1")
        With tmpdt
            If .Rows.Count > 0 Then
                MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBAllowanceFlag", .Rows(0)("acmProdVisaKind"))
                MyWebTools.ObjCtrlTool.SetCtrlVal(Me, "CBEPayment", .Rows(0)("acmEtcPayment"))
            End If
        End With

        Me.LBDataMsg.Text = ""

    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        If Me.DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If

            If strchkPowerFlag = "1" Then
                Dim intCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, Me.objUCAcmWordNum.AcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If intCnt > 0 Then
                    Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            Dim strCheckFinFlag As String = "OK"
            If strCheckFinFlag <> "OK" Then
                Call ToolsFun.WebMsgFun.Show(strCheckFinFlag)
                Exit Sub
            End If

            ' The status and grid changes run before PageAction becomes foreignUpdate.
            ' SetAllCtrlVariable then puts every user control into edit mode and switches
            ' PageAction to txtUpdate.
            BtnAddStatus()
            DisableGrid1LinkBtn()
            PageAction = cePageAction.foreignUpdate

            Call SetAllCtrlVariable()

        Else
            Call ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        '**********************************************************************
        Me.PageAction = cePageAction.txtCancel
        DisableGrid1LinkBtn()
        Call BindGrid1Data()
        BtnSaveStatus()

    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        DisableGrid1LinkBtn()

        ' The keys are read from the selected row before saving. After a successful save they are
        ' stored in intAddAcmNo/intAddAcmNo1, so PreRender can move back to this record.
        Dim intAcmNo As Integer = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString)
        Dim intAcmNo1 As Integer = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString)

        ' CheckAllInputData also copies the visa-mix total into the pay control's ctl_AcpMoney, so
        ' that copy must happen before the save methods read the pay control.
        Dim CheckMsg As String = CheckAllInputData()
        If CheckMsg = "OK" Then
            If Me.PageAction = cePageAction.txtUpdate Then
                ' An "N" result means the transaction was rolled back and the error shown. The
                ' handler exits and the page stays in editing state.
                If (UpdateEditData() = "N") Then Exit Sub
                strLoadAddMe = objUCAcmWordNum.AcmWordNum
                intAddAcmYear = intDefYear
                intAddAcmNo = intAcmNo
                intAddAcmNo1 = intAcmNo1
            ElseIf Me.PageAction = cePageAction.txtCreate Then
                If (UpdateAddData() = "N") Then Exit Sub
                strLoadAddMe = objUCAcmWordNum.AcmWordNum
                intAddAcmYear = intDefYear
                intAddAcmNo = intAcmNo
                intAddAcmNo1 = intAcmNo1
                ' After an add, the grid index is reset, because the row count may have changed.
                ' PreRender then moves to the saved record through intAddAcmNo.
                Call ClearGrid1Index()
            End If

            ' txtSave falls into the PreRender default branch, which moves to the saved record and
            ' returns PageAction to defPage.
            Me.PageAction = cePageAction.txtSave
            Call BindGrid1Data()
            Call BtnSaveStatus()

            If Me.strDefAcmActKind <> "1" Then 'Trl 不檢查
                ' Outside travel mode, the saved payee name is matched by name against the payee
                ' records. When any row matches, a warning with the first row's cpfName is shown
                ' after the save.
                Dim strPayName As String = MyLibrary.WebControlExt.GetControlValue(objUCActPay, "TBAcpPayName")
                If Not String.IsNullOrEmpty(strPayName) Then
                    Dim cpfDt As DataTable = BL.Act.WS.CRUD.codPayFactory.SelectExtDataByLikeName(strPayName, False)
                    If cpfDt IsNot Nothing AndAlso cpfDt.Rows.Count > 0 Then
                        ToolsFun.WebMsgFun.Show($"注意：廠商 {cpfDt.Rows(0)("cpfName").ToString} 要被法院扣押款項！")
                    End If
                End If
            End If

        Else
            Call ToolsFun.WebMsgFun.Show(CheckMsg)
        End If


    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If Me.DataGrid1.Items.Count > 0 Then
            If strchkPowerFlag = "1" Then
                Dim intCnt As Integer = BL.ActFun.Biz.DataChecker.CheckActNotPowerCnt(intDefYear, Me.objUCAcmWordNum.AcmWordNum, 0, intUsrNo, If(intUsePowerNo = 0, 1, intUsePowerNo), "Default")
                If intCnt > 0 Then
                    Call ToolsFun.WebMsgFun.Show("本筆資料無經費單位的管理權限，故無法異動。")
                    Exit Sub
                End If
            End If

            Dim strCheckFinFlag As String = "OK"
            If strCheckFinFlag <> "OK" Then
                Call ToolsFun.WebMsgFun.Show(strCheckFinFlag)
                Exit Sub
            End If

            ' UpdateDeleteData reports its own errors when it owns the transaction, so the grid is
            ' rebound whether or not the delete succeeded.
            Call Me.UpdateDeleteData()

            ' If the deleted row was the only one on a later page, the page index is stepped back
            ' so the rebind does not land on a page that no longer exists.
            If Me.DataGrid1.CurrentPageIndex <> 0 And Me.DataGrid1.Items.Count = 1 Then
                Me.DataGrid1.CurrentPageIndex -= 1
            End If

            Call BindGrid1Data()
        Else
            Call ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        ' With find text present, the department, month and pass filters are widened: first
        ' department, first month, last pass item. The search then runs in PreRender through the
        ' txtSearch branch.
        If Me.TBFindSql.Value <> "" Then
            If Me.DDLSortDep.Items.Count > 0 Then Me.DDLSortDep.SelectedIndex = 0
            Me.DDLSortMonth.SelectedIndex = 0
            Me.DDLSortPassFlag.SelectedIndex = Me.DDLSortPassFlag.Items.Count - 1
        End If

        PageAction = cePageAction.txtSearch
        Call ClearGrid1Index()
    End Sub

    ''' <summary>
    ''' Every filter drop-down change restarts at page 0 and rebinds with the chosen month and
    ''' department. The department goes in as the work unit or the budget unit, depending on
    ''' LoadSortDepFlag.
    ''' </summary>
    Private Sub LoadSortData()
        Call ClearGrid1Index()
        If objParamBox.Get_LoadSortDepFlag = 0 Then
            Call BindGrid1Data(parEMonth:=Me.DDLSortMonth.SelectedValue, parWorkUnitNo:=Me.DDLSortDep.SelectedValue)
        Else
            Call BindGrid1Data(parEMonth:=Me.DDLSortMonth.SelectedValue, parBgtUnitNo:=Me.DDLSortDep.SelectedValue)
        End If
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        Call LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        Call LoadSortData()
    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        Call LoadSortData()
    End Sub


    '-- 檢查輸入資料 ----------------------------------------------------------------------------------------
    Private Function CheckAllInputData()
        '檢查畫面資料是否可以儲存

        Dim strCheckMessage As String = ""

        '回填金額到繳款書
        MyLibrary.WebControlExt.SetControlValue(Me.UCActPayMix1, "ctl_AcpMoney", objUCActPayVisaMix.GetTotalAcvMoney)

        ' Returns "OK" when no message was collected. BtnSave_Click accepts only that exact value,
        ' and any other text is shown to the user.
        If strCheckMessage = "" Then
            strCheckMessage = "OK"
        End If

        Return strCheckMessage

    End Function


    '-- 更新資料庫(刪除資料) --------------------------------------------------------------------------------
    Private Sub UpdateDeleteData()

        ' Deletes the selected pay sequence and its visa, travel and pay rows in one transaction.
        ' The visa rows are read before and after the delete and both sets go through the budget
        ' check. The shared-payment flag is updated inside the same transaction before commit.
        Dim tmpdt As DataTable
        Dim sysCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sysCm As System.Data.SqlClient.SqlCommand = Nothing
        Dim sysTrans As System.Data.SqlClient.SqlTransaction = Nothing

        ' CheckConnection opens the connection and transaction. Its result controls commit,
        ' rollback and close below. When it is False, errors are rethrown to the caller instead of
        ' being shown.
        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(sysCm, sysTrans, sysCn)

        Dim intAcmNo As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo")
        Dim intAcmNo1 As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1")

        Dim intAcpPayNoPrv, intAcpPayNo As Integer

        intAcpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv
        intAcpPayNo = objUCAcpPayNoPrv.acpPayNo

        Try

            ' The True argument reads the visa rows as they were before the delete. They are
            ' merged with the post-delete read later, so the budget check covers the amounts being
            ' released.
            tmpdt = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, True, sysCn, sysTrans)

            If strSentFlag = "1" Then
                'sysDep 
                Call DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, intAcmNo, 0, 0, intDefYear, 0, objUCAcpPayNoPrv.acpPayNoPrv, 0, sysCm, sysCn, sysTrans)
            End If

            ' The travel link rows are updated with False, using the absence number loaded by
            ' LoadAbsenceNo. Save passes True.
            If Me.strDefAcmActKind = "1" Then
                'Trl
                Call DB.CDCTrl.DAT.relActTrlDataFun.UpdateRelActTrlData(intDefYear, intAcmNo, intAcmNo1, intDefYear, 0, intAcpPayNoPrv, Me.TBAbsenceNo.Value, False, sysCn, sysTrans)
            End If

            '刪除動支經費訂單資料
            Call objUCActPayVisaMix.DeleteData(sysTrans)
            If Me.strDefAcmActKind = "1" Then
                '刪除差旅支代名細資料
                Call objUCActPayTrlDtl.DeleteData(sysTrans)
                '刪除差旅出基本資料
                Call objUCActPayTrl.DeleteData(sysTrans)
            End If

            '刪除動支主檔資料
            Call objUCActPay.DeleteData(sysTrans)


            '檢查動支金額
            Dim tmpdt1 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sysCn, sysTrans)
            tmpdt.Merge(tmpdt1)
            ' Merging the before and after reads and removing duplicate rows gives one table. Each
            ' affected budget detail is then checked once.
            tmpdt = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(tmpdt)
            ' The CheckOverBudgetMonth setting "1" checks the limits per month. Any other value,
            ' including a missing one, checks the overall detail limits.
            Dim CheckOverBudgetMonth As String = (System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & "")
            If CheckOverBudgetMonth = "1" Then
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(tmpdt, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayMonthDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細月份的額度
            Else
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(tmpdt, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細的額度
            End If

            '更新"與傳票共用支付"旗號 --------------------------------------------------------
            Call DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, Me.objUCAcmWordNum.AcmWordNum, CStr(IIf(CBAccPassFlag.Checked, "1", "0")), Me.TBAcmPassDate.Text, Nothing, "12", sysCm, sysCn, sysTrans)
            If bolSqlTrans = True Then
                sysTrans.Commit()
            End If

            ' Runs after commit without a transaction, so it opens its own connection. A failure
            ' there is reported separately and does not undo the delete.
            UpdateFinalFlag()

        Catch ex As Exception
            If bolSqlTrans = True Then
                sysTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(sysCn, sysCm, sysTrans)
        End Try
    End Sub


    '-- 更新資料庫(編輯資料) --------------------------------------------------------------------------------
    Private Function UpdateEditData() As String
        '更新資料庫
        Dim sysCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sysCm As System.Data.SqlClient.SqlCommand = Nothing
        Dim sysTrans As System.Data.SqlClient.SqlTransaction = Nothing

        ' Saves an edited pay sequence in one transaction and returns "Y" or "N". When the routine
        ' owns the transaction, a failure is rolled back and its message shown.
        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(sysCm, sysTrans, sysCn)

        Try

            '動支資料
            Dim acmno As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo")
            Dim acmno1 As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1")

            Dim intAcpPayNoPrv, intAcpPayNo As Integer

            intAcpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv
            intAcpPayNo = objUCAcpPayNoPrv.acpPayNo

            '--刪除接收後資料
            If strSentFlag = "1" Then
                'sysDep 
                Call DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, acmno, 0, 0, intDefYear, 0, objUCAcpPayNoPrv.acpPayNoPrv, 0, sysCm, sysCn, sysTrans)
            End If

            '--檢查動支金額
            Dim actCheckBudgetTransDT As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, acmno, intDefYear, intAcpPayNoPrv, True, sysCn, sysTrans)

            '--更新舊資料
            With Me.objUCActPayVisaMix
                ' The visa-mix control is saved first. Its actPayVisaDT and actPayVisa1DT tables
                ' are then handed to the pay control, which saves last.
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayNoNew = intAcpPayNo
                Call .SaveData(sysTrans)
            End With

            If Me.strDefAcmActKind = "1" Then
                'Trl資料
                With Me.objUCActPayTrlDtl
                    .acpPayNoPrv = intAcpPayNoPrv
                    .acpPayYear = MySessionTools.SessionManager.Default_Year
                    .AcpTrlNo = objUCActPayTrl.AcpTrlNo
                    Call .SaveData(sysTrans)
                End With

                With Me.objUCActPayTrl
                    .acpPayNoPrv = intAcpPayNoPrv
                    .acpPayYear = MySessionTools.SessionManager.Default_Year
                    Call .SaveData(sysTrans)
                End With
            End If

            'pay
            With Me.objUCActPay
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .acpPayNoNew = intAcpPayNo
                .actPayVisaDT = objUCActPayVisaMix.actPayVisaDT
                .actPayVisa1DT = objUCActPayVisaMix.actPayVisa1DT
                Call .SaveData(sysTrans)
            End With

            If Me.strDefAcmActKind = "1" Then
                ' In travel mode the main table money is recalculated from the saved travel data
                ' before the absence link is updated. Both run before the budget check reads the
                ' final amounts.
                Call BL.CDCTrl.Biz.CheckTrlData.UpdateMainTableMoneyTrl2(MySessionTools.SessionManager.Default_Year, acmno, acmno1, MySessionTools.SessionManager.Default_Year, intAcpPayNoPrv, sysCn, sysTrans)

                Call DB.CDCTrl.DAT.relActTrlDataFun.UpdateRelActTrlData(intDefYear, acmno, acmno1, intDefYear, 0, intAcpPayNoPrv, Me.TBAbsenceNo.Value, True, sysCn, sysTrans)
            End If

            '檢查動支金額
            Dim tmpdt As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, acmno, intDefYear, intAcpPayNoPrv, sysCn, sysTrans)
            actCheckBudgetTransDT.Merge(tmpdt)
            actCheckBudgetTransDT = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(actCheckBudgetTransDT)
            Dim CheckOverBudgetMonth As String = (System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & "")
            If CheckOverBudgetMonth = "1" Then
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(actCheckBudgetTransDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayMonthDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細月份的額度
            Else
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(actCheckBudgetTransDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細的額度
            End If

            '更新"與傳票共用支付"旗號 --------------------------------------------------------
            Call DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, Me.objUCAcmWordNum.AcmWordNum, CStr(IIf(CBAccPassFlag.Checked, "1", "0")), Me.TBAcmPassDate.Text, Nothing, "12", sysCm, sysCn, sysTrans)
            If bolSqlTrans = True Then sysTrans.Commit()

            '更新經費流程最後審核旗號以及DocCountA ----------------------------------------------------------
            If objParamBox.Get_Mode = "2" Then
                Call AccPassProcess()
            ElseIf objParamBox.Get_Mode = "5" Then
                Call DepPassProcess()
            End If

            Call UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            If bolSqlTrans = True Then
                sysTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            End If
            Return "N"
        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(sysCn, sysCm, sysTrans)
        End Try

    End Function

    ''' <summary>
    ''' Creates a new pay sequence under the selected record. The next acpPayNoPrv and acpPayNo are
    ''' computed, all controls are saved under those numbers in one transaction, and the rest
    ''' follows the same steps as UpdateEditData.
    ''' </summary>
    Private Function UpdateAddData() As String
        Dim sysCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim sysCm As System.Data.SqlClient.SqlCommand = Nothing
        Dim sysTrans As System.Data.SqlClient.SqlTransaction = Nothing

        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(sysCm, sysTrans, sysCn)
        Try

            Dim acmno As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo")
            Dim acmno1 As Integer = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1")

            '找出最大動支預算追加減次數
            Dim intAcpPayNoPrv As Integer = DB.ActMixPay.DAT.DAL.actPayMix.GetNewAcpPayNoPrv(MySessionTools.SessionManager.Default_Year, acmno, acmno1, sysCn)

            Dim acpPayNo As Integer = DB.ActMixPay.DAT.DAL.actPayMix.GetNewAcpPayNoMix(MySessionTools.SessionManager.Default_Year, acmno)

            '--檢查動支金額
            Dim actCheckBudgetTransDT As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, acmno, intDefYear, intAcpPayNoPrv, True, sysCn, sysTrans)

            '--更新舊資料
            objUCAcpPayNoPrv.acpPayNoPrv = intAcpPayNoPrv
            With Me.objUCActPayVisaMix
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayNoNew = acpPayNo
                Call .SaveData(sysTrans)
            End With

            If Me.strDefAcmActKind = "1" Then
                With Me.objUCActPayTrlDtl
                    .acpPayNoPrv = intAcpPayNoPrv
                    .acpPayYear = MySessionTools.SessionManager.Default_Year
                    .AcpTrlNo = objUCActPayTrl.AcpTrlNo
                    Call .SaveData(sysTrans)
                End With

                With Me.objUCActPayTrl
                    .acpPayNoPrv = intAcpPayNoPrv
                    .acpPayYear = MySessionTools.SessionManager.Default_Year
                    Call .SaveData(sysTrans)
                End With
            End If

            'pay
            With Me.objUCActPay
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .acpPayNoNew = acpPayNo
                .actPayVisaDT = objUCActPayVisaMix.actPayVisaDT
                .actPayVisa1DT = objUCActPayVisaMix.actPayVisa1DT
                Call .SaveData(sysTrans)
            End With

            If Me.strDefAcmActKind = "1" Then
                Call BL.CDCTrl.Biz.CheckTrlData.UpdateMainTableMoneyTrl2(MySessionTools.SessionManager.Default_Year, acmno, acmno1, MySessionTools.SessionManager.Default_Year, intAcpPayNoPrv, sysCn, sysTrans)
                Call DB.CDCTrl.DAT.relActTrlDataFun.UpdateRelActTrlData(intDefYear, acmno, acmno1, intDefYear, 0, intAcpPayNoPrv, Me.TBAbsenceNo.Value, True, sysCn, sysTrans)
            End If

            '檢查動支金額
            Dim tmpdt As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, acmno, intDefYear, intAcpPayNoPrv, sysCn, sysTrans)
            actCheckBudgetTransDT.Merge(tmpdt)
            actCheckBudgetTransDT = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(actCheckBudgetTransDT)
            Dim CheckOverBudgetMonth As String = (System.Configuration.ConfigurationManager.AppSettings("CheckOverBudgetMonth") & "")
            If CheckOverBudgetMonth = "1" Then
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(actCheckBudgetTransDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayMonthDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細月份的額度
            Else
                Call BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(actCheckBudgetTransDT, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.ActPayDtl, sysCn, Nothing, sysTrans) '檢查動支計畫經費明細的額度
            End If

            '更新"與傳票共用支付"旗號 --------------------------------------------------------
            Call DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, Me.objUCAcmWordNum.AcmWordNum, CStr(IIf(CBAccPassFlag.Checked, "1", "0")), Me.TBAcmPassDate.Text, Nothing, "12", sysCm, sysCn, sysTrans)
            If bolSqlTrans = True Then sysTrans.Commit()

            If objParamBox.Get_Mode = "2" Then
                Call AccPassProcess()
            ElseIf objParamBox.Get_Mode = "5" Then
                Call DepPassProcess()
            End If

            Call UpdateAcmReadyFlag()

            Return "Y"
        Catch ex As Exception
            If bolSqlTrans = True Then
                sysTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            End If
            Return "N"
        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(sysCn, sysCm, sysTrans)
        End Try

    End Function


    '-- 會計室審核 ------------------------------------------------------------------------------------------
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged

        ' During create or update the box does not auto-post, so this handler returns. Approval is
        ' then applied by the save routines instead.
        If Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate Then Exit Sub

        ' CheckedChanged can also fire during a postback caused by another control, when the
        ' posted state differs from view state. Comparing __EVENTTARGET with this box's UniqueID
        ' limits the approval to clicks on this box.
        If CBAccPassFlag.Enabled = True AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then
            AccPassProcess()
            UpdateAcmReadyFlag()
        End If

    End Sub

    ''' <summary>
    ''' Writes or clears the accounting approval for the selected pay sequence. When checked, the
    ''' pass date is converted to a western date, or today when empty. When unchecked, a unit
    ''' approval recorded by proxy is removed. The accounting-system data is deleted first and
    ''' exported again only when approved.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0

        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)

        Try

            Dim strPassDate As String = ""
            If CBAccPassFlag.Checked Then
                strPassDate = MyExtensionsTools.ExtenDate.ToMyWesternDate(Me.TBAcmPassDate.Text) '轉成西元年寫入db

                If strPassDate = "" Then
                    strPassDate = Format(Now.Date, "yyyy/MM/dd")
                End If
            Else
                strPassDate = ""
                ' The unit tooltip is "time│user". For example, "t│userA-(代)" splits to
                ' "userA-(代)", whose last four characters "-(代)" mark a unit approval written by
                ' proxy in this method. Only such an approval is cleared when the accounting
                ' approval is withdrawn.
                If CBAcpUnitPassFlag.ToolTip.IndexOf("│") > 0 Then
                    Dim strUnitPassUser As String = CBAcpUnitPassFlag.ToolTip.Split("│")(1)
                    If Right(strUnitPassUser, 4) = "-(代)" Then
                        CBAcpUnitPassFlag.Checked = False
                        Me.CBAcpUnitPassFlag.ToolTip = ""
                    End If
                End If
            End If

            Dim strModifyDTime As String = Format(Now(), "yyyy/MM/dd HH:mm:ss")

            '先刪除傳輸資料
            If strSentFlag = "1" Then
                'sysDep 
                Call DB.ActToOldAcc.BIZ.PayVisaToAccData.DeleteAccVisaData(intDefYear, intAcmNo, 0, 0, intDefYear, 0, objUCAcpPayNoPrv.acpPayNoPrv, 0, parSqlCm, parSqlCn, parSqlTrans)
            End If

            Call DB.ActMixPay.DAT.ActMixPayFun.UpdateAccPassFlag(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, objUCAcpPayNoPrv.acpPayNoPrv, IIf(CBAccPassFlag.Checked, "1", "0"), strPassDate, MySessionTools.SessionManager.Login_UserName, strModifyDTime, parSqlCn, parSqlCm, parSqlTrans)

            ' When the unit tooltip is empty apart from the separator, no unit approval has been
            ' recorded. The unit flag is then written with the login name plus "-(代)", which is
            ' the proxy marker tested above.
            If Me.CBAcpUnitPassFlag.ToolTip.Replace("│", "") = "" Then
                Call DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, intAcmNo, IIf(CBAcpUnitPassFlag.Checked, "1", "0"), strPassDate, MySessionTools.SessionManager.Login_UserName & "-(代)", -1, intAcmNo1, -1, intDefYear, objUCAcpPayNoPrv.acpPayNo, -1, Nothing, parSqlCn, parSqlCm, parSqlTrans)
            End If

            '更新經費流程最後審核旗號以及DocCountA ----------------------------------------------------------
            Call UpdateFinalFlag(strPassDate, parSqlCn, parSqlTrans)

            '審核完再匯出傳輸資料
            If strSentFlag = "1" Then
                If CBAccPassFlag.Checked Then
                    'sysDep 
                    Call DB.ActToOldAcc.BIZ.PayVisaToAccData.ChkAccExchNo(intDefYear, intAcmNo, 0, 0, 0, 0, 0, intDefYear, 0, 0, objUCAcpPayNoPrv.acpPayNoPrv, 0, "0", "1", parSqlCm, parSqlCn, parSqlTrans)
                End If
            End If

            If bolSqlTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolSqlTrans = True Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                ' When a caller passes its own connection and transaction, the error is rethrown
                ' so the caller's rollback handles it.
                Throw ex
            End If

        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
        End Try
    End Sub

    '-- 單位審核 --------------------------------------------------------------------------------------------
    Protected Sub CBAcpUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcpUnitPassFlag.CheckedChanged
        '----------------------------------------------
        If Me.PageAction = cePageAction.txtCreate OrElse Me.PageAction = cePageAction.txtUpdate Then Exit Sub

        ' The same __EVENTTARGET test as the accounting box limits this to clicks on the unit
        ' approval box itself.
        If CBAcpUnitPassFlag.Enabled = True AndAlso Request.Form("__EVENTTARGET") = CBAcpUnitPassFlag.UniqueID Then
            DepPassProcess()
            UpdateAcmReadyFlag()
        End If

    End Sub

    ''' <summary>
    ''' Writes or clears the unit approval on the actPay row for the selected record. The approval
    ''' date is today when the box is checked and empty when it is not, and the login name is
    ''' recorded as the approver.
    ''' </summary>
    Private Sub DepPassProcess(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' This connection check is ChecMSDbCon, not the CheckConnection used elsewhere. Its
        ' cleanup therefore disposes the command and closes the connection directly.
        Dim bolSqlTrans As Boolean = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)

        Try

            Dim intAcmNo As Integer = 0
            Dim intAcmNo1 As Integer = 0
            If Me.DataGrid1.Items.Count > 0 Then
                intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
                intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
            End If

            Dim strAcmPassDate As String = ""

            Dim strAcpPassDate As String = ""
            If CBAcpUnitPassFlag.Checked Then
                If Trim(strAcmPassDate) <> "" Then
                    strAcpPassDate = ToolsFun.WebDateFun.StrToDate(strAcmPassDate) & ""
                End If

                If strAcpPassDate = "" Then
                    strAcpPassDate = Date.Today.Date
                End If
            Else
                strAcpPassDate = ""
            End If
            Call DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, intAcmNo, CStr(IIf(Me.CBAcpUnitPassFlag.Checked, "1", "0")), strAcpPassDate, MySessionTools.SessionManager.Login_UserName, -1, intAcmNo1, -1, intDefYear, objUCAcpPayNoPrv.acpPayNo, -1, Nothing, parCn, parSqlCm, parSqlTrans)
            If bolSqlTrans = True Then parSqlTrans.Commit()

        Catch ex As Exception
            If bolSqlTrans = True Then
                ToolsFun.WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()
            Else
                Throw ex
            End If
        Finally
            If bolSqlTrans = True Then
                parSqlCm.Dispose()
                ToolsFun.MsDbFun.CloseConn(parCn)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Updates the shared-payment final flag for the current word number from the accounting
    ''' checkbox. parModifyDTime falls back to the current time when it is not a date.
    ''' </summary>
    Private Sub UpdateFinalFlag(Optional ByVal parModifyDTime As String = Nothing, Optional ByVal parSqlCn As System.Data.SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)

        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        If Not IsDate(parModifyDTime) Then parModifyDTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")

        Dim parSqlCm As SqlClient.SqlCommand = Nothing
        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Try
            '更新與傳票共用支付旗號
            Call DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, Me.objUCAcmWordNum.AcmWordNum, CStr(IIf(CBAccPassFlag.Checked, "1", "0")), parModifyDTime, Nothing, "12", parSqlCm, parSqlCn, parSqlTrans)

            If bolSqlTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolSqlTrans = True Then
                parSqlTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes the ready flag of the selected pay sequence. It uses the pay control's
    ''' acpPayNoPrv, which SetAllCtrlVariable sets to -1 when the sequence number is 0.
    ''' </summary>
    Private Sub UpdateAcmReadyFlag(Optional ByVal parsqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If

        ' This CheckConnection overload takes no command, so the ready-flag update is given
        ' Nothing as its command.
        Dim bolSqlTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parsqlCn)
        Try

            Call DB.ActMixPay.DAT.ActMixPayFun.UpdatePayMixReadyFlag(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, Me.objUCActPay.acpPayNoPrv, parsqlCn, Nothing, parSqlTrans)

            If bolSqlTrans = True Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolSqlTrans = True Then
                parSqlTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolSqlTrans = True Then MyDBTools.DBSQLTool.CloseCn(parsqlCn, Nothing, parSqlTrans)
        End Try

    End Sub

    Protected Sub btnChooseTrlData_Click(sender As Object, e As EventArgs) Handles btnChooseTrlData.Click
        Dim tmpdtTrlData As DataTable = Nothing
        If Me.TBAbsenceNo.Value.Trim <> "" Then
            If tmpdtTrlData IsNot Nothing AndAlso tmpdtTrlData.Rows.Count > 0 Then

                Dim intAcmNo As Integer = 0
                Dim intAcmNo1 As Integer = 0

                If Me.DataGrid1.Items.Count > 0 Then
                    intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
                    intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
                End If

                Dim tmpdt As DataTable = DB.CDCTrl.DAT.DAL.ActPayTrl.GetEmptyDT()
                Dim tmpdtDtl As DataTable = DB.CDCTrl.DAT.DAL.ActPayDtlTrl.GetEmptyDT()

                Dim tmpdr As DataRow = tmpdt.NewRow
                tmpdr("acmYear") = MySessionTools.SessionManager.Default_Year
                tmpdr("acmNo") = intAcmNo
                tmpdr("acmNo1") = intAcmNo1
                tmpdr("acmTrlNo") = 0
                tmpdr("acpTrlNo") = objUCActPayTrl.AcpTrlNo
                tmpdr("acpPayYear") = MySessionTools.SessionManager.Default_Year
                tmpdr("acpPayNoPrv") = Me.objUCActPay.acpPayNoPrv

                tmpdr("acpTrlDepName") = tmpdtTrlData.Rows(0)("部門名稱")
                tmpdr("acpTrlEmpName") = tmpdtTrlData.Rows(0)("員工姓名")
                tmpdr("acpTrlEmpCode") = tmpdtTrlData.Rows(0)("員工代碼")
                tmpdr("acpTrlRankLevelName") = tmpdtTrlData.Rows(0)("職等")
                tmpdr("acpTrlRankName") = tmpdtTrlData.Rows(0)("職稱")
                tmpdr("acpTrlMemo") = tmpdtTrlData.Rows(0)("出差事由")

                tmpdt.Rows.Add(tmpdr)

                Dim intNo As Integer = 0
                For Each OldTrldr As DataRow In tmpdtTrlData.Rows
                    Dim dtFrom As Date
                    If OldTrldr("出差起始日") & "" <> "" Then
                        dtFrom = Format(OldTrldr("出差起始日"), "yyyy/MM/dd")
                    End If
                    If OldTrldr("出差結束日") & "" = "" Then OldTrldr("出差結束日") = OldTrldr("出差起始日")
                    Dim dtEnd As Date
                    If OldTrldr("出差結束日") & "" <> "" Then
                        dtEnd = Format(OldTrldr("出差結束日"), "yyyy/MM/dd")
                    End If

                    Dim ts As TimeSpan = New TimeSpan(dtEnd.Ticks - dtFrom.Ticks)
                    For i As Integer = 0 To ts.Days

                        Dim tmpday As Date = dtFrom.AddDays(i)
                        tmpdr = tmpdtDtl.NewRow
                        intNo += 1
                        tmpdr("acmYear") = MySessionTools.SessionManager.Default_Year
                        tmpdr("acmNo") = intAcmNo
                        tmpdr("acmNo1") = intAcmNo1
                        tmpdr("acmTrlNo") = 0
                        tmpdr("acpTrlNo") = Me.objUCActPayTrl.AcpTrlNo
                        tmpdr("acpPayYear") = MySessionTools.SessionManager.Default_Year
                        tmpdr("acpPayNoPrv") = Me.objUCActPay.acpPayNoPrv

                        tmpdr("acdNo") = intNo
                        tmpdr("acdTrlDate") = dtFrom.AddDays(i)
                        tmpdr("acdTrlAddrS") = OldTrldr("出差起點")
                        tmpdr("acdTrlAddrE") = OldTrldr("出差訖點")
                        tmpdtDtl.Rows.Add(tmpdr)
                    Next

                Next

                Me.objUCActPayTrl.SetUCDataSource(tmpdt)
                Me.objUCActPayTrlDtl.DataSource = tmpdtDtl
            End If
        End If

    End Sub

    Private Sub SetControlsVisible()

    End Sub

    Private Sub SetControlsEnable()
        Dim decMixPayMoney As Decimal = 0
        Dim bolExchFlag As Boolean = False 'when exists exchfund ,cant delete
        ' Sums TBdgAcvMoney over the visa-mix grid and notes whether any row has an exchange
        ' number. For example, rows of 100 and 0, one with an exchange number, give 100 and True.
        Dim dg As DataGrid = MyLibrary.ControlExt.FindControlEx(Me.objUCActPayVisaMix, "DataGrid2")
        If dg IsNot Nothing Then
            If dg.Items.Count > 0 Then
                For Each dgi As DataGridItem In dg.Items
                    Dim decMoney As Decimal = MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgAcvMoney", MyLibrary.EnumExt.ControlValueType.Value).GetDecimal()
                    decMixPayMoney += decMoney
                    Dim strExchNo As String = MyLibrary.WebControlExt.GetControlValue(dgi, "TBdlExchNo")
                    If Not String.IsNullOrEmpty(strExchNo) Then
                        bolExchFlag = True
                    End If
                Next
            End If

        End If
        ' Outside editing, accounting mode "2" can always add and edit and can delete unless an
        ' exchange number exists. Other modes can add only when the total is not zero.
        If Me.PageAction <> cePageAction.txtCreate AndAlso Me.PageAction <> cePageAction.txtUpdate Then
            If objParamBox.Get_Mode = "2" Then
                BtnAdd.Enabled = True
                BtnEdit.Enabled = True
                Me.BtnPrint.Disabled = False
                If bolExchFlag = True Then
                    BtnDelete.Enabled = False
                Else
                    BtnDelete.Enabled = True
                End If
            Else
                If decMixPayMoney = 0 Then
                    BtnAdd.Enabled = False
                Else
                    BtnAdd.Enabled = True
                End If

                ' In other modes, an exchange number or an accounting approval locks edit and
                ' delete. A record without a pay sequence (acpPayNoPrv not above 0) also disables
                ' print.
                If bolExchFlag = True Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                    Me.BtnPrint.Disabled = False
                Else
                    '有會計室審核，不能修改
                    If CBAccPassFlag.Checked Then
                        BtnEdit.Enabled = False
                        BtnDelete.Enabled = False
                        Me.BtnPrint.Disabled = False
                    Else
                        If objUCAcpPayNoPrv.acpPayNoPrv > 0 Then
                            BtnEdit.Enabled = True
                            BtnDelete.Enabled = True
                            Me.BtnPrint.Disabled = False
                        Else
                            BtnEdit.Enabled = False
                            BtnDelete.Enabled = False
                            Me.BtnPrint.Disabled = True
                        End If
                    End If
                End If
            End If
        ElseIf Me.PageAction = cePageAction.txtUpdate Then
            ' While updating, an exchange number locks the flag checkboxes and the pay control's
            ' ctl_AcpGroupNo. Otherwise they are re-enabled.
            If bolExchFlag = True Then
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAllowanceFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBSeparateFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBEPayment", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBDocFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAutoTempPay", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me.objUCActPay, "ctl_AcpGroupNo", False)
            Else
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAllowanceFlag", True)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBSeparateFlag", True)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBEPayment", True)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBDocFlag", True)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAutoTempPay", True)
                MyLibrary.WebControlExt.SetControlsEnable(Me.objUCActPay, "ctl_AcpGroupNo", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Repeats the grid scan in PreRenderComplete and re-applies only the BtnAdd rule, using the
    ''' visa-mix grid as it stands after PreRender.
    ''' </summary>
    Private Sub SetControlsEnable2()
        Dim decMixPayMoney As Decimal = 0
        Dim bolExchFlag As Boolean = False 'when exists exchfund ,cant delete
        Dim dg As DataGrid = MyLibrary.ControlExt.FindControlEx(Me.objUCActPayVisaMix, "DataGrid2")
        If dg IsNot Nothing Then
            If dg.Items.Count > 0 Then
                For Each dgi As DataGridItem In dg.Items
                    Dim decMoney As Decimal = MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgAcvMoney", MyLibrary.EnumExt.ControlValueType.Value).GetDecimal()
                    decMixPayMoney += decMoney
                    Dim strExchNo As String = MyLibrary.WebControlExt.GetControlValue(dgi, "TBdlExchNo")
                    If Not String.IsNullOrEmpty(strExchNo) Then
                        bolExchFlag = True
                    End If
                Next
            End If

        End If
        If Me.PageAction <> cePageAction.txtCreate AndAlso Me.PageAction <> cePageAction.txtUpdate Then
            If objParamBox.Get_Mode = "2" Then
                BtnAdd.Enabled = True
            Else
                If decMixPayMoney = 0 Then
                    BtnAdd.Enabled = False
                Else
                    BtnAdd.Enabled = True
                End If
            End If
        ElseIf Me.PageAction = cePageAction.txtUpdate Then
        End If
    End Sub

    Private Sub ChkActDataInCash()
        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            intAcmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo").ToString.ToMyInteger
            intAcmNo1 = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1").ToString.ToMyInteger
        End If
        Dim intAcpPayNo As Integer = DB.ActMixPay.DAT.ActMixPayFun.GetAcpPayNoByAcpPayNoPrv(intDefYear, intAcmNo, intDefYear, Me.objUCAcpPayNoPrv.acpPayNoPrv)
        ' ChkActDataInCash returns a status text for the sequence, given the user's level. Any
        ' non-empty text is treated as the record being in a state that restricts changes.
        Dim strDataStatus As String = DB.ActComFun.DAT.ActDataStatus.ChkActDataInCash(intDefYear, intAcmNo, intDefYear, intAcpPayNo, Sys.BusinessLayer.Info.SysSessions.default_Level)

        If Me.PageAction <> cePageAction.txtCreate AndAlso Me.PageAction <> cePageAction.txtUpdate Then

            ' Outside modes "2" and "3", users above level 2 lose edit and delete when a status is
            ' returned. The status text is shown in every mode.
            If objParamBox.Get_Mode <> "2" AndAlso objParamBox.Get_Mode <> "3" Then
                If (strDataStatus <> "") AndAlso Sys.BusinessLayer.Info.SysSessions.default_Level > 2 Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                End If
            End If

            LBDataMsg.Text = strDataStatus
        ElseIf Me.PageAction = cePageAction.txtUpdate Then
            ' While updating, the same status and level test locks the flag checkboxes and
            ' ctl_AcpGroupNo, after SetControlsEnable may have enabled them.
            If (strDataStatus <> "") AndAlso Sys.BusinessLayer.Info.SysSessions.default_Level > 2 Then
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAllowanceFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBSeparateFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBEPayment", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBDocFlag", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me, "CBAutoTempPay", False)
                MyLibrary.WebControlExt.SetControlsEnable(Me.objUCActPay, "ctl_AcpGroupNo", False)
            End If
        End If

    End Sub

End Class
