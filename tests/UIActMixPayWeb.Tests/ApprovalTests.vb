' The accounting office's and the unit's approvals, and the old accounting system's exchange numbers they hand out.
Public Class ApprovalTests
    Private Const Page As String = "FrmTrlPayForeignV1.aspx?acmkidnum=A&mod="

    Private Shared Function Pass(ByVal parYear As Integer) As String
        Return Db.Value("SELECT COALESCE(acpPassFlag, '') || ',' || COALESCE(CAST(acpPassDate AS varchar), '') || ',' || COALESCE(acpPassUser, '') || ','" &
                        " || COALESCE(acpUnitPassFlag, '') || ',' || COALESCE(CAST(acpUnitPassDate AS varchar), '') || ',' || COALESCE(acpUnitPassUser, '')" &
                        " || ',' || COALESCE(acpReadyFlag, '') || ',' || COALESCE(acmFinalFlag, '') FROM actPay P JOIN actMain M ON M.acmYear = P.acmYear" &
                        " AND M.acmNo = P.acmNo WHERE P.acmYear = " & parYear & " AND P.acmNo = 2")
    End Function

    <Fact>
    Public Sub TickAndUntickAccountingApproval()
        Db.Seed(86)
        ' The pass date is typed with a year 1911 less than the one stored, so 86/12/01 is saved
        ' as 1997-12-01, as the next assertion reads it.
        Dim p As WebPage = Browser.SignIn(86).GetPage(Page & "2").Post("CBAccPassFlag", "CBAccPassFlag", "on", "TBAcmPassDate", "86/12/01")
        ' Ticking the accounting approval also fills the unit's date and user on its behalf, with
        ' "-(代)" after the name, while the unit's own flag stays 0; the ready and final flags both
        ' become 1.
        Assert.Equal("1,1997-12-01,測試員,0,1997-12-01,測試員-(代),1,1", Pass(86))
        ' The pass time is stored as text in yyyy/MM/dd HH:mm:ss form, not as a date column value.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", Db.Value("SELECT acpPassDTime FROM actPay WHERE acmYear = 86 AND acmNo = 2"))
        ' The unit approver's name ends an HTML attribute whose parts are joined by "│", the same
        ' title form checked in SelectAnotherRowOrPayment_DetailsFollow.
        Assert.Contains("│測試員-(代)""", p.Html)
        ' A Nothing value posts the checkbox as unticked, the way a browser sends no value for a
        ' cleared box.
        p = p.Post("CBAccPassFlag", "CBAccPassFlag", Nothing)
        ' The unit's approval given on its behalf is withdrawn with it.
        Assert.Equal("0,,測試員,0,,測試員-(代),0,0", Pass(86))
        ' Without a pass date, today's.
        p = p.Post("CBAccPassFlag", "CBAccPassFlag", "on", "TBAcmPassDate", "")
        ' An empty date field makes the approval take today's date.
        Assert.StartsWith("1," & Date.Today.ToString("yyyy-MM-dd") & ",", Pass(86))
        ' Approving also stamps the document's final time on actMain with today's date in
        ' yyyy/MM/dd form.
        Assert.Equal(Date.Today.ToString("yyyy'/'MM'/'dd"), Db.Value("SELECT acmFinalDTime FROM actMain WHERE acmYear = 86 AND acmNo = 2"))
        ' Where a later step fails, the approval's change is rolled back with it.
        Db.Exec("CREATE OR REPLACE FUNCTION test_refuse_final() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN RAISE EXCEPTION 'final flag refused'; END $$;" &
                "CREATE OR REPLACE TRIGGER test_refuse_final BEFORE UPDATE OF acmFinalFlag ON actMain FOR EACH ROW WHEN (NEW.acmMemo = 'refuse final')" &
                " EXECUTE FUNCTION test_refuse_final();UPDATE actMain SET acmMemo = 'refuse final' WHERE acmYear = 86 AND acmNo = 2")
        ' The trigger refuses any change to acmFinalFlag for this document only, since it is the
        ' only row given the matching memo; unticking must clear that flag, so the database error
        ' comes back as the page's first alert, and the next line shows the approval still set
        ' with today's date.
        Assert.Contains("final flag refused", p.Post("CBAccPassFlag", "CBAccPassFlag", Nothing).Alerts()(0))
        Assert.StartsWith("1," & Date.Today.ToString("yyyy-MM-dd") & ",", Pass(86))
    End Sub

    <Fact>
    Public Sub UnitApproval()
        Db.Seed(87)
        ' Mode 5 shows the unit's approval checkbox; ticking it stores the signed-in user's own
        ' name, without the "-(代)" suffix.
        Dim p As WebPage = Browser.SignIn(87).GetPage(Page & "5").SelectRow(1).Post("CBAcpUnitPassFlag", "CBAcpUnitPassFlag", "on")
        ' The accounting fields stay empty and ready stays 0, so the unit's approval alone does
        ' not approve for accounting.
        Assert.Equal(",,,1," & Date.Today.ToString("yyyy-MM-dd") & ",測試員,0,", Pass(87))
        ' After the postback the checkbox is rendered ticked.
        Assert.True(p.Input("CBAcpUnitPassFlag").ContainsKey("checked"))
        p.Post("CBAcpUnitPassFlag", "CBAcpUnitPassFlag", Nothing)
        ' Unticking clears the flag and the date but keeps the user who last set them.
        Assert.Equal(",,,0,,測試員,0,", Pass(87))
    End Sub

    <Fact>
    Public Sub ExchangeNumbers_GivenOnApproval_BlockEditAndDelete_AndAreSentAgainOnSave()
        Db.Seed(88)
        ' Signing in under the "acc/" path and approving in mode 2 gives the payment's lines
        ' exchange numbers.
        Dim p As WebPage = Browser.SignIn(88, parApp:="acc/").GetPage(Page & "2").Post("CBAccPassFlag", "CBAccPassFlag", "on")
        Dim strExchNo As String = Db.Value("SELECT acvExchNo FROM actPayVisa WHERE acmYear = 88 AND acmNo = 2")
        Assert.Equal(strExchNo, Db.Value("SELECT CAST(accExchNo AS varchar) FROM accVisaData WHERE acmYear = 88 AND acmNo = 2 AND acvNo = 1"))
        Assert.Equal(strExchNo, p.Shown("UCActPayVisaMix1$DataGrid2$ctl01$TBdlExchNo"))
        ' With an exchange number on its line, the payment offers no Delete button.
        Assert.Equal({"BtnAdd", "BtnEdit", "BtnSearch"}, p.Buttons)
        ' In mode 1 the same payment offers neither Edit nor Delete.
        Assert.Equal({"BtnAdd", "BtnSearch"}, Browser.SignIn(88, parApp:="acc/").GetPage(Page & "1").Buttons)
        ' Saving in mode 2 deletes the sent lines and sends them again on approval.
        Db.Exec("UPDATE accVisaData SET accMoney = 0 WHERE acmYear = 88")
        ' accMoney was zeroed just before, so reading 500.00 again after the save proves the sent
        ' rows were replaced, and the line's exchange number now matches the row sent again.
        p = p.Post("BtnEdit").Post("BtnSave", "UCActPayMix1$TBAcpPayName", "改名")
        Assert.Empty(p.Alerts())
        Assert.Equal("500.00", Db.Value("SELECT accMoney FROM accVisaData WHERE acmYear = 88"))
        Assert.Equal(Db.Value("SELECT CAST(accExchNo AS varchar) FROM accVisaData WHERE acmYear = 88"), Db.Value("SELECT acvExchNo FROM actPayVisa WHERE acmYear = 88 AND acmNo = 2"))
        ' Un-approving deletes them.
        p.Post("CBAccPassFlag", "CBAccPassFlag", Nothing)
        ' Unticking removes every sent row for the year.
        Assert.Equal("0", Db.Value("SELECT COUNT(*) FROM accVisaData WHERE acmYear = 88"))
        ' The query only returns a row if some exchange number is still set, so Null means all
        ' were cleared.
        Assert.Null(Db.Value("SELECT acvExchNo FROM actPayVisa WHERE acmYear = 88 AND acmNo = 2 AND acvExchNo IS NOT NULL"))
    End Sub
End Class
