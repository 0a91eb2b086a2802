' The larger program's small web tools: dropdown lists, messages, control values and conversions.

Namespace ToolsFun
    Public Class WebDDListFun
        ''' <summary>
        ''' Fills the list from the table: the first column gives the values, the second the texts.
        ''' A first text adds a first item (value parFirstValue); parDistinct leaves out a value
        ''' already in the list. The callers pass parKeepSelected only as False.
        ''' </summary>
        Public Shared Sub SetItems(ByVal parDDL As ListControl, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing,
                                   Optional ByVal parFirstValue As String = "", Optional ByVal parKeepSelected As Boolean = False,
                                   Optional ByVal parDistinct As Boolean = True)
            ' Each call rebuilds the list from scratch, so items added earlier are dropped.
            parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            ' The text column is the second one where the table has two or more columns. With one
            ' column it falls to 0, so each value is also its own text: a row "A" shows "A".
            Dim intText As Integer = Math.Min(1, parDT.Columns.Count - 1)
            For Each dr As DataRow In parDT.Rows
                ' Appending "" turns a NULL value into "", so NULL and "" rows count as the same
                ' value.
                Dim strValue As String = dr(0) & ""
                ' The check runs against everything already in the list, the first item included.
                ' With parFirstValue "", a row whose value is "" or NULL is therefore left out.
                If parDistinct AndAlso parDDL.Items.FindByValue(strValue) IsNot Nothing Then Continue For
                parDDL.Items.Add(New ListItem(dr(intText) & "", strValue))
            Next
        End Sub

        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As Object) As Integer
            ' FindByValue gives Nothing for a value not in the list, and IndexOf then gives -1.
            ' SetControlValue assigns that index directly, which clears the selection.
            Return parItems.IndexOf(parItems.FindByValue(parValue & ""))
        End Function
    End Class

    Public Class WebMsgFun
        ''' <summary>Shows the message in an alert once the page has loaded.</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            ' Where the request's handler is not a page, nothing is shown and no error is raised.
            Dim objPage As Page = TryCast(HttpContext.Current.Handler, Page)
            If objPage Is Nothing Then Exit Sub
            ' The message doubles as the script key, so the same text registered twice in one
            ' request alerts once. Encoding keeps quotes and line breaks inside the script's
            ' string literal.
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), parMsg, "alert('" & HttpUtility.JavaScriptStringEncode(parMsg) & "');", True)
        End Sub
    End Class

    Public Class StrFun
        Public Shared Function atoi(ByVal parValue As Object) As Integer
            ' Val reads only the leading number: "12abc" gives 12, while "abc" or Nothing gives 0.
            ' CInt then rounds half to even, so "2.5" gives 2 and "3.5" gives 4.
            Return CInt(Val(parValue & ""))
        End Function
    End Class

    Public Class WebDateFun
        ''' <summary>A western or ROC date text as a date.</summary>
        Public Shared Function StrToDate(ByVal parDate As String) As Date
            ' ToMyWesternDate returns "" for text it cannot read, and CDate of "" throws. A caller
            ' that passes unchecked text gets an exception, not a default date.
            Return CDate(MyExtensionsTools.ExtenDate.ToMyWesternDate(parDate))
        End Function
    End Class

    Public Class MsDbFun
        Public Shared Sub CloseConn(ByVal parCn As SqlConnection)
            If parCn IsNot Nothing Then parCn.Dispose()
        End Sub
    End Class
End Namespace

Namespace MyWebTools
    Public Class ObjCtrlTool
        Public Shared Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As Object
            Return MyLibrary.WebControlExt.GetControlValue(parContainer, parID)
        End Function

        Public Shared Sub SetCtrlVal(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As Object)
            MyLibrary.WebControlExt.SetControlValue(parContainer, parID, parValue)
        End Sub
    End Class

    Public Class WebMsgBox
        Public Shared Sub Show(ByVal parMsg As String)
            ToolsFun.WebMsgFun.Show(parMsg)
        End Sub
    End Class
End Namespace

Namespace MyLibrary
    Public Class EnumExt
        Public Enum ControlValueType
            Value
            Text
        End Enum
    End Class

    Public Class ControlExt
        ''' <summary>The control with the id anywhere under the container, or Nothing.</summary>
        Public Shared Function FindControlEx(ByVal parContainer As Control, ByVal parID As String) As Control
            ' FindControl only searches the container's own naming scope. The loop below goes
            ' depth-first through the children in order and returns the first match.
            Dim objCtrl As Control = parContainer.FindControl(parID)
            If objCtrl IsNot Nothing Then Return objCtrl
            For Each objChild As Control In parContainer.Controls
                objCtrl = FindControlEx(objChild, parID)
                If objCtrl IsNot Nothing Then Return objCtrl
            Next
            Return Nothing
        End Function
    End Class

    Public Class WebControlExt
        ''' <summary>The control's value as text: "" where there is no such control.</summary>
        Public Shared Function GetControlValue(ByVal parContainer As Control, ByVal parID As String, Optional ByVal parType As EnumExt.ControlValueType = EnumExt.ControlValueType.Value) As String
            Dim objCtrl As Control = ControlExt.FindControlEx(parContainer, parID)
            ' The list case comes before the ITextControl case because a ListControl also exposes
            ' Text. Catching it here lets parType choose between the selected value and the
            ' selected item's text.
            If TypeOf objCtrl Is ListControl Then
                Dim objList As ListControl = objCtrl
                If parType = EnumExt.ControlValueType.Text Then Return If(objList.SelectedItem Is Nothing, "", objList.SelectedItem.Text)
                ' With nothing selected, SelectedValue is "".
                Return objList.SelectedValue
            End If
            If TypeOf objCtrl Is ITextControl Then Return DirectCast(objCtrl, ITextControl).Text
            If TypeOf objCtrl Is HtmlInputControl Then Return DirectCast(objCtrl, HtmlInputControl).Value
            ' An unknown id also lands here, since FindControlEx returns Nothing and no TypeOf
            ' test matches it.
            Return ""
        End Function

        Public Shared Sub SetControlValue(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As Object)
            Dim objCtrl As Control = ControlExt.FindControlEx(parContainer, parID)
            Dim strValue As String = parValue & ""
            If TypeOf objCtrl Is CheckBox Then
                ' "1", "true" or "Y", in any case and with surrounding spaces, ticks the box.
                ' Anything else, NULL included, clears it.
                DirectCast(objCtrl, CheckBox).Checked = MyExtensionsTools.ExtenBool.ToMyBoolean(strValue)
            ElseIf TypeOf objCtrl Is ListControl Then
                Dim objList As ListControl = objCtrl
                ' A value that is not in the list gives index -1, which clears the selection
                ' rather than throwing.
                objList.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objList.Items, strValue)
            ElseIf TypeOf objCtrl Is ITextControl Then
                DirectCast(objCtrl, ITextControl).Text = strValue
            ElseIf TypeOf objCtrl Is HtmlInputControl Then
                DirectCast(objCtrl, HtmlInputControl).Value = strValue
            End If
        End Sub

        Public Shared Sub SetControlsEnable(ByVal parContainer As Control, ByVal parID As String, ByVal parEnabled As Boolean)
            Dim objCtrl As Control = ControlExt.FindControlEx(parContainer, parID)
            ' Web controls switch through Enabled and HTML controls through their Disabled
            ' attribute, hence the negation. A missing id changes nothing.
            If TypeOf objCtrl Is WebControl Then DirectCast(objCtrl, WebControl).Enabled = parEnabled
            If TypeOf objCtrl Is HtmlControl Then DirectCast(objCtrl, HtmlControl).Disabled = Not parEnabled
        End Sub
    End Class

    Public Module StringExt
        <Extension()>
        Public Function GetDecimal(ByVal parValue As String) As Decimal
            Dim decValue As Decimal
            ' With invariant culture and NumberStyles.Number, "1,234.50" reads as 1234.5 whatever
            ' the server's culture. Text that fails to parse leaves the default 0.
            Decimal.TryParse(parValue, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, decValue)
            Return decValue
        End Function
    End Module
End Namespace

Namespace MyExtensionsTools
    Public Module ExtenDate
        ''' <summary>A date, or a text that reads as one, as a ROC date (yyy/MM/dd); "" otherwise.</summary>
        Public Function ToMyChineseDate(ByVal parDate As Object) As String
            If Not IsDate(parDate) Then Return ""
            Dim dtDate As Date = CDate(parDate)
            ' The quoted slashes are literal, so the culture's date separator cannot replace them.
            ' For example, 2024/03/05 becomes "113/03/05".
            Return (dtDate.Year - 1911) & dtDate.ToString("'/'MM'/'dd")
        End Function

        ''' <summary>A ROC or western date text (y/M/d) as a western one (yyyy/MM/dd); "" otherwise.</summary>
        Public Function ToMyWesternDate(ByVal parDate As String) As String
            ' Slash, dash and space all split, so "113/3/5", "2024-03-05" and "2024/03/05 10:00"
            ' are all read. Only the first three parts are used.
            Dim strParts() As String = (parDate & "").Trim.Split("/"c, "-"c, " "c)
            ' A first part that is 0 or not numeric, or fewer than three parts, gives "".
            If strParts.Length < 3 OrElse Val(strParts(0)) < 1 Then Return ""
            Dim intYear As Integer = Val(strParts(0))
            ' Any year below 1911 is taken as ROC, so "100/1/1" becomes 2011/01/01.
            If intYear < 1911 Then intYear += 1911
            Try
                ' An impossible day or month, as in "113/13/1" or "113/2/30", makes the
                ' constructor throw. The catch below turns that into "".
                Return New Date(intYear, Val(strParts(1)), Val(strParts(2))).ToString("yyyy'/'MM'/'dd")
            Catch ex As ArgumentOutOfRangeException
                Return ""
            End Try
        End Function
    End Module

    Public Module ExtenNum
        <Extension()>
        Public Function ToMyInteger(ByVal parValue As String) As Integer
            ' Same reading as atoi: leading digits only, 0 for none, rounding half to even.
            Return ToolsFun.StrFun.atoi(parValue)
        End Function
    End Module

    Public Module ExtenBool
        <Extension()>
        Public Function ToMyBoolean(ByVal parValue As String) As Boolean
            ' Trimmed and upper-cased first, so " y " is True; "yes" and "" are False.
            Select Case (parValue & "").Trim.ToUpper
                Case "1", "TRUE", "Y"
                    Return True
            End Select
            Return False
        End Function
    End Module
End Namespace

Namespace DB.Base.BIZ
    Public Class BaseBiz
        Public Shared Function WDateToCDate(ByVal parDate As String) As String
            ' A text that does not read as a date gives "".
            Return MyExtensionsTools.ExtenDate.ToMyChineseDate(parDate)
        End Function
    End Class
End Namespace
