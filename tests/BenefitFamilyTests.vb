''' <summary>
''' Reading a benefit family, light or whole, and saving it back under the conflict rules.
''' </summary>
Public Class BenefitFamilyTests
    Inherits TestDatabase

    ''' <summary>
    ''' These ids are fresh per test, since xUnit builds a new instance for each test, so every test
    ''' seeds and reads its own family.
    ''' </summary>
    Private ReadOnly FamilyId As Guid = Guid.NewGuid()
    Private ReadOnly MemberId As Guid = Guid.NewGuid()
    Private ReadOnly PartId As Guid = Guid.NewGuid()
    Private ReadOnly Staff As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Seeds one family (FFFamilyId 501) with one member, Ann Lee, and one participant, and Part
    ''' and the expected service messages rely on there being exactly one of each.
    ''' </summary>
    Public Sub New()
        Insert("BenefitFamily", "ID", FamilyId, "FFFamilyId", 501)
        Insert("FamilyMember", "ID", MemberId, "BFam_ID", FamilyId, "FirstName", "Ann", "LastName", "Lee")
        Insert("Participant", "ID", PartId, "FMem_ID", MemberId, "CategoryCd", "C")
    End Sub

    ''' <summary>
    ''' A stored package of the participant, with an FI issued against it when fiNr is given.
    ''' </summary>
    Private Function AddPackage(Optional ByVal fiNr As String = Nothing) As Guid
        Dim id As Guid = Guid.NewGuid()
        ' EffectiveBegDt of 1 January 2024 is what the conflict messages print as 01/01/2024.
        Insert("ParticipantRX", "ID", id, "Part_ID", PartId, "SRx_ID", Guid.NewGuid(), "EffectiveBegDt", New DateTime(2024, 1, 1),
               "ModifyDt", New DateTime(2024, 1, 2), "ModifyStfpID", Staff, "EditableIn", True, "DuplicateIn", False)
        If fiNr IsNot Nothing Then
            ' An FI row against the package is what marks benefits as issued, and
            ' PackageWithBenefitsIssuedIsNeitherDeletedNorUpdated relies on it to block the delete
            ' and the update.
            Insert("FI", "ID", Guid.NewGuid(), "Part_ID", PartId, "PRX_ID", id, "FI_Nr", fiNr, "FirstUseDt", New DateTime(2024, 1, 1),
                   "FISeqNr", 1, "InsertStfpID", Staff, "CreateDt", New DateTime(2024, 1, 1))
        End If
        Return id
    End Function

    Private Function NewFI(ByVal packageId As Guid, ByVal fiNr As String) As FI
        ' Builds a new, unsaved FI flagged isNew with its own random state FI and clinic ids.
        ' CreateDt is left unset so the save test can see the save fill it.
        Return New FI With {.ID = Guid.NewGuid(), .Part_ID = PartId, .PRX_ID = packageId, .SFI_ID = Guid.NewGuid(), .Cln_ID = Guid.NewGuid(),
            .FI_Nr = fiNr, .FirstUseDt = New DateTimeOffset(New DateTime(2024, 2, 1)), .FISeqNr = 2, .InsertStfpID = Staff, .isNew = True}
    End Function

    Private Function Read() As BenefitFamilyDatasetEntity
        ' All three flags are False, and a first flag of False keeps FIs rather than EBT issuances
        ' in the read, which the save tests work on.
        Dim entity As BenefitFamilyDatasetEntity = Service.GetBenefitFamilyById(SessionId, FamilyId, False, False, False)
        ' SaveBenefitFamily takes no separate session argument, so the session id must travel on
        ' the entity.
        entity.SessionID = SessionId
        Return entity
    End Function

    Private Shared Function Part(ByVal entity As BenefitFamilyDatasetEntity) As Participant
        ' Single at each level throws unless the family, member and participant are each exactly
        ' one, so a test that adds a second member would fail here first.
        Return entity.BenefitFamilyList.Single().FamilyMemberList.Single().ParticipantList.Single()
    End Function

    <Fact>
    Public Sub GetLightBenefitFamilyReturnsTheFamilyWithItsMembers()
        Dim income As Guid = Guid.NewGuid()
        Insert("IncomeFamily", "ID", income, "BFam_ID", FamilyId)
        ' This 19-digit card number is inserted as Long and compared as Decimal, so it must come
        ' back exactly, which a Double could not hold to the last digit.
        Insert("EBTCard", "ID", Guid.NewGuid(), "IncF_ID", income, "CardNr", 6012345678901234567L)

        ' The light read is expected to return the members together with income families and their
        ' EBT cards.
        Dim family As BenefitFamily = Service.GetLightBenefitFamily(SessionId, FamilyId, True).BenefitFamilyList.Single()

        Assert.Equal("Ann", family.FamilyMemberList.Single().FirstName)
        Assert.Equal(6012345678901234567D, family.IncomeFamilyList.Single().EBTCardList.Single().CardNr)
    End Sub

    <Fact>
    Public Sub GetBenefitFamilyByIdAndByFFFamilyIdReturnTheWholeFamilyByTheFlags()
        ' Creates one package with FI 100 plus one child row of each kind, and the flags decide
        ' which of these rows each read loads.
        Dim rx As Guid = AddPackage("100")
        Insert("MedicalDocumentation", "ID", Guid.NewGuid(), "PRX_ID", rx)
        Insert("ParticipantRxProdContainer", "ID", Guid.NewGuid(), "PRX_ID", rx)
        Insert("ParticipantEBTIssuance", "ID", Guid.NewGuid(), "Part_ID", PartId, "PRx_ID", rx)
        Insert("FMCheckBook", "ID", Guid.NewGuid(), "Part_ID", PartId, "FirstCheckNr", 1, "LastCheckNr", 5)

        ' The two reads differ in their flags, and the asserts after the loop show what each set
        ' brings: FIs and FM checkbooks for the read by id, EBT issuances for the read by
        ' FFFamilyId.
        Dim byId As BenefitFamilyDatasetEntity = Service.GetBenefitFamilyById(SessionId, FamilyId, False, False, True)
        Dim byFFId As BenefitFamilyDatasetEntity = Service.GetBenefitFamilyByFFFamilyId(SessionId, 501, True, False, False)

        For Each entity As BenefitFamilyDatasetEntity In {byId, byFFId}
            Assert.Equal(FamilyId, entity.FamilyId)
            Dim package As ParticipantRX = Part(entity).ParticipantRXList.Single()
            Assert.Single(package.MedicalDocumentationList)
            Assert.Single(package.ParticipantRxProdContainerList)
            ' The SRx1_ID column was never written, so its NULL reads back as Guid.Empty, and the
            ' read copies SRx_ID into OriginalSRx_ID, which the update-conflict test later relies
            ' on.
            Assert.Equal(Guid.Empty, package.SRx1_ID)
            Assert.Equal(package.SRx_ID, package.OriginalSRx_ID)
        Next
        Assert.Equal("100", Part(byId).FIList.Single().FI_Nr)
        Assert.Empty(Part(byId).ParticipantEBTIssuanceList)
        Assert.Single(Part(byId).FMCheckBookList)
        Assert.Empty(Part(byFFId).FIList)
        Assert.Single(Part(byFFId).ParticipantEBTIssuanceList)
        Assert.Empty(Part(byFFId).FMCheckBookList)
    End Sub

    <Fact>
    Public Sub SaveBenefitFamilyStoresTheChangesAndTheDisconnectedDiffgram()
        AddPackage("100")
        Dim snapshot As Guid = Guid.NewGuid()
        Insert("CertificationSnapshot", "ID", snapshot, "FMem_ID", MemberId, "SnapshotTx", "old")
        Dim entity As BenefitFamilyDatasetEntity = Read()
        entity.Disconnected = True
        ' This snapshot uses the ID of the stored one and is flagged isChanged, so it is an update
        ' from "old" to "new". The next line's isNew snapshot is an insert, so two rows end up
        ' holding "new".
        entity.CertificationSnapshotList.Add(New CertificationSnapshot With {.ID = snapshot, .FMem_ID = MemberId, .SnapshotTx = "new", .isChanged = True})
        entity.CertificationSnapshotList.Add(New CertificationSnapshot With {.ID = Guid.NewGuid(), .FMem_ID = MemberId, .SnapshotTx = "new", .isNew = True})
        Dim member As FamilyMember = entity.BenefitFamilyList(0).FamilyMemberList(0)
        member.FirstName = "Anna"
        member.isChanged = True
        Dim p As Participant = Part(entity)
        ' The new package has SRx1_ID and SRX2_ID set to Guid.Empty, and the count below expects
        ' the save to store both as NULL.
        Dim rx As New ParticipantRX With {.ID = Guid.NewGuid(), .Part_ID = PartId, .SRx_ID = Guid.NewGuid(), .SRx1_ID = Guid.Empty, .SRX2_ID = Guid.Empty,
            .EffectiveBegDt = New DateTime(2024, 2, 1), .ModifyDt = New DateTime(2024, 2, 1), .ModifyStfpID = Staff, .isNew = True}
        p.ParticipantRXList.Add(rx)
        Dim gone As FI = p.FIList.Single()
        ' Deleting an FI means moving it from FIList to FIDeletedList, and the new FI 200 then
        ' hangs on the new package.
        p.FIList.Remove(gone)
        p.FIDeletedList.Add(gone)
        p.FIList.Add(NewFI(rx.ID, "200"))

        ' Disconnected is True, so besides the table changes the save also writes one
        ' LaptopDiffgram row.
        Dim saved As BenefitFamilyDatasetEntity = Service.SaveBenefitFamily(entity, False, False, False)

        Assert.Empty(saved.ServiceMessages)
        Assert.Equal("Anna", saved.BenefitFamilyList(0).FamilyMemberList(0).FirstName)
        Assert.Equal(2, Part(saved).ParticipantRXList.Count)
        Assert.Equal(1, Count("ParticipantRX", "ID = @ID AND SRx1_ID IS NULL AND SRX2_ID IS NULL", {"@ID", rx.ID}))
        Dim stored As FI = Part(saved).FIList.Single()
        Assert.Equal("200", stored.FI_Nr)
        ' CreateDt was never set on the FI that was sent, so a value here shows that the save
        ' filled it.
        Assert.True(stored.CreateDt.HasValue)
        Assert.Equal(2, Count("CertificationSnapshot", "SnapshotTx = 'new'"))
        Assert.Equal(1, Count("LaptopDiffgram"))
    End Sub

    <Fact>
    Public Sub SaveBenefitFamilyStoresANewFamily()
        Dim id As Guid = Guid.NewGuid()
        ' The family is not yet stored: it is flagged isNew with one new member and sent on an
        ' entity built by hand rather than read.
        Dim family As New BenefitFamily With {.ID = id, .FFFamilyId = 777, .isNew = True}
        family.FamilyMemberList.Add(New FamilyMember With {.ID = Guid.NewGuid(), .BFam_ID = id, .FirstName = "Bo", .isNew = True})
        Dim entity As New BenefitFamilyDatasetEntity With {.SessionID = SessionId}
        entity.BenefitFamilyList.Add(family)

        Dim saved As BenefitFamilyDatasetEntity = Service.SaveBenefitFamily(entity, False, False, False)

        ' FamilyId of the result is the ID of the family just saved.
        Assert.Equal(id, saved.FamilyId)
        Assert.Equal("Bo", saved.BenefitFamilyList.Single().FamilyMemberList.Single().FirstName)
    End Sub

    <Fact>
    Public Sub PackageWithBenefitsIssuedIsNeitherDeletedNorUpdated()
        ' Both packages carry an issued FI, so neither the deletion nor the SRx change may go
        ' through.
        Dim kept As Guid = AddPackage("100")
        Dim changed As Guid = AddPackage("101")
        Dim entity As BenefitFamilyDatasetEntity = Read()
        Dim p As Participant = Part(entity)
        Dim del As ParticipantRX = p.ParticipantRXList.Single(Function(r) r.ID = kept)
        p.ParticipantRXList.Remove(del)
        p.ParticipantRXDeletedList.Add(del)
        Dim upd As ParticipantRX = p.ParticipantRXList.Single(Function(r) r.ID = changed)
        upd.SRx_ID = Guid.NewGuid()
        upd.isChanged = True

        Dim result As BenefitFamilyDatasetEntity = Service.SaveBenefitFamily(entity, False, False, False)

        ' There is one message per rejected package, with the deletion first, and each names the
        ' EffectiveBegDt and the member's first and last name.
        Assert.Equal({"Package dated 01/01/2024 for Ann Lee cannot be deleted because there were benefits issued against it already.",
                      "Package dated 01/01/2024 for Ann Lee cannot be updated because there were benefits issued against it already."}, result.ServiceMessages)
        Assert.Equal(2, Part(result).ParticipantRXList.Count)
        ' The rejected update comes back with SRx_ID reset to the OriginalSRx_ID the read
        ' recorded, and the deleted package is back in the list, making two.
        Assert.Equal(upd.OriginalSRx_ID, Part(result).ParticipantRXList.Single(Function(r) r.ID = changed).SRx_ID)
    End Sub

    <Fact>
    Public Sub OnlyNewFIsOfAPackageAnotherUserDeletedOrChangedAreRejected()
        Dim deleted As Guid = AddPackage()
        Dim changed As Guid = AddPackage()
        Dim unchanged As Guid = AddPackage()
        ' Reads before the database changes, so the entity still holds the old versions of all
        ' three packages.
        Dim entity As BenefitFamilyDatasetEntity = Read()
        ' A package sent without its second and third SRx compares them as empty.
        Dim sent As ParticipantRX = Part(entity).ParticipantRXList.Single(Function(r) r.ID = unchanged)
        sent.SRx1_ID = Nothing
        sent.SRX2_ID = Nothing
        Part(entity).FIList.Add(NewFI(unchanged, "302"))
        ' Another user deletes one package and changes the other's SRx_ID and ModifyStfpID behind
        ' the read.
        DataAccess.Execute("DELETE FROM ParticipantRX WHERE ID = @ID", "@ID", deleted)
        DataAccess.Execute("UPDATE ParticipantRX SET SRx_ID = @SRx, ModifyStfpID = @Stfp WHERE ID = @ID", "@SRx", Guid.NewGuid(), "@Stfp", Guid.NewGuid(), "@ID", changed)
        Part(entity).FIList.Add(NewFI(deleted, "300"))
        Part(entity).FIList.Add(NewFI(changed, "301"))

        Dim result As BenefitFamilyDatasetEntity = Service.SaveBenefitFamily(entity, False, False, False)

        ' Each message is fixed text, a CRLF, then the rejected FI numbers. FI 302 on the
        ' untouched package gets no message, yet the FI table stays empty, so none of the three
        ' FIs is stored.
        Assert.Equal({"Cannot save the following FIs because their Food Packages have been deleted by another user.  Please refresh your data and print the FIs again. " & vbCrLf & "300",
                      "Cannot save the following FIs because their Food Packages have been updated by another user.  Please refresh your data and print the FIs again. " & vbCrLf & "301"}, result.ServiceMessages)
        Assert.Equal(0, Count("FI"))
    End Sub

    ''' <summary>
    ''' Saves a new package on day of February with its FI, through a new state FI of two lines and
    ''' a new state Rx of one line at seqNr.
    ''' </summary>
    Private Sub SaveStatePackage(ByVal products() As Guid, ByVal day As Integer, ByVal seqNr As Byte)
        Dim entity As BenefitFamilyDatasetEntity = Read()
        Dim sfi As New StateFI With {.ID = Guid.NewGuid(), .isNew = True}
        For Each product As Guid In products
            sfi.SFIContentsList.Add(New SFIContents With {.ID = Guid.NewGuid(), .SFI_ID = sfi.ID, .PCon_ID = product, .ItemQt = 2, .isNew = True})
        Next
        Dim srx As New StateRx With {.ID = Guid.NewGuid(), .InsertStfpID = Staff, .InsertDt = Date.Today, .isNew = True}
        srx.SRxContentsList.Add(New SRxContents With {.ID = Guid.NewGuid(), .SRx_ID = srx.ID, .SFI_ID = sfi.ID, .FISeqNr = seqNr, .InsertStfpID = Staff, .InsertDt = Date.Today, .isNew = True})
        entity.StateFIList.Add(sfi)
        entity.StateRxList.Add(srx)
        Dim rx As New ParticipantRX With {.ID = Guid.NewGuid(), .Part_ID = PartId, .SRx_ID = srx.ID, .SRx1_ID = Guid.Empty, .SRX2_ID = Guid.Empty,
            .EffectiveBegDt = New DateTime(2024, 2, day), .ModifyDt = New DateTime(2024, 2, day), .ModifyStfpID = Staff, .isNew = True}
        Part(entity).ParticipantRXList.Add(rx)
        ' The FI number is "40" plus the day, so days 1, 2 and 3 give 401, 402 and 403.
        Dim fi As FI = NewFI(rx.ID, "40" & day)
        fi.SFI_ID = sfi.ID
        Part(entity).FIList.Add(fi)

        ' Any service message fails the test at once, so each package must be saved without
        ' conflict.
        Assert.Empty(Service.SaveBenefitFamily(entity, False, False, False).ServiceMessages)
    End Sub

    <Fact>
    Public Sub StateFIsAndRxsAlreadyStoredAreReusedAndNotStoredAgain()
        Dim products() As Guid = {Guid.NewGuid(), Guid.NewGuid()}
        ' The first save stores one state FI with two lines and one state Rx with one line.
        SaveStatePackage(products, 1, 1)
        Dim sfiId As Object = DataAccess.Scalar("SELECT ID FROM StateFI"), srxId As Object = DataAccess.Scalar("SELECT ID FROM StateRx")

        ' The products, quantities and seqNr are the same, so the submitted state FI and Rx match
        ' the stored ones: the counts stay put, and the second package and FI point at the stored
        ' ids.
        SaveStatePackage(products, 2, 1)

        Assert.Equal({1, 2, 1, 1}, {"StateFI", "SFIContents", "StateRx", "SRxContents"}.Select(Function(t) Count(t)))
        Assert.Equal(2, Count("ParticipantRX", "SRx_ID = @ID", {"@ID", srxId}))
        Assert.Equal(2, Count("FI", "SFI_ID = @ID", {"@ID", sfiId}))

        ' The products are the same but seqNr is 2, so the state FI is still reused while the
        ' state Rx line differs in FISeqNr, and a second StateRx and SRxContents are stored.
        SaveStatePackage(products, 3, 2)

        Assert.Equal({1, 2, 2, 2}, {"StateFI", "SFIContents", "StateRx", "SRxContents"}.Select(Function(t) Count(t)))
        Assert.Equal(3, Count("FI", "SFI_ID = @ID", {"@ID", sfiId}))
    End Sub
End Class
