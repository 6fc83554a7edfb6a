' Stand-in for the maker's MyEntityTools helper library (no registry serves it): only the member
' that MyAutoUpdateDBData calls.
Namespace MyEntityTools
    Public Class EntityToDataTable
        ''' <summary>
        ''' A column per public readable property (Nullable(Of T) as T) and a row per object; an
        ''' enumerable object gives a row per element.
        ''' </summary>
        Public Shared Function EntitiesToDataTable(parEntityObj As Object) As DataTable
            Dim objDT As New DataTable
            Dim lstItems As IEnumerable = If(TypeOf parEntityObj Is IEnumerable AndAlso TypeOf parEntityObj IsNot String, DirectCast(parEntityObj, IEnumerable), {parEntityObj})
            For Each objItem As Object In lstItems
                Dim arrProps = objItem.GetType().GetProperties().Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0).ToArray()
                If objDT.Columns.Count = 0 Then
                    For Each objProp In arrProps
                        objDT.Columns.Add(objProp.Name, If(Nullable.GetUnderlyingType(objProp.PropertyType), objProp.PropertyType))
                    Next
                End If
                objDT.Rows.Add(arrProps.Select(Function(p) If(p.GetValue(objItem), DBNull.Value)).ToArray())
            Next
            Return objDT
        End Function
    End Class
End Namespace
