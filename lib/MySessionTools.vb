' The signed-in user's values, kept in the session by the sign-in.

Namespace MySessionTools
    Public Class SessionManager
        Private Shared ReadOnly Property Session As HttpSessionState
            Get
                Return HttpContext.Current.Session
            End Get
        End Property

        ''' <summary>The budget year, in ROC years (calendar year less 1911).</summary>
        Public Shared ReadOnly Property Default_Year As Integer
            Get
                Return Val(Session("Default_Year") & "")
            End Get
        End Property

        Public Shared ReadOnly Property Default_Month As Integer
            Get
                Return Val(Session("Default_Month") & "")
            End Get
        End Property

        Public Shared ReadOnly Property Default_UnitNo As String
            Get
                Return Session("default_UnitNo") & ""
            End Get
        End Property

        ''' <summary>The user's account, which the documents name as their handler.</summary>
        Public Shared ReadOnly Property Default_UserName As String
            Get
                Return Session("Default_UserName") & ""
            End Get
        End Property

        Public Shared ReadOnly Property Default_TeamNo As String
            Get
                Return Session("Default_TeamNo") & ""
            End Get
        End Property

        ''' <summary>The user's name as approvals record it.</summary>
        Public Shared ReadOnly Property Login_UserName As String
            Get
                Return Session("Login_UserName") & ""
            End Get
        End Property
    End Class
End Namespace

Namespace Sys.BusinessLayer.Info
    Public Class SysSessions
        Public Shared ReadOnly Property default_Level As Integer
            Get
                Return Val(HttpContext.Current.Session("default_Level") & "")
            End Get
        End Property
    End Class
End Namespace

Namespace DB.sysMenu.DAT
    Public Class sysMenuBZ
        ''' <summary>A menu parameter of the query string; parNotNull gives "" for a missing one.</summary>
        Public Shared Function Request(ByVal parKey As String, ByVal parNotNull As Boolean) As String
            Dim strVal As String = HttpContext.Current.Request.QueryString(parKey)
            If parNotNull Then Return strVal & ""
            Return strVal
        End Function
    End Class
End Namespace

Namespace MyClassLibrary
    Public Class GetMenuMnuMode
        Public Shared Function GetMenuModeKeyVal(ByVal parKey As String) As String
            Return DB.sysMenu.DAT.sysMenuBZ.Request(parKey, True)
        End Function
    End Class
End Namespace
