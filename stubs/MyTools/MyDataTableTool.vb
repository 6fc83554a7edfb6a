' Stand-in for the maker's MyDataTableTool helper library (no registry serves it): only the
' member that MyAutoUpdateDBData calls.
Namespace MyDataTableTool
    Public Class DataColumnTool
        ''' <summary>
        ''' A new DataColumn of the given name and type.
        ''' </summary>
        Public Shared Function GetNewDataColumnObj(parColName As String, parDataType As Type) As DataColumn
            Return New DataColumn(parColName, parDataType)
        End Function
    End Class
End Namespace
