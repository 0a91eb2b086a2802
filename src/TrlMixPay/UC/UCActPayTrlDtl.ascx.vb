' The payment's travel days: date, from, to and money of each.
Imports MyDBTools
Imports MyLibrary.StringExt

Namespace TrlMixPay.UC
    Public Class UCActPayTrlDtl
        Inherits MyCoreTools.MyPayUserControl

        Protected WithEvents DGTrlDtl As DataGrid

        ''' <summary>Asks the page for the keys of the travel record whose days are shown.</summary>
        Public Event GetAcpTrlNo(ByRef parAcmYear As Integer, ByRef parAcmNo As Integer, ByRef parAcmNo1 As Integer, ByRef parAcpPayYear As Integer, ByRef parAcpTrlNo As Integer)

        Public Property AcpTrlNo As Integer
            Get
                Return Val(ViewState("AcpTrlNo") & "")
            End Get
            Set(ByVal value As Integer)
                ViewState("AcpTrlNo") = value
            End Set
        End Property

        ''' <summary>Shows the days of the table (columns as actPayDtlTrl's).</summary>
        Public WriteOnly Property DataSource As DataTable
            Set(ByVal value As DataTable)
                ' Setting this binds at once, so DGTrlDtl.Items already holds the new rows when
                ' BindDays enables their boxes.
                DGTrlDtl.DataSource = value
                DGTrlDtl.DataBind()
            End Set
        End Property

        Private Function GetDaysDT() As DataTable
            ' The control's own keys are the starting values, so a GetAcpTrlNo handler need only
            ' change what differs; with no handler they pass through unchanged.
            Dim intYear As Integer = AcmYear, intAcmNo As Integer = AcmNo, intAcmNo1 As Integer = AcmNo1, intPayYear As Integer = acpPayYear, intTrlNo As Integer = AcpTrlNo
            RaiseEvent GetAcpTrlNo(intYear, intAcmNo, intAcmNo1, intPayYear, intTrlNo)
            ' The day query filters on acmYear, acmNo, acpPayYear and this control's own
            ' acpPayNoPrv; the returned acmNo1 and travel number do not enter it, and only the
            ' travel number is kept for SaveData.
            AcpTrlNo = intTrlNo
            Return DBSQLTool.GetDT("SELECT * FROM actPayDtlTrl WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv ORDER BY acdNo",
                                   Nothing, "@acmYear", intYear, "@acmNo", intAcmNo, "@acpPayYear", intPayYear, "@acpPayNoPrv", acpPayNoPrv)
        End Function

        ''' <summary>Shows the days, and in adding or editing three empty rows more to fill in.</summary>
        Private Sub BindDays(ByVal parDT As DataTable, ByVal parEnabled As Boolean)
            ' Blank rows are added to the table itself before binding, so they show as extra
            ' inputs; e.g. two saved days give five grid rows when editing, and SaveData drops any
            ' row left without a date.
            If parEnabled Then
                For i As Integer = 1 To 3
                    parDT.Rows.Add(parDT.NewRow)
                Next
            End If
            DataSource = parDT
            For Each dgi As DataGridItem In DGTrlDtl.Items
                For Each objCell As TableCell In dgi.Cells
                    ' Only text boxes directly inside the cells are toggled; other controls in the
                    ' grid keep their state.
                    For Each objBox As TextBox In objCell.Controls.OfType(Of TextBox)
                        objBox.Enabled = parEnabled
                    Next
                Next
            Next
        End Sub

        Protected Overrides Sub ShowData()
            BindDays(GetDaysDT(), False)
        End Sub

        Public Sub AddData()
            BindDays(DB.CDCTrl.DAT.DAL.ActPayDtlTrl.GetEmptyDT(), True)
        End Sub

        Public Sub EditData()
            BindDays(GetDaysDT(), True)
        End Sub

        ''' <summary>Writes the rows that have a date, numbered in order.</summary>
        Public Sub SaveData(ByVal parTrans As SqlClient.SqlTransaction)
            ' Days are rewritten on each save, so acdNo always follows grid order from 1 and
            ' removed rows leave no gaps.
            DeleteData(parTrans)
            Dim intNo As Integer = 0
            For Each dgi As DataGridItem In DGTrlDtl.Items
                Dim objDate As Object = DBSQLTool.DateOrNull(MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgTrlDate"))
                ' A row whose date gives Nothing from DateOrNull is skipped whole, whatever its
                ' places or money hold; e.g. with dates only in rows 1 and 3, those are saved as
                ' acdNo 1 and 2.
                If objDate Is Nothing Then Continue For
                intNo += 1
                ' acmTrlNo is fixed at 0, as in the travel record, and acpTrlNo is the number set
                ' by the page or by GetDaysDT.
                DBSQLTool.ExecSql("INSERT INTO actPayDtlTrl (acmYear, acmNo, acmNo1, acmTrlNo, acpTrlNo, acpPayYear, acpPayNoPrv, acdNo, acdTrlDate, acdTrlAddrS, acdTrlAddrE, acdMoney)" &
                                  " VALUES (@acmYear, @acmNo, @acmNo1, 0, @acpTrlNo, @acpPayYear, @acpPayNoPrv, @acdNo, @acdTrlDate, @acdTrlAddrS, @acdTrlAddrE, @acdMoney)", parTrans,
                                  PayKeyPars("@acpTrlNo", AcpTrlNo, "@acdNo", intNo, "@acdTrlDate", objDate,
                                             "@acdTrlAddrS", MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgTrlAddrS").Trim,
                                             "@acdTrlAddrE", MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgTrlAddrE").Trim,
                                             "@acdMoney", MyLibrary.WebControlExt.GetControlValue(dgi, "TBdgMoney").GetDecimal()))
            Next
        End Sub

        Public Sub DeleteData(ByVal parTrans As SqlClient.SqlTransaction)
            DBSQLTool.ExecSql("DELETE FROM actPayDtlTrl" & PayKeyWhere, parTrans, PayKeyPars())
        End Sub
    End Class
End Namespace
