Imports System.Xml.Linq
Imports TALMEBEX.Services.ClinicServices.Datasets

''' <summary>
''' What SaveBenefitFamily and RetrieveParticipants rest on in ClinicServicesDataUtility: state
''' FI/Rx reuse, FIs issued per clinic, members moved into a family, FM coupon clashes.
''' </summary>
Public Class FamilyUtilityTests
    Inherits TestDatabase

    Private ReadOnly ClinicId As Guid = Guid.NewGuid()
    Private ReadOnly FamilyId As Guid = Guid.NewGuid()
    Private ReadOnly MemberId As Guid = Guid.NewGuid()
    Private ReadOnly ParticipantId As Guid = Guid.NewGuid()

    Public Sub New()
        ' The clinic starts at 4 FI numbers issued, and the reuse test expects 6 after two new FIs
        ' and 4 in an EBT state.
        Insert("Clinic", "ID", ClinicId, "FINumbersIssued", 4)
        Insert("BenefitFamily", "ID", FamilyId, "Cln_ID", ClinicId, "FFFamilyId", 10)
        Insert("FamilyMember", "ID", MemberId, "BFam_ID", FamilyId, "FFMemberId", 1, "FirstName", "Ann", "LastName", "Lee")
        ' FMEligibleIn starts False, and the checkbook test expects it True after its save.
        Insert("Participant", "ID", ParticipantId, "FMem_ID", MemberId, "FMEligibleIn", False)
    End Sub

    Private Function Read(Optional ByVal isEBTState As Boolean = False, Optional ByVal isFarmersMarketState As Boolean = False) As BenefitFamilyDatasetEntity
        ' The first and third service flags follow the EBT and farmers market switches, while the
        ' second is always False in this helper.
        Dim entity As BenefitFamilyDatasetEntity = Service.GetBenefitFamilyById(SessionId, FamilyId, isEBTState, False, isFarmersMarketState)
        entity.SessionID = SessionId
        Return entity
    End Function

    Private Shared Function Participant(ByVal entity As BenefitFamilyDatasetEntity) As Participant
        ' Takes the first entry at each level by index rather than Single, so extra entries do not
        ' make it throw.
        Return entity.BenefitFamilyList(0).FamilyMemberList(0).ParticipantList(0)
    End Function

    ''' <summary>A submitted state FI; lines are pairs of PCon_ID and ItemQt.</summary>
    Private Shared Function NewStateFI(ByVal ParamArray lines() As Object) As StateFI
        Dim sfi As New StateFI With {.ID = Guid.NewGuid(), .isNew = True}
        ' Walks the pairs two at a time, so an odd count of lines reads past the end at lines(i +
        ' 1), and PCon_ID and ItemQt are converted from Object on assignment.
        For i As Integer = 0 To lines.Length - 1 Step 2
            sfi.SFIContentsList.Add(New SFIContents With {.ID = Guid.NewGuid(), .isNew = True, .SFI_ID = sfi.ID, .PCon_ID = lines(i), .ItemQt = lines(i + 1)})
        Next
        Return sfi
    End Function

    Private Shared Function NewStateRx(ByVal sfiId As Guid) As StateRx
        ' Adds one line pointing at the given state FI with FISeqNr 1, the same shape as the
        ' stored SRxContents row that the reuse test seeds.
        Dim srx As New StateRx With {.ID = Guid.NewGuid(), .isNew = True, .InsertDt = DateTime.UtcNow}
        srx.SRxContentsList.Add(New SRxContents With {.ID = Guid.NewGuid(), .isNew = True, .SRx_ID = srx.ID, .SFI_ID = sfiId, .FISeqNr = 1, .InsertDt = DateTime.UtcNow})
        Return srx
    End Function

    Private Shared Sub InsertStateFI(ByVal id As Guid, ByVal ParamArray lines() As Object)
        ' Writes the state FI and its lines straight into the tables, past the service, so they
        ' stand as already stored.
        Insert("StateFI", "ID", id)
        For i As Integer = 0 To lines.Length - 1 Step 2
            Insert("SFIContents", "ID", Guid.NewGuid(), "SFI_ID", id, "PCon_ID", lines(i), "ItemQt", lines(i + 1))
        Next
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SaveBenefitFamilyReusesStoredStateFIsAndRxsAndCountsNewFIs(ByVal isEBTState As Boolean)
        Dim a As Guid = Guid.NewGuid(), b As Guid = Guid.NewGuid(), c As Guid = Guid.NewGuid()
        Dim storedFI As Guid = Guid.NewGuid(), storedRx As Guid = Guid.NewGuid()
        ' The stored data is storedFI with lines (a,2) and (b,1), and storedRx with one line on
        ' storedFI at seqNr 1.
        InsertStateFI(storedFI, a, 2, b, 1)
        Insert("StateRx", "ID", storedRx)
        Insert("SRxContents", "ID", Guid.NewGuid(), "SRx_ID", storedRx, "SFI_ID", storedFI, "FISeqNr", 1)

        Dim entity As BenefitFamilyDatasetEntity = Read(isEBTState)
        ' sameFI holds the stored lines in reverse order, newFI is new, and twinFI repeats newFI
        ' line for line.
        Dim sameFI As StateFI = NewStateFI(b, 1, a, 2), newFI As StateFI = NewStateFI(c, 3), twinFI As StateFI = NewStateFI(c, 3)
        Dim sameRx As StateRx = NewStateRx(sameFI.ID), newRx As StateRx = NewStateRx(newFI.ID), twinRx As StateRx = NewStateRx(twinFI.ID)
        entity.StateFIList = New ServiceList(Of StateFI) From {sameFI, newFI, twinFI}
        entity.StateRxList = New ServiceList(Of StateRx) From {sameRx, newRx, twinRx}
        ' The package names sameRx and twinRx, and the save is expected to rewrite them to
        ' storedRx and newRx.
        Dim package As New ParticipantRX With {.ID = Guid.NewGuid(), .isNew = True, .Part_ID = ParticipantId, .SRx_ID = sameRx.ID, .SRx1_ID = twinRx.ID,
            .EffectiveBegDt = DateTime.Today, .ModifyDt = DateTime.Now, .EditableIn = True}
        Participant(entity).ParticipantRXList.Add(package)
        ' Issues one item on each of sameFI and twinFI, as FIs normally and as EBT issuances in an
        ' EBT state.
        For Each sfi As StateFI In {sameFI, twinFI}
            If isEBTState Then
                Participant(entity).ParticipantEBTIssuanceList.Add(New ParticipantEBTIssuance With {.ID = Guid.NewGuid(), .isNew = True, .Part_ID = ParticipantId, .PRx_ID = package.ID, .SFI_ID = sfi.ID})
            Else
                Participant(entity).FIList.Add(New FI With {.ID = Guid.NewGuid(), .isNew = True, .Part_ID = ParticipantId, .PRX_ID = package.ID, .SFI_ID = sfi.ID,
                    .Cln_ID = ClinicId, .FI_Nr = "FI" & sfi.ID.ToString(), .FISeqNr = 1, .FirstUseDt = DateTimeOffset.Now})
            End If
        Next

        Service.SaveBenefitFamily(entity, isEBTState, False, False)

        ' Only newFI's line joins the stored two, giving 2 state FIs with 3 lines. newRx joins
        ' storedRx, and twinRx collapses onto newRx once twinFI maps to newFI.
        Assert.Equal(2, Count("StateFI"))
        Assert.Equal(3, Count("SFIContents"))
        Assert.Equal(2, Count("StateRx"))
        Assert.Equal(2, Count("SRxContents"))
        Assert.Equal(1, Count("ParticipantRX", "ID = @id AND SRx_ID = @rx AND SRx1_ID = @rx1", {"@id", package.ID, "@rx", storedRx, "@rx1", newRx.ID}))
        Dim issued As String = If(isEBTState, "ParticipantEBTIssuance", "FI")
        ' Each issuance ends up on a kept id: the one sent on sameFI lands on storedFI, and the
        ' one sent on twinFI lands on newFI.
        Assert.Equal(1, Count(issued, "SFI_ID = @sfi", {"@sfi", storedFI}))
        Assert.Equal(1, Count(issued, "SFI_ID = @sfi", {"@sfi", newFI.ID}))
        ' Two new FIs raise FINumbersIssued from 4 to 6, while EBT issuances leave it at 4.
        Assert.Equal(1, Count("Clinic", "ID = @id AND FINumbersIssued = @n", {"@id", ClinicId, "@n", If(isEBTState, 4, 6)}))
    End Sub

    <Fact>
    Public Sub GetStateFIsCountsLinesByMultiplicity()
        Dim a As Guid = Guid.NewGuid(), b As Guid = Guid.NewGuid(), twice As Guid = Guid.NewGuid(), once As Guid = Guid.NewGuid()
        ' twice holds (a,2) two times and (b,1) once, while once holds each line one time.
        InsertStateFI(twice, a, 2, a, 2, b, 1)
        InsertStateFI(once, a, 2, b, 1)
        ' The four submissions are an extra (b,1), an extra (a,2), the plain pair in another
        ' order, and no lines at all.
        Dim submitted() As StateFI = {NewStateFI(a, 2, b, 1, b, 1), NewStateFI(a, 2, b, 1, a, 2), NewStateFI(b, 1, a, 2), NewStateFI()}
        ' GetStateFIs takes the submitted FIs as XML, with one sfi element per FI holding its
        ' sfiid and one item per line carrying id and qty.
        Dim xml As New XDocument(New XElement("sfis",
            From sfi In submitted Select New XElement("sfi", New XElement("sfiid", sfi.ID.ToString()), New XElement("items",
                From line In sfi.SFIContentsList Select New XElement("item", New XElement("id", line.PCon_ID.ToString()), New XElement("qty", line.ItemQt.ToString()))))))

        Dim found As Dictionary(Of Guid, Guid?) = New ClinicServicesDataUtility().GetStateFIs(xml)

        ' A match needs the same lines with the same multiplicity, in any order. Only the second
        ' submission equals twice and only the third equals once, while an extra (b,1) or an empty
        ' FI maps to Nothing.
        Assert.Equal(New Guid?() {Nothing, twice, once, Nothing}, submitted.Select(Function(sfi) found(sfi.ID)).ToArray())
    End Sub

    <Fact>
    Public Sub RetrieveParticipantsSavesMovesMembersAndNamesThoseNotFound()
        Dim otherFamily As Guid = Guid.NewGuid(), moved As Guid = Guid.NewGuid()
        Insert("BenefitFamily", "ID", otherFamily)
        ' This member, with FFMemberId 2, sits in another family, and the call below names it to
        ' be moved in.
        Insert("FamilyMember", "ID", moved, "BFam_ID", otherFamily, "FFMemberId", 2)
        Dim entity As BenefitFamilyDatasetEntity = Read()
        ' The entity is disconnected and has a version, so the call also records a LaptopDiffgram
        ' named after the operation.
        entity.Disconnected = True
        entity.Version = "1.0"
        entity.BenefitFamilyList(0).MailingZip = "12345"
        entity.BenefitFamilyList(0).isChanged = True

        ' The string lists FF member ids to bring in: 2 exists in another family, and 999 exists
        ' nowhere.
        Dim result As BenefitFamilyDatasetEntity = Service.RetrieveParticipants(entity, "2, 999", Guid.NewGuid(), False, False, False)

        ' The family edit is saved along the way, and the moved member now belongs to this family
        ' with ModifyDt set.
        Assert.Equal(1, Count("BenefitFamily", "ID = @id AND MailingZip = @zip", {"@id", FamilyId, "@zip", "12345"}))
        Assert.Equal(1, Count("FamilyMember", "ID = @id AND BFam_ID = @fam AND ModifyDt IS NOT NULL", {"@id", moved, "@fam", FamilyId}))
        Assert.Equal(2, result.BenefitFamilyList(0).FamilyMemberList.Count)
        ' The only message names the id that was not found, 999, and not the one that was.
        Dim message As String = Assert.Single(result.ServiceMessages)
        Assert.Contains("999", message)
        Assert.DoesNotContain("2,", message)
        Assert.Equal(1, Count("LaptopDiffgram", "DatasetNm = @name", {"@name", "RetrieveParticipants"}))
    End Sub

    <Fact>
    Public Sub NewCheckbookIsDroppedWhenAnotherParticipantHoldsItsNumbers()
        Dim fmgs As Guid = Guid.NewGuid(), otherFmgs As Guid = Guid.NewGuid(), other As Guid = Guid.NewGuid()
        ' Another participant holds checks 100 to 110 under fmgs and 111 to 120 under otherFmgs.
        Insert("FMCheckBook", "ID", Guid.NewGuid(), "Part_ID", other, "FMGS_ID", fmgs, "FirstCheckNr", 100, "LastCheckNr", 110)
        Insert("FMCheckBook", "ID", Guid.NewGuid(), "Part_ID", other, "FMGS_ID", otherFmgs, "FirstCheckNr", 111, "LastCheckNr", 120)

        Dim entity As BenefitFamilyDatasetEntity = Read(isFarmersMarketState:=True)
        Participant(entity).isChanged = True
        ' The range 90 to 100 overlaps the other holder's range at check 100 under the same
        ' FMGS_ID.
        Participant(entity).FMCheckBookList.Add(New FMCheckBook With {.ID = Guid.NewGuid(), .isNew = True, .Part_ID = ParticipantId, .FMGS_ID = fmgs, .FirstCheckNr = 90, .LastCheckNr = 100})
        Dim result As BenefitFamilyDatasetEntity = Service.SaveBenefitFamily(entity, False, False, True)

        ' The clashing checkbook is dropped, the message names its first number 90, and the
        ' participant comes back with FMEligibleIn True.
        Assert.Equal(0, Count("FMCheckBook", "Part_ID = @p", {"@p", ParticipantId}))
        Assert.True(Participant(result).FMEligibleIn)
        Assert.Contains("90", Assert.Single(result.ServiceMessages))

        entity = Read(isFarmersMarketState:=True)
        ' The other participant holds 111 to 120 only under otherFmgs, so under fmgs there is no
        ' clash and the checkbook is stored without a message.
        Participant(entity).FMCheckBookList.Add(New FMCheckBook With {.ID = Guid.NewGuid(), .isNew = True, .Part_ID = ParticipantId, .FMGS_ID = fmgs, .FirstCheckNr = 111, .LastCheckNr = 120})
        result = Service.SaveBenefitFamily(entity, False, False, True)

        Assert.Equal(1, Count("FMCheckBook", "Part_ID = @p", {"@p", ParticipantId}))
        Assert.Empty(result.ServiceMessages)
    End Sub
End Class
