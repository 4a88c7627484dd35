Imports TALMEBEX.Services.Base.BusinessObjects

Namespace Global.TALMEBEX.Services.Base

    ''' <summary>
    ''' Copies between business objects and data rows by name: a property and a column of the
    ''' same name hold the same value.
    ''' </summary>
    Public Module RowMapper

        ''' <summary>
        ''' Only writable public properties that have a column of the same name are set; other
        ''' properties keep their defaults, and extra columns are ignored. A DBNull cell becomes
        ''' Nothing, which reflection stores in a non-nullable value type as its default
        ''' (Guid.Empty, 0, False).
        ''' </summary>
        Public Function ToObject(Of T As New)(ByVal row As DataRow) As T
            Dim item As New T()
            For Each prop As Reflection.PropertyInfo In GetType(T).GetProperties()
                If prop.CanWrite AndAlso row.Table.Columns.Contains(prop.Name) Then
                    prop.SetValue(item, ConvertValue(row(prop.Name), prop.PropertyType), Nothing)
                End If
            Next
            Return item
        End Function

        ''' <summary>
        ''' Columns are matched by property name, and properties without a column, such as the child
        ''' lists, are skipped; read-only columns are left alone.
        ''' </summary>
        Public Sub ToRow(ByVal item As Object, ByVal row As DataRow)
            For Each prop As Reflection.PropertyInfo In item.GetType().GetProperties()
                Dim column As DataColumn = row.Table.Columns(prop.Name)
                If column IsNot Nothing AndAlso Not column.ReadOnly Then
                    ' A property holding Nothing is written as DBNull.Value; a non-nullable
                    ' default such as Guid.Empty is written as that value, not as NULL.
                    Dim value As Object = If(ConvertValue(prop.GetValue(item, Nothing), column.DataType), DBNull.Value)
                    ' Assigning only real differences keeps an untouched row Unchanged, so
                    ' DataAccess.Save writes only rows whose values actually changed.
                    If Not Object.Equals(row(column), value) Then row(column) = value
                End If
            Next
        End Sub

        ''' <summary>
        ''' The rows of the table, not deleted, whose column holds the value; all rows when
        ''' column is Nothing.
        ''' </summary>
        Public Function RowsWhere(ByVal table As DataTable, Optional ByVal column As String = Nothing, Optional ByVal value As Object = Nothing) As IEnumerable(Of DataRow)
            ' Deleted and detached rows are filtered out before any cell is read, because reading
            ' a deleted row's current value throws. The cell is converted to the type of value
            ' before comparing, so a column holding a Guid compares with a Guid. With value
            ' Nothing, DBNull cells convert to Nothing and match. The query is lazy and scans the
            ' whole table on each enumeration.
            Return table.Rows.Cast(Of DataRow)().Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached AndAlso
                (column Is Nothing OrElse Object.Equals(ConvertValue(row(column), If(value Is Nothing, GetType(Object), value.GetType())), value)))
        End Function

        ''' <summary>
        ''' A missing table (Nothing) yields an empty list instead of an error.
        ''' </summary>
        Public Function LoadList(Of T As New)(ByVal table As DataTable, Optional ByVal column As String = Nothing, Optional ByVal value As Object = Nothing) As ServiceList(Of T)
            Dim list As New ServiceList(Of T)
            If table Is Nothing Then Return list
            For Each row As DataRow In RowsWhere(table, column, value)
                list.Add(ToObject(Of T)(row))
            Next
            Return list
        End Function

        ''' <summary>
        ''' New objects become rows, changed ones update their row, deleted ones delete theirs.
        ''' </summary>
        Public Sub SaveList(Of T As BaseBusinessObject)(ByVal table As DataTable, ByVal items As IEnumerable(Of T), Optional ByVal deleted As IEnumerable(Of T) = Nothing)
            ' isNew wins over isChanged; a changed item whose ID has no row is skipped without
            ' error, and items that are neither new nor changed are not touched.
            For Each item As T In items
                If item.isNew Then
                    Dim row As DataRow = table.NewRow()
                    ToRow(item, row)
                    table.Rows.Add(row)
                ElseIf item.isChanged Then
                    Dim row As DataRow = RowsWhere(table, "ID", item.ID).FirstOrDefault()
                    If row IsNot Nothing Then ToRow(item, row)
                End If
            Next
            If deleted Is Nothing Then Return
            For Each item As T In deleted
                Dim row As DataRow = RowsWhere(table, "ID", item.ID).FirstOrDefault()
                ' Delete on a row that is still Added removes it from the table; on a loaded row
                ' it marks the row for DataAccess.Save's delete pass.
                If row IsNot Nothing Then row.Delete()
            Next
        End Sub

    End Module

End Namespace
