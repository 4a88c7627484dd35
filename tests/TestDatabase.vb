Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test class derives from this: a fresh database built from the shipped schema, and a
''' session that the session table holds.
''' </summary>
Public MustInherit Class TestDatabase
    ''' <summary>
    ''' The constructor stores this id in ActiveSession before any test runs, so every service call
    ''' in a test passes a session the table holds.
    ''' </summary>
    Protected ReadOnly SessionId As Guid = Guid.NewGuid()
    Protected ReadOnly Service As New ClinicServicesDataService()

    Protected Sub New()
        ' Each test instance gets its own folder as DataDirectory, set before the schema runs.
        ' Because this setting is process-wide, the assembly attribute runs tests one at a time.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "clinic-tests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        ' The schema is found by walking four levels up from the test output folder to
        ' src/App_Data.
        Dim schema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "App_Data", "ClinicServices.sql")
        DataAccess.Execute(File.ReadAllText(schema))
        DataAccess.Execute("INSERT INTO ActiveSession (ID) VALUES (@ID)", "@ID", SessionId)
    End Sub

    ''' <summary>
    ''' Inserts one row: Insert("FI", "ID", id, "FI_Nr", "100", ...).
    ''' </summary>
    Protected Shared Sub Insert(ByVal table As String, ByVal ParamArray columnValues() As Object)
        ' columnValues alternates column names and values, and each value is bound as "@" plus its
        ' column name. For example, ("ID", id, "FI_Nr", "100") gives INSERT INTO FI (ID, FI_Nr)
        ' VALUES (@ID, @FI_Nr). A trailing unpaired item is ignored.
        Dim columns As New List(Of String)
        Dim args As New List(Of Object)
        For i As Integer = 0 To columnValues.Length - 2 Step 2
            columns.Add(CStr(columnValues(i)))
            args.Add("@" & CStr(columnValues(i)))
            args.Add(columnValues(i + 1))
        Next
        DataAccess.Execute("INSERT INTO " & table & " (" & String.Join(", ", columns) & ") VALUES (@" & String.Join(", @", columns) & ")", args.ToArray())
    End Sub

    ''' <summary>
    ''' The default condition 1 = 1 counts every row. args alternate parameter names and values, as
    ''' in Insert.
    ''' </summary>
    Protected Shared Function Count(ByVal table As String, Optional ByVal where As String = "1 = 1", Optional ByVal args() As Object = Nothing) As Integer
        Return CInt(DataAccess.Scalar("SELECT COUNT(*) FROM " & table & " WHERE " & where, If(args, New Object() {})))
    End Function

    ''' <summary>
    ''' The fault detail of a call that must fail.
    ''' </summary>
    Protected Shared Function Fault(ByVal operation As Action) As TALMEBEXServiceException
        ' Assert.Throws requires exactly this fault type, so a derived or different exception
        ' fails the test. Only the fault's detail is returned.
        Return Assert.Throws(Of FaultException(Of TALMEBEXServiceException))(operation).Detail
    End Function

    ''' <summary>
    ''' The bytes are gunzipped and the result is read with a DataContractSerializer for T.
    ''' </summary>
    Protected Shared Function Decompress(Of T)(ByVal bytes() As Byte) As T
        Using zip As New GZipStream(New MemoryStream(bytes), CompressionMode.Decompress)
            Return CType(New DataContractSerializer(GetType(T)).ReadObject(zip), T)
        End Using
    End Function
End Class
