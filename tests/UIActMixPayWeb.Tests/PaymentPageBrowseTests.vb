' Jobs P1-P6 and P13: opening, filtering, finding, searching, selecting, paging and sorting.
Public Class PaymentPageBrowseTests
    Private Const TrlPage As String = "FrmTrlPayForeignV1.aspx?mod=2&acmkidnum=A&acmActKind=1"

    <Fact>
    Public Sub P1_OpenTravelKind_ShowsFirstDocumentWithItsPaymentAndTravelData()
        Db.Seed(201)
        Dim page As WebPage = Browser.SignIn(201).GetPage(TrlPage)
        Assert.Equal({"T20101"}, page.GridWordNums())
        Assert.Equal("T20101", page.Text("UCActWordNum1_LBAcmWordNum"))
        Assert.Equal("1", page.Value("UCAcpPayNoPrv1$DDLAcpPayNoPrv"))
        Assert.Contains("value=""王小明"" name=""UCActPayMix1$TBAcpPayName""", page.Html)
        Assert.Contains("value=""201/03/10""", page.Html)
        Assert.Equal("AB201", page.Value("TBAbsenceNo"))
        Assert.Contains("本筆付款已於 201/03/20 由出納付款。", page.Text("LBDataMsg"))
    End Sub
End Class
