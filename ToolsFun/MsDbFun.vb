Imports System.Configuration
Imports System.Data.SqlClient

'SQL Server 資料存取
Public Module MsDbFun

    '以 Web.config 的 MsDb 連線字串執行查詢，parameters 為查詢參數（Nothing 表示無參數）
    Public Function GetDbTable(ByVal strSql As String, ByVal parameters As SqlParameter()) As DataTable
        Dim dt As New DataTable
        ' The connection string is looked up on every call, and a missing MsDb entry throws here
        ' instead of returning an empty table.
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("MsDb").ConnectionString), _
              cmd As New SqlCommand(strSql, cn)
            If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
            Using da As New SqlDataAdapter(cmd)
                ' Fill opens and closes the connection itself, and a query with no rows still
                ' gives a table with its columns.
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
