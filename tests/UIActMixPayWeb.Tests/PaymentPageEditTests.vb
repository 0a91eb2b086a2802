' Adding, editing, cancelling and deleting payments, and the rules the save and delete chains rest on.
Public Class PaymentPageEditTests
    Private Const Page As String = "FrmTrlPayForeignV1.aspx?acmkidnum=A&mod="
    ''' <summary>
    ''' Money fields of the first and second budget lines in the payment's grid.
    ''' </summary>
    Private Const Line1 As String = "UCActPayVisaMix1$DataGrid2$ctl01$TBdgAcvMoney"
    Private Const Line2 As String = "UCActPayVisaMix1$DataGrid2$ctl02$TBdgAcvMoney"
    ''' <summary>
    ''' Prefix of the first row's fields in the travel days grid.
    ''' </summary>
    Private Const Day1 As String = "UCActPayTrlDtl1$DGTrlDtl$ctl01$"

    ''' <summary>
    ''' Payments of one year as text: fields of a row joined by commas, rows by semicolons, ordered
    ''' by document and then payment; a null field shows as empty, e.g. the trailing ",,," of an
    ''' unapproved payment.
    ''' </summary>
    Private Shared Function Pays(ByVal parYear As Integer) As String
        Return String.Join(";", Db.GetDT("SELECT acmNo, acpPayNoPrv, acpPayNo, acpPayName, acpMoney, acpPassFlag, acpUnitPassFlag, acpReadyFlag FROM actPay" &
                                         " WHERE acmYear = " & parYear & " ORDER BY acmNo, acpPayNoPrv").Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    ''' <summary>
    ''' Budget lines of one year in the same text form, with the exchange number last and empty when
    ''' null.
    ''' </summary>
    Private Shared Function Lines(ByVal parYear As Integer) As String
        Return String.Join(";", Db.GetDT("SELECT acmNo, acpPayNoPrv, acvNo, acvMoney, acvExchNo FROM actPayVisa WHERE acmYear = " & parYear &
                                         " ORDER BY acmNo, acpPayNoPrv, acvNo").Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    ''' <summary>While a payment is added or edited, the month, department and approval filters and the payments' list are disabled: they post nothing.</summary>
    Private Shared Sub AssertListsDisabled(ByVal parPage As WebPage)
        For Each strList As String In {"DDLSortMonth", "DDLSortDep", "DDLSortPassFlag", "UCAcpPayNoPrv1$DDLAcpPayNoPrv"}
            ' A disabled control posts no value, so Value reads Nothing.
            Assert.Null(parPage.Value(strList))
        Next
    End Sub

    <Fact>
    Public Sub AddTravelPaymentInMode5_SavesItsPartsTakesMoneyFromTheDaysAndApprovesForTheUnit()
        Db.Seed(76)
        Dim p As WebPage = Browser.SignIn(76).GetPage(Page & "5&acmActKind=1").Post("BtnAdd")
        ' A new travel payment starts with 4800 on its first line.
        Assert.Equal("4800", p.Shown(Line1))
        ' The second day's date is typed with the full year and the first with the shorter one;
        ' both are stored in 1987.
        p = p.Post("BtnSave", "UCActPayTrl1$TBacpTrlEmpName", "李四", Day1 & "TBdgTrlDate", "76/04/01", Day1 & "TBdgTrlAddrS", "台南",
                   Day1 & "TBdgMoney", "800", "UCActPayTrlDtl1$DGTrlDtl$ctl02$TBdgTrlDate", "1987/04/02", "UCActPayTrlDtl1$DGTrlDtl$ctl02$TBdgMoney", "400",
                   Line1, "1100", Line2, "0", "TBAbsenceNo", "AB-NEW")
        Assert.Empty(p.Alerts())
        ' The new payment's money is 1200, the sum of the days (800 + 400), not the 1100 of its
        ' line; it takes payment number 3 and is approved for the unit only, with ready 0.
        Assert.Equal("1,1,1,王小明,1200.00,,,;1,2,3,,1200.00,,1,0;2,1,2,文具行,500.00,,,", Pays(76))
        Assert.Equal("1,1,1,1200.00,;1,2,1,1100.00,;2,1,1,500.00,", Lines(76))
        Assert.Equal("2,李四", Db.Value("SELECT acpTrlNo || ',' || acpTrlEmpName FROM actPayTrl WHERE acmYear = 76 AND acpPayNoPrv = 2"))
        ' The second day was posted without a start place, so its place is empty.
        Assert.Equal("1987-04-01,台南,800.00;1987-04-02,,400.00", String.Join(";", Db.GetDT("SELECT acdTrlDate, acdTrlAddrS, acdMoney FROM actPayDtlTrl" &
            " WHERE acmYear = 76 AND acpPayNoPrv = 2 ORDER BY acdNo").Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).ToString("yyyy-MM-dd") & "," & r(1) & "," & r(2))))
        Assert.Equal("AB-NEW", Db.Value("SELECT absenceNo FROM relActTrlData WHERE acmYear = 76 AND acpPayNoPrv = 2"))
        ' After the save the page selects the new payment.
        Assert.Equal("2", p.Value("UCAcpPayNoPrv1$DDLAcpPayNoPrv"))
        Assert.Equal("李四", p.Shown("UCActPayTrl1$TBacpTrlEmpName"))
    End Sub

    <Fact>
    Public Sub AddPaymentInMode2_TakesTheNextNumbersAndIsApprovedWithTheUnitsFieldsOnItsBehalf()
        Db.Seed(77)
        Dim p As WebPage = Browser.SignIn(77).GetPage(Page & "2").Post("BtnAdd")
        ' In mode 2 a new payment starts with 1500 and 3000 on its two lines.
        Assert.Equal({"1500", "3000"}, {p.Shown(Line1), p.Shown(Line2)})
        AssertListsDisabled(p)
        p = p.Post("BtnSave", "UCActPayMix1$TBAcpPayName", "新廠商", Line1, "1000", Line2, "200")
        Assert.Empty(p.Alerts())
        ' The new payment's total is 1000 + 200 = 1200; it is accounting-approved and ready, with
        ' the unit's flag 0.
        Assert.Equal("2,2,3,新廠商,1200.00,1,0,1", Pays(77).Split(";"c)(2))
        Assert.Equal("2,2,1,1000.00,;2,2,2,200.00,", String.Join(";", Lines(77).Split(";"c).Skip(2)))
        ' The unit's user is filled on its behalf with "-(代)", and the document's final flag is
        ' set.
        Assert.Equal("測試員-(代)|國內旅費、雜支|1", Db.Value("SELECT acpUnitPassUser || '|' || acpOulName || '|' || acmFinalFlag FROM actPay P JOIN actMain M" &
                                                    " ON M.acmYear = P.acmYear AND M.acmNo = P.acmNo WHERE P.acmYear = 77 AND acpPayNoPrv = 2"))
        Assert.Equal("1200", p.Shown("UCActPayMix1$ctl_AcpMoney"))
    End Sub

    <Fact>
    Public Sub EditPayment_SavesHeaderAndLines()
        Db.Seed(78)
        Dim p As WebPage = Browser.SignIn(78).GetPage(Page & "1").SelectRow(1).Post("BtnEdit")
        Assert.Equal({"500", "0"}, {p.Shown(Line1), p.Shown(Line2)})
        AssertListsDisabled(p)
        p = p.Post("BtnSave", "UCActPayMix1$TBAcpPayName", "改名", Line1, "700", Line2, "50")
        Assert.Empty(p.Alerts())
        ' The total follows the lines, 700 + 50 = 750, and ready becomes 0.
        Assert.Equal("2,1,2,改名,750.00,,,0", Pays(78).Split(";"c)(1))
        Assert.Equal("2,1,1,700.00,;2,1,2,50.00,", String.Join(";", Lines(78).Split(";"c).Skip(1)))
        ' Mode 2 may edit a payment whose line has an exchange number: the line keeps it.
        Db.Exec("UPDATE actPayVisa SET acvExchNo = 'E78' WHERE acmYear = 78 AND acmNo = 2 AND acvNo = 1")
        ' A save with no changed fields keeps the line's exchange number.
        Browser.SignIn(78).GetPage(Page & "2").Post("BtnEdit").Post("BtnSave")
        Assert.Equal("2,1,1,700.00,E78;2,1,2,50.00,", String.Join(";", Lines(78).Split(";"c).Skip(1)))
    End Sub

    <Fact>
    Public Sub CancelAnAdd_SavesNothingAndBrowsesAgain()
        Db.Seed(79)
        Dim p As WebPage = Browser.SignIn(79).GetPage(Page & "2").Post("BtnAdd")
        p = p.Post("BtnCancel", "UCActPayMix1$TBAcpPayName", "不要", Line1, "100")
        ' Cancelling leaves both seeded payments unchanged.
        Assert.Equal("1,1,1,王小明,1200.00,,,;2,1,2,文具行,500.00,,,", Pays(79))
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnDelete", "BtnSearch"}, p.Buttons)
        ' The page returns to the payment that was shown before the add.
        Assert.Equal("文具行", p.Shown("UCActPayMix1$TBAcpPayName"))
    End Sub

    <Fact>
    Public Sub DeleteTravelPayment_RemovesAllItsPartsAndTheLink()
        Db.Seed(80)
        ' Deleting in mode 1 removes the travel document's only payment.
        Dim p As WebPage = Browser.SignIn(80).GetPage(Page & "1&acmActKind=1").Post("BtnDelete")
        Assert.Empty(p.Alerts())
        Assert.Equal("2,1,2,文具行,500.00,,,", Pays(80))
        Assert.Equal("2,1,1,500.00,", Lines(80))
        ' The travel header, its days and the absence link are all removed, so the three counts
        ' add up to 0.
        Assert.Equal("0", Db.Value("SELECT (SELECT COUNT(*) FROM actPayTrl WHERE acmYear = 80) + (SELECT COUNT(*) FROM actPayDtlTrl WHERE acmYear = 80)" &
                                   " + (SELECT COUNT(*) FROM relActTrlData WHERE acmYear = 80)"))
        Assert.Empty(p.Options("UCAcpPayNoPrv1_DDLAcpPayNoPrv"))
        ' With no payment left, only Add and Search remain.
        Assert.Equal({"BtnAdd", "BtnSearch"}, p.Buttons)
    End Sub

    <Fact>
    Public Sub OverBudget_ByLine_RefusesTheSaveAndRollsAllBack()
        Db.Seed(81)
        Dim p As WebPage = Browser.SignIn(81).GetPage(Page & "2").Post("BtnAdd").Post("BtnSave", Line1, "1600", Line2, "100")
        Assert.Equal({"經費明細 1 支付金額 2100 超過可支用額度 2000，無法存檔。"}, p.Alerts())
        ' Payments and lines are as seeded, so nothing of the refused save was kept.
        Assert.Equal("1,1,1,王小明,1200.00,,,;2,1,2,文具行,500.00,,,", Pays(81))
        Assert.Equal("1,1,1,1200.00,;2,1,1,500.00,", Lines(81))
        ' The page stays in add mode, so the user can correct the amounts and save again.
        Assert.Contains("BtnSave", p.Buttons)
    End Sub

    <Fact>
    Public Sub OverBudget_ByMonth_RefusesWhatTheMonthCannotTake()
        Db.Seed(82)
        ' The month limit is enforced for a payment added in mode 1 under the "acc/" path.
        Dim p As WebPage = Browser.SignIn(82, parApp:="acc/").GetPage(Page & "1").SelectRow(1).Post("BtnAdd").Post("BtnSave", Line1, "1100", Line2, "0")
        Assert.Equal({"經費明細 1 的 12 月 支付金額 1600 超過可支用額度 1500，無法存檔。"}, p.Alerts())
        Assert.Equal("1,1,1,1200.00,;2,1,1,500.00,", Lines(82))
        ' Saving again from the same page with 1000 passes and adds the line.
        p = p.Post("BtnSave", Line1, "1000")
        Assert.Empty(p.Alerts())
        Assert.Equal("1,1,1,1200.00,;2,1,1,500.00,;2,2,1,1000.00,", Lines(82))
    End Sub

    <Fact>
    Public Sub ChkPower_RefusesADocumentWhoseBudgetUnitTheUserMayNotManage()
        Db.Seed(83)
        ' chkPower=1 turns on the budget unit check, and D832 selects a document whose unit the
        ' user may not manage.
        Dim p As WebPage = Browser.SignIn(83).GetPage(Page & "2&chkPower=1").Post("DDLSortDep", "DDLSortDep", "D832")
        Assert.Equal("M8306", p.Text("UCActWordNum1_LBAcmWordNum"))
        For Each strButton As String In {"BtnAdd", "BtnEdit", "BtnDelete"}
            Assert.Equal({"本筆資料無經費單位的管理權限，故無法異動。"}, p.Post(strButton).Alerts())
        Next
        ' In the default department the user may manage the budget unit, so Add reaches the add
        ' mode.
        Assert.Contains("BtnSave", Browser.SignIn(83).GetPage(Page & "2&chkPower=1").Post("BtnAdd").Buttons)
    End Sub

    <Fact>
    Public Sub CourtSeizure_WarnsWhenThePayeeIsASeizedVendor()
        Db.Seed(84)
        Dim p As WebPage = Browser.SignIn(84).GetPage(Page & "2").Post("BtnAdd").Post("BtnSave", "UCActPayMix1$TBAcpPayName", "扣押84", Line1, "0", Line2, "100")
        ' A payee matching a seized vendor brings the warning after the save.
        Assert.Equal({"注意：廠商 扣押84公司 要被法院扣押款項！"}, p.Alerts())
        ' Editing the payee to an ordinary name brings no warning.
        Assert.Empty(Browser.SignIn(84).GetPage(Page & "2").Post("BtnEdit").Post("BtnSave", "UCActPayMix1$TBAcpPayName", "一般廠商").Alerts())
    End Sub

    <Fact>
    Public Sub AddWithNoRow_AsksForARow()
        Db.Seed(85)
        ' Kind Z lists no documents, so Add has no row to add a payment to.
        Assert.Equal({"請點選一筆資料。"}, Browser.SignIn(85).GetPage("FrmTrlPayForeignV1.aspx?acmkidnum=Z&mod=2").Post("BtnAdd").Alerts())
    End Sub
End Class
