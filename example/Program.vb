' The library's example: saves rows into the table Fruit through AutoUpdateDataToDBSrv.UpdateData,
' against the server that the setting MYDBTOOLS_CONNECTION_STRING points at (README.md), and
' prints the table after each step.
Module Program
    Public Class Fruit
        Public Property Id As Integer
        Public Property Name As String
        Public Property Qty As Decimal
    End Class

    ''' <summary>
    ''' The table is created only when GetSchemaDT finds no columns for Fruit, so later runs keep
    ''' adding to the same table and each Show also lists the rows of earlier runs.
    ''' </summary>
    Sub Main()
        If BaseFun.GetSchemaDT("Fruit").Rows.Count = 0 Then
            Using objCn As SqlClient.SqlConnection = DBSQLTool.GetNewConnection()
                Call New SqlClient.SqlCommand("Create Table Fruit (Id INTEGER PRIMARY KEY, Name NVARCHAR(50), Qty DECIMAL(18,2))", objCn).ExecuteNonQuery()
            End Using
        End If
        Dim objDT As New DataTable
        objDT.Columns.Add("Id", GetType(Integer))
        objDT.Columns.Add("Name", GetType(String))
        objDT.Columns.Add("Qty", GetType(Decimal))
        objDT.Rows.Add(0, "Apple", 3D)
        objDT.Rows.Add(0, "Pear", 4D)
        AutoUpdateDataToDBSrv.UpdateData(objDT, "Fruit", EnumClass.SqlDMLType.Insert)
        Dim objRows As DataRowCollection = Show("Inserted two rows from a DataTable")
        ' Show orders by Id, so the last two rows are taken as the apple and the pear, which holds
        ' while the new rows received the two highest keys.
        Dim intAppleId As Integer = objRows(objRows.Count - 2)("Id")
        Dim intPearId As Integer = objRows(objRows.Count - 1)("Id")

        objDT.Rows.Clear()
        ' The cleared table is reused with one row keyed by the apple's Id, and only Qty changes,
        ' from 3 to 5.
        objDT.Rows.Add(intAppleId, "Apple", 5D)
        AutoUpdateDataToDBSrv.UpdateData(objDT, "Fruit", EnumClass.SqlDMLType.Update)
        Show("Updated the apple's quantity")

        ' Pointing the same row at the pear's key deletes the pear; the delete text the tests
        ' expect matches on the key alone.
        objDT.Rows(0)("Id") = intPearId
        AutoUpdateDataToDBSrv.UpdateData(objDT, "Fruit", EnumClass.SqlDMLType.Delete)
        Show("Deleted the pear")

        ' These entities leave Id at 0, as the DataTable rows did, and the new keys come from the
        ' table's identity column.
        Dim lstFruits As New List(Of Object) From {New Fruit With {.Name = "Plum", .Qty = 6D}, New Fruit With {.Name = "Fig", .Qty = 7D}}
        AutoUpdateDataToDBSrv.UpdateData(lstFruits, "Fruit", EnumClass.SqlDMLType.Insert)
        Show("Inserted a List(Of Object) of two entities")
    End Sub

    Function Show(parTitle As String) As DataRowCollection
        Dim objDT As New DataTable
        Using objCn As SqlClient.SqlConnection = DBSQLTool.GetNewConnection()
            Call New SqlClient.SqlDataAdapter("Select Id, Name, Qty From Fruit Order By Id", objCn).Fill(objDT)
        End Using
        Console.WriteLine(parTitle & ":")
        For Each objRow As DataRow In objDT.Rows
            Console.WriteLine("  " & String.Join(" | ", objRow.ItemArray))
        Next
        Return objDT.Rows
    End Function
End Module
