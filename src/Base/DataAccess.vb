Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization

Namespace Global.TALMEBEX.Services.Base

    ''' <summary>
    ''' Provider-neutral database access: the connection string "ClinicServices" and its
    ''' providerName come from the configuration, the factory from DbProviderFactories. Values
    ''' are passed as pairs of parameter name and value.
    ''' </summary>
    Public Module DataAccess
        ''' <summary>
        ''' Looked up by name in the configuration's connection strings; the same entry supplies
        ''' both the connection string and the provider name.
        ''' </summary>
        Public Const ConnectionName As String = "ClinicServices"

        ''' <summary>
        ''' Read from the configuration on every access and never cached, so each opened connection
        ''' sees the current entry.
        ''' </summary>
        Private ReadOnly Property Settings As ConnectionStringSettings
            Get
                Return ConfigurationManager.ConnectionStrings(ConnectionName)
            End Get
        End Property

        ''' <summary>
        ''' Resolved again on each use from the configured provider name;
        ''' DbProviderFactories.GetFactory throws when that provider is not registered.
        ''' </summary>
        Private ReadOnly Property Factory As DbProviderFactory
            Get
                Return DbProviderFactories.GetFactory(Settings.ProviderName)
            End Get
        End Property

        ''' <summary>
        ''' Returns an already opened connection that the caller owns and must dispose; Execute,
        ''' Scalar, Fill and Save each hold theirs in a Using block.
        ''' </summary>
        Public Function OpenConnection() As DbConnection
            Dim connection As DbConnection = Factory.CreateConnection()
            connection.ConnectionString = Settings.ConnectionString
            connection.Open()
            Return connection
        End Function

        Public Function CreateCommand(ByVal connection As DbConnection, ByVal sql As String, ByVal nameValues() As Object) As DbCommand
            Dim command As DbCommand = connection.CreateCommand()
            command.CommandText = sql
            For i As Integer = 0 To nameValues.Length - 2 Step 2
                Dim parameter As DbParameter = command.CreateParameter()
                parameter.ParameterName = CStr(nameValues(i))
                ' A Nothing value is sent as DBNull.Value so that the provider writes SQL NULL.
                parameter.Value = If(nameValues(i + 1), DBNull.Value)
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

        Public Function Execute(ByVal sql As String, ByVal ParamArray nameValues() As Object) As Integer
            ' The Using block disposes the command, then the connection, even when the statement
            ' throws.
            Using connection As DbConnection = OpenConnection(), command As DbCommand = CreateCommand(connection, sql, nameValues)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray nameValues() As Object) As Object
            Using connection As DbConnection = OpenConnection(), command As DbCommand = CreateCommand(connection, sql, nameValues)
                ' ExecuteScalar yields Nothing when there is no row and DBNull when the first
                ' column is NULL; both reach the caller as Nothing.
                Dim value As Object = command.ExecuteScalar()
                Return If(IsDBNull(value), Nothing, value)
            End Using
        End Function

        Public Function Fill(ByVal table As DataTable, ByVal sql As String, ByVal ParamArray nameValues() As Object) As Integer
            ' The connection is opened here, so Fill leaves it open and the Using block closes it;
            ' the count is the number of rows added or refreshed in the table.
            Using connection As DbConnection = OpenConnection(), adapter As DbDataAdapter = Factory.CreateDataAdapter()
                adapter.SelectCommand = CreateCommand(connection, sql, nameValues)
                Return adapter.Fill(table)
            End Using
        End Function

        ''' <summary>
        ''' Writes the tables' changes in one transaction: new and changed rows in the order
        ''' given (parents first), deleted rows in the reverse order. An update or delete whose
        ''' row changed or vanished in the database raises DBConcurrencyException.
        ''' </summary>
        Public Sub Save(ByVal ParamArray tables() As DataTable)
            ' Every command runs on one connection and one transaction; if any Update throws,
            ' Commit is never reached, and disposing the uncommitted transaction rolls back all
            ' the tables.
            Using connection As DbConnection = OpenConnection(), transaction As DbTransaction = connection.BeginTransaction()
                Dim adapters As New Dictionary(Of DataTable, DbDataAdapter)
                For Each table As DataTable In tables
                    Dim adapter As DbDataAdapter = Factory.CreateDataAdapter()
                    ' This SELECT is needed only so the command builder can read the schema; the
                    ' table name is concatenated, so each DataTable's TableName must be the
                    ' database table's name.
                    adapter.SelectCommand = CreateCommand(connection, "SELECT * FROM " & table.TableName, New Object() {})
                    adapter.SelectCommand.Transaction = transaction
                    Dim builder As DbCommandBuilder = Factory.CreateCommandBuilder()
                    builder.DataAdapter = adapter
                    adapter.InsertCommand = builder.GetInsertCommand(True)
                    adapter.UpdateCommand = builder.GetUpdateCommand(True)
                    adapter.DeleteCommand = builder.GetDeleteCommand(True)
                    ' Each generated command is tied to the transaction, because a command on a
                    ' connection with an open transaction must carry that transaction.
                    For Each command As DbCommand In New DbCommand() {adapter.InsertCommand, adapter.UpdateCommand, adapter.DeleteCommand}
                        command.Transaction = transaction
                    Next
                    ' The adapter is kept per table so that the delete pass below reuses the same
                    ' commands.
                    adapters.Add(table, adapter)
                    ' Select("", "", state) returns only added and modified rows; deleted rows
                    ' wait for the second pass so children go before their parents. Example:
                    ' Save(BenefitFamily, FamilyMember) inserts families, then members.
                    adapter.Update(table.Select("", "", DataViewRowState.Added Or DataViewRowState.ModifiedCurrent))
                Next
                ' The reverse pass deletes children first: for the same call, members are deleted
                ' before families.
                For Each table As DataTable In tables.Reverse()
                    adapters(table).Update(table.Select("", "", DataViewRowState.Deleted))
                Next
                transaction.Commit()
            End Using
        End Sub

        ''' <summary>
        ''' Converts a database or wire value to the given type; DBNull and Nothing become Nothing.
        ''' </summary>
        Public Function ConvertValue(ByVal value As Object, ByVal type As Type) As Object
            ' Nothing and DBNull both become Nothing, so callers need only one test for absent
            ' values.
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            ' A Nullable target converts to its underlying type: Guid? becomes Guid, and plain
            ' types stay as they are.
            Dim target As Type = If(Nullable.GetUnderlyingType(type), type)
            ' A value already of the target type is returned untouched; a target of Object
            ' therefore passes any non-null value through.
            If target.IsInstanceOfType(value) Then Return value
            If target Is GetType(Guid) Then
                ' A Byte() must hold 16 bytes for the Guid constructor; any other value is parsed
                ' from its text.
                Return If(TypeOf value Is Byte(), New Guid(CType(value, Byte())), New Guid(value.ToString()))
            ElseIf target Is GetType(DateTimeOffset) Then
                ' The DateTimeOffset constructor takes the offset from the DateTime's Kind, so
                ' Local and Unspecified values get the local offset.
                If TypeOf value Is DateTime Then Return New DateTimeOffset(CDate(value))
                Return DateTimeOffset.Parse(value.ToString(), CultureInfo.InvariantCulture)
            ElseIf TypeOf value Is DateTimeOffset Then
                ' Leaving a DateTimeOffset goes through its local clock time: converted to
                ' DateTime, the offset is dropped after shifting to local time.
                Return Convert.ChangeType(CType(value, DateTimeOffset).LocalDateTime, target, CultureInfo.InvariantCulture)
            End If
            ' Everything else converts with invariant culture: Int32 5 to Int64 gives 5L, and
            ' "1.5" to Double gives 1.5. There is no conversion, bad text, or overflow throws.
            Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
