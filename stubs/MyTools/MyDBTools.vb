' Stand-in for the maker's MyDBTools helper library (no registry serves it): only the members
' that MyAutoUpdateDBData calls, doing the real work over a real SqlConnection.
Namespace MyDBTools.DBBaseTool

    ''' <summary>
    ''' The parameters of one command.
    ''' </summary>
    Public Class ParameterCollection
        Inherits List(Of SqlClient.SqlParameter)
    End Class

    Public Class DBSQLTool
        ''' <summary>
        ''' The setting that holds the default connection string.
        ''' </summary>
        Public Const ConnectionStringSetting As String = "MYDBTOOLS_CONNECTION_STRING"

        ''' <summary>
        ''' Opens a new connection from the setting, with a transaction, when none is given
        ''' (returns True: the caller then owns both); else opens the given one if closed.
        ''' </summary>
        Public Shared Function CheckConnection(ByRef parSqlTrans As SqlClient.SqlTransaction, ByRef parSqlCn As SqlClient.SqlConnection) As Boolean
            If parSqlCn Is Nothing Then
                parSqlCn = GetNewConnection()
                parSqlTrans = parSqlCn.BeginTransaction()
                Return True
            End If
            If parSqlCn.State = ConnectionState.Closed Then parSqlCn.Open()
            Return False
        End Function

        ''' <summary>
        ''' An open connection from the setting.
        ''' </summary>
        Public Shared Function GetNewConnection() As SqlClient.SqlConnection
            Dim objCn As New SqlClient.SqlConnection(Environment.GetEnvironmentVariable(ConnectionStringSetting))
            objCn.Open()
            Return objCn
        End Function

        Public Shared Sub CloseCn(ByRef parSqlCn As SqlClient.SqlConnection)
            If parSqlCn IsNot Nothing Then
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Parameter @par + column name, typed from the schema's data type where that names a
        ''' SqlDbType; Nothing is sent as DBNull.
        ''' </summary>
        Public Shared Function GetSqlParameter(parColName As String, parValue As Object, parDataType As String) As SqlClient.SqlParameter
            Dim objPar As New SqlClient.SqlParameter("@par" & parColName, If(parValue, DBNull.Value))
            Dim enmType As SqlDbType
            If [Enum].TryParse(Split(parDataType & "", "(")(0).Trim, True, enmType) Then objPar.SqlDbType = enmType
            Return objPar
        End Function

        ''' <summary>
        ''' ExecuteScalar on the given connection and transaction.
        ''' </summary>
        Public Shared Function GetDBVal(parSql As String, parParams As ParameterCollection, parSqlCn As SqlClient.SqlConnection, parSqlTrans As SqlClient.SqlTransaction) As Object
            Return GetCommand(parSql, parParams, parSqlCn, parSqlTrans).ExecuteScalar()
        End Function

        ''' <summary>
        ''' ExecuteNonQuery on the given connection and transaction; the rows affected.
        ''' </summary>
        Public Shared Function GetDBExec(parSql As String, parParams As ParameterCollection, parSqlCn As SqlClient.SqlConnection, parSqlTrans As SqlClient.SqlTransaction) As Integer
            Return GetCommand(parSql, parParams, parSqlCn, parSqlTrans).ExecuteNonQuery()
        End Function

        Private Shared Function GetCommand(parSql As String, parParams As ParameterCollection, parSqlCn As SqlClient.SqlConnection, parSqlTrans As SqlClient.SqlTransaction) As SqlClient.SqlCommand
            Dim objCmd As New SqlClient.SqlCommand(parSql, parSqlCn, parSqlTrans)
            If parParams IsNot Nothing Then objCmd.Parameters.AddRange(parParams.ToArray())
            Return objCmd
        End Function
    End Class
End Namespace
