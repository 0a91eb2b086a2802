' The larger program's page frame: the base page with its sign-in and session checks, the page
' action kept across postbacks, the menu parameters of the query string, and the base of the user
' controls that the page hands its keys to.

Namespace MyCoreTools

    Public Class EnumFun
        Public Enum PageAction
            defPage
            txtCreate
            txtUpdate
            txtSearch
            txtSave
            txtCancel
            foreignCreate
            foreignUpdate
        End Enum
    End Class

    ''' <summary>The menu parameters that reach the page in its query string.</summary>
    Public Class PageParamsBox
        Default Public ReadOnly Property Item(ByVal parKey As String) As String
            Get
                Return MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal(parKey)
            End Get
        End Property

        Public ReadOnly Property Get_Mode As String
            Get
                Return Item("mod")
            End Get
        End Property

        ''' <summary>Comma list of the document kinds; Nothing where the menu names none.</summary>
        Public ReadOnly Property Get_AcmKidNum As String
            Get
                Return DB.sysMenu.DAT.sysMenuBZ.Request("acmkidnum", False)
            End Get
        End Property

        ''' <summary>"0" lists by work unit, any other number by budget unit.</summary>
        Public ReadOnly Property Get_LoadSortDepFlag As String
            Get
                Return CStr(Val(Item("LoadSortDepFlag")))
            End Get
        End Property

        Public ReadOnly Property Get_ShowNotUnitPassData As Boolean
            Get
                Return Item("ShowNotUnitPassData") = "1"
            End Get
        End Property

        Public ReadOnly Property Get_AutoPassByModify As Boolean
            Get
                Return Item("AutoPassByModify") = "1"
            End Get
        End Property

        Public ReadOnly Property Get_HisListFlag As String
            Get
                Return Item("HisListFlag")
            End Get
        End Property
    End Class

    Public Class MyBasePage
        Inherits System.Web.UI.Page

        Public Property CheckAuthentication As Boolean
        Public Property CheckSession As Boolean
        Public Property AddMetaNoCache As Boolean

        Private _objParamBox As New PageParamsBox

        Public ReadOnly Property objParamBox As PageParamsBox
            Get
                Return _objParamBox
            End Get
        End Property

        Public Property PageAction As EnumFun.PageAction
            Get
                If ViewState("PageAction") Is Nothing Then Return EnumFun.PageAction.defPage
                Return ViewState("PageAction")
            End Get
            Set(ByVal value As EnumFun.PageAction)
                ViewState("PageAction") = value
            End Set
        End Property

        ''' <summary>The page's Init sets the switches, so they are applied once Init is over.</summary>
        Protected Overrides Sub OnInitComplete(ByVal e As EventArgs)
            If AddMetaNoCache Then
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                Response.Cache.SetNoStore()
            End If
            If CheckAuthentication AndAlso Not Request.IsAuthenticated Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            If CheckSession AndAlso Session("default_UserSysNo") Is Nothing Then
                ' Signed in, but the session that holds the user's values is gone: sign in again.
                FormsAuthentication.SignOut()
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            MyBase.OnInitComplete(e)
        End Sub
    End Class

    ''' <summary>
    ''' Base of the user controls: the page hands them its parameters, its action and the keys of
    ''' the selected document on every request.
    ''' </summary>
    Public Class MyBaseUserControl
        Inherits System.Web.UI.UserControl

        Public Property PageParamsBox As PageParamsBox
        Public Property PageAction As EnumFun.PageAction
        Public Property AcmYear As Integer
        Public Property AcmNo As Integer
        Public Property AcmNo1 As Integer

        Protected ReadOnly Property IsEditing As Boolean
            Get
                Select Case PageAction
                    Case EnumFun.PageAction.txtCreate, EnumFun.PageAction.txtUpdate, EnumFun.PageAction.foreignCreate, EnumFun.PageAction.foreignUpdate
                        Return True
                End Select
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base of the controls that show a payment's parts: outside adding and editing, a control shows
    ''' the payment's data as soon as it is handed the payment's key.
    ''' </summary>
    Public MustInherit Class MyPayUserControl
        Inherits MyBaseUserControl

        Public Property acpPayYear As Integer

        Private _acpPayNoPrv As Integer

        Public Property acpPayNoPrv As Integer
            Get
                Return _acpPayNoPrv
            End Get
            Set(ByVal value As Integer)
                _acpPayNoPrv = value
                If Not IsEditing Then ShowData()
            End Set
        End Property

        Protected Const PayKeyWhere As String = " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNoPrv = @acpPayNoPrv"

        ''' <summary>The payment's keys as parameters, then the ones given (name and value in turn).</summary>
        Protected Function PayKeyPars(ByVal ParamArray parMore() As Object) As Object()
            Return New Object() {"@acmYear", AcmYear, "@acmNo", AcmNo, "@acmNo1", AcmNo1, "@acpPayYear", acpPayYear, "@acpPayNoPrv", acpPayNoPrv}.Concat(parMore).ToArray
        End Function

        ''' <summary>Loads and shows the payment's data, read-only.</summary>
        Protected MustOverride Sub ShowData()
    End Class

End Namespace
