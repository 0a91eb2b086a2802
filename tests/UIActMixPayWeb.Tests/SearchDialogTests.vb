' The search dialogs' lists, FrmSearchPay (all arguments) and FrmSearch (the defaults).
Public Class SearchDialogTests

    <Fact>
    Public Sub OpenInMode5_ListsOnlyTheUsersUnitAsHostAndEveryListOfTheYear()
        ' Seeds ROC year 61; SignIn's default unit is "D" & year & "1", so the user's unit here is
        ' D611.
        Db.Seed(61)
        Dim page As WebPage = Browser.SignIn(61).GetPage("FrmSearchPay.aspx?mod=5")
        ' Options returns the option values in page order, so "" is the blank entry and each Equal
        ' also fixes the order.
        Assert.Equal({"", "D611"}, page.Options("DDLBgtDep"))
        Assert.Equal("", page.Options("DDLWorkDep")(0))
        Assert.Contains("D612", page.Options("DDLWorkDep"))
        Assert.DoesNotContain("D619", page.Options("DDLWorkDep"))
        Assert.Contains("K61", page.Options("DDLAccKind"))
        Assert.Equal({"", "61:D611", "61:D612"}, page.Options("DDLBgtSource"))
        Assert.Equal({"", "B1", "B2"}, page.Options("DDLWorkUnit"))
        ' Plans are expected newest first: P3 before P2 before P1.
        Assert.Equal({"", "P3", "P2", "P1"}, page.Options("DDLPlan"))
        Assert.Equal({"", "61:O1", "61:O2", "61:O3"}, page.Options("DDLOul"))
        ' Input finds the text box whether or not it is disabled; Nothing would mean the page has
        ' no such input.
        Assert.NotNull(page.Input("TBAcmPayName"))
    End Sub

    <Fact>
    Public Sub OpenInMode1_ListsOnlyTheUsersUnitAsWorkDepartmentWithoutBlank()
        Db.Seed(62)
        Dim page As WebPage = Browser.SignIn(62).GetPage("FrmSearch.aspx?mod=1")
        ' In mode 1 the work-department list holds only the user's unit, D621, with no "" entry.
        Assert.Equal({"D621"}, page.Options("DDLWorkDep"))
        Assert.Equal("", page.Options("DDLBgtDep")(0))
        Assert.Contains("D622", page.Options("DDLBgtDep"))
        Assert.Equal({"", "62:D621", "62:D622"}, page.Options("DDLBgtSource"))
        Assert.Equal({"", "P3", "P2", "P1"}, page.Options("DDLPlan"))
    End Sub

    <Fact>
    Public Sub PickHostDepartment_ListsItsPlans()
        Db.Seed(63)
        Dim page As WebPage = Browser.SignIn(63).GetPage("FrmSearchPay.aspx?mod=2")
        ' DDLBgtDep is not a submit button, so Post sets __EVENTTARGET to it and replays the
        ' dropdown's postback with D631 chosen.
        Assert.Equal({"", "P1", "P2"}, page.Post("DDLBgtDep", "DDLBgtDep", "D631").Options("DDLPlan"))
        Assert.Equal({"", "P3"}, Browser.SignIn(63).GetPage("FrmSearch.aspx?mod=2").Post("DDLBgtDep", "DDLBgtDep", "D632").Options("DDLPlan"))
    End Sub

    <Fact>
    Public Sub PickPlan_ReloadsItemsByDepartmentAndTheItemChosen()
        Db.Seed(64)
        ' Department D641 is picked first, and the plan postbacks below carry it in the form.
        Dim page As WebPage = Browser.SignIn(64).GetPage("FrmSearchPay.aspx?mod=2").Post("DDLBgtDep", "DDLBgtDep", "D641")
        ' No item chosen ("" is not "version:code"): all the department's items.
        page = page.Post("DDLPlan", "DDLPlan", "P1")
        Assert.Equal({"", "64:O1", "64:O2"}, page.Options("DDLOul"))
        ' An item chosen: only that item, by its version and code.
        page = page.Post("DDLPlan", "DDLPlan", "P2", "DDLOul", "64:O2")
        Assert.Equal({"", "64:O2"}, page.Options("DDLOul"))
        ' On a fresh page, DDLBgtDep posts whichever option the served dropdown marks selected, or
        ' else its first option.
        page = Browser.SignIn(64).GetPage("FrmSearch.aspx?mod=2").Post("DDLPlan", "DDLPlan", "P3", "DDLOul", "64:O3")
        Assert.Equal({"", "64:O3"}, page.Options("DDLOul"))
    End Sub
End Class
