' The documents' list and find box, and the payments' keys, approvals and flags.
Imports MyDBTools

Namespace DB.BaseSql.DAT
    ''' <summary>
    ''' Builds the payment page's document list. ActMixPayFun.GetAllActMainDT forwards its arguments
    ''' here unchanged.
    ''' </summary>
    Public Class BaseAct
        ''' <summary>
        ''' The year's documents (M), a row for each sub-number (M1) where there are any, with the
        ''' columns of the payment page's grid. Each filter applies where it is given: kinds (comma
        ''' list), document, word number, months up to parEMonth, work or budget unit, sub-number
        ''' (from 0), and the caller's where text over M and M1 with its parameters (name and value in
        ''' turn). The order is a column and its direction, as the grid's sorting writes it, or none.
        ''' Arguments that the callers pass only as constants are named and take no part.
        ''' </summary>
        Public Shared Function GetAllActMainDT(ByVal parAcmYear As Integer, ByVal parAcmKidNum As String, ByVal parAcmExchNo As Integer,
                                               ByVal parAcmNo As Integer, ByVal parAcmWordNum As String, ByVal parActFlag As String,
                                               ByVal parSMonth As Integer, ByVal parEMonth As Integer, ByVal parAcmDate As String,
                                               ByVal parWorkUnitNo As String, ByVal parBgtUnitNo As String, ByVal parAcpPayNo As Integer,
                                               ByVal parAcpPayNoPrv As Integer, ByVal parAcmTrlNo As Integer, ByVal parAcmNo1 As Integer,
                                               ByVal parField As String, ByVal parWhereTxt As String, ByVal parOrderTxt As String,
                                               ByVal parListKind As Integer, ByVal parFormName As String, ByVal parTeaCode As String,
                                               ByVal parValidFlag As String, ByVal parOneRow As String, ByVal ParamArray parWherePars() As Object) As DataTable
            ' The LEFT JOIN shapes the rows. A document with no actMain1 rows gives one row, with
            ' sub-number 0 and M's own date, work unit and money. A document with sub-numbers
            ' gives one row per M1 row and no row for M alone; M's values show only where M1's are
            ' null. The department name is joined on the same coalesced work unit, so it always
            ' names the unit shown. For example, document 15 with sub-numbers 1 and 2 lists as
            ' (15, 1) and (15, 2). parField is appended after the fixed columns as written.
            Dim strSql As String = "SELECT M.acmYear, M.acmNo, COALESCE(M1.acmNo1, 0) AS acmNo1, M.acmWordNum," &
                " COALESCE(M1.acmDate, M.acmDate) AS acmDate, M.acmMonth, COALESCE(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo," &
                " D.depName AS acmWorkUnitName, M.acmBgtUnitNo, M.acmMemo, COALESCE(M1.acmMoney, M.acmMoney) AS acmMoney, M.acmKidNum," &
                " M.acmActKind, M.acmFormName, M.acmProdVisaKind, M.acmEtcPayment, M.acmFinalFlag" &
                If(parField & "" <> "", ", " & parField, "") &
                " FROM actMain M LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo" &
                " LEFT JOIN sysDep D ON D.depNo = COALESCE(M1.acmWorkUnitNo, M.acmWorkUnitNo) WHERE M.acmYear = @acmYear"
            ' The year filter is always applied, so one call can never span years. Every later
            ' filter appends its pairs to this same list.
            Dim lstPars As New List(Of Object) From {"@acmYear", parAcmYear}
            ' Each kind in the comma list becomes its own parameter, @kid0, @kid1 and so on, so
            ' the values never enter the SQL text. For example, "A,B" gives IN (@kid0, @kid1). A
            ' null kind is compared as '', so "A," also matches documents with no kind. Items are
            ' not trimmed: in "A, B" the second item is " B".
            If parAcmKidNum & "" <> "" Then
                Dim strKids() As String = parAcmKidNum.Split(","c)
                For i As Integer = 0 To UBound(strKids)
                    strSql &= If(i = 0, " AND COALESCE(M.acmKidNum, '') IN (", ", ") & "@kid" & i
                    lstPars.AddRange({"@kid" & i, strKids(i)})
                Next
                strSql &= ")"
            End If
            ' A document number of 0 or less applies no filter.
            If parAcmNo > 0 Then strSql &= " AND M.acmNo = @acmNo" : lstPars.AddRange({"@acmNo", parAcmNo})
            ' This is an exact match. The find dialog's TBAcmWordNum uses a prefix match instead.
            If parAcmWordNum & "" <> "" Then strSql &= " AND M.acmWordNum = @acmWordNum" : lstPars.AddRange({"@acmWordNum", parAcmWordNum})
            ' The month range applies only when an end month is given. A start month below 1 is
            ' raised to 1, so parSMonth 0 with parEMonth 6 gives months 1 to 6. A start month
            ' above the end month gives no rows under BETWEEN.
            If parEMonth > 0 Then
                strSql &= " AND M.acmMonth BETWEEN @sMonth AND @eMonth"
                lstPars.AddRange({"@sMonth", Math.Max(parSMonth, 1), "@eMonth", parEMonth})
            End If
            ' This filters on the same coalesced work unit that the acmWorkUnitNo column shows, so
            ' a sub-number's own unit takes precedence over the document's.
            If parWorkUnitNo & "" <> "" Then
                strSql &= " AND COALESCE(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @workUnitNo" : lstPars.AddRange({"@workUnitNo", parWorkUnitNo})
            End If
            ' The budget unit is always read from M, never from a sub-number.
            If parBgtUnitNo & "" <> "" Then strSql &= " AND M.acmBgtUnitNo = @bgtUnitNo" : lstPars.AddRange({"@bgtUnitNo", parBgtUnitNo})
            ' Callers pass a negative sub-number to skip this filter. A value of 0 keeps rows with
            ' no actMain1 row, or with sub-number 0.
            If parAcmNo1 >= 0 Then strSql &= " AND COALESCE(M1.acmNo1, 0) = @acmNo1" : lstPars.AddRange({"@acmNo1", parAcmNo1})
            ' The where text is kept in brackets so that an Or in it stays inside the year.
            strSql &= " AND (1 = 1 " & parWhereTxt & ")"
            ' These parameters follow the ones built above. Their names must not reuse @acmYear,
            ' @kidN, @acmNo, @sMonth and the others. GetFindWhereTxt names its parameters after
            ' the control ids, for example @DDLMonth, so they never collide.
            lstPars.AddRange(parWherePars)
            ' Only one word, a space, and ASC or DESC in capitals is accepted, for example
            ' "acmMoney DESC". Anything else, such as "acmMoney asc", a bare column or two
            ' columns, is dropped in favour of the default order. The match is case-sensitive.
            If Not System.Text.RegularExpressions.Regex.IsMatch(parOrderTxt & "", "^\w+ (ASC|DESC)$") Then parOrderTxt = ""
            ' The default puts the newest document first and, within a document, its highest
            ' sub-number first. Both names refer to the output columns.
            strSql &= " ORDER BY " & If(parOrderTxt & "" <> "", parOrderTxt, "acmNo DESC, acmNo1 DESC")
            ' Nothing goes in the slot where the write methods pass their transaction, so this
            ' read runs outside any transaction.
            Return DBSQLTool.GetDT(strSql, Nothing, lstPars.ToArray)
        End Function
    End Class

    ''' <summary>
    ''' Both writes run on the transaction passed in. They therefore commit or roll back together
    ''' with the caller's other steps.
    ''' </summary>
    Public Class BasePayMDL
        ''' <summary>Sets the document's final flag, with its time, on the transaction handed in.</summary>
        Public Shared Sub UpdateMyFinalFlag(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parFinalFlag As String,
                                            ByVal parFinalDTime As String, ByVal parAcmNo1 As Object, ByVal parPayFormKind As String,
                                            ByVal parCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' Rows are matched by year and word number only. Every actMain row with that word
            ' number in the year is updated, and the flag is set for the whole document, not per
            ' sub-number. The time is cut to 19 characters, the length of the yyyy/MM/dd HH:mm:ss
            ' form used elsewhere here. A null time is written as "".
            DBSQLTool.ExecSql("UPDATE actMain SET acmFinalFlag = @flag, acmFinalDTime = @dtime WHERE acmYear = @acmYear AND acmWordNum = @acmWordNum",
                              parTrans, "@flag", parFinalFlag, "@dtime", Left(parFinalDTime & "", 19), "@acmYear", parAcmYear, "@acmWordNum", parAcmWordNum)
        End Sub

        ''' <summary>
        ''' Writes the unit's approval of the payment (by its pay number) in the pay table named:
        ''' flag, date, user and the time of writing.
        ''' </summary>
        Public Shared Sub UpdateAcpUnitPassFlag(ByVal parTableName As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                                ByVal parPassFlag As String, ByVal parPassDate As String, ByVal parPassUser As String,
                                                ByVal parAcmExchNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpTrlNo As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvNo As Integer,
                                                ByVal parModifyDTime As String, ByVal parCn As SqlConnection, ByVal parCm As SqlCommand,
                                                ByVal parTrans As SqlTransaction)
            ' The table name enters the SQL text as given, so it must name a table with these
            ' acpUnitPass columns and keys. The row is found by year, document, pay year and pay
            ' number; the sub-number takes no part. Only a Nothing modify time is replaced by the
            ' current time in yyyy/MM/dd HH:mm:ss form; an empty string is written as is.
            DBSQLTool.ExecSql("UPDATE " & parTableName & " SET acpUnitPassFlag = @flag, acpUnitPassDate = @date, acpUnitPassUser = @user, acpUnitPassDTime = @dtime" &
                              " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNo = @acpPayNo", parTrans,
                              "@flag", parPassFlag, "@date", DBSQLTool.DateOrNull(parPassDate), "@user", parPassUser,
                              "@dtime", If(parModifyDTime, Format(Now(), "yyyy/MM/dd HH:mm:ss")),
                              "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo)
        End Sub
    End Class
End Namespace

Namespace DB.ActMixPay.DAT
    ''' <summary>
    ''' Groups the list query, the find dialog's filter, pay-number lookup and the accounting
    ''' approval writes for the mixed payment page.
    ''' </summary>
    Public Class ActMixPayFun
        Public Shared Function GetAllActMainDT(ByVal parAcmYear As Integer, ByVal parAcmKidNum As String, ByVal parAcmExchNo As Integer,
                                               ByVal parAcmNo As Integer, ByVal parAcmWordNum As String, ByVal parActFlag As String,
                                               ByVal parSMonth As Integer, ByVal parEMonth As Integer, ByVal parAcmDate As String,
                                               ByVal parWorkUnitNo As String, ByVal parBgtUnitNo As String, ByVal parAcpPayNo As Integer,
                                               ByVal parAcpPayNoPrv As Integer, ByVal parAcmTrlNo As Integer, ByVal parAcmNo1 As Integer,
                                               ByVal parField As String, ByVal parWhereTxt As String, ByVal parOrderTxt As String,
                                               ByVal parListKind As Integer, ByVal parFormName As String, ByVal parTeaCode As String,
                                               ByVal parValidFlag As String, ByVal parOneRow As String, ByVal ParamArray parWherePars() As Object) As DataTable
            ' Passing parWherePars as an array hands the same array to BaseAct's ParamArray,
            ' rather than wrapping it as a single element. GetFindWhereTxt's text and list feed
            ' parWhereTxt and parWherePars.
            Return DB.BaseSql.DAT.BaseAct.GetAllActMainDT(parAcmYear, parAcmKidNum, parAcmExchNo, parAcmNo, parAcmWordNum, parActFlag,
                                                          parSMonth, parEMonth, parAcmDate, parWorkUnitNo, parBgtUnitNo, parAcpPayNo,
                                                          parAcpPayNoPrv, parAcmTrlNo, parAcmNo1, parField, parWhereTxt, parOrderTxt,
                                                          parListKind, parFormName, parTeaCode, parValidFlag, parOneRow, parWherePars)
        End Function

        ''' <summary>
        ''' The where text over the list query's M and M1 of the search dialog's criteria, which its OK hands to the page's
        ''' TBFindSql as a query string of the filled-in controls' ids and values. Each value goes into parPars as a
        ''' parameter (name and value in turn); a criterion it does not know is left out.
        ''' </summary>
        Public Shared Function GetFindWhereTxt(ByVal parFindTxt As String, ByVal parPars As List(Of Object)) As String
            ' Each use of this opening adds ")" to close it. It keeps a document when any of its
            ' actVisa budget lines matches; the sub-number takes no part in that match.
            Const strLine As String = " AND EXISTS (SELECT 1 FROM actVisa V WHERE V.acmYear = M.acmYear AND V.acmNo = M.acmNo AND "
            ' ParseQueryString decodes the values. A key given twice yields its values joined with
            ' commas. An empty or null text yields no keys, so the method returns "" and adds
            ' nothing to parPars.
            Dim objFind As Specialized.NameValueCollection = HttpUtility.ParseQueryString(parFindTxt & "")
            Dim strWhere As String = ""
            ' The where text and the parameters follow the order in which the keys first appear in
            ' the query string.
            For Each strKey As String In objFind.AllKeys
                ' The parameter name comes from the control id, for example DDLMonth gives
                ' @DDLMonth. Each key appears once, so the names never repeat.
                Dim strPar As String = "@" & strKey, objValue As Object = objFind(strKey)
                ' Appending ":" guarantees at least two parts. "12:A01" gives "12", "A01", "". A
                ' value without a colon, such as "A01", gives "A01", "", so its first part reads
                ' as 0 and its second part is "".
                Dim strParts() As String = (objValue & ":").Split(":"c)
                Select Case strKey
                    Case "DDLBgtDep" : strWhere &= " AND M.acmBgtUnitNo = " & strPar
                    Case "DDLWorkDep" : strWhere &= " AND ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo) = " & strPar
                    Case "DDLAccKind" : strWhere &= " AND M.acmAccKind = " & strPar
                    ' The value is "year:department", as GetBgtSourceDT builds it with ":". The
                    ' year goes into @BgtSourceYear and the department replaces the value. This
                    ' year is ANDed with the list's own year filter, so a source from another year
                    ' lists nothing.
                    Case "DDLBgtSource" ' year:department
                        strWhere &= " AND M.acmYear = @BgtSourceYear AND M.acmBgtUnitNo = " & strPar
                        parPars.AddRange({"@BgtSourceYear", CInt(Val(strParts(0)))}) : objValue = strParts(1)
                    Case "DDLWorkUnit" : strWhere &= " AND M.acmBizNo = " & strPar
                    ' The value is converted with Val and then CInt, so "07" matches month 7 and
                    ' text that is not a number matches month 0.
                    Case "DDLMonth" : strWhere &= " AND M.acmMonth = " & strPar : objValue = CInt(Val(objValue))
                    ' A document matches when any of its budget lines carries the plan.
                    Case "DDLPlan" : strWhere &= strLine & "V.plaPlanCode = " & strPar & ")"
                    ' The value is "version:code". The version becomes an integer parameter, and
                    ' the expense code replaces the value.
                    Case "DDLOul" ' version:code
                        strWhere &= strLine & "V.codCodeVer = @OulCodeVer AND V.oulOutlayCode = " & strPar & ")"
                        parPars.AddRange({"@OulCodeVer", CInt(Val(strParts(0)))}) : objValue = strParts(1)
                    Case "DDLPayKind" : strWhere &= " AND M.acmPayKind = " & strPar
                    ' This is a contains match on the user number. The sub-number's user takes
                    ' precedence over the document's.
                    Case "TBStaff" : strWhere &= " AND ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo) LIKE " & strPar : objValue = "%" & objValue & "%"
                    Case "TBMemo" : strWhere &= " AND M.acmMemo LIKE " & strPar : objValue = "%" & objValue & "%"
                    ' Val reads only the leading number, so "1,000" becomes 1 and "abc" becomes 0.
                    ' The match on money is exact.
                    Case "TBMoney" : strWhere &= " AND ISNULL(M1.acmMoney, M.acmMoney) = " & strPar : objValue = CDec(Val(objValue))
                    Case "TBAcvMemo" : strWhere &= strLine & "V.acvMemo LIKE " & strPar & ")" : objValue = "%" & objValue & "%"
                    ' Same conversion as TBMoney, but matched against any budget line's amount.
                    Case "TBacvMoney" : strWhere &= strLine & "V.acvMoney = " & strPar & ")" : objValue = CDec(Val(objValue))
                    ' This is a prefix match, so "A12" also finds "A123".
                    Case "TBAcmWordNum" : strWhere &= " AND M.acmWordNum LIKE " & strPar : objValue = objValue & "%"
                    ' A null final flag counts as '0'.
                    Case "DDLFinalKind" : strWhere &= " AND ISNULL(M.acmFinalFlag, '0') = " & strPar
                    ' No parameter is used here. The value "1" keeps rows with a sub-number and
                    ' anything else keeps rows without one. Continue For skips the AddRange below.
                    Case "DDLLevelKind" : strWhere &= " AND ISNULL(M1.acmNo1, 0) " & If(objValue = "1", "> 0", "= 0") : Continue For
                    ' A document matches when any of its payments has a payee name containing the
                    ' text.
                    Case "TBAcmPayName"
                        strWhere &= " AND EXISTS (SELECT 1 FROM actPay P WHERE P.acmYear = M.acmYear AND P.acmNo = M.acmNo AND P.acpPayName LIKE " & strPar & ")"
                        objValue = "%" & objValue & "%"
                    ' Unknown keys, such as buttons posted with the form, add neither SQL nor a
                    ' parameter.
                    Case Else : Continue For
                End Select
                ' Only keys that use strPar reach this step. Their value goes in as text unless
                ' the case above converted it to a number or added % wildcards.
                parPars.AddRange({strPar, objValue})
            Next
            ' The text starts with " AND", ready to sit inside BaseAct's "(1 = 1 ...)" bracket.
            Return strWhere
        End Function

        ''' <summary>The pay number of the document's payment; 0 where there is none.</summary>
        Public Shared Function GetAcpPayNoByAcpPayNoPrv(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer) As Integer
            ' Maps the document-level payment number acpPayNoPrv to the year-wide acpPayNo. When
            ' no row matches, the value becomes "" and Val turns it into 0.
            Return Val(DBSQLTool.GetValue("SELECT acpPayNo FROM actPay WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv",
                                          Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv) & "")
        End Function

        ''' <summary>Writes the accounting office's approval of the payment: flag, date, user and time, on the transaction handed in.</summary>
        Public Shared Sub UpdateAccPassFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, ByVal parPassFlag As String,
                                            ByVal parPassDate As String, ByVal parPassUser As String, ByVal parModifyDTime As String,
                                            ByVal parCn As SqlConnection, ByVal parCm As SqlCommand, ByVal parTrans As SqlTransaction)
            ' The payment is found by acpPayNoPrv, not acpPayNo. Unlike UpdateAcpUnitPassFlag, the
            ' modify time is written exactly as given; a Nothing time is not replaced with the
            ' current time.
            DBSQLTool.ExecSql("UPDATE actPay SET acpPassFlag = @flag, acpPassDate = @date, acpPassUser = @user, acpPassDTime = @dtime" &
                              " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv", parTrans,
                              "@flag", parPassFlag, "@date", DBSQLTool.DateOrNull(parPassDate), "@user", parPassUser, "@dtime", parModifyDTime,
                              "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Sub

        ''' <summary>A payment is ready for the cashier once the accounting office has approved it.</summary>
        Public Shared Sub UpdatePayMixReadyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, ByVal parCn As SqlConnection,
                                                ByVal parCm As SqlCommand, ByVal parTrans As SqlTransaction)
            ' The ready flag is derived from the stored pass flag within this same statement. Run
            ' after UpdateAccPassFlag on the same transaction, it sees the new flag. Any pass flag
            ' other than '1', including null, gives '0'.
            DBSQLTool.ExecSql("UPDATE actPay SET acpReadyFlag = CASE WHEN acpPassFlag = '1' THEN '1' ELSE '0' END" &
                              " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv", parTrans,
                              "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Sub
    End Class
End Namespace

Namespace DB.ActMixPay.DAT.DAL
    ''' <summary>
    ''' Reads and numbers actPay rows for the mixed payment page.
    ''' </summary>
    Public Class actPayMix
        ''' <summary>
        ''' Unlike the update methods, this match includes the sub-number, and it returns every
        ''' column of the row.
        ''' </summary>
        Public Shared Function GetSelectDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer) As DataTable
            Return DBSQLTool.GetDT("SELECT * FROM actPay WHERE acmYear = @acmYear AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv",
                                   Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Function

        ''' <summary>
        ''' The next payment number within the document (its sub-numbers share one count). It reads on
        ''' its own connection: the connection handed in holds the caller's transaction, which a
        ''' command without that transaction may not use.
        ''' </summary>
        Public Shared Function GetNewAcpPayNoPrv(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parCn As SqlConnection) As Integer
            ' No payments gives a null MAX, which becomes "" and then 0, so the first number is 1.
            ' Existing numbers 1, 2 and 3 give 4. The sub-number takes no part in the count.
            Return Val(DBSQLTool.GetValue("SELECT MAX(acpPayNoPrv) FROM actPay WHERE acmYear = @acmYear AND acmNo = @acmNo", Nothing,
                                          "@acmYear", parAcmYear, "@acmNo", parAcmNo) & "") + 1
        End Function

        ''' <summary>The next pay number of the year.</summary>
        Public Shared Function GetNewAcpPayNoMix(ByVal parAcpPayYear As Integer, ByVal parAcmNo As Integer) As Integer
            ' The count covers the whole pay year, regardless of document. For example, a highest
            ' pay number of 57 gives 58.
            Return Val(DBSQLTool.GetValue("SELECT MAX(acpPayNo) FROM actPay WHERE acpPayYear = @acpPayYear", Nothing, "@acpPayYear", parAcpPayYear) & "") + 1
        End Function
    End Class
End Namespace

Namespace DB.CDCTrl.DAT
    ''' <summary>
    ''' Validates the find box's word number before the page's list is moved to that document.
    ''' </summary>
    Public Class CoreFun
        ''' <summary>
        ''' Checks that the word number (and sub-number, where not 0) names a document that the page's
        ''' list would hold under its kind, approval and history-list rules; "OK" with the unit, month
        ''' and approval state to list it by, or the reason it cannot be listed.
        ''' </summary>
        Public Shared Function ChkSearchAcmWordNumP(ByVal parAcmYear As Integer, ByVal parAcmWordNum As String, ByVal parAcmNo1 As Integer,
                                                    ByVal parMode As String, ByVal parUnitNo As String, ByVal parAcmKidNum As String,
                                                    ByVal parFormName As String, ByVal parTableAlias As String, ByVal parLoadSortDepFlag As String,
                                                    ByVal parShowNotUnitPassData As Boolean, ByRef parDefUnitNo As String, ByRef parSMonth As Integer,
                                                    ByRef parDefPassFlag As String, ByVal parHisListFlag As String) As String
            ' The session user is compared both with each row's work user and with the assignment
            ' table.
            Dim strUserName As String = MySessionTools.SessionManager.Default_UserName
            ' This returns one row per sub-number, or one row with 0, narrowed to parAcmNo1 when
            ' it is non-zero. assCnt counts assignments of that sub-number to the session user,
            ' where an assignment with a null unit matches any parUnitNo. The rows run from the
            ' highest sub-number down, so the latest sub-number is tried first.
            Dim dt As DataTable = DBSQLTool.GetDT("SELECT M.acmKidNum, M.acmMonth, M.acmUnitPassFlag, M.acmBgtUnitNo, M.acmTeaCode," &
                " COALESCE(M1.acmWorkUnitNo, M.acmWorkUnitNo) AS acmWorkUnitNo, COALESCE(M1.acmWorkUserNo, M.acmWorkUserNo) AS acmWorkUserNo," &
                " (SELECT COUNT(*) FROM actMain1Ass MA WHERE MA.acmYear = M.acmYear AND MA.acmNo = M.acmNo AND MA.acmNo1 = COALESCE(M1.acmNo1, 0)" &
                "   AND COALESCE(MA.assWorkUnitNo, @unitNo) = @unitNo AND MA.assWorkUserNo = @userName) AS assCnt," &
                " dbo.fn_GetSortPassFlagByMixPay(M.acmYear, M.acmNo, COALESCE(M1.acmNo1, 0), '') AS sortPassFlag" &
                " FROM actMain M LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo" &
                " WHERE M.acmYear = @acmYear AND M.acmWordNum = @acmWordNum AND (@acmNo1 = 0 OR COALESCE(M1.acmNo1, 0) = @acmNo1)" &
                " ORDER BY acmNo1 DESC", Nothing,
                "@unitNo", parUnitNo, "@userName", strUserName, "@acmYear", parAcmYear, "@acmWordNum", parAcmWordNum, "@acmNo1", parAcmNo1)
            ' The returned message names the word number that was not found.
            If dt.Rows.Count = 0 Then Return "查無此動支編號：" & parAcmWordNum
            ' Without a sub-number, the first of the document's rows that passes; else the reason the first row fails.
            Dim strMsg As String = ""
            For Each dr As DataRow In dt.Rows
                Dim strRowMsg As String = ""
                ' The kind must appear exactly in the comma list; a null kind is compared as "".
                ' For example, kinds "A,B" reject a row of kind "C".
                If parAcmKidNum & "" <> "" AndAlso Array.IndexOf(parAcmKidNum.Split(","c), dr("acmKidNum") & "") < 0 Then
                    strRowMsg = "此動支編號不屬於本作業的種類。"
                ElseIf parMode = "2" AndAlso Not parShowNotUnitPassData AndAlso dr("acmUnitPassFlag") & "" <> "1" Then
                    strRowMsg = "此動支編號的單位尚未審核。"
                ElseIf parHisListFlag = "2" AndAlso dr("acmTeaCode") & "" <> MySessionTools.SessionManager.Default_TeamNo Then
                    strRowMsg = "此動支編號不屬於本分組。"
                ElseIf parHisListFlag = "9" AndAlso Not ((dr("acmWorkUserNo") & "" = strUserName AndAlso dr("acmWorkUnitNo") & "" = parUnitNo) OrElse Val(dr("assCnt") & "") > 0) Then
                    strRowMsg = "此動支編號不是您承辦的資料。"
                Else
                    ' The ByRef outputs are set only on "OK"; on any failure they keep the values
                    ' they came in with. A parLoadSortDepFlag of "0" lists the document by work
                    ' unit; any other value lists it by budget unit.
                    parDefUnitNo = If(parLoadSortDepFlag = "0", dr("acmWorkUnitNo"), dr("acmBgtUnitNo")) & ""
                    parSMonth = Val(dr("acmMonth") & "")
                    parDefPassFlag = dr("sortPassFlag") & ""
                    Return "OK"
                End If
                ' Only the first failing row's reason is kept. For example, if sub-number 3 fails
                ' on its user and sub-number 1 passes, the result is "OK" with sub-number 1's
                ' month. If both fail, the result is sub-number 3's reason.
                If strMsg = "" Then strMsg = strRowMsg
            Next
            Return strMsg
        End Function
    End Class

    ''' <summary>
    ''' Keeps the link between a payment (year, document, pay year, acpPayNoPrv) and an absence
    ''' record.
    ''' </summary>
    Public Class relActTrlDataFun
        ''' <summary>The absence record that the payment's travel is linked to; "" where there is none.</summary>
        Public Shared Function GetAbsenceNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNoPrv As Integer) As String
            ' No row gives "", because the value is joined to "".
            Return DBSQLTool.GetValue("SELECT absenceNo FROM relActTrlData WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv",
                                      Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv) & ""
        End Function

        ''' <summary>Drops the payment's link, and with parLink links it to the absence record where one is named.</summary>
        Public Shared Sub UpdateRelActTrlData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                              ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNoPrv As Integer,
                                              ByVal parAbsenceNo As String, ByVal parLink As Boolean, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' One parameter array serves both statements. The absence number is trimmed before it
            ' is stored.
            Dim objPars() As Object = {"@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@acpPayYear", parAcpPayYear,
                                       "@acpPayNoPrv", parAcpPayNoPrv, "@absenceNo", (parAbsenceNo & "").Trim}
            ' Deleting first makes a relink replace the old link instead of adding a second one.
            ' When parLink is False or the absence number is blank, the payment is only unlinked.
            DBSQLTool.ExecSql("DELETE FROM relActTrlData WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv", parTrans, objPars)
            If parLink AndAlso (parAbsenceNo & "").Trim <> "" Then
                DBSQLTool.ExecSql("INSERT INTO relActTrlData (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv, absenceNo)" &
                                  " VALUES (@acmYear, @acmNo, @acmNo1, @acpPayYear, @acpPayNoPrv, @absenceNo)", parTrans, objPars)
            End If
        End Sub
    End Class
End Namespace

Namespace DB.CDCTrl.DAT.DAL
    ''' <summary>
    ''' WHERE 1 = 0 returns actPayTrl's columns with no rows, so code can fill in new rows.
    ''' </summary>
    Public Class ActPayTrl
        Public Shared Function GetEmptyDT() As DataTable
            Return DBSQLTool.GetDT("SELECT * FROM actPayTrl WHERE 1 = 0", Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Same as ActPayTrl, for actPayDtlTrl.
    ''' </summary>
    Public Class ActPayDtlTrl
        Public Shared Function GetEmptyDT() As DataTable
            Return DBSQLTool.GetDT("SELECT * FROM actPayDtlTrl WHERE 1 = 0", Nothing)
        End Function
    End Class
End Namespace

Namespace DB.ActComFun.DAT
    Public Class ActDataStatus
        ''' <summary>Says when the cashier has paid the payment; "" while it is unpaid.</summary>
        Public Shared Function ChkActDataInCash(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                                ByVal parAcpPayNo As Integer, ByVal parUserLevel As Integer) As String
            ' The payment is found only by pay year and pay number. The document number and user
            ' level take no part.
            Dim objDate As Object = DBSQLTool.GetValue("SELECT cshPayDate FROM cashPay WHERE acpPayYear = @acpPayYear AND acpPayNo = @acpPayNo",
                                                       Nothing, "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo)
            ' Nothing counts as unpaid.
            If objDate Is Nothing Then Return ""
            ' The date is formatted by ExtenDate.ToMyChineseDate inside the returned message.
            Return "本筆付款已於 " & MyExtensionsTools.ExtenDate.ToMyChineseDate(objDate) & " 由出納付款。"
        End Function
    End Class
End Namespace

Namespace DB.ActToOldAcc.BIZ
    ''' <summary>The payments' budget lines as sent to the old accounting system.</summary>
    Public Class PayVisaToAccData
        ''' <summary>
        ''' Undoes a send. Each line's accVisaData row is removed and its exchange number cleared,
        ''' both on the caller's transaction, so ChkAccExchNo will send the line again.
        ''' </summary>
        Public Shared Sub DeleteAccVisaData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo As Integer,
                                            ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNoPrv As Integer,
                                            ByVal parAccExchNo As Integer, ByVal parCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            Dim strWhere As String = " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv"
            Dim objPars() As Object = {"@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv}
            DBSQLTool.ExecSql("DELETE FROM accVisaData" & strWhere, parTrans, objPars)
            DBSQLTool.ExecSql("UPDATE actPayVisa SET acvExchNo = NULL" & strWhere, parTrans, objPars)
        End Sub

        ''' <summary>Sends the payment's lines that have no exchange number yet, each under a new one.</summary>
        Public Shared Sub ChkAccExchNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo As Integer,
                                       ByVal parAcmExchNo As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpTrlNo As Integer,
                                       ByVal parAcpPayYear As Integer, ByVal parVouYear As Integer, ByVal parVouNo As Integer,
                                       ByVal parAcpPayNoPrv As Integer, ByVal parAccExchNo As Integer, ByVal parResendFlag As String,
                                       ByVal parSentFlag As String, ByVal parCm As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' The lines are read inside the transaction, in acvNo order, and only those without an
            ' exchange number. A line already sent is therefore skipped.
            Dim dt As DataTable = DBSQLTool.GetDT("SELECT acvNo, acvMoney FROM actPayVisa WHERE acmYear = @acmYear AND acmNo = @acmNo" &
                                                  " AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv AND acvExchNo IS NULL ORDER BY acvNo", parTrans,
                                                  "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
            For Each dr As DataRow In dt.Rows
                ' MAX is read again for each line, inside the transaction and after the previous
                ' insert, so the lines of one call get consecutive numbers. For example, a highest
                ' number of 40 and three lines give 41, 42 and 43. An empty table starts at 1.
                Dim intExchNo As Integer = Val(DBSQLTool.GetValue("SELECT MAX(accExchNo) FROM accVisaData", parTrans) & "") + 1
                ' The same number serves as the integer key in accVisaData and, as text, as the
                ' line's acvExchNo.
                Dim objPars() As Object = {"@exchNo", intExchNo, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear,
                                           "@acpPayNoPrv", parAcpPayNoPrv, "@acvNo", dr("acvNo"), "@money", dr("acvMoney"),
                                           "@dtime", Format(Now(), "yyyy/MM/dd HH:mm:ss"), "@acvExchNo", CStr(intExchNo)}
                ' The insert comes before the stamp below. Once stamped with @acvExchNo, the line
                ' drops out of the query above on any later call.
                DBSQLTool.ExecSql("INSERT INTO accVisaData (accExchNo, acmYear, acmNo, acpPayYear, acpPayNoPrv, acvNo, accMoney, accSentDTime)" &
                                  " VALUES (@exchNo, @acmYear, @acmNo, @acpPayYear, @acpPayNoPrv, @acvNo, @money, @dtime)", parTrans, objPars)
                DBSQLTool.ExecSql("UPDATE actPayVisa SET acvExchNo = @acvExchNo WHERE acmYear = @acmYear AND acmNo = @acmNo" &
                                  " AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv AND acvNo = @acvNo", parTrans, objPars)
            Next
        End Sub
    End Class
End Namespace
