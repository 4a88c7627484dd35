Imports System.Reflection
Imports TALMEBEX.Services.Base

Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    ''' <summary>
    ''' A table whose rows are of the typed row class TRow.
    ''' </summary>
    Public Class ClinicDataTable(Of TRow As DataRow)
        Inherits DataTable

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {builder}, Nothing), DataRow)
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            Return New ClinicDataTable(Of TRow)()
        End Function
    End Class

    ''' <summary>
    ''' A typed row: its properties read and write the columns of the same name.
    ''' </summary>
    Public Class ClinicDataRow
        Inherits DataRow

        Protected Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Protected Function GetValue(Of T)(ByVal column As String) As T
            If IsNull(column) Then Throw New StrongTypingException("The value for column '" & column & "' in table '" & Table.TableName & "' is DBNull.")
            Return CType(ConvertValue(Me(column), GetType(T)), T)
        End Function

        Protected Sub SetValue(ByVal column As String, ByVal value As Object)
            Me(column) = If(ConvertValue(value, Table.Columns(column).DataType), DBNull.Value)
        End Sub

        Protected Function ChildRows(Of T As DataRow)(ByVal relation As String) As T()
            Return GetChildRows(relation).Cast(Of T)().ToArray()
        End Function
    End Class

    ''' <summary>
    ''' A DataSet that fills its tables from the database and saves their changes back.
    ''' </summary>
    Public Class ClinicDataSet
        Inherits DataSet

        ''' <summary>
        ''' The table of that name, created as a typed table of TRow on first use.
        ''' </summary>
        Protected Function Table(Of TRow As DataRow)(ByVal name As String) As ClinicDataTable(Of TRow)
            If Not Tables.Contains(name) Then Tables.Add(New ClinicDataTable(Of TRow)(name))
            Return CType(Tables(name), ClinicDataTable(Of TRow))
        End Function

        Protected Function FillTable(ByVal name As String, ByVal sql As String, ByVal ParamArray nameValues() As Object) As Integer
            If Not Tables.Contains(name) Then Tables.Add(name)
            Return DataAccess.Fill(Tables(name), sql, nameValues)
        End Function

        ''' <summary>
        ''' Relates parent.ID to child.parentColumn as "parent_child", without constraints.
        ''' </summary>
        Protected Sub Relate(ByVal parent As String, ByVal child As String, ByVal childColumn As String)
            Dim name As String = parent & "_" & child
            If Not Relations.Contains(name) Then Relations.Add(name, Tables(parent).Columns("ID"), Tables(child).Columns(childColumn), False)
        End Sub

        ''' <summary>
        ''' The parameters "@name0, @name1, ..." of the values, added to args; NULL when there are none.
        ''' </summary>
        Protected Shared Function ParameterList(ByVal name As String, ByVal values As IEnumerable(Of Object), ByVal args As List(Of Object)) As String
            Dim names As New List(Of String)
            For Each value As Object In values
                names.Add("@" & name & names.Count)
                args.Add(names.Last())
                args.Add(value)
            Next
            Return If(names.Count = 0, "NULL", String.Join(", ", names))
        End Function

        Protected Sub SaveTables(ByVal ParamArray names() As String)
            DataAccess.Save(names.Select(Function(name) Tables(name)).ToArray())
        End Sub
    End Class

End Namespace
