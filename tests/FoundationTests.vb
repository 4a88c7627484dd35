''' <summary>
''' What every operation shares: the session check, the fault and its error log entry.
''' </summary>
Public Class FoundationTests
    Inherits TestDatabase

    <Fact>
    Public Sub UnknownSessionFaultsWithErrorIdZeroAndWritesNoLog()
        ' A random session id is unknown, so the fault carries ErrorId 0 and the session message,
        ' and nothing is logged.
        Dim detail As TALMEBEXServiceException = Fault(Sub() Service.GetClinicIdByEconmicUnitNumber(Guid.NewGuid(), 12))
        Assert.Equal(0, detail.ErrorId)
        Assert.Equal("Session does not exist", detail.Message)
        Assert.Equal(0, Count("ErrorLog"))
    End Sub

    <Fact>
    Public Sub FailureFaultNamesTheLogEntryThatHoldsTheEntity()
        Dim entity As New ManualFIDataSetEntity With {.SessionID = SessionId}
        entity.FIList.Add(New FI With {.ID = Guid.NewGuid(), .FI_Nr = "7001"})

        ' The FI sent carries only its ID and number, and the save faults.
        Dim detail As TALMEBEXServiceException = Fault(Sub() Service.SaveManualFI(entity))

        Assert.NotEqual(0, detail.ErrorId)
        Dim log As New DataTable()
        DataAccess.Fill(log, "SELECT * FROM ErrorLog")
        Assert.Equal(1, log.Rows.Count)
        ' The fault's ErrorId matches the logged row, whose Source names the entity type and whose
        ' Entity column holds the sent entity compressed.
        Assert.Equal(detail.ErrorId, CInt(log.Rows(0)("ErrorId")))
        Assert.Equal("WCF Services - ManualFIDataSetEntity", log.Rows(0)("Source"))
        Assert.Equal("7001", Decompress(Of ManualFIDataSetEntity)(CType(log.Rows(0)("Entity"), Byte())).FIList(0).FI_Nr)
    End Sub
End Class
