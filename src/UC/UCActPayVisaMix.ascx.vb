' The payment's budget lines: the document's lines with what the payment takes from each, and the
' exchange number a line gets once it is sent to the old accounting system.
Imports MyDBTools
Imports MyLibrary.StringExt

Namespace UC
    Public Class UCActPayVisaMix
        Inherits MyCoreTools.MyPayUserControl

        Protected WithEvents DataGrid2 As DataGrid

        Public Property acmActKind As String
        Public strShowFundAccDetailNo As String
        Public Property acpPayNoNew As Integer
        Public Property actPayVisaDT As DataTable
        Public Property actPayVisa1DT As DataTable

        ''' <summary>
        ''' Binds the document's lines. parRest shows what is left of each line after all payments
        ''' (for a new payment, or where none is chosen); else what this payment takes, with
        ''' parOnlyPay only the lines it takes from.
        ''' </summary>
        Private Sub BindLines(ByVal parRest As Boolean, ByVal parOnlyPay As Boolean, ByVal parEnabled As Boolean)
            DataGrid2.DataSource = DBSQLTool.GetDT("SELECT V.acvNo, V.plaPlanCode, V.oulOutlayCode, V.oulOutlayName, V.acvMoney AS acvBgtMoney, V.acvFundAccDetailNo, PV.acvExchNo," &
                " CASE WHEN @rest = 1 THEN V.acvMoney - COALESCE((SELECT SUM(X.acvMoney) FROM actPayVisa X WHERE X.acmYear = V.acmYear AND X.acmNo = V.acmNo AND X.acvNo = V.acvNo), 0)" &
                " ELSE COALESCE(PV.acvMoney, 0) END AS acvMoney FROM actVisa V LEFT JOIN actPayVisa PV ON PV.acmYear = V.acmYear AND PV.acmNo = V.acmNo" &
                " AND PV.acvNo = V.acvNo AND PV.acpPayYear = @acpPayYear AND PV.acpPayNoPrv = @acpPayNoPrv" &
                " WHERE V.acmYear = @acmYear AND V.acmNo = @acmNo AND (@onlyPay = 0 OR PV.acvNo IS NOT NULL) ORDER BY V.acvNo", Nothing,
                PayKeyPars("@rest", If(parRest, 1, 0), "@onlyPay", If(parOnlyPay, 1, 0)))
            DataGrid2.DataBind()
            For Each dgi As DataGridItem In DataGrid2.Items
                DirectCast(dgi.FindControl("TBdgAcvMoney"), TextBox).Enabled = parEnabled
            Next
        End Sub

        Protected Overrides Sub ShowData()
            BindLines(acpPayNoPrv <= 0, acpPayNoPrv > 0, False)
        End Sub

        Public Sub AddData()
            BindLines(True, False, True)
        End Sub

        Public Sub EditData()
            BindLines(False, False, True)
        End Sub

        Public Function GetTotalAcvMoney() As Decimal
            Return DataGrid2.Items.Cast(Of DataGridItem).Sum(Function(dgi) DirectCast(dgi.FindControl("TBdgAcvMoney"), TextBox).Text.GetDecimal())
        End Function

        ''' <summary>Writes the lines the payment takes money from, each with the exchange number it had, and hands them, and their expense items, on to the header.</summary>
        Public Sub SaveData(ByVal parTrans As SqlClient.SqlTransaction)
            Dim dtExchNo As DataTable = DBSQLTool.GetDT("SELECT acvNo, acvExchNo FROM actPayVisa" & PayKeyWhere & " AND acvExchNo IS NOT NULL", parTrans, PayKeyPars())
            DeleteData(parTrans)
            actPayVisaDT = New DataTable
            actPayVisaDT.Columns.Add("acvNo", GetType(Integer))
            actPayVisaDT.Columns.Add("acvMoney", GetType(Decimal))
            actPayVisaDT.Columns.Add("oulOutlayName", GetType(String))
            For Each dgi As DataGridItem In DataGrid2.Items
                Dim decMoney As Decimal = DirectCast(dgi.FindControl("TBdgAcvMoney"), TextBox).Text.GetDecimal()
                If decMoney = 0 Then Continue For
                Dim intAcvNo As Integer = DataGrid2.DataKeys(dgi.ItemIndex)
                actPayVisaDT.Rows.Add(intAcvNo, decMoney, DirectCast(dgi.FindControl("LBdgOulName"), Label).Text)
                Dim drExchNo() As DataRow = dtExchNo.Select("acvNo = " & intAcvNo)
                DBSQLTool.ExecSql("INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNoPrv, acvNo, acvMoney, acvExchNo) VALUES (@acmYear, @acmNo, @acpPayYear, @acpPayNoPrv, @acvNo, @acvMoney, @acvExchNo)",
                                  parTrans, PayKeyPars("@acvNo", intAcvNo, "@acvMoney", decMoney, "@acvExchNo", If(drExchNo.Length = 0, Nothing, drExchNo(0)("acvExchNo"))))
            Next
            actPayVisa1DT = actPayVisaDT.DefaultView.ToTable(True, "oulOutlayName")
        End Sub

        Public Sub DeleteData(ByVal parTrans As SqlClient.SqlTransaction)
            DBSQLTool.ExecSql("DELETE FROM actPayVisa" & PayKeyWhere, parTrans, PayKeyPars())
        End Sub

        Private Sub UCActPayVisaMix_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            DataGrid2.Columns(4).Visible = (strShowFundAccDetailNo = "1")
        End Sub
    End Class
End Namespace
