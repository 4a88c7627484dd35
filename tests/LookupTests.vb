''' <summary>
''' The lookups and saves beside the family: each Get returns the rows its argument selects and
''' no others; each Save stores what it was sent and returns what the database then holds.
''' </summary>
Public Class LookupTests
    Inherits TestDatabase

    ''' <summary>
    ''' This 19-digit card number is kept as Decimal so it compares exactly, and the inserts convert
    ''' it with CLng, which holds it because it is below Long's maximum.
    ''' </summary>
    Private Const LongCardNr As Decimal = 6012345678901234567D

    <Fact>
    Public Sub FamilyRosterIsReadAndSavedPerClinic()
        ' There are two roster rows for the clinic and one for another clinic, which the read must
        ' leave out.
        Dim clinic As Guid = Guid.NewGuid(), kept As Guid = Guid.NewGuid(), dropped As Guid = Guid.NewGuid()
        Insert("FamilyRoster", "ID", kept, "Cln_ID", clinic, "BFam_ID", Guid.NewGuid())
        Insert("FamilyRoster", "ID", dropped, "Cln_ID", clinic, "BFam_ID", Guid.NewGuid())
        Insert("FamilyRoster", "ID", Guid.NewGuid(), "Cln_ID", Guid.NewGuid(), "BFam_ID", Guid.NewGuid())

        Dim entity As FamilyRosterDatasetEntity = Service.GetRosterFamilyIds(SessionId, clinic)
        ' The ids are compared sorted because the order of the list is not asserted.
        Assert.Equal({dropped, kept}.OrderBy(Function(id) id), entity.FamilyRosterList.Select(Function(r) r.ID).OrderBy(Function(id) id))

        Dim added As New FamilyRoster With {.ID = Guid.NewGuid(), .Cln_ID = clinic, .BFam_ID = Guid.NewGuid(), .isNew = True}
        entity.SessionID = SessionId
        ' Deletion means adding the row to FamilyRosterDeletedList. The row also stays in
        ' FamilyRosterList, yet the saved result lacks it, so the result reflects what the table
        ' holds afterwards.
        entity.FamilyRosterDeletedList.Add(entity.FamilyRosterList.First(Function(r) r.ID = dropped))
        entity.FamilyRosterList.Add(added)
        ' The clinic is passed beside the entity, and the entity carries the session.
        Dim saved As FamilyRosterDatasetEntity = Service.SaveRosterFamilyIds(clinic, entity)

        Assert.Equal({added.ID, kept}.OrderBy(Function(id) id), saved.FamilyRosterList.Select(Function(r) r.ID).OrderBy(Function(id) id))
        Assert.Equal(added.BFam_ID, saved.FamilyRosterList.First(Function(r) r.ID = added.ID).BFam_ID)
        Assert.Equal(2, Count("FamilyRoster", "Cln_ID = @c", {"@c", clinic}))
    End Sub

    <Fact>
    Public Sub MemberRosterIsReadAndSavedPerClinic()
        Dim clinic As Guid = Guid.NewGuid(), dropped As Guid = Guid.NewGuid()
        Insert("MemberRoster", "ID", dropped, "Cln_ID", clinic, "FMem_ID", Guid.NewGuid())
        Insert("MemberRoster", "ID", Guid.NewGuid(), "Cln_ID", Guid.NewGuid(), "FMem_ID", Guid.NewGuid())

        Dim entity As MemberRosterDatasetEntity = Service.GetRosterMemberIds(SessionId, clinic)
        Assert.Equal(dropped, entity.MemberRosterList.Single().ID)

        Dim added As New MemberRoster With {.ID = Guid.NewGuid(), .Cln_ID = clinic, .FMem_ID = Guid.NewGuid(), .isNew = True}
        entity.SessionID = SessionId
        entity.MemberRosterDeletedList.Add(entity.MemberRosterList(0))
        ' Unlike the family roster, the member list is cleared after the row moves to the deleted
        ' list, leaving only the new row.
        entity.MemberRosterList.Clear()
        entity.MemberRosterList.Add(added)
        Dim saved As MemberRosterDatasetEntity = Service.SaveRosterMembersIds(clinic, entity)

        Assert.Equal(added.FMem_ID, saved.MemberRosterList.Single().FMem_ID)
        ' The deleted row is gone from the table, not just from the returned list.
        Assert.Equal(0, Count("MemberRoster", "ID = @id", {"@id", dropped}))
    End Sub

    <Fact>
    Public Sub CertificationSnapshotsOfOneMemberAreReadAndSavedWithTheDiffgramWhenDisconnected()
        Dim member As Guid = Guid.NewGuid(), changed As Guid = Guid.NewGuid()
        ' There are two snapshots of the member and one of another member, which the read leaves
        ' out.
        Insert("CertificationSnapshot", "ID", changed, "FMem_ID", member, "CertStartDt", New DateTime(2024, 1, 1), "SnapshotTx", "old", "LockedIn", False)
        Insert("CertificationSnapshot", "ID", Guid.NewGuid(), "FMem_ID", member, "CertStartDt", New DateTime(2024, 7, 1), "SnapshotTx", "other", "LockedIn", True)
        Insert("CertificationSnapshot", "ID", Guid.NewGuid(), "FMem_ID", Guid.NewGuid(), "SnapshotTx", "not this member")

        Dim entity As CertificationSnapshotDataSetEntity = Service.GetCertificationSnapshotByFamilyMemberId(SessionId, member)
        Assert.Equal({"old", "other"}, entity.CertificationSnapshotList.Select(Function(s) s.SnapshotTx).OrderBy(Function(t) t))

        Dim snapshot As CertificationSnapshot = entity.CertificationSnapshotList.First(Function(s) s.ID = changed)
        snapshot.SnapshotTx = "new"
        snapshot.CertEndDt = New DateTime(2024, 12, 31)
        snapshot.isChanged = True
        entity.SessionID = SessionId
        entity.Disconnected = True
        ' The entity is disconnected, so the save also writes a LaptopDiffgram named after the
        ' entity type.
        Dim saved As CertificationSnapshotDataSetEntity = Service.SaveCertificationSnapshot(entity)

        Assert.Equal({"new", "other"}, saved.CertificationSnapshotList.Select(Function(s) s.SnapshotTx).OrderBy(Function(t) t))
        ' The CertEndDt set on the client is stored, while the other snapshot comes back as it
        ' was.
        Assert.Equal(New DateTime(2024, 12, 31), saved.CertificationSnapshotList.First(Function(s) s.ID = changed).CertEndDt.Value)
        Assert.Equal(1, Count("CertificationSnapshot", "SnapshotTx = 'new' AND ID = @id", {"@id", changed}))
        Assert.Equal(1, Count("LaptopDiffgram", "DatasetNm = 'CertificationSnapshotDataSetEntity'"))
    End Sub

    <Fact>
    Public Sub StatewideListOfOneFFMember()
        ' Member 7 has rows at clinics 1 and 2, and the row of member 8 must be left out.
        Insert("StatewideList", "ID", Guid.NewGuid(), "FFMemberId", 7, "FFClinicId", 1, "CategoryCd", "I")
        Insert("StatewideList", "ID", Guid.NewGuid(), "FFMemberId", 7, "FFClinicId", 2, "CategoryCd", "C")
        Insert("StatewideList", "ID", Guid.NewGuid(), "FFMemberId", 8, "FFClinicId", 3)

        Dim entity As StatewideListDataSetEntity = Service.GetStatewideListByFFMemberId(SessionId, 7)

        Assert.Equal({1, 2}, entity.StatewideListList.Select(Function(s) s.FFClinicId.Value).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub EBTCardsAreFoundByOneOrTwoNumbersExactlyToNineteenDigits()
        Insert("EBTCard", "ID", Guid.NewGuid(), "CardNr", CLng(LongCardNr), "StatusCd", "A")
        ' LongCardNr + 1 differs only in the last digit, so finding A and not B proves the match
        ' is exact to all 19 digits.
        Insert("EBTCard", "ID", Guid.NewGuid(), "CardNr", CLng(LongCardNr) + 1, "StatusCd", "B")
        Insert("EBTCard", "ID", Guid.NewGuid(), "CardNr", 12345L, "StatusCd", "C")

        Assert.Equal(LongCardNr, Service.GetEBTCardByCardNumber(SessionId, LongCardNr).EBTCardList.Single().CardNr)
        ' The two numbers select cards B and C, so card A, one below B, is not returned.
        Dim two As EBTCardDataSetEntity = Service.GetEBTCardByCardNumbers(SessionId, LongCardNr + 1, 12345D)
        Assert.Equal({"B", "C"}, two.EBTCardList.Select(Function(c) c.StatusCd).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub OneEBTCardIsSavedWithTheDiffgramWhenDisconnected()
        Dim id As Guid = Guid.NewGuid()
        Insert("EBTCard", "ID", id, "CardNr", CLng(LongCardNr), "StatusCd", "A", "IssueDt", New DateTime(2024, 3, 4, 10, 30, 0))
        Dim entity As EBTCardDataSetEntity = Service.GetEBTCardByCardNumber(SessionId, LongCardNr)
        ' The status is changed and flagged isChanged before the disconnected save.
        entity.EBTCardList(0).StatusCd = "L"
        entity.EBTCardList(0).isChanged = True
        entity.SessionID = SessionId
        entity.Disconnected = True

        Dim saved As EBTCardDataSetEntity = Service.SaveEBTCard(entity)

        Assert.Equal("L", saved.EBTCardList.Single().StatusCd)
        Assert.Equal(1, Count("EBTCard", "StatusCd = 'L' AND CardNr = @nr", {"@nr", CLng(LongCardNr)}))
        Assert.Equal(1, Count("LaptopDiffgram", "DatasetNm = 'EBTCardDataSetEntity'"))
        ' The stored diffgram decompresses to the entity as sent, carrying the new status L.
        Dim sent As EBTCardDataSetEntity = Decompress(Of EBTCardDataSetEntity)(CType(DataAccess.Scalar("SELECT Diffgram FROM LaptopDiffgram"), Byte()))
        Assert.Equal("L", sent.EBTCardList.Single().StatusCd)
    End Sub

    <Fact>
    Public Sub EBTCardsAreSavedThroughTheMergeOnceEachAndNoCardsSaveNothing()
        Dim existing As Guid = Guid.NewGuid(), sameNumber As Guid = Guid.NewGuid()
        Insert("EBTCard", "ID", existing, "CardNr", 12345L, "StatusCd", "A", "IssueDt", New DateTime(2024, 3, 4))
        ' Two rows share card number 12345 but have different ids, so the save must tell them
        ' apart by ID.
        Insert("EBTCard", "ID", sameNumber, "CardNr", 12345L, "StatusCd", "A")
        Dim entity As New EBTCardDataSetEntity With {.SessionID = SessionId}
        entity.EBTCardList.Add(New EBTCard With {.ID = existing, .CardNr = 12345D, .StatusCd = "L", .IssueDt = New DateTime(2024, 3, 4), .isChanged = True})
        entity.EBTCardList.Add(New EBTCard With {.ID = sameNumber, .CardNr = 12345D, .StatusCd = "S", .isChanged = True})
        ' The new 19-digit card is the only A row after the save, since the existing A cards
        ' become L and S.
        entity.EBTCardList.Add(New EBTCard With {.ID = Guid.NewGuid(), .CardNr = LongCardNr, .StatusCd = "A", .isNew = True})

        Dim saved As EBTCardDataSetEntity = Service.SaveEBTCard(entity)

        Assert.Equal({12345D, 12345D, LongCardNr}, saved.EBTCardList.Select(Function(c) c.CardNr).OrderBy(Function(n) n))
        Assert.Equal({"L", "S"}, {existing, sameNumber}.Select(Function(id) saved.EBTCardList.Single(Function(c) c.ID = id).StatusCd))
        ' Only sameNumber took S, so each card was written once under its own ID.
        Assert.Equal(1, Count("EBTCard", "StatusCd = 'S'"))
        Assert.Equal(CLng(LongCardNr), CLng(DataAccess.Scalar("SELECT CardNr FROM EBTCard WHERE StatusCd = 'A'")))
        ' The entity is not disconnected, so no diffgram row is written.
        Assert.Equal(0, Count("LaptopDiffgram"))
        ' An empty card list saves nothing and returns an empty list.
        Assert.Empty(Service.SaveEBTCard(New EBTCardDataSetEntity With {.SessionID = SessionId}).EBTCardList)
    End Sub

    <Fact>
    Public Sub ManualFIsAreFoundBySeveralNumbersAndGetTheirParticipantAndUseDates()
        Dim fi As Guid = Guid.NewGuid(), part As Guid = Guid.NewGuid()
        Insert("FI", "ID", fi, "FI_Nr", "100", "LastUseDt", New DateTime(2024, 1, 31))
        Insert("FI", "ID", Guid.NewGuid(), "FI_Nr", "200")
        Insert("FI", "ID", Guid.NewGuid(), "FI_Nr", "300")

        ' The FI numbers go in as one comma-separated string with spaces, and 200 is not selected.
        Dim entity As ManualFIDataSetEntity = Service.GetManualFIDatasetByFINumbers(SessionId, "100, 300")
        Assert.Equal({"100", "300"}, entity.FIList.Select(Function(f) f.FI_Nr).OrderBy(Function(n) n))

        Dim sent As FI = entity.FIList.First(Function(f) f.ID = fi)
        sent.Part_ID = part
        sent.FirstUseDt = New DateTimeOffset(2024, 2, 1, 0, 0, 0, TimeSpan.Zero)
        ' Clearing LastUseDt must clear the stored 31 January as well, as the Null assert below
        ' checks.
        sent.LastUseDt = Nothing
        Service.SaveManualFI(New ManualFIDataSetEntity With {.SessionID = SessionId, .FIList = New ServiceList(Of FI) From {sent}})

        Dim stored As FI = Service.GetManualFIDatasetByFINumbers(SessionId, "100").FIList.Single()
        Assert.Equal(part, stored.Part_ID)
        ' FirstUseDt was sent with zero offset, and its DateTime part reads back as 1 February
        ' 2024.
        Assert.Equal(New DateTime(2024, 2, 1), stored.FirstUseDt.Value.DateTime)
        Assert.Null(stored.LastUseDt)
    End Sub

    <Fact>
    Public Sub BenefitsAvailableMatchEveryGivenCriterionAndIgnoreTheMissingOnes()
        Dim la As Guid = Guid.NewGuid(), clinic As Guid = Guid.NewGuid(), staff As Guid = Guid.NewGuid()
        Insert("BenefitsAvailable", "ID", Guid.NewGuid(), "LA_ID", la, "Cln_ID", clinic, "StfpID", staff, "EconomicUnitNr", "11", "FoodDescTx", "a")
        Insert("BenefitsAvailable", "ID", Guid.NewGuid(), "LA_ID", la, "Cln_ID", clinic, "StfpID", Guid.NewGuid(), "EconomicUnitNr", "22", "FoodDescTx", "b")
        Insert("BenefitsAvailable", "ID", Guid.NewGuid(), "LA_ID", la, "Cln_ID", Guid.NewGuid(), "EconomicUnitNr", "11", "FoodDescTx", "c")
        Insert("BenefitsAvailable", "ID", Guid.NewGuid(), "LA_ID", Guid.NewGuid(), "Cln_ID", clinic, "EconomicUnitNr", "11", "FoodDescTx", "d")

        ' found runs the lookup and returns the FoodDescTx values sorted, so each assert lists the
        ' rows that matched.
        Dim found = Function(l As Guid?, c As Guid?, s As Guid?, eu As String) Service.GetBenefitsAvailable(SessionId, l, c, s, eu).BenefitsAvailableList.Select(Function(b) b.FoodDescTx).OrderBy(Function(t) t).ToArray()
        ' With only la given and an empty economic unit ignored, rows a, b and c share la and d
        ' does not.
        Assert.Equal({"a", "b", "c"}, found(la, Nothing, Nothing, ""))
        ' With the clinic and economic unit 11, rows a and d match, while b has 22 and c another
        ' clinic.
        Assert.Equal({"a", "d"}, found(Nothing, clinic, Nothing, "11"))
        ' With all four criteria given, only a matches every one.
        Assert.Equal({"a"}, found(la, clinic, staff, "11"))
    End Sub

    <Fact>
    Public Sub ClinicOfAnEconomicUnitOrNothing()
        Dim clinic As Guid = Guid.NewGuid()
        Insert("BenefitFamily", "ID", Guid.NewGuid(), "EconomicUnitNr", 900000000001L, "Cln_ID", clinic)
        Insert("BenefitFamily", "ID", Guid.NewGuid(), "EconomicUnitNr", 900000000002L, "Cln_ID", Guid.NewGuid())

        Assert.Equal(clinic, Service.GetClinicIdByEconmicUnitNumber(SessionId, 900000000001L))
        ' An economic unit that no family has yields Nothing rather than a fault.
        Assert.Null(Service.GetClinicIdByEconmicUnitNumber(SessionId, 5L))
    End Sub

    <Fact>
    Public Sub ScannedDocumentWithItsBytes()
        Dim id As Guid = Guid.NewGuid()
        Dim image() As Byte = {0, 1, 2, 255, 128, 0}
        ' The second document has no image and another id, so the read by id must return only the
        ' first.
        Insert("ScannedDocument", "ID", id, "DocumentNm", "card.png", "DocumentImage", image)
        Insert("ScannedDocument", "ID", Guid.NewGuid(), "DocumentNm", "other.png")

        Dim document As ScannedDocument = Service.GetScannedDocument(SessionId, id).ScannedDocumentList.Single()

        Assert.Equal("card.png", document.DocumentNm)
        ' The image comes back byte for byte as inserted.
        Assert.Equal(image, document.DocumentImage)
    End Sub
End Class
