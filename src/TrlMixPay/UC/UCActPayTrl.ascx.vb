' The payment's travel data: who travelled, and why.
Imports MyDBTools

Namespace TrlMixPay.UC
    Public Class UCActPayTrl
        Inherits MyCoreTools.MyPayUserControl

        Protected WithEvents TBacpTrlDepName As TextBox
        Protected WithEvents TBacpTrlEmpName As TextBox
        Protected WithEvents TBacpTrlEmpCode As TextBox
        Protected WithEvents TBacpTrlRankLevelName As TextBox
        Protected WithEvents TBacpTrlRankName As TextBox
        Protected WithEvents TBacpTrlMemo As TextBox

        ''' <summary>The fields, each shown in the text box "TB" and its name.</summary>
        Private Shared ReadOnly TrlFields() As String = {"acpTrlDepName", "acpTrlEmpName", "acpTrlEmpCode", "acpTrlRankLevelName", "acpTrlRankName", "acpTrlMemo"}

        ''' <summary>The travel record's number; a new payment's is given when it is added.</summary>
        Public Property AcpTrlNo As Integer
            Get
                ' Val of the ViewState entry joined with "" turns a missing entry into 0, so the
                ' number reads 0 until ShowData, AddData or EditData sets it, and it then survives
                ' postbacks.
                Return Val(ViewState("AcpTrlNo") & "")
            End Get
            Set(ByVal value As Integer)
                ViewState("AcpTrlNo") = value
            End Set
        End Property

        ''' <summary>Shows the first row of the table (columns as actPayTrl's).</summary>
        Public Sub SetUCDataSource(ByVal parDT As DataTable)
            ' With no saved row, a detached new row of the same table is used, so every column
            ' reads DBNull; each name in TrlFields must be a column of the table or dr(strField)
            ' throws.
            Dim dr As DataRow = If(parDT.Rows.Count > 0, parDT.Rows(0), parDT.NewRow)
            For Each strField As String In TrlFields
                ' Each box's ID is "TB" plus the column name, e.g. acpTrlMemo fills TBacpTrlMemo,
                ' so a new field needs both an array entry and a matching TB control.
                MyLibrary.WebControlExt.SetControlValue(Me, "TB" & strField, dr(strField))
            Next
        End Sub

        Private Sub SetEnabled(ByVal parEnabled As Boolean)
            For Each strField As String In TrlFields
                MyLibrary.WebControlExt.SetControlsEnable(Me, "TB" & strField, parEnabled)
            Next
        End Sub

        Protected Overrides Sub ShowData()
            Dim dt As DataTable = DBSQLTool.GetDT("SELECT * FROM actPayTrl" & PayKeyWhere, Nothing, PayKeyPars())
            SetUCDataSource(dt)
            ' acpTrlNo is not in TrlFields, so it is kept here apart from the boxes; with no saved
            ' row it becomes 0.
            AcpTrlNo = If(dt.Rows.Count > 0, dt.Rows(0)("acpTrlNo"), 0)
            SetEnabled(False)
        End Sub

        Private Sub SetNewAcpTrlNo()
            ' Takes the highest acpTrlNo of the whole pay year plus one, e.g. 41 gives 42; an
            ' empty year returns NULL, which Val of "" turns into 0, so the first record gets 1.
            AcpTrlNo = Val(DBSQLTool.GetValue("SELECT MAX(acpTrlNo) FROM actPayTrl WHERE acpPayYear = @acpPayYear", Nothing, "@acpPayYear", acpPayYear) & "") + 1
        End Sub

        Public Sub AddData()
            SetUCDataSource(DB.CDCTrl.DAT.DAL.ActPayTrl.GetEmptyDT())
            SetNewAcpTrlNo()
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            ' A payment that had no travel record (0 from ShowData) gets a fresh number, so
            ' SaveData inserts under a nonzero key.
            If AcpTrlNo = 0 Then SetNewAcpTrlNo()
            SetEnabled(True)
        End Sub

        Public Sub SaveData(ByVal parTrans As SqlClient.SqlTransaction)
            ' Delete-then-insert in the caller's transaction serves both new and edited payments;
            ' with no earlier row the delete affects nothing.
            DeleteData(parTrans)
            Dim lstPars As New List(Of Object)(PayKeyPars("@acpTrlNo", AcpTrlNo))
            For Each strField As String In TrlFields
                ' Parameters go as a flat name, value list, and each box value is trimmed, so text
                ' of only spaces is stored as an empty string.
                lstPars.AddRange({"@" & strField, MyLibrary.WebControlExt.GetControlValue(Me, "TB" & strField).Trim})
            Next
            ' The column list and the VALUES list are both built from TrlFields in the same order,
            ' so they match one to one; acmTrlNo is always written as 0.
            DBSQLTool.ExecSql("INSERT INTO actPayTrl (acmYear, acmNo, acmNo1, acmTrlNo, acpPayYear, acpPayNoPrv, acpTrlNo, " & String.Join(", ", TrlFields) & ")" &
                              " VALUES (@acmYear, @acmNo, @acmNo1, 0, @acpPayYear, @acpPayNoPrv, @acpTrlNo, @" & String.Join(", @", TrlFields) & ")", parTrans, lstPars.ToArray)
        End Sub

        Public Sub DeleteData(ByVal parTrans As SqlClient.SqlTransaction)
            DBSQLTool.ExecSql("DELETE FROM actPayTrl" & PayKeyWhere, parTrans, PayKeyPars())
        End Sub
    End Class
End Namespace
