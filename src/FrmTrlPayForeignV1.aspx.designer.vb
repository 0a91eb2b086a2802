Partial Public Class FrmTrlPayForeignV1

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TablePass 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''LBPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''divdatamsg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents divdatamsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''LBDataMsg 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBDataMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CBAcpUnitPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAcpUnitPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSecrearyFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCAcpPayNoPrv1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCAcpPayNoPrv1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''hdfAcmActKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents hdfAcmActKind As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''tbType 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents tbType As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''CBAllowanceFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAllowanceFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSeparateFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBSeparateFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBEPayment 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBEPayment As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBDocFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBDocFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAutoTempPay 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAutoTempPay As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCActWordNum1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActWordNum1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayMix1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayMix1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayTrl1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayTrl1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayTrlDtl1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayTrlDtl1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayVisaMix1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayVisaMix1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''BtnPayDtlData 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPayDtlData As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBPayDtlData 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBPayDtlData As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''Label1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBModFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBModFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBAbsenceNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAbsenceNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnChooseTrlData 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnChooseTrlData As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''LBRecordCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBRecordCnt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortPassFlag As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UCPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCPassDate As Global.ComponentArt.Web.UI.Calendar
End Class
