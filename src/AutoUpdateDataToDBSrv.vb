' Writes rows from a DataTable, from every table of a DataSet, from an entity object or from a
' list of entity objects into a named database table, using the chosen DML type through
' SqlDmlPreparation. Each overload first passes its connection and transaction to
' DBSQLTool.CheckConnection. When that returns True, the same call commits, rolls back, closes and
' disposes them; otherwise the caller keeps that duty. The DataSet and List overloads feed each
' table or element to a single-item overload with their own connection and transaction, so all
' items share one transaction.
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MySqlSrvTool.MSSQLFun

Public Class AutoUpdateDataToDBSrv

    ''' <summary>
    ''' 自動化更新資料作業-DataTable
    ''' </summary>
    ''' <param name="parDT">資料來源</param>
    ''' <param name="parTableName">指定要變更的資料表</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <param name="parSqlTrans">Transaction</param>
    ''' <remarks>自動化更新資料作業</remarks>
    Public Shared Sub UpdateData(ByRef parDT As DataTable, parTableName As String, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Gates the commit, rollback, closing and disposal below; when False, the connection and
        ' transaction are left for the caller to finish.
        Dim TransFlag As Boolean
        ' Locals copy the passed references, so anything CheckConnection assigns to them never
        ' reaches the caller's ByRef arguments.
        Dim sqlCn As SqlClient.SqlConnection = parSqlCn
        Dim SqlTrans As SqlClient.SqlTransaction = parSqlTrans

        Dim objN As SqlDmlPreparation
        TransFlag = DBSQLTool.CheckConnection(SqlTrans, sqlCn)
        Try

            objN = New SqlDmlPreparation

            With objN
                .DataSource = parDT
                .SqlCn = sqlCn
                .SqlTrans = SqlTrans

                .SetSqlDMLType = parSqlDMLType
                .TableName = parTableName
                ' All inputs are assigned first; UpdateData then runs on the source rows against
                ' the connection and transaction set above.
                .UpdateData()
            End With
            If TransFlag Then SqlTrans.Commit()
        Catch ex As Exception
            If TransFlag Then SqlTrans.Rollback()
            ' The rollback above happens only when TransFlag is True; either way the exception
            ' still propagates, so a caller holding the transaction can roll it back.
            Throw ex
        Finally
            ' Runs on success and on failure alike; with TransFlag False the connection is not
            ' closed and the transaction is not disposed here.
            If TransFlag Then
                DBSQLTool.CloseCn(sqlCn)
                SqlTrans.Dispose()
            End If

        End Try


    End Sub

    ''' <summary>
    ''' 自動化更新資料作業-DataSet
    ''' </summary>
    ''' <param name="parDS">資料來源</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <param name="parSqlTrans">Transaction</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateData(ByRef parDS As DataSet, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim TransFlag As Boolean

        Dim sqlCn As SqlClient.SqlConnection = parSqlCn
        Dim SqlTrans As SqlClient.SqlTransaction = parSqlTrans
        Dim DT As DataTable
        TransFlag = DBSQLTool.CheckConnection(SqlTrans, sqlCn)

        Try
            ' An empty DataSet makes no nested call, so an owned transaction commits with nothing
            ' written and is then cleaned up.
            For Each DT In parDS.Tables
                ' A table without a name stops the whole run; when TransFlag is True, tables
                ' already written are rolled back.
                If DT.TableName = "" Then
                    Throw New Exception("DataTable的名稱位指定，無法處理自動更新程序。")
                End If
                ' Each nested call is given this call's connection and transaction, so every
                ' table runs in the one transaction that this call commits or rolls back.
                UpdateData(DT, DT.TableName, parSqlDMLType, sqlCn, SqlTrans)
            Next
            If TransFlag Then SqlTrans.Commit()
        Catch ex As Exception
            If TransFlag Then SqlTrans.Rollback()
            Throw ex
        Finally
            If TransFlag Then
                DBSQLTool.CloseCn(sqlCn)
                SqlTrans.Dispose()
            End If

        End Try


    End Sub

    ''' <summary>
    ''' 自動化更新資料作業-Entity
    ''' </summary>
    ''' <param name="parEntityObj">資料來源</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <param name="parSqlTrans">Transaction</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateData(ByRef parEntityObj As Object, parTableName As String, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim TransFlag As Boolean
        Dim DT As DataTable

        Dim sqlCn As SqlClient.SqlConnection = parSqlCn
        Dim SqlTrans As SqlClient.SqlTransaction = parSqlTrans
        Dim objN As SqlDmlPreparation
        TransFlag = DBSQLTool.CheckConnection(SqlTrans, sqlCn)

        Try
            ' The conversion runs inside Try, so a conversion failure also triggers the rollback
            ' when TransFlag is True.
            DT = MyEntityTools.EntityToDataTable.EntitiesToDataTable(parEntityObj)

            objN = New SqlDmlPreparation

            With objN
                .DataSource = DT
                .SqlCn = sqlCn
                .SqlTrans = SqlTrans

                .SetSqlDMLType = parSqlDMLType
                .TableName = parTableName
                .UpdateData()
            End With

            If TransFlag Then SqlTrans.Commit()
        Catch ex As Exception
            If TransFlag Then SqlTrans.Rollback()
            Throw ex
        Finally
            If TransFlag Then
                DBSQLTool.CloseCn(sqlCn)
                SqlTrans.Dispose()
            End If

        End Try


    End Sub

    ''' <summary>
    ''' 自動化更新資料作業-List
    ''' </summary>
    ''' <param name="parObjList">資料來源</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <param name="parSqlTrans">Transaction</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateData(ByRef parObjList As List(Of Object), parTableName As String, ByVal parSqlDMLType As EnumClass.SqlDMLType, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim TransFlag As Boolean

        Dim sqlCn As SqlClient.SqlConnection = parSqlCn
        Dim SqlTrans As SqlClient.SqlTransaction = parSqlTrans
        TransFlag = DBSQLTool.CheckConnection(SqlTrans, sqlCn)


        Try
            ' An empty list makes no nested call, so only the commit and cleanup run when
            ' TransFlag is True.
            For i As Integer = 0 To parObjList.Count - 1
                ' Each element has static type Object, so this binds to the entity overload, which
                ' converts the element with EntitiesToDataTable before writing.
                UpdateData(parObjList(i), parTableName, parSqlDMLType, sqlCn, SqlTrans)
            Next
            If TransFlag Then SqlTrans.Commit()
        Catch ex As Exception
            If TransFlag Then SqlTrans.Rollback()
            Throw ex
        Finally
            If TransFlag Then
                DBSQLTool.CloseCn(sqlCn)
                SqlTrans.Dispose()
            End If

        End Try

    End Sub

End Class
