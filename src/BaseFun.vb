Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool.DataColumnTool

Imports MySqlSrvTool.MSSQLFun

Public Class BaseFun
    ''' <summary>
    ''' 取得SQL Server上 資料表的欄位資訊
    ''' </summary>
    ''' <param name="parTableName">資料表名稱</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>包含欄位名稱、資料型別、資料長度、主鍵等資料表欄位資訊</remarks>
    Public Shared Function GetSchemaDT(parTableName As String, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
        ' In Visual Basic, Nothing compares equal to an empty string, so a missing name also
        ' throws here before any schema lookup.
        If parTableName = "" Then Throw New Exception("未指定要處理的資料表名稱。")
        Return GetAllTableColsDT(parTableName, Nothing, Nothing, Nothing, Nothing, parSqlCn)

    End Function

    ''' <summary>
    ''' 自動化更新資料作業-取得SQL DML語句
    ''' </summary>
    ''' <param name="parDT">資料來源</param>
    ''' <param name="parTableName">指定要變更的資料表</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQLTxtReady(ByRef parDT As DataTable, ByVal parDMLType As EnumClass.SqlDMLType, parTableName As String, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String
        ' Appending an empty string turns Nothing into a string. When no name is given, the
        ' DataTable's own name becomes the target table.
        Dim mParTableName As String = parTableName & ""
        If mParTableName = "" Then mParTableName = parDT.TableName
        If mParTableName = "" Then Throw New Exception("未指定要處理的資料表名稱。")
        Dim mSchemaDT As DataTable = GetSchemaDT(mParTableName, parSqlCn)

        Dim tmpDT As DataTable = New DataTable
        Dim intPKFiledNum As Integer
        Dim PKError As String = ""

        Dim getIdentityInsertSQL As String
        Dim txtRelaOldPKCols As String

        Dim txtInsertSQL As New System.Text.StringBuilder
        Dim txtColsValueSQL As New System.Text.StringBuilder
        Dim txtSQL As New System.Text.StringBuilder

        Dim tmpDR As DataRow
        Dim tmpDC As DataColumn

        ' Schema flags are compared as the text "1". This filter leaves only primary-key rows
        ' in the default view, so its count is the number of key columns.
        mSchemaDT.DefaultView.RowFilter = "PKFlag='1'"

        intPKFiledNum = mSchemaDT.DefaultView.Count
        ' With no key columns the upper bound is -1, which declares an empty array.
        Dim PKFieldArr(intPKFiledNum - 1) As DataColumn

        Select Case parDMLType
            Case EnumClass.SqlDMLType.Insert
                getIdentityInsertSQL = ""
                For Each tmpDR In mSchemaDT.Rows
                    If parDT.Columns.Contains(tmpDR("ColName")) Then
                        '處理是否為主鍵的資訊
                        If tmpDR("IsIdentityFlag") = "1" Then
                            getIdentityInsertSQL = "; Select SCOPE_IDENTITY() As [" & tmpDR("ColName") & "] "
                        Else
                            ' A separator is added only once the list already has text, so no
                            ' leading comma appears.
                            If txtInsertSQL.ToString <> String.Empty Then txtInsertSQL.Append(vbCrLf & ", ")
                            txtInsertSQL.Append("[" & tmpDR("ColName") & "]")

                            If txtColsValueSQL.ToString <> String.Empty Then txtColsValueSQL.Append(vbCrLf & ", ")
                            ' Placeholders are @par or @parOld plus the column name.
                            ' GetSQLParamsReady names parameters by the column name and by Old
                            ' plus the column name, so the two schemes must stay in step.
                            txtColsValueSQL.Append("@par" & tmpDR("ColName"))
                        End If
                        tmpDC = parDT.Columns(tmpDR("ColName"))
                        tmpDT.Columns.Add(GetNewDataColumnObj(tmpDR("ColName"), parDT.Columns(tmpDR("ColName")).DataType))
                    Else
                        ' Key columns missing from the input are collected one line each and
                        ' reported together after the statement text is built.
                        If tmpDR("PKFlag") = "1" Then
                            If PKError <> Nothing Then
                                PKError &= vbCrLf
                            End If
                            PKError &= "【" & tmpDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next

                txtSQL.Append(" Insert Into " & mParTableName & "( ")
                txtSQL.Append(txtInsertSQL.ToString & vbCrLf)
                txtSQL.Append(" ) Values ( " & vbCrLf)
                txtSQL.Append(txtColsValueSQL.ToString & vbCrLf)
                txtSQL.Append(" ) " & vbCrLf)
                txtSQL.Append(getIdentityInsertSQL & vbCrLf)
            Case EnumClass.SqlDMLType.Update
                txtRelaOldPKCols = ""

                For Each tmpDR In mSchemaDT.Rows
                    If parDT.Columns.Contains(tmpDR("ColName")) Then
                        '處理是否為主鍵的資訊
                        If tmpDR("PKFlag") = "1" Then
                            ' Every key column filters on its Old placeholder. A non-identity
                            ' key is also written in Set, so the key itself can change: Where
                            ' matches the old value and Set stores the new one. An identity
                            ' key stays out of Set because SQL Server does not allow updating
                            ' it.
                            If tmpDR("IsIdentityFlag") = "1" Then
                                If txtColsValueSQL.ToString <> String.Empty Then txtColsValueSQL.Append(vbCrLf)
                                txtColsValueSQL.Append(" And [" & tmpDR("ColName") & "]=@parOld" & tmpDR("ColName"))

                            Else
                                If txtColsValueSQL.ToString <> String.Empty Then txtColsValueSQL.Append(vbCrLf)
                                txtColsValueSQL.Append(" And [" & tmpDR("ColName") & "]=@parOld" & tmpDR("ColName"))

                                If txtInsertSQL.ToString <> String.Empty Then txtInsertSQL.Append(vbCrLf & ", ")
                                txtInsertSQL.Append("[" & tmpDR("ColName") & "]=@par" & tmpDR("ColName"))
                            End If
                            '是關聯舊值的欄位
                        Else
                            If txtInsertSQL.ToString <> String.Empty Then txtInsertSQL.Append(vbCrLf & ", ")
                            txtInsertSQL.Append("[" & tmpDR("ColName") & "]=@par" & tmpDR("ColName"))
                        End If
                    Else
                        If tmpDR("PKFlag") = "1" Then
                            If PKError <> Nothing Then
                                PKError &= vbCrLf
                            End If
                            PKError &= "【" & tmpDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next

                txtSQL.Append("Update " & mParTableName & " Set ")
                txtSQL.Append(txtInsertSQL.ToString & vbCrLf)
                ' Where 1=1 lets every key condition start with And. For example, with key
                ' Code and column Name this builds: Update T Set [Code]=@parCode,
                ' [Name]=@parName Where 1=1 And [Code]=@parOldCode
                txtSQL.Append(" Where 1=1 " & vbCrLf)
                txtSQL.Append(txtColsValueSQL.ToString & vbCrLf)
            Case EnumClass.SqlDMLType.Delete
                txtRelaOldPKCols = ""
                For Each tmpDR In mSchemaDT.Rows
                    ' Only key columns filter a delete. Non-key columns also reach the Else
                    ' branch, but they add no error there.
                    If parDT.Columns.Contains(tmpDR("ColName")) AndAlso tmpDR("PKFlag") = "1" Then
                        '處理是否為主鍵的資訊
                        If txtColsValueSQL.ToString <> String.Empty Then txtColsValueSQL.Append(vbCrLf)
                        txtColsValueSQL.Append(" And [" & tmpDR("ColName") & "]=@parOld" & tmpDR("ColName"))
                    Else
                        If tmpDR("PKFlag") = "1" Then
                            If PKError <> Nothing Then
                                PKError &= vbCrLf
                            End If
                            PKError &= "【" & tmpDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next
                ' When no key condition was built, no Delete text is produced, so a table
                ' without a primary key gives an empty string rather than a delete with no
                ' filter.
                If txtColsValueSQL.ToString <> Nothing Then
                    txtSQL.Append(" Delete From " & mParTableName)
                    txtSQL.Append(" Where 1=1 " & vbCrLf)
                    txtSQL.Append(txtColsValueSQL.ToString & vbCrLf)
                End If
        End Select
        ' The throw comes after building, so a caller never receives statement text that lacks
        ' a key column.
        If PKError <> Nothing Then
            Throw New Exception(PKError)
        End If
        Return txtSQL.ToString
    End Function

    ''' <summary>
    ''' 自動化更新資料作業-SQL參數
    ''' </summary>
    ''' <param name="parDataRow">資料來源-資料列</param>
    ''' <param name="parTableName">指定要變更的資料表</param>
    ''' <param name="parSqlCn">與資料庫的連線</param>
    ''' <returns>ParameterCollection</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQLParamsReady(ByVal parDataRow As DataRow, Optional ByVal parSchemaDT As DataTable = Nothing, Optional parTableName As String = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As ParameterCollection
        ' The schema is fetched only when the caller does not pass one. If no name is given,
        ' the row's table name is used.
        If parSchemaDT Is Nothing Then
            If parTableName & "" = "" Then
                parTableName = parDataRow.Table.TableName
            End If
            parSchemaDT = GetSchemaDT(parTableName, parSqlCn)
        End If

        Dim mParCol As ParameterCollection = New ParameterCollection

        For Each tmpDR As DataRow In parSchemaDT.Rows

            If parDataRow.Table.Columns.Contains(tmpDR("ColName")) Then
                ' One parameter is built for each schema column found in the row, named by the
                ' column and holding the row's current value.
                mParCol.Add(DBSQLTool.GetSqlParameter(tmpDR("ColName"), parDataRow(tmpDR("ColName")), tmpDR("DataType")))
                If tmpDR("PKFlag") = "1" Then
                    Dim oldColName As String = "Old" & tmpDR("ColName")
                    Dim srcColName As String = ""

                    ' The old key value comes from an Old-prefixed column when the row has
                    ' one, otherwise from the current value. For example, with Code="B" and
                    ' OldCode="A" an update renames A to B. Without OldCode, OldCode is "B",
                    ' so the key is only matched and not changed.
                    If parDataRow.Table.Columns.Contains(oldColName) Then
                        srcColName = "Old" & tmpDR("ColName")
                    Else
                        srcColName = tmpDR("ColName")
                    End If

                    mParCol.Add(DBSQLTool.GetSqlParameter(oldColName, parDataRow(srcColName), tmpDR("DataType")))

                End If
            End If
        Next

        Return mParCol
    End Function

End Class
