''' <summary>
''' Tests that need a server, through the SQL Server stand-in started in-process once, on a free
''' port with a fresh SQLite file; each test makes its own tables.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' A Shared field initializer runs before the body of Shared Sub New, so the server is already
    ''' listening and its Port is known when the connection string is built. Port 0 takes a free
    ''' port, and the GUID file name gives every run an empty database.
    ''' </summary>
    Private Shared objServer As New TdsServer(0, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db"))

    Shared Sub New()
        ' Pooling=False makes each GetNewConnection open a new TCP connection, which the server
        ' pairs with its own SQLite connection. Encrypt=False matches a pre-login that offers no
        ' encryption.
        Environment.SetEnvironmentVariable(DBSQLTool.ConnectionStringSetting, "Data Source=127.0.0.1," & objServer.Port & ";User ID=sa;Password=sa;Encrypt=False;Pooling=False")
    End Sub

    Public Class ItemEntity
        ''' <summary>
        ''' Id is nullable so an entity can be built without a key, and
        ''' UpdateEntity_SavesPropertiesAsOneRow expects the table to assign 1.
        ''' </summary>
        Public Property Id As Integer?
        Public Property Name As String
        Public Property Qty As Decimal
    End Class

    ''' <summary>
    ''' Query is also used for DDL and inserts: a statement with no result set fills nothing and
    ''' only runs.
    ''' </summary>
    Private Shared Function Query(parSql As String) As DataTable
        Dim objDT As New DataTable
        Using objCn As SqlClient.SqlConnection = DBSQLTool.GetNewConnection()
            Dim objAdapter As New SqlClient.SqlDataAdapter(parSql, objCn)
            objAdapter.Fill(objDT)
        End Using
        Return objDT
    End Function

    ''' <summary>
    ''' A table with an identity key Id, Name and Qty.
    ''' </summary>
    Private Shared Sub CreateItemTable(parTable As String)
        Query("Create Table " & parTable & " (Id INTEGER PRIMARY KEY, Name NVARCHAR(50), Qty DECIMAL(18,2))")
    End Sub

    ''' <summary>
    ''' The table's rows, each as its values joined by spaces, in key order.
    ''' </summary>
    Private Shared Function Rows(parTable As String) As String()
        ' The expected strings rely on how values read back: Qty 1D shows as 1 and 1.5D as 1.5.
        Return Query("Select * From " & parTable & " Order By 1").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    Private Shared Function ItemTable(parTableName As String, ParamArray parNames As String()) As DataTable
        Dim objDT As New DataTable(parTableName)
        objDT.Columns.Add("Id", GetType(Integer))
        objDT.Columns.Add("Name", GetType(String))
        objDT.Columns.Add("Qty", GetType(Decimal))
        For Each strName As String In parNames
            ' Id 0 is a placeholder: against an identity key the tests expect the database to
            ' assign 1, 2 and so on, in row order.
            objDT.Rows.Add(0, strName, 1.5D)
        Next
        Return objDT
    End Function

    <Fact>
    Public Sub UpdateDataTable_InsertsIntoIdentityTable()
        CreateItemTable("Item")
        AutoUpdateDataToDBSrv.UpdateData(ItemTable("Item", "Apple", "Pear"), "Item", EnumClass.SqlDMLType.Insert)
        Assert.Equal({"1 Apple 1.5", "2 Pear 1.5"}, Rows("Item"))

        ' Without an Id column the insert is still expected to work, and Fig takes the next key,
        ' 3.
        Dim objNoId As DataTable = ItemTable("Item", "Fig")
        objNoId.Columns.Remove("Id")
        AutoUpdateDataToDBSrv.UpdateData(objNoId, "Item", EnumClass.SqlDMLType.Insert)
        Assert.Equal({"1 Apple 1.5", "2 Pear 1.5", "3 Fig 1.5"}, Rows("Item"))
    End Sub

    <Fact>
    Public Sub UpdateDataTable_UpdatesKeyThroughOldColumnAndDeletesByKey()
        Query("Create Table Product (Code NVARCHAR(10) PRIMARY KEY, Name NVARCHAR(50)); Insert Into Product Values ('A', 'Axe'), ('C', 'Cog')")
        Dim objDT As New DataTable
        ' OldCode carries the key value to match and Code the new one, so row A becomes B Bolt
        ' while C is left alone.
        objDT.Columns.Add("Code") : objDT.Columns.Add("Name") : objDT.Columns.Add("OldCode")
        objDT.Rows.Add("B", "Bolt", "A")
        AutoUpdateDataToDBSrv.UpdateData(objDT, "Product", EnumClass.SqlDMLType.Update)
        Assert.Equal({"B Bolt", "C Cog"}, Rows("Product"))

        ' Once OldCode is gone, the delete matches on Code, so setting Code to C removes Cog and
        ' keeps the renamed row.
        objDT.Columns.Remove("OldCode")
        objDT.Rows(0)("Code") = "C"
        AutoUpdateDataToDBSrv.UpdateData(objDT, "Product", EnumClass.SqlDMLType.Delete)
        Assert.Equal({"B Bolt"}, Rows("Product"))
    End Sub

    <Fact>
    Public Sub UpdateDataTable_RefusesMissingKeyColumn()
        CreateItemTable("NoKeyItem")
        Dim objDT As DataTable = ItemTable("NoKeyItem", "Apple")
        objDT.Columns.Remove("Id")
        ' An update that lacks the key column Id is expected to throw a plain Exception whose
        ' message names the column as 【Id】.
        Dim objError As Exception = Assert.Throws(Of Exception)(Sub() AutoUpdateDataToDBSrv.UpdateData(objDT, "NoKeyItem", EnumClass.SqlDMLType.Update))
        Assert.Contains("【Id】", objError.Message)
    End Sub

    <Fact>
    Public Sub UpdateDataSet_SavesEveryNamedTable()
        CreateItemTable("DsFruit")
        CreateItemTable("DsTool")
        Dim objDS As New DataSet
        objDS.Tables.Add(ItemTable("DsFruit", "Apple"))
        objDS.Tables.Add(ItemTable("DsTool", "Saw", "Axe"))
        ' This overload takes no table name: each DataTable's TableName serves as its target
        ' table.
        AutoUpdateDataToDBSrv.UpdateData(objDS, EnumClass.SqlDMLType.Insert)
        Assert.Equal({"1 Apple 1.5"}, Rows("DsFruit"))
        Assert.Equal({"1 Saw 1.5", "2 Axe 1.5"}, Rows("DsTool"))
    End Sub

    <Fact>
    Public Sub UpdateDataSet_FailingTableRollsBackTheTablesBefore()
        CreateItemTable("DsFirst")
        Dim objDS As New DataSet
        objDS.Tables.Add(ItemTable("DsFirst", "Apple", "Pear"))
        objDS.Tables.Add(ItemTable("", "Saw")) ' named Table1 by the DataSet: no such table
        Assert.ThrowsAny(Of Exception)(Sub() AutoUpdateDataToDBSrv.UpdateData(objDS, EnumClass.SqlDMLType.Insert))
        ' The second table fails, and the first table's rows are expected to be undone with it.
        Assert.Empty(Rows("DsFirst"))
    End Sub

    <Fact>
    Public Sub UpdateEntity_SavesPropertiesAsOneRow()
        CreateItemTable("EntityItem")
        Dim objEntity As Object = New ItemEntity With {.Name = "Apple", .Qty = 2.25D}
        ' One entity gives one row, and its unset Id is expected to be assigned 1.
        AutoUpdateDataToDBSrv.UpdateData(objEntity, "EntityItem", EnumClass.SqlDMLType.Insert)
        Assert.Equal({"1 Apple 2.25"}, Rows("EntityItem"))
    End Sub

    <Fact>
    Public Sub UpdateList_SavesEachElementInOrderInOneTransaction()
        Query("Create Table ListItem (Id INTEGER PRIMARY KEY, Name NVARCHAR(50) NOT NULL, Qty DECIMAL(18,2))")
        Dim lstItems As New List(Of Object) From {New ItemEntity With {.Name = "Apple", .Qty = 1D}, New ItemEntity With {.Name = "Pear", .Qty = 2D}}
        AutoUpdateDataToDBSrv.UpdateData(lstItems, "ListItem", EnumClass.SqlDMLType.Insert)
        Assert.Equal({"1 Apple 1", "2 Pear 2"}, Rows("ListItem"))

        ' Fig alone would insert, but the second element's Nothing Name breaks NOT NULL. The
        ' expected SqlException and the unchanged table show that Fig is rolled back with it.
        Dim lstFailing As New List(Of Object) From {New ItemEntity With {.Name = "Fig"}, New ItemEntity With {.Name = Nothing}}
        Assert.Throws(Of SqlClient.SqlException)(Sub() AutoUpdateDataToDBSrv.UpdateData(lstFailing, "ListItem", EnumClass.SqlDMLType.Insert))
        Assert.Equal({"1 Apple 1", "2 Pear 2"}, Rows("ListItem"))
    End Sub

    <Fact>
    Public Sub UpdateData_UsesCallersConnectionAndTransaction()
        CreateItemTable("CallerItem")
        Using objCn As SqlClient.SqlConnection = DBSQLTool.GetNewConnection()
            Dim objTrans As SqlClient.SqlTransaction = objCn.BeginTransaction()
            AutoUpdateDataToDBSrv.UpdateData(ItemTable("CallerItem", "Apple"), "CallerItem", EnumClass.SqlDMLType.Insert, objCn, objTrans)
            ' When the caller's connection and transaction are used, the connection is expected to
            ' stay open and the caller's rollback to undo the insert.
            Assert.Equal(ConnectionState.Open, objCn.State)
            objTrans.Rollback()
        End Using
        Assert.Empty(Rows("CallerItem"))
    End Sub

    <Fact>
    Public Sub GetSchemaDT_FlagsKeysAndIdentityAndRefusesEmptyName()
        Query("Create Table OrderLine (OrderNo INT, LineNo INT, Id INTEGER, Qty INT, PRIMARY KEY (OrderNo, LineNo))")
        ' Both parts of the composite key get PKFlag 1 and no identity flag, and an INTEGER Id
        ' outside the key is not an identity. A lone INTEGER PRIMARY KEY, as in SchemaItem, is
        ' flagged 1.
        Assert.Equal({"OrderNo 1 0", "LineNo 1 0", "Id 0 0", "Qty 0 0"},
                     BaseFun.GetSchemaDT("OrderLine").Rows.Cast(Of DataRow).Select(Function(r) r("ColName") & " " & r("PKFlag") & " " & r("IsIdentityFlag")).ToArray())
        CreateItemTable("SchemaItem")
        Assert.Equal("1", CStr(BaseFun.GetSchemaDT("SchemaItem").Rows(0)("IsIdentityFlag")))
        ' An empty table name is expected to throw rather than give an empty schema.
        Assert.Throws(Of Exception)(Function() BaseFun.GetSchemaDT(""))
    End Sub

    <Fact>
    Public Sub GetSQLTxtReady_BuildsTextFromServerSchema()
        CreateItemTable("TextItem")
        ' A delete matches on the key alone, through a parameter named @parOld plus the column
        ' name, whatever other columns the DataTable has.
        Dim strExpected As String = " Delete From TextItem Where 1=1 " & vbCrLf & " And [Id]=@parOldId" & vbCrLf
        Assert.Equal(strExpected, BaseFun.GetSQLTxtReady(ItemTable("TextItem"), EnumClass.SqlDMLType.Delete, "TextItem"))
        Assert.Equal(strExpected, AutoGenSqlByDT.GetSqlTxtByDataTable(ItemTable("TextItem"), EnumClass.SqlDMLType.Delete, "TextItem"))

        Dim objNoId As DataTable = ItemTable("TextItem")
        objNoId.Columns.Remove("Id")
        Assert.StartsWith(" Insert Into TextItem( [Name]", BaseFun.GetSQLTxtReady(objNoId, EnumClass.SqlDMLType.Insert, "TextItem"))
        Assert.StartsWith(" Insert Into TextItem( [Name]", AutoGenSqlByDT.GetSqlTxtByDataTable(objNoId, EnumClass.SqlDMLType.Insert, "TextItem"))

        Query("Create Table TextNoKey (Id INT, Name NVARCHAR(50), Qty DECIMAL(18,2))")
        ' A table without a primary key gives empty text for an update from both builders.
        Assert.Equal("", BaseFun.GetSQLTxtReady(ItemTable("TextNoKey"), EnumClass.SqlDMLType.Update, "TextNoKey"))
        Assert.Equal("", AutoGenSqlByDT.GetSqlTxtByDataTable(ItemTable("TextNoKey"), EnumClass.SqlDMLType.Update, "TextNoKey"))
    End Sub

    <Fact>
    Public Sub SqlDmlPreparation_SavesOnItsOwnAndReturnsLastIdentity()
        CreateItemTable("PrepItem")
        Dim objPrep As New SqlDmlPreparation With {.DataSource = ItemTable("PrepItem", "Apple", "Pear"), .TableName = "PrepItem", .SetSqlDMLType = EnumClass.SqlDMLType.Insert}
        objPrep.UpdateData()
        Assert.Equal({"1 Apple 1.5", "2 Pear 1.5"}, Rows("PrepItem"))
        ' GetDataIdentityValue is expected to hold the key of the last row inserted, which is
        ' Pear's 2.
        Assert.Equal(2, objPrep.GetDataIdentityValue)

        ' No TableName is set here, so the DataTable's own name, PrepItem, is expected to serve,
        ' and Plum gets 3.
        Dim objUnnamed As New SqlDmlPreparation With {.DataSource = ItemTable("PrepItem", "Plum"), .SetSqlDMLType = EnumClass.SqlDMLType.Insert}
        objUnnamed.UpdateData()
        Assert.Equal({"1 Apple 1.5", "2 Pear 1.5", "3 Plum 1.5"}, Rows("PrepItem"))
    End Sub
End Class
