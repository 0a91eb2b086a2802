' The code lists of the search dialogs and the payment page: departments, account kinds, budget
' sources, business units, department plans and their expense items. Each table gives the option
' value in its first column and the option text in its second. Arguments that the callers pass only
' as constants are named and take no part.
Imports MyDBTools

Namespace DB.BasicData.DAT
    Public Class BasicDataDT
        ''' <summary>Departments valid at the date; only parDepNo where one is given.</summary>
        Public Shared Function GetDepDT(Optional ByVal parUnitKind As String = Nothing, Optional ByVal parDepNo As String = Nothing,
                                        Optional ByVal parDepName As String = Nothing, Optional ByVal parBizDate As String = Nothing,
                                        Optional ByVal parDepLevel As Integer = 0, Optional ByVal parWithStopped As Boolean = False,
                                        Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSeparator As String = Nothing) As DataTable
            Return DBSQLTool.GetDT("SELECT depNo, depName FROM sysDep WHERE (@depNo = '' OR depNo = @depNo)" &
                                   " AND depSDate <= @bizDate AND (depEDate IS NULL OR depEDate >= @bizDate) ORDER BY depNo", Nothing,
                                   "@depNo", parDepNo & "", "@bizDate", DBSQLTool.DateOrNull(parBizDate))
        End Function

        Public Shared Function GetAccKindDT(Optional ByVal parAkdNo As String = Nothing, Optional ByVal parAkdName As String = Nothing,
                                            Optional ByVal parKind As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                                            Optional ByVal parSeparator As String = Nothing) As DataTable
            Return DBSQLTool.GetDT("SELECT akdNo, akdName FROM accKind ORDER BY akdNo", Nothing)
        End Function

        ''' <summary>Budget sources of the year: value "year:department", text the department's name.</summary>
        Public Shared Function GetBgtSourceDT(Optional ByVal parDepNo As String = Nothing, Optional ByVal parBgtYear As Integer = 0,
                                              Optional ByVal parBizDate As String = Nothing, Optional ByVal parDepName As String = Nothing,
                                              Optional ByVal parTextKind As Integer = 1, Optional ByVal parOrderTxt As String = Nothing,
                                              Optional ByVal parSeparator As String = ":", Optional ByVal parField As String = Nothing,
                                              Optional ByVal parWhereTxt As String = Nothing) As DataTable
            Return DBSQLTool.GetDT("SELECT CAST(B.bgtYear AS varchar(4)) + @separator + B.depNo AS Code, D.depName AS Name" &
                                   " FROM bgtSource B JOIN sysDep D ON D.depNo = B.depNo WHERE B.bgtYear = @bgtYear ORDER BY B.depNo", Nothing,
                                   "@separator", If(parSeparator, ":"), "@bgtYear", parBgtYear)
        End Function

        ''' <summary>Business units of the year; only parBizNo where one is given.</summary>
        Public Shared Function GetBizNameDT(Optional ByVal parBizNo As String = "", Optional ByVal parBizYear As Integer = 0,
                                            Optional ByVal parBizName As String = Nothing, Optional ByVal parBizDate As String = Nothing,
                                            Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSeparator As String = ":",
                                            Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing) As DataTable
            Return DBSQLTool.GetDT("SELECT bizNo, bizName FROM bizUnit WHERE bizYear = @bizYear AND (@bizNo = '' OR bizNo = @bizNo) ORDER BY bizNo", Nothing,
                                   "@bizYear", parBizYear, "@bizNo", parBizNo & "")
        End Function
    End Class
End Namespace

Namespace DB.LSBAct.DAT
    Public Class BaseCodeDT
        ''' <summary>
        ''' Plans of the year valid at the date, of parDepNo where one is given; parOrderKind 1 orders
        ''' them by code, any other by name.
        ''' </summary>
        Public Shared Function GetDepPlanDT(Optional ByVal parPlanCode As String = Nothing, Optional ByVal parPlanYear As Integer = 0,
                                            Optional ByVal parDepNo As String = Nothing, Optional ByVal parPlanName As String = Nothing,
                                            Optional ByVal parBizDate As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                                            Optional ByVal parSeparator As String = ":", Optional ByVal parWithStopped As Boolean = False,
                                            Optional ByVal parOrderKind As Integer = 1, Optional ByVal parField As String = Nothing,
                                            Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parWithName As Boolean = False,
                                            Optional ByVal parWithCode As Boolean = False) As DataTable
            Return DBSQLTool.GetDT("SELECT plaPlanCode, plaPlanName FROM depPlan WHERE plaYear = @plaYear AND (@depNo = '' OR depNo = @depNo)" &
                                   " AND plaSDate <= @bizDate AND (plaEDate IS NULL OR plaEDate >= @bizDate)" &
                                   If(parOrderKind = 1, " ORDER BY plaPlanCode", " ORDER BY plaPlanName"), Nothing,
                                   "@plaYear", parPlanYear, "@depNo", parDepNo & "", "@bizDate", DBSQLTool.DateOrNull(parBizDate))
        End Function

        ''' <summary>
        ''' The caller's select list over the expense items (A) valid at the date, of the code version,
        ''' department and item code where each is given.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelectTxt As String, Optional ByVal parCodeVer As String = Nothing,
                                                  Optional ByVal parDepNo As String = Nothing, Optional ByVal parOulCode As String = Nothing,
                                                  Optional ByVal parPlanCode As String = Nothing, Optional ByVal parBizDate As String = Nothing,
                                                  Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parSeparator As String = ":",
                                                  Optional ByVal parDistinct As Boolean = True, Optional ByVal parField As String = Nothing,
                                                  Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parPlanYear As String = Nothing,
                                                  Optional ByVal parValidOnly As Boolean = True) As DataTable
            Return DBSQLTool.GetDT("SELECT " & parSelectTxt & " FROM depPlanOutlay A WHERE (@codCodeVer = 0 OR A.codCodeVer = @codCodeVer)" &
                                   " AND (@depNo = '' OR A.depNo = @depNo) AND (@oulCode = '' OR A.oulOutlayCode = @oulCode)" &
                                   " AND A.oulSDate <= @bizDate AND (A.oulEDate IS NULL OR A.oulEDate >= @bizDate) ORDER BY 1", Nothing,
                                   "@codCodeVer", CInt(Val(parCodeVer & "")), "@depNo", parDepNo & "", "@oulCode", parOulCode & "",
                                   "@bizDate", DBSQLTool.DateOrNull(parBizDate))
        End Function
    End Class
End Namespace
