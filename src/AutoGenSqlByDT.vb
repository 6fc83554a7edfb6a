Imports System.Text
Imports MyDataTableTool
Imports MySqlSrvTool

''' <summary>
''' 自動按照datatable生成sql語法
''' </summary>
''' <remarks></remarks>
Public Class AutoGenSqlByDT


    ''' <summary>
    ''' 生成動態sql文字，這只是檢查欄位，以及生成Sql命令
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parDMLType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫BaseFun內的函數")>
    Public Shared Function GetSQLTxtReady(ByRef parDT As DataTable, ByVal parDMLType As EnumClass.SqlDMLType, ByVal parTableName As String, ByRef parSqlCn As SqlClient.SqlConnection) As String
        ' Appending "" turns a Nothing name into "", so the empty check below also covers Nothing
        ' before falling back to parDT.TableName.
        Dim tmpTableName As String = parTableName & ""
        If tmpTableName = "" Then
            tmpTableName = parDT.TableName
        End If
        If tmpTableName = "" Then
            Throw New Exception("未指定要處理的資料表名稱。")
        End If

        Dim tmpSchemaDT As DataTable
        tmpSchemaDT = GetSchemaDT(tmpTableName, parSqlCn)

        Dim tmpCheckDT As New DataTable
        Dim tmpErrorStr As String = ""
        Dim tmpColList As New System.Text.StringBuilder '所有欄位
        Dim tmpParamList As New System.Text.StringBuilder '所有參數
        Dim tmpSqlTxt As New System.Text.StringBuilder '所有結果

        ' This filter only affects DefaultView, so fieldCount is the number of key columns. The
        ' loops below read tmpSchemaDT.Rows, which still holds every column, key or not.
        tmpSchemaDT.DefaultView.RowFilter = "PKFlag='1'"
        Dim fieldCount As Integer = tmpSchemaDT.DefaultView.Count
        '如果傳入的參數內的資料表並不包含主鍵欄位，仍然可以生成命令
        '只是where條件只用全部字段來處理

        Dim tmpPKNameList(fieldCount - 1) As DataColumn

        Select Case parDMLType
            Case EnumClass.SqlDMLType.Insert
                Dim tmpReturnSqlTxt As String = "" '用於獲取自動生成的主鍵資料，同時回傳到本函數的調用函數

                '開始檢查傳入資料表參數的欄位
                For Each td As DataRow In tmpSchemaDT.Rows
                    If parDT.Columns.Contains(td.Item("ColName")) Then
                        ' The identity column is left out of the insert list. The appended
                        ' SCOPE_IDENTITY() select returns the generated value under the column's
                        ' own name, e.g. "; Select SCOPE_IDENTITY() As [Id]".
                        If td.Item("IsIdentityFlag") = "1" Then
                            '獲取自動生成的主鍵資料
                            tmpReturnSqlTxt = "; Select SCOPE_IDENTITY() As [" & td.Item("ColName") & "] "
                        Else
                            ' The separator is added only once the list is not empty, so columns A
                            ' and B give "[A]" & vbCrLf & ", [B]" with no leading comma.
                            If tmpColList.ToString <> String.Empty Then tmpColList.Append(vbCrLf & ", ")
                            tmpColList.Append("[" & td.Item("ColName") & "]")

                            If tmpParamList.ToString <> String.Empty Then tmpParamList.Append(vbCrLf & ", ")
                            ' Parameter names are "@par" plus the column name, e.g. Qty gives
                            ' @parQty. The caller must create parameters with exactly these names.
                            tmpParamList.Append("@par" & td.Item("ColName"))
                        End If
                        tmpCheckDT.Columns.Add(MyDataTableTool.DataColumnTool.GetNewDataColumnObj(td.Item("ColName"), parDT.Columns.Item(td.Item("ColName")).DataType))
                    Else
                        If td.Item("PKFlag") = "1" Then
                            If tmpErrorStr <> Nothing Then tmpErrorStr &= vbCrLf
                            tmpErrorStr &= "【" & td.Item("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next

                tmpSqlTxt.Append(" Insert Into " & tmpTableName & "( ")
                tmpSqlTxt.Append(tmpColList.ToString & vbCrLf)
                tmpSqlTxt.Append(" ) Values ( " & vbCrLf)
                tmpSqlTxt.Append(tmpParamList.ToString & vbCrLf)
                tmpSqlTxt.Append(" ) " & vbCrLf)
                tmpSqlTxt.Append(tmpReturnSqlTxt & vbCrLf)

            Case EnumClass.SqlDMLType.Update
                Dim tmpReturnSqlTxt As String = ""

                '開始檢查傳入資料表參數的欄位
                For Each td As DataRow In tmpSchemaDT.Rows
                    If parDT.Columns.Contains(td.Item("ColName")) Then
                        If td.Item("PKFlag") = "1" Then
                            ' An identity key only goes into the Where part as @parOld. A
                            ' non-identity key also goes into Set as @par, so the key value can
                            ' change. For key Id, the caller supplies both @parId (new) and
                            ' @parOldId (current).
                            If td.Item("IsIdentityFlag") = "1" Then
                                If tmpParamList.ToString <> String.Empty Then tmpParamList.Append(vbCrLf)
                                tmpParamList.Append(" And [" & td.Item("ColName") & "]=@parOld" & td.Item("ColName"))
                            Else
                                If tmpParamList.ToString <> String.Empty Then tmpParamList.Append(vbCrLf)
                                tmpParamList.Append(" And [" & td.Item("ColName") & "]=@parOld" & td.Item("ColName"))

                                If tmpColList.ToString <> String.Empty Then tmpColList.Append(vbCrLf & ", ")
                                tmpColList.Append("[" & td.Item("ColName") & "]=@par" & td.Item("ColName"))
                            End If
                        Else
                            If tmpColList.ToString <> String.Empty Then tmpColList.Append(vbCrLf & ", ")
                            tmpColList.Append("[" & td.Item("ColName") & "]=@par" & td.Item("ColName"))
                        End If
                    Else
                        If td.Item("PKFlag") = "1" Then
                            If tmpErrorStr <> Nothing Then tmpErrorStr &= vbCrLf
                            tmpErrorStr &= "【" & td.Item("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next

                tmpSqlTxt.Append("Update " & tmpTableName & " Set ")
                tmpSqlTxt.Append(tmpColList.ToString & vbCrLf)
                ' Where 1=1 lets every key condition start with " And" without a first-item check.
                tmpSqlTxt.Append(" Where 1=1 " & vbCrLf)
                tmpSqlTxt.Append(tmpParamList.ToString & vbCrLf)

            Case EnumClass.SqlDMLType.Delete
                Dim tmpReturnSqlTxt As String = ""

                '開始檢查傳入資料表參數的欄位
                For Each td As DataRow In tmpSchemaDT.Rows
                    ' Delete only matches on key columns. Other columns in parDT are ignored.
                    If parDT.Columns.Contains(td.Item("ColName")) AndAlso td.Item("PKFlag") = "1" Then
                        If tmpParamList.ToString <> String.Empty Then tmpParamList.Append(vbCrLf)
                        tmpParamList.Append(" And [" & td.Item("ColName") & "]=@parOld" & td.Item("ColName"))
                    Else
                        If td.Item("PKFlag") = "1" Then
                            If tmpErrorStr <> Nothing Then tmpErrorStr &= vbCrLf
                            tmpErrorStr &= "【" & td.Item("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next
                ' An empty string equals Nothing in VB, so the Delete text is only built when at
                ' least one key condition was added. Otherwise the result is an empty string.
                If tmpParamList.ToString <> Nothing Then
                    tmpSqlTxt.Append(" Delete From " & tmpTableName)
                    tmpSqlTxt.Append(" Where 1=1 " & vbCrLf)
                    tmpSqlTxt.Append(tmpParamList.ToString & vbCrLf)
                End If

        End Select

        '有錯誤，拋出
        If tmpErrorStr <> Nothing Then
            ' Missing key columns are collected across the whole loop and thrown together, one per
            ' line, so the caller sees every missing key at once.
            Throw New Exception(tmpErrorStr)
        End If
        Return tmpSqlTxt.ToString
    End Function

    ''' <summary>
    ''' 生成動態sql文字，【注意】：它只生成Sql語法，並不執行，請注意
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parSqlDMLType"></param>
    ''' <param name="parTableName"></param>
    ''' <param name="parNewDT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫BaseFun內的函數")>
    Public Shared Function GetSqlTxtByDataTable(ByRef parDT As DataTable, Optional ByVal parSqlDMLType As EnumClass.SqlDMLType = EnumClass.SqlDMLType.Insert, Optional ByVal parTableName As String = Nothing, Optional ByRef parNewDT As DataTable = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As String
        Dim tmpTableName As String = parTableName & ""
        If tmpTableName = "" Then
            tmpTableName = parDT.TableName
        End If
        If tmpTableName = "" Then
            Throw New Exception("並未指定DataTable名稱。")
        End If

        Dim newSqlTxt As String = GetSQLTxtReady(parDT, parSqlDMLType, tmpTableName, parSqlCn)

        Return newSqlTxt
    End Function


    ''' <summary>
    ''' 查詢資料庫表結構
    ''' </summary>
    ''' <param name="parTableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫BaseFun內的函數")>
    Private Shared Function GetSchemaDT(ByVal parTableName As String, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing) As DataTable
        ' The rows are read by ColName, PKFlag and IsIdentityFlag, and both flags are compared
        ' with the string "1".
        Dim tmpDT As DataTable = MSSQLFun.GetAllTableColsDT(parTableName, parSqlCn:=parSqlCn)
        Return tmpDT
    End Function

End Class
