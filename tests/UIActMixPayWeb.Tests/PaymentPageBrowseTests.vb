' Opening, filtering, finding, searching (through the search dialog's OK), selecting, paging and sorting on the payment page, its print buttons, and the list filters and cash-status rule they rest on.
Public Class PaymentPageBrowseTests
    ''' <summary>
    ''' Each test appends a mode number to this address, so Page &amp; "2" opens the page in mode 2
    ''' for kind A.
    ''' </summary>
    Private Const Page As String = "FrmTrlPayForeignV1.aspx?acmkidnum=A&mod="

    <Fact>
    Public Sub OpenTravelKind_ShowsTheDocumentWithItsPaymentTravelDataAndCashStatus()
        Db.Seed(65)
        ' acmActKind=1 narrows the page to travel documents, which brings in the travel employee,
        ' trip days and absence number.
        Dim p As WebPage = Browser.SignIn(65).GetPage(Page & "2&acmActKind=1")
        ' GridWordNums returns the word numbers of the grid's rows in display order.
        Assert.Equal({"T6501"}, p.GridWordNums())
        Assert.Equal("T6501", p.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Equal("1", p.Value("UCAcpPayNoPrv1$DDLAcpPayNoPrv"))
        Assert.Equal("王小明", p.Shown("UCActPayMix1$TBAcpPayName"))
        Assert.Equal("1200", p.Shown("UCActPayMix1$ctl_AcpMoney"))
        Assert.Equal("G1", p.Shown("UCActPayMix1$ctl_AcpGroupNo"))
        Assert.Equal("1200", p.Shown("UCActPayVisaMix1$DataGrid2$ctl01$TBdgAcvMoney"))
        Assert.Equal("王小明", p.Shown("UCActPayTrl1$TBacpTrlEmpName"))
        ' Trip dates are shown with the year 1911 less than the stored one.
        Assert.Equal("65/03/11", p.Shown("UCActPayTrlDtl1$DGTrlDtl$ctl02$TBdgTrlDate"))
        Assert.Equal("AB65", p.Value("TBAbsenceNo"))
        ' The cash status message names the date on which the cashier paid this payment.
        Assert.Equal("本筆付款已於 65/03/20 由出納付款。", p.Text("LBDataMsg"))
        ' At the default sign-in level, mode 2 keeps Edit and Delete even for a paid document.
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnDelete", "BtnSearch"}, p.Buttons)
    End Sub

    <Fact>
    Public Sub OpenOtherKindInMode1_ListsTheUnitsDocumentsAndShowsTheFirstWithoutPayment()
        Db.Seed(66)
        Dim p As WebPage = Browser.SignIn(66).GetPage(Page & "1")
        ' In mode 1 the department filter offers only the user's own unit.
        Assert.Equal({"D661"}, p.Options("DDLSortDep"))
        Assert.Equal({"M6605", "M6602", "T6601"}, p.GridWordNums())
        Assert.Equal("M6605", p.Text("UCActWordNum1_LBAcmWordNum"))
        ' The first document has no payment yet, so the payments list is empty and the travel
        ' field is not rendered; with nothing selected to change, only Add and Search appear.
        Assert.Empty(p.Options("UCAcpPayNoPrv1_DDLAcpPayNoPrv"))
        Assert.Equal("1000", p.Shown("UCActPayVisaMix1$DataGrid2$ctl01$TBdgAcvMoney"))
        Assert.Null(p.Input("UCActPayTrl1$TBacpTrlEmpName"))
        Assert.Equal({"BtnAdd", "BtnSearch"}, p.Buttons)
        ' In mode 1 the accounting approval checkbox is shown but cannot be used.
        Assert.False(p.IsEnabled("CBAccPassFlag"))
    End Sub

    <Fact>
    Public Sub FilterByMonthDepartmentAndApprovalState_GridFollows()
        Db.Seed(67)
        ' Marking one payment approved gives the approval filter two different documents to tell
        ' apart.
        Db.Exec("UPDATE actPay SET acpPassFlag = '1' WHERE acmYear = 67 AND acmNo = 2")
        Dim p As WebPage = Browser.SignIn(67).GetPage(Page & "2")
        Assert.Equal("D671", p.Value("DDLSortDep"))
        Assert.Equal({"M6702", "T6701"}, p.GridWordNums())
        ' A word number can appear once per listed row, as M6703 does here.
        Assert.Equal({"M6706", "M6703", "M6703"}, p.Post("DDLSortDep", "DDLSortDep", "D672").GridWordNums())
        ' An empty department value removes that filter, so both departments' documents are listed
        ' together.
        p = p.Post("DDLSortDep", "DDLSortDep", "")
        Assert.Equal({"M6706", "M6703", "M6703", "M6702", "T6701"}, p.GridWordNums())
        p = p.Post("DDLSortMonth", "DDLSortMonth", "4")
        Assert.Equal({"M6702", "T6701"}, p.GridWordNums())
        Assert.Equal({"M6702"}, p.Post("DDLSortPassFlag", "DDLSortPassFlag", "0").GridWordNums())
        Assert.Equal({"T6701"}, p.Post("DDLSortPassFlag", "DDLSortPassFlag", "1").GridWordNums())
    End Sub

    <Fact>
    Public Sub FindByNumber_MovesToItOrSaysWhyNot()
        Db.Seed(68)
        Dim p As WebPage = Browser.SignIn(68).GetPage(Page & "2")
        ' Spaces around the number are no part of it.
        p = p.Post("TBSearchSql", "TBSearchSql", " M6803-1 ")
        Assert.Equal("M6803-1", p.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Equal("D682", p.Value("DDLSortDep"))
        ' After a find the box is reset to its prompt text, so the next find starts from an empty
        ' entry.
        Assert.Equal("尋找動支編號", p.Value("TBSearchSql"))
        ' A sub-number that is no number is none.
        p = p.Post("TBSearchSql", "TBSearchSql", "M6803-x")
        Assert.Empty(p.Alerts())
        ' "-x" is not a number, so the lookup runs on M6803 alone and lands on one of its
        ' sub-numbers with no alert.
        Assert.Equal("M6803-2", p.Text("UCActWordNum1_LBAcmWordNum"))
        p = p.Post("TBSearchSql", "TBSearchSql", "X999")
        ' An unknown number is reported back in the alert exactly as typed.
        Assert.Equal({"查無此動支編號：X999"}, p.Alerts())
        Assert.Equal({"此動支編號的單位尚未審核。"}, p.Post("TBSearchSql", "TBSearchSql", "M6805").Alerts())
        Assert.Equal({"此動支編號不屬於本作業的種類。"}, p.Post("TBSearchSql", "TBSearchSql", "M6804").Alerts())
        ' Found, but the list's filters leave it out: the form is not one of the menu's.
        p = Browser.SignIn(68).GetPage(Page & "2&PayFormName=混合").Post("TBSearchSql", "TBSearchSql", "M6806")
        ' Found but filtered out by PayFormName, so the page stays where it was and alerts.
        Assert.Contains("來源資料被過濾，無法移到該筆資料。", p.Alerts()(0))
        ' Without a sub-number, any of the document's sub-numbers that the list may hold is found.
        Db.Exec("UPDATE actMain1 SET acmWorkUserNo = 'u9' WHERE acmYear = 68 AND acmNo = 3 AND acmNo1 = 2")
        ' With sub-number 2 moved to user u9, history list 9 holds only M6803-1 for the signed-in
        ' user, so a find without a sub-number lands on that one.
        p = Browser.SignIn(68, "D682").GetPage(Page & "2&HisListFlag=9").Post("TBSearchSql", "TBSearchSql", "M6803")
        Assert.Empty(p.Alerts())
        Assert.Equal("M6803-1", p.Text("UCActWordNum1_LBAcmWordNum"))
    End Sub

    <Fact>
    Public Sub TheDialogsOKHandsItsCriteriaToThePage_WhoseGridShowsTheMatches()
        Db.Seed(69)
        Dim b As Browser = Browser.SignIn(69)
        Dim p As WebPage = b.GetPage(Page & "2")
        ' ClickInDialog returns what the dialog's OK hands back: the chosen fields as a
        ' URL-encoded query string, not a WHERE clause.
        Dim strFind As String = b.GetPage("FrmSearchPay.aspx?mod=2").Post("DDLBgtDep", "DDLBgtDep", "D692").ClickInDialog("BtnOK", "TBMemo", "設備")
        ' The criteria, not SQL: the page's list query makes them its where text with parameters.
        Assert.Equal("DDLBgtDep=D692&TBMemo=" & Uri.EscapeDataString("設備"), strFind)
        ' The criteria reach the page through TBFindSql on a BtnSearch post.
        p = p.Post("BtnSearch", "TBFindSql", strFind)
        Assert.Equal({"M6903", "M6903"}, p.GridWordNums())
        ' The selected row is M6903-2, whose document has no payments, so the payments list is
        ' empty.
        Assert.Equal("M6903-2", p.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Empty(p.Options("UCAcpPayNoPrv1_DDLAcpPayNoPrv"))
        ' A freshly opened dialog does not carry the first search's department, so only the payee
        ' name narrows this search.
        strFind = b.GetPage("FrmSearchPay.aspx?mod=2").ClickInDialog("BtnOK", "TBAcmPayName", "文具")
        Assert.Equal({"M6902"}, p.Post("BtnSearch", "TBFindSql", strFind).GridWordNums())
    End Sub

    <Fact>
    Public Sub SelectAnotherRowOrPayment_DetailsFollow()
        Db.Seed(70)
        ' Gives document 2 a second, already approved payment with its own budget line of 300, so
        ' the payments list has two entries.
        Db.Exec("INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv, acpPayNo, acpPayName, acpMoney, acpPassFlag, acpPassDate, acpPassUser, acpPassDTime)" &
                " VALUES (70, 2, 0, 70, 2, 5, '第二家', 300, '1', '1981-05-06', '會計甲', '1981/05/06 10:00:00');" &
                "INSERT INTO actPayVisa VALUES (70, 2, 70, 2, 2, 300, NULL)")
        Dim p As WebPage = Browser.SignIn(70).GetPage(Page & "2")
        Assert.Equal("M7002", p.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Equal({"1", "2"}, p.Options("UCAcpPayNoPrv1_DDLAcpPayNoPrv"))
        Assert.Equal("文具行", p.Shown("UCActPayMix1$TBAcpPayName"))
        ' The first payment is shown by default, and it is not approved.
        Assert.False(p.Input("CBAccPassFlag").ContainsKey("checked"))
        p = p.Post("UCAcpPayNoPrv1$DDLAcpPayNoPrv", "UCAcpPayNoPrv1$DDLAcpPayNoPrv", "2")
        Assert.Equal("第二家", p.Shown("UCActPayMix1$TBAcpPayName"))
        Assert.Equal("300", p.Shown("UCActPayVisaMix1$DataGrid2$ctl01$TBdgAcvMoney"))
        ' The stored pass date 1981-05-06 is shown as 70/05/06.
        Assert.Equal("70/05/06", p.Value("TBAcmPassDate"))
        Assert.True(p.Input("CBAccPassFlag").ContainsKey("checked"))
        ' The approval's tooltip joins its time and its user with "│".
        Assert.Contains("title=""1981/05/06 10:00:00│會計甲""", p.Html)
        ' Selecting another grid row replaces the details with that document's first payment.
        p = p.SelectRow(1)
        Assert.Equal("T7001", p.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Equal("王小明", p.Shown("UCActPayMix1$TBAcpPayName"))
    End Sub

    <Fact>
    Public Sub PageAndSort_PagesMoveAndAColumnSortsUpThenDown()
        Db.Seed(71)
        ' Adds 12 unit-approved kind A documents, N7110 to N7121, to the department's list.
        Db.Exec(String.Join(";", Enumerable.Range(10, 12).Select(Function(n) "INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMonth, acmWorkUnitNo, acmKidNum, acmUnitPassFlag)" &
                                                                          " VALUES (71, " & n & ", 'N71" & n & "', 1, 'D711', 'A', '1')")))
        Dim p As WebPage = Browser.SignIn(71).GetPage(Page & "2")
        ' 12 added and 2 seeded give the count of 14.
        Assert.Equal("14", p.Text("LBRecordCnt"))
        Assert.Equal(10, p.GridWordNums().Count)
        ' With 10 rows to a page in descending order, page 1 holds N7121 to N7112 and page 2 the
        ' remaining four.
        Assert.Equal({"N7111", "N7110", "M7102", "T7101"}, p.Post(p.LinkTarget("2")).GridWordNums())
        ' The first click on a column header sorts ascending, so M7102 comes before N7110 and
        ' T7101, and the header gains ▲.
        p = p.Post(p.LinkTarget("動支編號"))
        Assert.Equal("M7102", p.GridWordNums()(0))
        Assert.Contains(">動支編號▲</a>", p.Html)
        ' Clicking the header again reverses the order and shows ▼.
        p = p.Post(p.LinkTarget("動支編號▲"))
        Assert.Equal("T7101", p.GridWordNums()(0))
        Assert.Contains(">動支編號▼</a>", p.Html)
    End Sub

    <Fact>
    Public Sub PrintAndPaymentDetail_CarryTheDocumentsKeys()
        Db.Seed(72)
        Dim p As WebPage = Browser.SignIn(72).GetPage(Page & "2&acmActKind=1&PageDataQty=20")
        ' The keys appear HTML-encoded inside onclick, which is why the ampersands are written as
        ' &amp;.
        Dim strKeys As String = "&amp;acmYear=72&amp;acmNo=1&amp;acmwordnum=T7201&amp;acmNo1=0&amp;acpPayYear=72&amp;acpPayNo=1&amp;acpPayNoPrv=1&amp;acmkidnum=A"
        ' The report button carries the keys plus acmActKind and PageDataQty from the page's own
        ' address.
        Assert.Contains("onclick=""fnCallReportMenuAct(&#39;" & strKeys & "&amp;acmActKind=1&amp;PageDataQty=20&#39;);""", p.Html)
        ' The payment detail button carries the same keys but only PageDataQty.
        Assert.Contains("onclick=""fnCallPayDtlDialog(&#39;" & strKeys & "&amp;PageDataQty=20&#39;);""", p.Html)
    End Sub

    <Fact>
    Public Sub HistoryLists_ShowTheUsersOrTheTeamsDocuments()
        Db.Seed(73)
        ' 9: documents the user handles, or is assigned to, in the user's unit.
        Assert.Equal({"M7306"}, Browser.SignIn(73, "D731", parUser:="u3").GetPage(Page & "2&HisListFlag=9").Post("DDLSortDep", "DDLSortDep", "").GridWordNums())
        ' The default user in D731 gets a different history list from u3.
        Assert.Equal({"M7302", "T7301"}, Browser.SignIn(73, "D731").GetPage(Page & "2&HisListFlag=9").GridWordNums())
        ' 2: documents of the user's team.
        Assert.Equal({"M7306"}, Browser.SignIn(73, parTeam:="T2").GetPage(Page & "3&HisListFlag=2&LoadSortDepFlag=1").Post("DDLSortDep", "DDLSortDep", "").GridWordNums())
    End Sub

    <Fact>
    Public Sub ListFilters_KindsUnitApprovalAndFormNames()
        Db.Seed(74)
        Dim b As Browser = Browser.SignIn(74)
        ' acmkidnum may hold several kinds separated by commas.
        Assert.Equal({"M7404"}, b.GetPage("FrmTrlPayForeignV1.aspx?mod=2&acmkidnum=B,C").GridWordNums())
        ' ShowNotUnitPassData=1 adds documents the unit has not yet approved, such as M7405.
        Assert.Equal({"M7405", "M7402", "T7401"}, b.GetPage(Page & "2&ShowNotUnitPassData=1").GridWordNums())
        Assert.Equal({"M7406"}, b.GetPage(Page & "2&PayFormName=其他表單").Post("DDLSortDep", "DDLSortDep", "").GridWordNums())
        Assert.Equal({"T7401"}, b.GetPage(Page & "2&acmActKind=1").GridWordNums())
    End Sub

    <Fact>
    Public Sub SignIn_APageOpenedWithoutItShowsNoData()
        Dim p As WebPage = New Browser().GetPage(Page & "2")
        ' Without signing in, the request is redirected to the sign-in handler with its return
        ' address, and no grid data is shown.
        Assert.Contains("SignIn.axd?ReturnUrl=", p.Url)
        Assert.Empty(p.GridWordNums())
    End Sub

    <Fact>
    Public Sub CashStatus_DisablesEditAndDeleteAboveLevel2OutsideModes2And3()
        Db.Seed(75)
        ' At level 3 in mode 1, Edit and Delete are withheld for this document.
        Assert.Equal({"BtnAdd", "BtnSearch"}, Browser.SignIn(75, parLevel:=3).GetPage(Page & "1&acmActKind=1").Buttons)
        ' Level 2 is not above 2, so mode 1 keeps Edit and Delete.
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnDelete", "BtnSearch"}, Browser.SignIn(75, parLevel:=2).GetPage(Page & "1&acmActKind=1").Buttons)
        ' Mode 2 keeps them even at level 3.
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnDelete", "BtnSearch"}, Browser.SignIn(75, parLevel:=3).GetPage(Page & "2&acmActKind=1").Buttons)
    End Sub
End Class
