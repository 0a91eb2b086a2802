' The rules the payment's save and delete chains rest on: the budget check, the travel money, the
' users' rights over budget units, and vendors under court seizure.
Imports MyDBTools

Namespace BL.ActBudgetCheck.Biz
    Public Class EnumFun
        Public Enum ActBudgetCheckType
            ''' <summary>Each budget line against its amount.</summary>
            ActPayDtl
            ''' <summary>Each budget line against its amount for the payment's month.</summary>
            ActPayMonthDtl
        End Enum
    End Class

    Public Class ActDataFun
        ''' <summary>
        ''' The budget lines (with the payments' months) that the payment takes money from, or with
        ''' parWholeAct those of all the document's payments.
        ''' </summary>
        Public Shared Function GetActPayVisaMixDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer,
                                                  ByVal parWholeAct As Boolean, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As DataTable
            Return DBSQLTool.GetDT("SELECT PV.acmYear, PV.acmNo, PV.acvNo, P.acpMonth FROM actPayVisa PV JOIN actPay P ON P.acmYear = PV.acmYear AND P.acmNo = PV.acmNo" &
                                   " AND P.acpPayYear = PV.acpPayYear AND P.acpPayNoPrv = PV.acpPayNoPrv WHERE PV.acmYear = @acmYear AND PV.acmNo = @acmNo" &
                                   " AND (@wholeAct = 1 OR (PV.acpPayYear = @acpPayYear AND PV.acpPayNoPrv = @acpPayNoPrv))", parTrans,
                                   "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@wholeAct", If(parWholeAct, 1, 0), "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Function

        Public Shared Function GetActPayVisaMixDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer,
                                                  ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction) As DataTable
            Return GetActPayVisaMixDT(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, False, parCn, parTrans)
        End Function
    End Class

    Public Class DataTableFun
        Public Shared Function GetDistinctDT(ByVal parDT As DataTable) As DataTable
            Return parDT.DefaultView.ToTable(True, parDT.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        End Function
    End Class

    Public Class ActCheckBudget
        ''' <summary>
        ''' Throws, with the reason, where the payments of a listed budget line pass its amount (or its
        ''' amount for the month, where a line has none for the month its amount is 0).
        ''' </summary>
        Public Shared Sub CheckOverBudget(ByVal parDT As DataTable, ByVal parCheckType As EnumFun.ActBudgetCheckType, ByVal parCn As SqlConnection,
                                          ByVal parCm As SqlCommand, ByVal parTrans As SqlTransaction)
            Dim bolMonth As Boolean = (parCheckType = EnumFun.ActBudgetCheckType.ActPayMonthDtl)
            Dim strSql As String
            If bolMonth Then
                strSql = "SELECT (SELECT VM.acvMonthMoney FROM actVisaMonth VM WHERE VM.acmYear = @acmYear AND VM.acmNo = @acmNo AND VM.acvNo = @acvNo AND VM.acvMonth = @month) AS bgtMoney," &
                         " (SELECT SUM(PV.acvMoney) FROM actPayVisa PV JOIN actPay P ON P.acmYear = PV.acmYear AND P.acmNo = PV.acmNo AND P.acpPayYear = PV.acpPayYear" &
                         " AND P.acpPayNoPrv = PV.acpPayNoPrv WHERE PV.acmYear = @acmYear AND PV.acmNo = @acmNo AND PV.acvNo = @acvNo AND P.acpMonth = @month) AS payMoney"
            Else
                strSql = "SELECT V.acvMoney AS bgtMoney, (SELECT SUM(PV.acvMoney) FROM actPayVisa PV WHERE PV.acmYear = V.acmYear AND PV.acmNo = V.acmNo" &
                         " AND PV.acvNo = V.acvNo) AS payMoney FROM actVisa V WHERE V.acmYear = @acmYear AND V.acmNo = @acmNo AND V.acvNo = @acvNo"
            End If
            For Each dr As DataRow In parDT.Rows
                Dim intMonth As Integer = Val(dr("acpMonth") & "")
                Dim dt As DataTable = DBSQLTool.GetDT(strSql, parTrans, "@acmYear", dr("acmYear"), "@acmNo", dr("acmNo"), "@acvNo", dr("acvNo"), "@month", intMonth)
                Dim decBgt As Decimal = If(dt.Rows.Count = 0, 0D, Val(dt.Rows(0)("bgtMoney") & ""))
                Dim decPay As Decimal = If(dt.Rows.Count = 0, 0D, Val(dt.Rows(0)("payMoney") & ""))
                If decPay > decBgt Then
                    Throw New Exception("經費明細 " & dr("acvNo") & If(bolMonth, " 的 " & intMonth & " 月", "") & " 支付金額 " & decPay &
                                        " 超過可支用額度 " & decBgt & "，無法存檔。")
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace BL.CDCTrl.Biz
    Public Class CheckTrlData
        ''' <summary>Sets the payment's money to the total of its travel days, where it has any.</summary>
        Public Shared Sub UpdateMainTableMoneyTrl2(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer,
                                                   ByVal parAcpPayNoPrv As Integer, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            Dim strDays As String = "FROM actPayDtlTrl D WHERE D.acmYear = @acmYear AND D.acmNo = @acmNo AND D.acpPayYear = @acpPayYear AND D.acpPayNoPrv = @acpPayNoPrv"
            DBSQLTool.ExecSql("UPDATE actPay SET acpMoney = (SELECT SUM(D.acdMoney) " & strDays & ") WHERE acmYear = @acmYear AND acmNo = @acmNo" &
                              " AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv AND EXISTS (SELECT 1 " & strDays & ")", parTrans,
                              "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Sub
    End Class
End Namespace

Namespace BL.ActFun.Biz
    Public Class DataChecker
        ''' <summary>How many documents of the word number have a budget unit the user may not manage under the power set.</summary>
        Public Shared Function CheckActNotPowerCnt(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcmNo1 As Integer, ByVal parUsrNo As Integer,
                                                   ByVal parUsePowerNo As Integer, ByVal parConnName As String) As Integer
            Using cn As SqlConnection = DBSQLTool.OpenConnection(parConnName), cm As New SqlCommand("SELECT COUNT(*) FROM actMain M WHERE M.acmYear = @acmYear" &
                    " AND M.acmWordNum = @acmWordNum AND NOT EXISTS (SELECT 1 FROM sysUserBgtUnit U WHERE U.usrNo = @usrNo AND U.usePowerNo = @usePowerNo" &
                    " AND U.depNo = M.acmBgtUnitNo)", cn)
                cm.Parameters.AddWithValue("@acmYear", parAcmYear)
                cm.Parameters.AddWithValue("@acmWordNum", parAcmWordNum & "")
                cm.Parameters.AddWithValue("@usrNo", parUsrNo)
                cm.Parameters.AddWithValue("@usePowerNo", parUsePowerNo)
                Return CInt(cm.ExecuteScalar())
            End Using
        End Function
    End Class
End Namespace

Namespace BL.Act.WS.CRUD
    Public Class codPayFactory
        ''' <summary>Vendors under court seizure whose name holds the text (with parExactName, is the text).</summary>
        Public Shared Function SelectExtDataByLikeName(ByVal parName As String, ByVal parExactName As Boolean) As DataTable
            Return DBSQLTool.GetDT("SELECT cpfNo, cpfName FROM codPayFactory WHERE cpfSeizeFlag = '1' AND cpfName LIKE @name ORDER BY cpfNo", Nothing,
                                   "@name", If(parExactName, parName, "%" & parName & "%"))
        End Function
    End Class
End Namespace
