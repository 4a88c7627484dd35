''' <summary>
''' The updates that change a few columns of chosen rows, stamped with the staff id.
''' </summary>
Public Class UpdateTests
    Inherits TestDatabase

    ''' <summary>
    ''' The staff id is never inserted anywhere and is used only to recognise the rows an update
    ''' stamped.
    ''' </summary>
    Private ReadOnly Staff As Guid = Guid.NewGuid()

    Private Shared Function Value(ByVal sql As String, ByVal id As Guid) As Object
        Return DataAccess.Scalar(sql, "@id", id)
    End Function

    <Fact>
    Public Sub WaitingListUpdateChangesExactlyTheGivenParticipantsEntries()
        ' Three participants get waiting-list rows, but only the first two are updated, so the
        ' third shows that nothing else changes.
        Dim parts() As Guid = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}
        For Each part As Guid In parts
            Insert("WaitingList", "ID", Guid.NewGuid(), "Part_ID", part, "ActionCd", "W")
        Next

        Service.WaitingListUpdate(SessionId, New List(Of WaitingListUpdateParticipant) From {
            New WaitingListUpdateParticipant With {.Part_ID = parts(0), .Action = "E"},
            New WaitingListUpdateParticipant With {.Part_ID = parts(1), .Action = "R"}}, Staff)

        Assert.Equal("E", Value("SELECT ActionCd FROM WaitingList WHERE Part_ID = @id", parts(0)))
        Assert.Equal("R", Value("SELECT ActionCd FROM WaitingList WHERE Part_ID = @id", parts(1)))
        ' Both updated rows carry the staff id and an update date.
        Assert.Equal(2, Count("WaitingList", "UpdateStfpID = @s AND UpdateDt IS NOT NULL", {"@s", Staff}))
        ' The untouched row keeps ActionCd W and no stamp.
        Assert.Equal(1, Count("WaitingList", "ActionCd = 'W' AND UpdateStfpID IS NULL AND Part_ID = @p", {"@p", parts(2)}))
    End Sub

    <Fact>
    Public Sub BFPCAssignmentSetsEachFamilysCounsellor()
        ' Three families are inserted and two are assigned, so the third must keep no counsellor
        ' and no assignment date.
        Dim families() As Guid = {Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid()}
        Dim counsellors() As Guid = {Guid.NewGuid(), Guid.NewGuid()}
        For Each family As Guid In families
            Insert("BenefitFamily", "ID", family)
        Next

        Service.BFPCAssignment(SessionId, New List(Of BFPCAssignment) From {
            New BFPCAssignment With {.BFam_ID = families(0), .BFPC_ID = counsellors(0)},
            New BFPCAssignment With {.BFam_ID = families(1), .BFPC_ID = counsellors(1)}}, Staff)

        For i As Integer = 0 To 1
            Assert.Equal(1, Count("BenefitFamily", "ID = @f AND BFPC_ID = @c AND BFPCAssignStfpID = @s AND BFPCAssignDt IS NOT NULL",
                {"@f", families(i), "@c", counsellors(i), "@s", Staff}))
        Next
        ' This count covers the whole table, which is valid because each test starts from a fresh
        ' database.
        Assert.Equal(1, Count("BenefitFamily", "BFPC_ID IS NULL AND BFPCAssignDt IS NULL"))
    End Sub

    <Fact>
    Public Sub OnlyTheFamilysAppointmentsOfTodayAreMarkedSeen()
        ' The rows span today's boundaries: exactly midnight, 23:30 today, one second before
        ' midnight yesterday, midnight tomorrow, and a row of another family at 9 today.
        Dim family As Guid = Guid.NewGuid(), today As Guid = Guid.NewGuid(), lateToday As Guid = Guid.NewGuid()
        Insert("Appointment", "ID", today, "BFam_ID", family, "AppointmentDt", DateTime.Today, "SeenIn", False)
        Insert("Appointment", "ID", lateToday, "BFam_ID", family, "AppointmentDt", DateTime.Today.AddHours(23.5), "SeenIn", False)
        Insert("Appointment", "ID", Guid.NewGuid(), "BFam_ID", family, "AppointmentDt", DateTime.Today.AddSeconds(-1), "SeenIn", False)
        Insert("Appointment", "ID", Guid.NewGuid(), "BFam_ID", family, "AppointmentDt", DateTime.Today.AddDays(1), "SeenIn", False)
        Insert("Appointment", "ID", Guid.NewGuid(), "BFam_ID", Guid.NewGuid(), "AppointmentDt", DateTime.Today.AddHours(9), "SeenIn", False)

        Service.UpdateAppointmentForTodayToSeen(SessionId, family, Staff)

        ' Only the family's two rows dated today are marked and stamped.
        Assert.Equal(2, Count("Appointment", "SeenIn = 1 AND UpdateStfpID = @s AND UpdateDt IS NOT NULL AND BFam_ID = @f", {"@s", Staff, "@f", family}))
        ' The other three rows stay unseen and unstamped.
        Assert.Equal(3, Count("Appointment", "SeenIn = 0 AND UpdateStfpID IS NULL"))

        ' lateToday is reset to unseen, and the call is repeated with no staff id.
        DataAccess.Execute("UPDATE Appointment SET SeenIn = 0 WHERE ID = @id", "@id", lateToday)
        Service.UpdateAppointmentForTodayToSeen(SessionId, family, Nothing)

        Assert.Equal(True, Value("SELECT SeenIn FROM Appointment WHERE ID = @id", lateToday))
        ' The two seen rows now both have a null stamp, so the repeated call also rewrote the row
        ' that was already seen.
        Assert.Equal(2, Count("Appointment", "SeenIn = 1 AND UpdateStfpID IS NULL"))
    End Sub
End Class
