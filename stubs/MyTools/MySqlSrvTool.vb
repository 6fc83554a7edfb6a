' Stand-in for the maker's MySqlSrvTool helper library (no registry serves it): only the member
' that MyAutoUpdateDBData calls. The server behind the connection is the SQL Server stand-in,
' whose store is SQLite, so the columns are read from SQLite's own catalog.
Namespace MySqlSrvTool
    Public Class MSSQLFun
        ''' <summary>
        ''' A table's columns: ColName, DataType, PKFlag and IsIdentityFlag ("1" or "0"). An
        ''' INTEGER PRIMARY KEY column is the identity column. Without a connection, one of its
        ''' own is opened from the setting and closed.
        ''' </summary>
        Public Shared Function GetAllTableColsDT(parTableName As String, Optional parSchemaName As String = Nothing, Optional parColName As String = Nothing, Optional parDBName As String = Nothing, Optional parSrvName As String = Nothing, Optional parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
            Dim strSql As String = "Select name As ColName, type As DataType" &
                ", Case When pk > 0 Then '1' Else '0' End As PKFlag" &
                ", Case When pk = 1 And upper(type) = 'INTEGER' And (Select count(*) From pragma_table_info(@parTableName) Where pk > 0) = 1 Then '1' Else '0' End As IsIdentityFlag" &
                " From pragma_table_info(@parTableName) Order By cid"
            Dim objCn As SqlClient.SqlConnection = If(parSqlCn, MyDBTools.DBBaseTool.DBSQLTool.GetNewConnection())
            Try
                Dim objAdapter As New SqlClient.SqlDataAdapter(strSql, objCn)
                objAdapter.SelectCommand.Parameters.AddWithValue("@parTableName", parTableName)
                Dim objDT As New DataTable
                objAdapter.Fill(objDT)
                Return objDT
            Finally
                If parSqlCn Is Nothing Then objCn.Dispose()
            End Try
        End Function
    End Class
End Namespace
