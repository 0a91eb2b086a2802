' Test helpers: a signed-in browser that posts the pages back as a browser would, and the test
' data of a year, written through the site's own SQL Server stand-in.

''' <summary>A page as the site served it, with the values its form would post.</summary>
Public Class WebPage
    Public ReadOnly Html As String
    Public ReadOnly Url As String
    Public ReadOnly Fields As New Dictionary(Of String, String)
    Private ReadOnly _buttons As New Dictionary(Of String, String)
    Private ReadOnly _browser As Browser

    Public Sub New(ByVal parBrowser As Browser, ByVal parUrl As String, ByVal parHtml As String)
        _browser = parBrowser : Url = parUrl : Html = parHtml
        For Each m As Match In Regex.Matches(Html, "<(select)\b([^>]*)>([\s\S]*?)</select>|<(input)\b([^>]*)>")
            Dim attrs As Dictionary(Of String, String) = Attributes(m.Groups(2).Value & m.Groups(5).Value)
            If Not attrs.ContainsKey("name") OrElse attrs.ContainsKey("disabled") Then Continue For
            Dim strType As String = If(attrs.ContainsKey("type"), attrs("type"), "")
            If m.Groups(1).Value = "select" Then
                Dim opts = Regex.Matches(m.Groups(3).Value, "<option([^>]*)>").Cast(Of Match).Select(Function(o) Attributes(o.Groups(1).Value)).ToList
                Dim sel = If(opts.FirstOrDefault(Function(o) o.ContainsKey("selected")), opts.FirstOrDefault)
                If sel IsNot Nothing Then Fields(attrs("name")) = sel("value")
            ElseIf strType = "checkbox" Then
                If attrs.ContainsKey("checked") Then Fields(attrs("name")) = "on"
            ElseIf strType = "submit" Then
                _buttons(attrs("name")) = attrs("value")
            ElseIf strType <> "button" Then
                Fields(attrs("name")) = If(attrs.ContainsKey("value"), attrs("value"), "")
            End If
        Next
    End Sub

    Private Shared Function Attributes(ByVal parText As String) As Dictionary(Of String, String)
        Return Regex.Matches(parText, "([\w:-]+)=""([^""]*)""").Cast(Of Match).ToDictionary(Function(a) a.Groups(1).Value.ToLower, Function(a) HttpUtility.HtmlDecode(a.Groups(2).Value))
    End Function

    ''' <summary>Posts the form back: a button's name, or an event target, and values changed (name, value in turn; Nothing unchecks).</summary>
    Public Function Post(ByVal parTarget As String, ByVal ParamArray parValues() As String) As WebPage
        Dim objForm As New Dictionary(Of String, String)(Fields)
        For i As Integer = 0 To UBound(parValues) Step 2
            If parValues(i + 1) Is Nothing Then objForm.Remove(parValues(i)) Else objForm(parValues(i)) = parValues(i + 1)
        Next
        If _buttons.ContainsKey(parTarget) Then
            objForm(parTarget) = _buttons(parTarget)
        Else
            objForm("__EVENTTARGET") = parTarget
            objForm("__EVENTARGUMENT") = ""
        End If
        Return _browser.Send(Url, objForm)
    End Function

    ''' <summary>The text of the element with the id.</summary>
    Public Function Text(ByVal parID As String) As String
        Return HttpUtility.HtmlDecode(Regex.Match(Html, "id=""" & parID & """[^>]*>([^<]*)<").Groups(1).Value).Trim
    End Function

    ''' <summary>The value the form posts under the name; Nothing where it posts none.</summary>
    Public Function Value(ByVal parName As String) As String
        Return If(Fields.ContainsKey(parName), Fields(parName), Nothing)
    End Function

    ''' <summary>The attributes of the input with the name, disabled or not; Nothing where there is none.</summary>
    Public Function Input(ByVal parName As String) As Dictionary(Of String, String)
        Dim m As Match = Regex.Match(Html, "<input\b[^>]*name=""" & Regex.Escape(parName) & """[^>]*>")
        Return If(m.Success, Attributes(m.Value), Nothing)
    End Function

    ''' <summary>The value an input shows, disabled or not.</summary>
    Public Function Shown(ByVal parName As String) As String
        Dim attrs As Dictionary(Of String, String) = Input(parName)
        Return If(attrs IsNot Nothing AndAlso attrs.ContainsKey("value"), attrs("value"), "")
    End Function

    Public Function IsEnabled(ByVal parName As String) As Boolean
        Return Not Input(parName).ContainsKey("disabled")
    End Function

    ''' <summary>The values of a dropdown's options.</summary>
    Public Function Options(ByVal parID As String) As List(Of String)
        Dim strSelect As String = Regex.Match(Html, "<select[^>]*id=""" & parID & """[^>]*>([\s\S]*?)</select>").Groups(1).Value
        Return Regex.Matches(strSelect, "value=""([^""]*)""").Cast(Of Match).Select(Function(o) HttpUtility.HtmlDecode(o.Groups(1).Value)).ToList
    End Function

    ''' <summary>The word numbers of the grid's rows, in order.</summary>
    Public Function GridWordNums() As List(Of String)
        Return Regex.Matches(Html, "id=""DataGrid1_ctl\d+_LBdgAcmWordNum_\d+"">([^<]*)<").Cast(Of Match).Select(Function(o) o.Groups(1).Value).ToList
    End Function

    ''' <summary>Selects the grid's row (from 0) on the page shown.</summary>
    Public Function SelectRow(ByVal parRow As Integer) As WebPage
        Return Post("DataGrid1$ctl" & (parRow + 2).ToString("00") & "$ctl00")
    End Function

    ''' <summary>The event target of the link with the text (the grid's page and sort links).</summary>
    Public Function LinkTarget(ByVal parText As String) As String
        Return Regex.Match(Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Regex.Escape(parText) & "</a>").Groups(1).Value
    End Function

    ''' <summary>The messages the page shows in alerts.</summary>
    Public Function Alerts() As List(Of String)
        Return Regex.Matches(Html, "alert\('((?:[^'\\]|\\.)*)'\)").Cast(Of Match).Select(Function(o) Regex.Unescape(o.Groups(1).Value)).ToList
    End Function

    ''' <summary>
    ''' Clicks a dialog's button as a browser would: runs the scripts the page loads and the button's onclick on the values its
    ''' form holds, with values changed (name, value in turn), in a window whose opener holds TBFindSql. Returns what the script
    ''' put there where it then raised the opener's BtnSearch, else Nothing.
    ''' </summary>
    Public Function ClickInDialog(ByVal parButtonID As String, ByVal ParamArray parValues() As String) As String
        Dim objForm As New Dictionary(Of String, String)(Fields)
        For i As Integer = 0 To UBound(parValues) Step 2
            objForm(parValues(i)) = parValues(i + 1)
        Next
        Dim objEngine As New Jint.Engine()
        objEngine.SetValue("fnFormValue", New Func(Of String, String)(Function(id) If(objForm.ContainsKey(id), objForm(id), Nothing)))
        objEngine.Execute("var opener = { closed: false, sql: { value: '' }, __doPostBack: function (t) { opener.target = t; }," &
                          " document: { getElementById: function (id) { return id == 'TBFindSql' ? opener.sql : null; } } };" &
                          "var window = { opener: opener, close: function () { } };" &
                          "var document = { getElementById: function (id) { var v = fnFormValue(id); return v == null ? null : { value: v }; } };")
        For Each m As Match In Regex.Matches(Html, "<script src=""([^""]+)""")
            objEngine.Execute(_browser.Send(New Uri(New Uri(Url), m.Groups(1).Value).ToString, Nothing).Html)
        Next
        objEngine.Execute(Attributes(Regex.Match(Html, "<input\b[^>]*id=""" & parButtonID & """[^>]*>").Value)("onclick"))
        Return If(objEngine.Evaluate("opener.target").ToString = "BtnSearch", objEngine.Evaluate("opener.sql.value").ToString, Nothing)
    End Function

    ''' <summary>The enabled submit buttons.</summary>
    Public ReadOnly Property Buttons As ICollection(Of String)
        Get
            Return _buttons.Keys
        End Get
    End Property
End Class

''' <summary>A browser signed in to the site at ACTMIXPAY_URL (by default the start command's address).</summary>
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("ACTMIXPAY_URL"), "http://127.0.0.1:18080/")
    Private ReadOnly _cookies As New CookieContainer
    Private _app As String

    ''' <summary>Signs in as a user of the year (by default of its first unit); parApp "acc/" is the site with the old-accounting and by-month settings.</summary>
    Public Shared Function SignIn(ByVal parYear As Integer, Optional ByVal parUnitNo As String = Nothing, Optional ByVal parLevel As Integer = 1,
                                  Optional ByVal parUser As String = "u1", Optional ByVal parTeam As String = "T1", Optional ByVal parApp As String = "") As Browser
        Dim objBrowser As New Browser With {._app = parApp}
        objBrowser.Send(parApp & "SignIn.axd", New Dictionary(Of String, String) From {{"default_UserSysNo", parYear}, {"Default_UserName", parUser},
            {"Login_UserName", "測試員"}, {"default_UnitNo", If(parUnitNo, "D" & parYear & "1")}, {"Default_TeamNo", parTeam},
            {"default_Level", parLevel}, {"Default_Year", parYear}, {"Default_Month", 12}})
        Return objBrowser
    End Function

    Public Function GetPage(ByVal parPath As String) As WebPage
        Return Send(_app & parPath, Nothing)
    End Function

    Public Function Send(ByVal parPath As String, ByVal parForm As Dictionary(Of String, String)) As WebPage
        Dim objRequest As HttpWebRequest = WebRequest.Create(New Uri(New Uri(BaseUrl), parPath))
        objRequest.CookieContainer = _cookies
        objRequest.Timeout = 300000
        objRequest.AllowAutoRedirect = Not parPath.EndsWith("SignIn.axd")
        If parForm IsNot Nothing Then
            Dim bytBody() As Byte = Text.Encoding.UTF8.GetBytes(String.Join("&", parForm.Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value))))
            objRequest.Method = "POST"
            objRequest.ContentType = "application/x-www-form-urlencoded"
            Using objStream = objRequest.GetRequestStream()
                objStream.Write(bytBody, 0, bytBody.Length)
            End Using
        End If
        Using objResponse As HttpWebResponse = objRequest.GetResponse(), objReader As New IO.StreamReader(objResponse.GetResponseStream(), Text.Encoding.UTF8)
            Return New WebPage(Me, objResponse.ResponseUri.ToString, objReader.ReadToEnd)
        End Using
    End Function
End Class

''' <summary>The site's database, through the SQL Server stand-in.</summary>
Public Module Db
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("ACTMIXPAY_DB"),
        "Data Source=127.0.0.1,14330;Initial Catalog=budget;User ID=sa;Password=standin;Encrypt=False")

    Public Function GetDT(ByVal parSql As String) As DataTable
        Using cn As New SqlConnection(ConnectionString), da As New SqlDataAdapter(parSql, cn)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    Public Function Value(ByVal parSql As String) As String
        Dim dt As DataTable = GetDT(parSql)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0) & "")
    End Function

    Public Sub Exec(ByVal parSql As String)
        Using cn As New SqlConnection(ConnectionString), cm As New SqlCommand(parSql, cn)
            cn.Open()
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Writes tests/seed.sql for the ROC year, after removing what an earlier run left of it.</summary>
    Public Sub Seed(ByVal parYear As Integer)
        Dim strSql As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.sql"))
        Exec(strSql.Replace("{Y}", parYear).Replace("{C}", parYear + 1911))
    End Sub
End Module
