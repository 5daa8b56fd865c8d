''' <summary>
''' Data tables in the shape the AJAX handlers serialize for their lists.
''' </summary>
Public NotInheritable Class JSONHelper

    ''' <summary>
    ''' One entry, "rows": a list with a name-to-value map per row of pTable (DBNull as Nothing), so
    ''' the handlers' serializing of each entry gives {"Key":"rows","Value":[{...},...]}.
    ''' </summary>
    Public Shared Function DataTableToJson(ByVal pTable As DataTable) As Dictionary(Of String, Object)
        Dim lo_Rows As New List(Of Dictionary(Of String, Object))
        For Each lo_Row As DataRow In pTable.Rows
            Dim lo_Values As New Dictionary(Of String, Object)
            For Each lo_Col As DataColumn In pTable.Columns
                lo_Values.Add(lo_Col.ColumnName, If(IsDBNull(lo_Row(lo_Col)), Nothing, lo_Row(lo_Col)))
            Next
            lo_Rows.Add(lo_Values)
        Next
        Return New Dictionary(Of String, Object) From {{"rows", lo_Rows}}
    End Function

End Class
