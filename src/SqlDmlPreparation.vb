' Builds parameterized Insert, Update or Delete text for one table from a column schema and the
' columns present in a source DataTable, then runs that text once per source row. GetSQLTxtReady
' loads the schema when none was given, checks that key columns are present, and records in
' bolIdentityFlag whether an Insert should read back SCOPE_IDENTITY. UpdateData depends on that
' flag: it builds the text first, then for each row gets values plus Old-prefixed key values from
' GetSQLParamsReady, and either executes the command or stores the returned identity. Callers set
' the write-only properties before calling UpdateData.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDataTableTool
''' <summary>
''' Mase Object物件請求的SQL語法與參數
''' </summary>
''' <remarks></remarks>
Public Class SqlDmlPreparation
    '-----------參數區-----------
    Dim objSourceDT As DataTable
    ''' <summary>
    ''' Schema rows are read through their ColName, DataType, PKFlag and IsIdentityFlag fields, and
    ''' both flags count as set only when they equal "1".
    ''' </summary>
    Dim objSchemaDT As DataTable
    Dim enmSqlDMLType As EnumClass.SqlDMLType
    Dim strTableName As String
    Dim objSqlCn As SqlConnection
    Dim objSqlTrans As SqlTransaction
    ''' <summary>
    ''' Holds the scalar returned by the identity Insert; with several source rows each row
    ''' overwrites it, so only the last row's value remains, and it stays 0 until such an Insert
    ''' runs.
    ''' </summary>
    Dim intDataIdentityValue As Integer

    Dim bolIdentityFlag As Boolean = False 'Identity參數不同於正規參數，所以會再多進行判斷。若有此欄位，則會指定為True，以便產生完整的SQL語法

    '-------------------------



    '-----------屬性區-----------
    ''' <summary>
    ''' 設定要執行的DML種類
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property SetSqlDMLType() As EnumClass.SqlDMLType
        Set(ByVal value As EnumClass.SqlDMLType)
            enmSqlDMLType = value
        End Set
    End Property

    ''' <summary>
    ''' 設定資料來源資料表
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DataSource() As DataTable
        Set(ByVal value As DataTable)
            objSourceDT = value
        End Set
    End Property

    ''' <summary>
    ''' 設定資料表名稱
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property TableName() As String
        Set(ByVal value As String)
            strTableName = value
        End Set
    End Property

    ''' <summary>
    ''' 設定SQL連線
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property SqlCn() As SqlConnection
        Set(ByVal value As SqlConnection)
            objSqlCn = value
        End Set
    End Property

    ''' <summary>
    ''' 設定SQLtransaction連線
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property SqlTrans() As SqlTransaction
        Set(ByVal value As SqlTransaction)
            objSqlTrans = value
        End Set
    End Property

    ''' <summary>
    ''' 設定已知的資料表結構(用來讀取資料)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property SchemaDT() As DataTable
        Set(ByVal value As DataTable)
            objSchemaDT = value
        End Set
    End Property

    ''' <summary>
    ''' 取得新增資料後資料庫產生的Identity值
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property GetDataIdentityValue As Object
        Get
            ' Boxed as Object, so before any identity Insert callers get 0 rather than Nothing.
            Return intDataIdentityValue
        End Get
    End Property
    '-------------------------

    '-------------函數區-----------
    ''' <summary>
    ''' 檢查是否已讀取schema，若無則進行讀取
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetSchemaDT()
        ' The local variable shadows the field, and the resolved name is written back at the end
        ' so the SQL text and later checks use it. Example: with TableName unset and the source
        ' table named Orders, the name becomes Orders.
        Dim strTableName As String = Me.strTableName
        If strTableName = "" Then
            strTableName = objSourceDT.TableName
        End If
        If strTableName = "" Then
            Throw New Exception("未指定要處理的資料表名稱。")
        End If
        Me.strTableName = strTableName
        ' This runs only while objSchemaDT is Nothing, so a schema supplied through SchemaDT skips
        ' both this load and the table name fallback above.
        objSchemaDT = MySqlSrvTool.MSSQLFun.GetAllTableColsDT(strTableName)
    End Sub
    ''' <summary>
    ''' 傳入欄位資料，可以重新輸出一個新的欄位資料
    ''' </summary>
    ''' <param name="parDataRow"></param>
    ''' <remarks></remarks>
    Public Function GetSQLParamsReady(ByVal parDataRow As DataRow) As ParameterCollection
        Dim ObjReturnPars As New ParameterCollection
        ' objSchemaDT must already be filled, either through SchemaDT or by an earlier
        ' GetSQLTxtReady call, because this method does not load it.
        For Each itmDR As DataRow In objSchemaDT.Rows
            If parDataRow.Table.Columns.Contains(itmDR("ColName")) Then
                ObjReturnPars.Add(DBSQLTool.GetSqlParameter(itmDR("ColName"), parDataRow.Item(itmDR("ColName")), itmDR("DataType")))
                If itmDR("PKFlag") = "1" Then
                    ' Each key column gets a second value named Old plus the column name. It comes
                    ' from an Old-prefixed source column when there is one, and otherwise from the
                    ' current value. Example: key Code with source columns Code=B and OldCode=A
                    ' gives Code=B and OldCode=A, which lets an Update change the key; without
                    ' OldCode, both are B.
                    Dim strParName As String = "Old" & itmDR("ColName")

                    Dim strChkColumnName As String = ""
                    If parDataRow.Table.Columns.Contains(strParName) Then
                        strChkColumnName = "Old" & itmDR("ColName")
                    Else
                        strChkColumnName = itmDR("ColName")
                    End If
                    ObjReturnPars.Add(DBSQLTool.GetSqlParameter(strParName, parDataRow.Item(strChkColumnName), itmDR("DataType")))
                End If
            End If
        Next
        Return ObjReturnPars
    End Function
    ''' <summary>
    ''' 取得商業功能唯讀寫的SQL語法
    ''' </summary>
    ''' <returns>傳回Sql命令字串</returns>
    ''' <remarks></remarks>
    Public Function GetSQLTxtReady() As String
        Dim strCheckText As String = ""
        Dim sbDataCols As New StringBuilder
        Dim sbParamCols As New StringBuilder
        Dim sbReturnSqlTxt As New StringBuilder


        If objSchemaDT Is Nothing Then
            GetSchemaDT()
        End If
        ' When the schema came through SchemaDT and TableName was never set, the name is still
        ' empty at this point, and this check stops the build.
        If String.IsNullOrEmpty(strTableName) Then
            strCheckText = "沒有指定資料表名稱，無法產生存檔語法。"
        ElseIf objSchemaDT.Rows.Count = 0 Then
            strCheckText &= "找不到資料庫綱要，無法產生存檔語法。"
        End If

        If strCheckText <> "" Then
            Throw New Exception(strCheckText)
        End If

        ' This is reset on every build, so a reused object does not carry the identity path over
        ' from an earlier Insert.
        bolIdentityFlag = False
        ' A DML type other than Insert, Update or Delete matches no case, so an empty string is
        ' returned without error.
        Select Case enmSqlDMLType
            Case EnumClass.SqlDMLType.Insert
                Dim strValue As String = ""
                For Each itmDR As DataRow In objSchemaDT.Rows
                    If objSourceDT.Columns.Contains(itmDR("ColName")) Then
                        '要取得資料庫的Identity值，因此迴圈執行時會檢查Identity欄位，然後組合SQL語法
                        If itmDR("IsIdentityFlag") = "1" Then
                            ' The identity column is left out of the column and value lists and is
                            ' read back by a second statement instead. This happens only when the
                            ' source table carries the identity column. Example: schema ID
                            ' (identity) and Name, both present in the source, gives Insert Into
                            ' T( [Name] ) Values ( @parName ) ; Select SCOPE_IDENTITY() As [ID].
                            strValue = "; Select SCOPE_IDENTITY() As [" & itmDR("ColName") & "] "
                            bolIdentityFlag = True
                        Else
                            If sbDataCols.ToString <> String.Empty Then
                                sbDataCols.Append(vbNewLine & ", ")
                            End If
                            sbDataCols.Append("[" & itmDR("ColName") & "]")
                            If sbParamCols.ToString <> String.Empty Then
                                sbParamCols.Append(vbNewLine & ", ")
                            End If
                            sbParamCols.Append("@par" & itmDR("ColName"))
                        End If
                    Else
                        ' Every key column missing from the source, but an identity key that the
                        ' database generates, is collected into one message, which is thrown after
                        ' the loop.
                        If itmDR("PKFlag") = "1" AndAlso itmDR("IsIdentityFlag") <> "1" Then
                            ' In Visual Basic a String compared with Nothing is compared with an
                            ' empty string, so this only tests whether a message is already
                            ' present.
                            If strCheckText <> Nothing Then
                                strCheckText &= vbNewLine
                            End If
                            strCheckText &= "【" & itmDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next
                ' If no insertable column remains, for example when the source holds only the
                ' identity column, this problem text joins any key messages and is thrown below.
                If sbDataCols.ToString = "" Or sbParamCols.ToString = "" Then
                    strCheckText &= "讀取新增語法有問題。"
                Else
                    sbReturnSqlTxt.Append(" Insert Into " & strTableName & "( ")
                    sbReturnSqlTxt.Append(sbDataCols.ToString & vbNewLine)
                    sbReturnSqlTxt.Append(" ) Values ( " & vbNewLine)
                    sbReturnSqlTxt.Append(sbParamCols.ToString & vbNewLine)
                    sbReturnSqlTxt.Append(" ) " & vbNewLine)

                    sbReturnSqlTxt.Append(strValue & vbNewLine)
                End If
            Case EnumClass.SqlDMLType.Update
                For Each itmDR As DataRow In objSchemaDT.Rows
                    If objSourceDT.Columns.Contains(itmDR("ColName")) Then
                        '在Update的主鍵包含於資料欄位時，須組合查詢條件與更新的語法
                        If itmDR("PKFlag") = "1" Then
                            ' Every key goes into the Where clause, matched against its Old value.
                            ' An identity key is only matched, while other keys are also set to
                            ' their new values, which lets such a key change in place. Example:
                            ' identity key ID, key Code and column Name give Set [Code]=@parCode,
                            ' [Name]=@parName Where 1=1 And [ID]=@parOldID And [Code]=@parOldCode.
                            If itmDR("IsIdentityFlag") = "1" Then
                                If sbParamCols.ToString <> String.Empty Then
                                    sbParamCols.Append(vbNewLine)
                                End If
                                sbParamCols.Append(" And [" & itmDR("ColName") & "]=@parOld" & itmDR("ColName"))
                            Else
                                If sbParamCols.ToString <> String.Empty Then
                                    sbParamCols.Append(vbNewLine)
                                End If
                                sbParamCols.Append(" And [" & itmDR("ColName") & "]=@parOld" & itmDR("ColName"))
                                If sbDataCols.ToString <> String.Empty Then
                                    sbDataCols.Append(vbNewLine & ", ")
                                End If
                                sbDataCols.Append("[" & itmDR("ColName") & "]=@par" & itmDR("ColName"))
                            End If

                        Else
                            If sbDataCols.ToString <> String.Empty Then
                                sbDataCols.Append(vbNewLine & ", ")
                            End If
                            sbDataCols.Append("[" & itmDR("ColName") & "]=@par" & itmDR("ColName"))
                        End If
                    Else
                        If itmDR("PKFlag") = "1" Then
                            If strCheckText <> Nothing Then
                                strCheckText &= vbNewLine
                            End If
                            strCheckText &= "【" & itmDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"
                        End If
                    End If
                Next
                ' An empty Where part means no key column is in the source. An empty Set part
                ' occurs, for example, when the source holds only an identity key.
                If sbDataCols.ToString = "" Or sbParamCols.ToString = "" Then
                    strCheckText &= "讀取更新語法有問題。"
                Else
                    sbReturnSqlTxt.Append("Update " + strTableName + " Set ")
                    sbReturnSqlTxt.Append(sbDataCols.ToString & vbNewLine)
                    ' Where 1=1 lets every key condition start with And, so the first condition
                    ' needs no special case.
                    sbReturnSqlTxt.Append(" Where 1=1 " & vbNewLine)
                    sbReturnSqlTxt.Append(sbParamCols.ToString & vbNewLine)
                End If

            Case EnumClass.SqlDMLType.Delete
                For Each itmDR As DataRow In objSchemaDT.Rows

                    ' Delete uses only key columns, each matched against its Old value; non-key
                    ' columns in the source are ignored.
                    If objSourceDT.Columns.Contains(itmDR("ColName")) AndAlso itmDR("PKFlag") = "1" Then
                        If sbParamCols.ToString <> String.Empty Then
                            sbParamCols.Append(vbNewLine)
                        End If
                        sbParamCols.Append(" And [" & itmDR("ColName") & "]=@parOld" & itmDR("ColName"))
                    ElseIf itmDR("PKFlag") = "1" Then

                        If strCheckText <> Nothing Then
                            strCheckText &= vbNewLine
                        End If
                        strCheckText &= "【" & itmDR("ColName") & "】為主鍵欄位，輸入資料中未包含相關資訊。"

                    End If
                Next
                If sbParamCols.ToString <> Nothing Then
                    sbReturnSqlTxt.Append(" Delete From " + strTableName)
                    sbReturnSqlTxt.Append(" Where 1=1 " & vbNewLine)
                    sbReturnSqlTxt.Append(sbParamCols.ToString & vbNewLine)
                Else
                    strCheckText &= "讀取刪除語法有問題。"
                End If
        End Select
        ' Missing-key messages are thrown here even when text was built, so a statement with an
        ' incomplete key is never returned.
        If strCheckText <> Nothing Then
            Throw New Exception(strCheckText)
        End If
        Return sbReturnSqlTxt.ToString()
    End Function

    ''' <summary>
    ''' 進行資料更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateData()
        ' The text is built once before the loop, and the same text runs for every row. Building
        ' it first also sets bolIdentityFlag, which chooses the call used below.
        Dim strSqlTxt As String = GetSQLTxtReady()
        Dim bolAutoClose As Boolean = False
        ' When this returns True, this method owns the connection and transaction: it commits once
        ' every row went through, and closes and disposes them in Finally.
        bolAutoClose = DBSQLTool.CheckConnection(objSqlTrans, objSqlCn)
        Try
            For Each ObjDR As DataRow In objSourceDT.Rows
                Dim objInputPars As ParameterCollection = GetSQLParamsReady(ObjDR)
                If bolIdentityFlag = True Then
                    ' On the identity path the text ends with Select SCOPE_IDENTITY(), and the
                    ' value GetDBVal returns is kept in intDataIdentityValue.
                    intDataIdentityValue = DBSQLTool.GetDBVal(strSqlTxt, objInputPars, objSqlCn, objSqlTrans)
                Else
                    DBSQLTool.GetDBExec(strSqlTxt, objInputPars, objSqlCn, objSqlTrans)
                End If
            Next
            ' Commit happens only after every row has succeeded. On an exception, an owned
            ' transaction is disposed uncommitted, which in ADO.NET rolls it back. A transaction
            ' passed in by the caller is left for the caller to commit.
            If bolAutoClose Then objSqlTrans.Commit()
        Catch ex As Exception
            Throw ex
        Finally
            If bolAutoClose Then
                objSqlCn.Close()
                objSqlCn.Dispose()
                objSqlTrans.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 強制進行物件釋放
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose()
        ' Disposes the source and schema tables, including ones the caller passed in, so they
        ' should not be used afterwards. The connection and transaction are not touched here.
        If objSourceDT IsNot Nothing Then
            objSourceDT.Dispose()
        End If
        If objSchemaDT IsNot Nothing Then
            objSchemaDT.Dispose()
        End If
    End Sub
    '-------------------------
End Class
