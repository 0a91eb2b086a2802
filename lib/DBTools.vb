' The larger program's database tools: connections and transactions handed down the save chains,
' and parameterized statements on them. The connection string is the "Default" one of Web.config.

Namespace MyDBTools
    Public Class DBSQLTool
        Public Shared Function OpenConnection(Optional ByVal parConnName As String = "Default") As SqlConnection
            Dim cn As New SqlConnection(ConfigurationManager.ConnectionStrings(parConnName).ConnectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>
        ''' Where no transaction is handed in, opens a connection and a transaction and says so (True):
        ''' the caller then commits and closes them. A command on the transaction is made where none is
        ''' handed in.
        ''' </summary>
        Public Shared Function CheckConnection(ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            Dim bolOpened As Boolean = parTrans Is Nothing
            If bolOpened Then
                parCn = OpenConnection()
                parTrans = parCn.BeginTransaction()
            ElseIf parCn Is Nothing Then
                parCn = parTrans.Connection
            End If
            If parCm Is Nothing Then
                parCm = parCn.CreateCommand()
                parCm.Transaction = parTrans
            End If
            Return bolOpened
        End Function

        Public Shared Function CheckConnection(ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            Dim cm As SqlCommand = Nothing
            Return CheckConnection(cm, parTrans, parCn)
        End Function

        Public Shared Sub CloseCn(ByVal parCn As SqlConnection, ByVal parCm As SqlCommand, ByVal parTrans As SqlTransaction)
            If parCm IsNot Nothing Then parCm.Dispose()
            If parTrans IsNot Nothing Then parTrans.Dispose()
            ToolsFun.MsDbFun.CloseConn(parCn)
        End Sub

        ''' <summary>
        ''' A command for the statement with its parameters, given as name and value in turn (Nothing
        ''' for NULL), on the transaction where one is handed in, else on its own connection.
        ''' </summary>
        Private Shared Function NewCommand(ByVal parSql As String, ByVal parTrans As SqlTransaction, ByVal parPars() As Object) As SqlCommand
            Dim cm As New SqlCommand(parSql, If(parTrans Is Nothing, OpenConnection(), parTrans.Connection), parTrans)
            For i As Integer = 0 To UBound(parPars) Step 2
                cm.Parameters.AddWithValue(parPars(i), If(parPars(i + 1), DBNull.Value))
            Next
            Return cm
        End Function

        Private Shared Sub EndCommand(ByVal parCm As SqlCommand, ByVal parTrans As SqlTransaction)
            If parTrans Is Nothing Then parCm.Connection.Dispose()
            parCm.Dispose()
        End Sub

        Public Shared Function GetDT(ByVal parSql As String, ByVal parTrans As SqlTransaction, ByVal ParamArray parPars() As Object) As DataTable
            Dim cm As SqlCommand = NewCommand(parSql, parTrans, parPars)
            Try
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(cm)
                    da.Fill(dt)
                End Using
                Return dt
            Finally
                EndCommand(cm, parTrans)
            End Try
        End Function

        Public Shared Function ExecSql(ByVal parSql As String, ByVal parTrans As SqlTransaction, ByVal ParamArray parPars() As Object) As Integer
            Dim cm As SqlCommand = NewCommand(parSql, parTrans, parPars)
            Try
                Return cm.ExecuteNonQuery()
            Finally
                EndCommand(cm, parTrans)
            End Try
        End Function

        ''' <summary>The first column of the first row, or Nothing where there is none or it is NULL.</summary>
        Public Shared Function GetValue(ByVal parSql As String, ByVal parTrans As SqlTransaction, ByVal ParamArray parPars() As Object) As Object
            Dim cm As SqlCommand = NewCommand(parSql, parTrans, parPars)
            Try
                Dim objValue As Object = cm.ExecuteScalar()
                Return If(IsDBNull(objValue), Nothing, objValue)
            Finally
                EndCommand(cm, parTrans)
            End Try
        End Function

        ''' <summary>A date text (ROC, western, or as the culture writes dates) as a date; Nothing for "".</summary>
        Public Shared Function DateOrNull(ByVal parDate As String) As Object
            Dim strDate As String = MyExtensionsTools.ExtenDate.ToMyWesternDate(parDate)
            If strDate <> "" Then Return CDate(strDate)
            If IsDate(parDate) Then Return CDate(parDate)
            Return Nothing
        End Function
    End Class
End Namespace

Namespace DB.BaseSql.DAT
    Public Class BaseFun
        Public Shared Function ChecMSDbCon(ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            Return MyDBTools.DBSQLTool.CheckConnection(parCm, parTrans, parCn)
        End Function
    End Class
End Namespace
