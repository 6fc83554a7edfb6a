''' <summary>
''' Tests that need no server: statement text and parameters from a supplied schema.
''' </summary>
Public Class SqlTextTests
    ''' <summary>
    ''' Builds an empty DataTable whose columns all have the default String type; the tests use it
    ''' both as row data and as the base of a schema table.
    ''' </summary>
    Private Shared Function NewTable(ParamArray parCols As String()) As DataTable
        Dim objDT As New DataTable
        For Each strCol As String In parCols
            objDT.Columns.Add(strCol)
        Next
        Return objDT
    End Function

    ''' <summary>
    ''' Schema rows as "ColName DataType PKFlag IsIdentityFlag".
    ''' </summary>
    Private Shared Function Schema(ParamArray parRows As String()) As DataTable
        Dim objDT As DataTable = NewTable("ColName", "DataType", "PKFlag", "IsIdentityFlag")
        For Each strRow As String In parRows
            ' Each row is split on single spaces, so a schema entry must be exactly four
            ' space-free tokens; "NVARCHAR(50)" works only because it has no space.
            objDT.Rows.Add(strRow.Split(" "c))
        Next
        Return objDT
    End Function

    Private Shared Function Flat(parText As String) As String
        ' Collapses every run of whitespace to one space, so assertions compare statement text
        ' regardless of line breaks or indentation in the generated SQL.
        Return Text.RegularExpressions.Regex.Replace(parText, "\s+", " ").Trim()
    End Function

    Private Shared Function Prepare(parSource As DataTable, parSchema As DataTable, parKind As EnumClass.SqlDMLType, parTable As String) As SqlDmlPreparation
        Return New SqlDmlPreparation With {.DataSource = parSource, .SchemaDT = parSchema, .SetSqlDMLType = parKind, .TableName = parTable}
    End Function

    <Fact>
    Public Sub SqlDmlPreparation_BuildsTextAndParametersFromSuppliedSchema()
        Dim objItem As DataTable = NewTable("Id", "Name")
        Dim objItemSchema As DataTable = Schema("Id INTEGER 1 1", "Name NVARCHAR(50) 0 0")
        ' Id has identity flag 1, so the expected insert leaves Id out of the column list and
        ' returns the new value through SCOPE_IDENTITY aliased as [Id]; the source table has no
        ' rows because only the text is checked.
        Assert.Equal("Insert Into Item( [Name] ) Values ( @parName ) ; Select SCOPE_IDENTITY() As [Id]",
                     Flat(Prepare(objItem, objItemSchema, EnumClass.SqlDMLType.Insert, "Item").GetSQLTxtReady()))

        Dim objProduct As DataTable = NewTable("Code", "Name")
        objProduct.Rows.Add("B", "Bolt")
        Dim objProductSchema As DataTable = Schema("Code NVARCHAR(10) 1 0", "Name NVARCHAR(50) 0 0")
        Dim objUpdate As SqlDmlPreparation = Prepare(objProduct, objProductSchema, EnumClass.SqlDMLType.Update, "Product")
        ' With Code as the key, the expected update sets every column, the key included, and
        ' filters by @parOldCode; "1=1" lets each key condition begin with And.
        Assert.Equal("Update Product Set [Code]=@parCode , [Name]=@parName Where 1=1 And [Code]=@parOldCode", Flat(objUpdate.GetSQLTxtReady()))
        ' No OldCode column exists, so @parOldCode is expected to repeat the current Code "B"; the
        ' expected order is key, old key, then the other columns.
        Assert.Equal({"@parCode=B", "@parOldCode=B", "@parName=Bolt"},
                     objUpdate.GetSQLParamsReady(objProduct.Rows(0)).Select(Function(p) p.ParameterName & "=" & p.Value).ToArray())
        Assert.Equal("Delete From Product Where 1=1 And [Code]=@parOldCode",
                     Flat(Prepare(objProduct, objProductSchema, EnumClass.SqlDMLType.Delete, "Product").GetSQLTxtReady()))
    End Sub

    <Fact>
    Public Sub SqlDmlPreparation_RefusesDeleteWithoutKeyColumn()
        ' The source lacks the key column Code, and Assert.Throws passes only for exactly
        ' System.Exception, not a subclass.
        Dim objError As Exception = Assert.Throws(Of Exception)(Sub() Prepare(NewTable("Name"), Schema("Code NVARCHAR(10) 1 0", "Name NVARCHAR(50) 0 0"), EnumClass.SqlDMLType.Delete, "Product").GetSQLTxtReady())
        Assert.Contains("【Code】", objError.Message)
    End Sub

    <Fact>
    Public Sub BaseFunGetSQLParamsReady_TakesOldKeyFromOldColumnElseFromKey()
        Dim objSchema As DataTable = Schema("Code NVARCHAR(10) 1 0", "Name NVARCHAR(50) 0 0")
        Dim objRenamed As DataTable = NewTable("Code", "Name", "OldCode")
        ' Simulates renaming the key from A to B, with the prior key held in OldCode.
        objRenamed.Rows.Add("B", "Bolt", "A")
        Dim objPars As ParameterCollection = BaseFun.GetSQLParamsReady(objRenamed.Rows(0), objSchema)
        Assert.Equal({"@parCode=B", "@parOldCode=A", "@parName=Bolt"}, objPars.Select(Function(p) p.ParameterName & "=" & p.Value).ToArray())

        Dim objKept As DataTable = NewTable("Code", "Name")
        objKept.Rows.Add("B", "Bolt")
        ' Single also fails unless exactly one @parOldCode parameter is produced.
        Assert.Equal("B", CStr(BaseFun.GetSQLParamsReady(objKept.Rows(0), objSchema).Single(Function(p) p.ParameterName = "@parOldCode").Value))
    End Sub
End Class
