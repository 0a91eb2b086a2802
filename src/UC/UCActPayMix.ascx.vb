' The payment's header: payee, amount, group and buy kind.
Imports MyDBTools
Imports MyLibrary.StringExt

Namespace UC
    Public Class UCActPayMix
        Inherits MyCoreTools.MyPayUserControl

        Protected WithEvents TBAcpPayName As TextBox
        Protected WithEvents ctl_AcpMoney As TextBox
        Protected WithEvents ctl_AcpGroupNo As TextBox
        Protected WithEvents trActBuyKind As HtmlControls.HtmlTableRow
        Protected WithEvents DDLAcpBuyKind As DropDownList

        Public Property acmActKind As String
        ''' <summary>The pay number a new payment takes.</summary>
        Public Property acpPayNoNew As Integer
        ''' <summary>The payment's budget lines as saved: their total is its money.</summary>
        Public Property actPayVisaDT As DataTable
        ''' <summary>The expense items of those lines: they name what the payment is for.</summary>
        Public Property actPayVisa1DT As DataTable

        ''' <summary>
        ''' Shows or hides the whole buy-kind table row; hiding it leaves DDLAcpBuyKind's value in
        ''' place, and SaveData still writes it.
        ''' </summary>
        Public Property TrActBuyKindVisible As Boolean
            Get
                Return trActBuyKind.Visible
            End Get
            Set(ByVal value As Boolean)
                trActBuyKind.Visible = value
            End Set
        End Property

        Protected Overrides Sub ShowData()
            Dim dt As DataTable = DB.ActMixPay.DAT.DAL.actPayMix.GetSelectDT(AcmYear, AcmNo, AcmNo1, acpPayYear, acpPayNoPrv)
            ' With no saved payment, a detached new row gives DBNull in every column, so the boxes
            ' show empty and the money shows 0.
            Dim dr As DataRow = If(dt.Rows.Count > 0, dt.Rows(0), dt.NewRow)
            TBAcpPayName.Text = dr("acpPayName") & ""
            ' Val then the "0.##" format drops trailing zeros, e.g. 1250.50 shows as 1250.5 and
            ' 300.00 as 300.
            ctl_AcpMoney.Text = Format(Val(dr("acpMoney") & ""), "0.##")
            ctl_AcpGroupNo.Text = dr("acpGroupNo") & ""
            DDLAcpBuyKind.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLAcpBuyKind.Items, dr("acpBuyKind"))
            SetEnabled(False)
        End Sub

        Private Sub SetEnabled(ByVal parEnabled As Boolean)
            For Each objCtrl As WebControl In {TBAcpPayName, ctl_AcpMoney, ctl_AcpGroupNo, DDLAcpBuyKind}
                objCtrl.Enabled = parEnabled
            Next
        End Sub

        Public Sub AddData()
            TBAcpPayName.Text = ""
            ctl_AcpMoney.Text = ""
            ctl_AcpGroupNo.Text = ""
            ' A new payment starts with the first buy kind in the list chosen.
            DDLAcpBuyKind.SelectedIndex = 0
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            SetEnabled(True)
        End Sub

        Public Sub SaveData(ByVal parTrans As SqlClient.SqlTransaction)
            ' actPayVisaDT and actPayVisa1DT must already be set, e.g. by
            ' UCActPayVisaMix.SaveData; item names are joined with "、", so items A and B give
            ' "A、B".
            Dim strOulName As String = String.Join("、", actPayVisa1DT.Rows.Cast(Of DataRow).Select(Function(dr) dr("oulOutlayName") & ""))
            ' The amount is summed from the lines' acvMoney, not read from ctl_AcpMoney, e.g. 300
            ' and 200.5 give 500.5; with no lines Compute yields DBNull, which Val of "" turns
            ' into 0.
            Dim objPars() As Object = PayKeyPars("@acpPayNo", acpPayNoNew, "@acpMonth", MySessionTools.SessionManager.Default_Month,
                                                 "@acpPayName", TBAcpPayName.Text.Trim, "@acpMoney", CDec(Val(actPayVisaDT.Compute("SUM(acvMoney)", "") & "")),
                                                 "@acpGroupNo", ctl_AcpGroupNo.Text.Trim, "@acpBuyKind", DDLAcpBuyKind.SelectedValue, "@acpOulName", strOulName)
            ' Only a create inserts, taking acpPayNoNew and the session's month; any other action
            ' updates just the name, money, group, buy kind and item names, leaving acpPayNo and
            ' acpMonth as stored.
            If PageAction = MyCoreTools.EnumFun.PageAction.txtCreate Then
                DBSQLTool.ExecSql("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv, acpPayNo, acpMonth, acpPayName, acpMoney, acpGroupNo, acpBuyKind, acpOulName)" &
                                  " VALUES (@acmYear, @acmNo, @acmNo1, @acpPayYear, @acpPayNoPrv, @acpPayNo, @acpMonth, @acpPayName, @acpMoney, @acpGroupNo, @acpBuyKind, @acpOulName)", parTrans, objPars)
            Else
                DBSQLTool.ExecSql("UPDATE actPay SET acpPayName = @acpPayName, acpMoney = @acpMoney, acpGroupNo = @acpGroupNo, acpBuyKind = @acpBuyKind, acpOulName = @acpOulName" &
                                  PayKeyWhere, parTrans, objPars)
            End If
        End Sub

        Public Sub DeleteData(ByVal parTrans As SqlClient.SqlTransaction)
            ' Removes only the actPay row; the lines and the travel data are deleted by their own
            ' controls' DeleteData.
            DBSQLTool.ExecSql("DELETE FROM actPay" & PayKeyWhere, parTrans, PayKeyPars())
        End Sub
    End Class
End Namespace
