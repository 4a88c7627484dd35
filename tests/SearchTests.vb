''' <summary>
''' The ten searches, through the service, on three families in two local agencies.
''' </summary>
Public Class SearchTests
    Inherits TestDatabase

    ''' <summary>
    ''' The three family ids are fields rather than constructor locals because the row checks in the
    ''' tests compare BFam_ID against Family1.
    ''' </summary>
    Private ReadOnly Family1 As Guid = Guid.NewGuid(), Family2 As Guid = Guid.NewGuid(), Family3 As Guid = Guid.NewGuid()

    ''' <summary>
    ''' The base constructor runs first, so the schema and session exist before these inserts. Field
    ''' initializers run before this body too, so Family1 to Family3 already hold ids here. The
    ''' fixture is agency 10 with clinic 11 holding Family1, and agency 20 with clinic 21 holding
    ''' Family2 and Family3.
    ''' </summary>
    Public Sub New()
        Dim agency1 As Guid = Guid.NewGuid(), agency2 As Guid = Guid.NewGuid(), clinic1 As Guid = Guid.NewGuid(), clinic2 As Guid = Guid.NewGuid()
        Dim counsellor As Guid = Guid.NewGuid(), fmgs As Guid = Guid.NewGuid(), income As Guid = Guid.NewGuid()
        Insert("LocalAgency", "ID", agency1, "FFLocalAgencyId", 10)
        Insert("LocalAgency", "ID", agency2, "FFLocalAgencyId", 20)
        Insert("Clinic", "ID", clinic1, "LA_ID", agency1, "FFClinicId", 11)
        Insert("Clinic", "ID", clinic2, "LA_ID", agency2, "FFClinicId", 21)
        ' One counsellor serves both assigned families, so a search by the counsellor's name can
        ' return members from both agencies.
        Insert("BFPC", "ID", counsellor, "FirstName", "Mary", "LastName", "Jones")
        ' Family1 alone carries an economic unit number, zip and phone, and its counsellor
        ' assignment is 5 days old. Family2's assignment is 60 days old, which lets the
        ' recent-assignment filter tell the two families apart.
        Insert("BenefitFamily", "ID", Family1, "FFFamilyId", 100, "Cln_ID", clinic1, "EconomicUnitNr", 5000L, "MailingZip", "32301", "HomePhoneAreaCd", "850",
               "HomePhoneNr", "5551234", "BFPC_ID", counsellor, "BFPCAssignDt", DateTime.Today.AddDays(-5))
        Insert("BenefitFamily", "ID", Family2, "FFFamilyId", 200, "Cln_ID", clinic2, "MailingZip", "33101", "HomePhoneAreaCd", "305", "HomePhoneNr", "5559876",
               "BFPC_ID", counsellor, "BFPCAssignDt", DateTime.Today.AddDays(-60))
        ' Family3 has no counsellor, zip or phone, so it is the single family the not-assigned
        ' filters should return.
        Insert("BenefitFamily", "ID", Family3, "FFFamilyId", 300, "Cln_ID", clinic2)
        ' Members are John and Jane in Family1, Ann in Family2 and Tomas in Family3. John and Ann
        ' are kept because later rows key on their participant ids.
        Dim john As Guid = Member(Family1, 1001, "John", "Smith", #5/17/1990#, "M", "C", "A")
        Member(Family1, 1002, "Jane", "Smith", #1/1/1992#, "F", "W", "B")
        Dim ann As Guid = Member(Family2, 2001, "Ann", "Smith", #2/2/1985#, "F", "I", "A")
        ' The ñ in Muñoz checks that exact and prefix name matching handle non-ASCII text.
        Member(Family3, 3001, "Tomas", "Muñoz", #1/1/2000#, "M", "C", "A")
        ' OldMemberId is set by a direct update because the Member helper has no parameter for it.
        DataAccess.Execute("UPDATE FamilyMember SET OldMemberId = 'OLD1' WHERE FFMemberId = 1001")
        ' The alias row keys on the FamilyMember id, so it is read back through John's participant
        ' row.
        Insert("MemberAlias", "ID", Guid.NewGuid(), "FMem_ID", DataAccess.Scalar("SELECT FMem_ID FROM Participant WHERE ID = @ID", "@ID", john), "FirstName", "Jack", "LastName", "Brown")
        Insert("FI", "ID", Guid.NewGuid(), "Part_ID", john, "FI_Nr", "FI-1")
        Insert("FMGS", "ID", fmgs, "FmgsYear", "2020")
        ' John's 2020 checkbook covers checks 100 to 120, so check 110 falls inside the range and
        ' 121 falls just past it.
        Insert("FMCheckBook", "ID", Guid.NewGuid(), "Part_ID", john, "FMGS_ID", fmgs, "FirstCheckNr", 100, "LastCheckNr", 120)
        ' The EBT card reaches Family1 only through IncomeFamily, so a card search is expected to
        ' return the whole family.
        Insert("IncomeFamily", "ID", income, "BFam_ID", Family1)
        Insert("EBTCard", "ID", Guid.NewGuid(), "IncF_ID", income, "CardNr", 6012345678901234567L)
        ' Only John and Ann are on the waiting list, in different clinics, categories, priorities
        ' and dates, so each waiting-list filter can isolate one of them.
        Insert("WaitingList", "ID", Guid.NewGuid(), "Part_ID", john, "Cln_ID", clinic1, "CategoryCd", "C", "PriorityNr", 1, "EffectiveDt", #3/10/2024#)
        Insert("WaitingList", "ID", Guid.NewGuid(), "Part_ID", ann, "Cln_ID", clinic2, "CategoryCd", "I", "PriorityNr", 2, "EffectiveDt", #6/1/2024#)
        ' Each of the two assigned families gets one investigator of a different type, so agency
        ' and type filters each pick one.
        Insert("FamilyInvestigator", "ID", Guid.NewGuid(), "BFam_ID", Family1, "InvestigatorTypeCd", "AUDIT", "InvestigatorNm", "Ann Audit")
        Insert("FamilyInvestigator", "ID", Guid.NewGuid(), "BFam_ID", Family2, "InvestigatorTypeCd", "FRAUD", "InvestigatorNm", "Fred Fraud")
    End Sub

    ''' <summary>Inserts a member with its participant; returns the participant's id.</summary>
    Private Shared Function Member(ByVal family As Guid, ByVal ffMemberId As Integer, ByVal first As String, ByVal last As String, ByVal birth As Date, ByVal sex As String,
                                   ByVal category As String, ByVal wicStatus As String) As Guid
        ' Each member gets both a FamilyMember row and a Participant row. The participant id is
        ' returned because FI, checkbook and waiting-list rows key on Part_ID, while names and
        ' birth dates live on FamilyMember.
        Dim memberId As Guid = Guid.NewGuid(), participantId As Guid = Guid.NewGuid()
        Insert("FamilyMember", "ID", memberId, "BFam_ID", family, "FFMemberId", ffMemberId, "FirstName", first, "LastName", last, "BirthDt", birth, "Sex", sex)
        Insert("Participant", "ID", participantId, "FMem_ID", memberId, "CategoryCd", category, "WICStatusCd", wicStatus)
        Return participantId
    End Function

    ''' <summary>The FF member numbers of the rows, in order.</summary>
    Private Shared Function Ids(Of T As MemberSearchRow)(ByVal rows As IEnumerable(Of T)) As String
        ' Sorting makes the assertions independent of the service's row order. No rows gives "",
        ' and all ids have four digits, so text order and number order agree.
        Return String.Join(",", rows.Select(Function(r) r.FFMemberId).OrderBy(Function(id) id))
    End Function

    <Fact>
    Public Sub SimpleSearchFindsTheFamilyByEachCriterion()
        ' Nothing leaves a criterion unset. Each lambda argument maps one-for-one, in order, to
        ' SimpleSearch's parameters after the session.
        Dim search = Function(family As Integer?, member As Integer?, old As String, fi As String, year As String, check As Integer?, card As Decimal?, unit As Long?) _
            Ids(Service.SimpleSearch(SessionId, family, member, old, fi, year, check, card, unit).ResultList)
        ' A family number alone returns every member of that family.
        Assert.Equal("1001,1002", search(100, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1002", search(Nothing, 1002, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001", search(Nothing, Nothing, "OLD1", Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001", search(Nothing, Nothing, Nothing, "FI-1", Nothing, Nothing, Nothing, Nothing))
        ' Year and check number match together: 110 lies within 100 to 120 on John's 2020
        ' checkbook, and 121 is one past LastCheckNr.
        Assert.Equal("1001", search(Nothing, Nothing, Nothing, Nothing, "2020", 110, Nothing, Nothing))
        Assert.Equal("", search(Nothing, Nothing, Nothing, Nothing, "2020", 121, Nothing, Nothing))
        ' The card number must match exactly: the number one higher returns nothing.
        Assert.Equal("1001,1002", search(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 6012345678901234567D, Nothing))
        Assert.Equal("", search(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 6012345678901234568D, Nothing))
        Assert.Equal("1001,1002", search(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 5000L))
        ' Criteria are combined: family 200 with member 1001 is empty because member 1001 belongs
        ' to family 100.
        Assert.Equal("", search(200, 1001, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' FFClinicId 11 and FFLocalAgencyId 10 can only come from joining through the Clinic and
        ' LocalAgency rows.
        Dim row As MemberSearchRow = Service.SimpleSearch(SessionId, Nothing, 1001, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ResultList.Single()
        Assert.Equal(New Object() {Family1, 100, "John", "Smith", #5/17/1990#, "32301", 11, 10},
                     New Object() {row.BFam_ID, row.FFFamilyId, row.FirstName, row.LastName, row.BirthDt, row.MailingZip, row.FFClinicId, row.FFLocalAgencyId})
    End Sub

    <Fact>
    Public Sub AdvancedSearchesFindByCriteriaSoundexAliasAndWaitingList()
        Dim advanced = Function(agency As Integer?, soundex As Boolean?, [alias] As Boolean?, waiting As Boolean?, last As String, first As String, birth As String, zip As String, area As String, phone As String) _
            Ids(Service.AdvancedSearch(SessionId, agency, Nothing, soundex, [alias], waiting, last, first, birth, zip, area, phone).ResultList)
        Dim retrieve = Function(current As Integer?, agency As Integer?, last As String, first As String, birth As String, soundex As Boolean?, [alias] As Boolean?, zip As String) _
            Ids(Service.RetrieveParticipantAdvancedSearch(SessionId, current, agency, Nothing, last, first, birth, soundex, [alias], zip, Nothing, Nothing).ResultList)
        ' "smith" in lower case still finds the Smiths, limited to agency 10, so Ann in agency 20
        ' is left out.
        Assert.Equal("1001,1002", advanced(10, Nothing, Nothing, Nothing, "smith", Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("2001", advanced(20, Nothing, Nothing, Nothing, "Smith", Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001", advanced(10, False, False, False, "Smith", "john", "05/17/1990", "32301", "850", "5551234"))
        ' A birth date one day off excludes John even though his names match.
        Assert.Equal("", advanced(10, False, False, False, "Smith", "John", "1990-05-16", Nothing, Nothing, Nothing))
        ' The area code matches John, but a different phone number leaves no result.
        Assert.Equal("", advanced(10, Nothing, Nothing, Nothing, "Smith", Nothing, Nothing, Nothing, "850", "5550000"))
        ' Empty strings for zip, area and phone impose no condition, so clinic 11 plus the first
        ' name still finds John.
        Assert.Equal("1001", Ids(Service.AdvancedSearch(SessionId, Nothing, 11, False, False, False, Nothing, "John", Nothing, "", "", "").ResultList))
        Assert.Equal("", advanced(Nothing, False, Nothing, Nothing, "Smyth", Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("3001", advanced(20, False, Nothing, Nothing, "Muñoz", Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001,1002,2001", advanced(Nothing, True, Nothing, Nothing, "Smyth", Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Jack Brown exists only as John's alias, so he is found only when the alias flag is true.
        Assert.Equal("", advanced(Nothing, Nothing, False, Nothing, "Brown", "Jack", Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001", advanced(Nothing, Nothing, True, Nothing, "Brown", "Jack", Nothing, Nothing, Nothing, Nothing))
        ' Braun and Brown share the Soundex code B650, so with soundex and alias both on, the
        ' alias row still leads to John.
        Assert.Equal("1001", advanced(Nothing, True, True, Nothing, "Braun", Nothing, Nothing, Nothing, Nothing, Nothing))
        ' The alias flag alone adds no condition, so every member is returned.
        Assert.Equal("1001,1002,2001,3001", advanced(Nothing, Nothing, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' The waiting flag keeps only participants with a waiting-list row: John and Ann.
        Assert.Equal("1001,2001", advanced(Nothing, Nothing, Nothing, True, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Assert.Equal("1001", retrieve(Nothing, 10, "Smith", "John", "1990-05-17", False, False, "32301"))
        ' Given 100 as the first argument, the Smiths of family 100 are left out, leaving Ann.
        Assert.Equal("2001", retrieve(100, Nothing, "Smith", Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Given 200 as the first argument, soundex "Smyth" leaves only family 100's Smiths.
        Assert.Equal("1001,1002", retrieve(200, Nothing, "Smyth", Nothing, Nothing, True, Nothing, Nothing))
        Assert.Equal("1001", retrieve(Nothing, Nothing, "Brown", Nothing, Nothing, Nothing, True, Nothing))
        Assert.Equal("", retrieve(Nothing, Nothing, "Brown", Nothing, Nothing, Nothing, False, Nothing))
    End Sub

    <Fact>
    Public Sub SketchAndRetrieveSimpleSearchesFindByTheirCriteria()
        Dim sketch = Function(agency As Integer?, soundex As Boolean?, waiting As Boolean?, last As String, birth As String, member As Integer) _
            Ids(Service.ParticipantSketchSearch(SessionId, agency, Nothing, soundex, waiting, last, Nothing, birth, Nothing, Nothing, Nothing, member).ResultList)
        Assert.Equal("1001,1002", sketch(10, Nothing, Nothing, "Smith", Nothing, 0))
        Assert.Equal("1002", sketch(10, Nothing, Nothing, Nothing, Nothing, 1002))
        Assert.Equal("1001", sketch(Nothing, Nothing, Nothing, Nothing, "1990-05-17", 0))
        Assert.Equal("1001,1002,2001", sketch(Nothing, True, Nothing, "Smyth", Nothing, 0))
        ' The waiting flag within agency 10 leaves John, the only agency-10 member on the waiting
        ' list.
        Assert.Equal("1001", sketch(10, Nothing, True, Nothing, Nothing, 0))

        Dim retrieve = Function(agency As Integer?, family As Integer?, member As Integer?, old As String) _
            Ids(Service.RetrieveParticipantSimpleSearch(SessionId, agency, family, member, old).ResultList)
        Assert.Equal("1001,1002", retrieve(10, 100, Nothing, Nothing))
        ' Family 100 belongs to agency 10, so pairing it with agency 20 returns nothing.
        Assert.Equal("", retrieve(20, 100, Nothing, Nothing))
        Assert.Equal("2001", retrieve(Nothing, Nothing, 2001, Nothing))
        Assert.Equal("1001", retrieve(Nothing, Nothing, Nothing, "OLD1"))
    End Sub

    <Fact>
    Public Sub DualParticipantSearchMatchesNamesExactlyOrByPrefix()
        ' firstWild and lastWild switch each name between exact and prefix matching.
        Dim dual = Function(first As String, firstWild As Boolean, last As String, lastWild As Boolean, sex As String, birth As Date?) _
            Ids(Service.DualParticipantSearch(SessionId, False, first, firstWild, last, lastWild, sex, birth).ResultList)
        ' Exact matching ignores case: "john" finds John.
        Assert.Equal("1001", dual("john", False, "Smith", False, Nothing, Nothing))
        ' Without the wildcard, "Jo" is not treated as a prefix and finds nobody.
        Assert.Equal("", dual("Jo", False, "Smith", False, Nothing, Nothing))
        ' With both wildcards, J and Sm find John and Jane. Ann is excluded because her first name
        ' does not start with J.
        Assert.Equal("1001,1002", dual("J", True, "Sm", True, Nothing, Nothing))
        Assert.Equal("3001", dual("Tomas", False, "Muñoz", False, Nothing, Nothing))
        Assert.Equal("3001", dual(Nothing, False, "Muñ", True, Nothing, Nothing))
        Assert.Equal("", dual(Nothing, False, "Sm", False, Nothing, Nothing))
        ' Sex F among the Smiths gives Jane and Ann.
        Assert.Equal("1002,2001", dual(Nothing, False, "Smith", False, "F", Nothing))
        ' Only the date part of the birth date is compared, so 3 PM on 17 May 1990 still finds
        ' John.
        Assert.Equal("1001", dual(Nothing, False, Nothing, False, Nothing, #5/17/1990 3:00:00 PM#))
    End Sub

    <Fact>
    Public Sub BFPCSearchesFilterByCounsellorCategoryStatusAndAssignment()
        ' Besides the ids, each call checks that TotalCount equals the number of rows returned.
        Dim caseload = Function(agency As Integer?, soundex As Boolean, last As String, bfpcFirst As String, bfpcLast As String, category As String, notAssigned As Boolean, recent As Boolean, wic As String)
                           Dim result As BFPCCaseloadSearchDatasetEntity = Service.BFPCCaseloadSearch(SessionId, agency, Nothing, soundex, last, Nothing, bfpcFirst, bfpcLast, category, notAssigned, recent, wic)
                           Assert.Equal(result.ResultList.Count, result.TotalCount)
                           Return Ids(result.ResultList)
                       End Function
        ' The counsellor's first name matches ignoring case, giving every member of the two
        ' assigned families but not Tomas.
        Assert.Equal("1001,1002,2001", caseload(Nothing, False, Nothing, "mary", "Jones", Nothing, False, False, Nothing))
        Assert.Equal("1001,1002", caseload(10, False, Nothing, Nothing, "Jones", Nothing, False, False, Nothing))
        Assert.Equal("1002", caseload(Nothing, False, Nothing, Nothing, Nothing, "W", False, False, Nothing))
        ' WIC status "A" is held by John, Ann and Tomas, across all three families.
        Assert.Equal("1001,2001,3001", caseload(Nothing, False, Nothing, Nothing, Nothing, Nothing, False, False, "A"))
        ' Not-assigned gives only Tomas, since Family3 has no BFPC_ID.
        Assert.Equal("3001", caseload(Nothing, False, Nothing, Nothing, Nothing, Nothing, True, False, Nothing))
        ' The recent flag keeps Family1, assigned 5 days ago, and drops Family2, assigned 60 days
        ' ago.
        Assert.Equal("1001,1002", caseload(Nothing, False, Nothing, Nothing, Nothing, Nothing, False, True, Nothing))
        Assert.Equal("2001", caseload(20, True, "Smyth", Nothing, Nothing, Nothing, False, False, Nothing))
        Assert.Equal("", caseload(20, False, "Smyth", Nothing, Nothing, Nothing, False, False, Nothing))

        Dim assignment = Function(soundex As Boolean?, bfpcLast As String, category As String, notAssigned As Boolean?, recent As Boolean?, wic As String)
                             Dim result As BFPCAssignmentSearchDatasetEntity = Service.BFPCAssignmentSearch(SessionId, Nothing, Nothing, soundex, Nothing, bfpcLast, category, notAssigned, recent, wic)
                             Assert.Equal(result.ResultList.Count, result.TotalCount)
                             Return Ids(result.ResultList)
                         End Function
        Assert.Equal("1001,1002,2001", assignment(True, "Jonas", Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("", assignment(False, "Jonas", Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("2001", assignment(Nothing, "Jones", "I", Nothing, Nothing, "A"))
        Assert.Equal("3001", assignment(Nothing, Nothing, Nothing, True, Nothing, Nothing))
        Assert.Equal("1001,1002", assignment(Nothing, Nothing, Nothing, Nothing, True, Nothing))
        ' Clinic 11 with category W gives only Jane. The expected BFPCAssignDt is the exact stored
        ' value, today minus 5 days.
        Dim row As BFPCSearchRow = Service.BFPCAssignmentSearch(SessionId, Nothing, 11, Nothing, Nothing, Nothing, "W", Nothing, Nothing, Nothing).ResultList.Single()
        Assert.Equal(New Object() {"Mary", "Jones", "W", "B", DateTime.Today.AddDays(-5)}, New Object() {row.BFPCFirstName, row.BFPCLastName, row.CategoryCd, row.WICStatusCd, row.BFPCAssignDt})
    End Sub

    <Fact>
    Public Sub WaitingListSearchFiltersByPlaceCategoryPriorityAndDates()
        Dim waiting = Function(agency As Integer?, clinic As Integer?, category As String, priority As Integer?, start As String, [end] As String) _
            Ids(Service.WaitingListSearch(SessionId, agency, clinic, category, priority, start, [end]).ResultList)
        ' With no filters, both waiting-list entries come back.
        Assert.Equal("1001,2001", waiting(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("1001", waiting(10, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("2001", waiting(Nothing, 21, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("2001", waiting(Nothing, Nothing, "I", Nothing, Nothing, Nothing))
        Assert.Equal("1001", waiting(Nothing, Nothing, Nothing, 1, Nothing, Nothing))
        ' Equal start and end dates still include an entry on that day, so the date range includes
        ' both ends.
        Assert.Equal("1001", waiting(Nothing, Nothing, Nothing, Nothing, "2024-03-10", "2024-03-10"))
        ' An empty end date sets no upper bound, so a start of 11 March keeps only Ann's June
        ' entry.
        Assert.Equal("2001", waiting(Nothing, Nothing, Nothing, Nothing, "03/11/2024", ""))
        Dim row As WaitingListSearchRow = Service.WaitingListSearch(SessionId, 20, Nothing, Nothing, Nothing, Nothing, Nothing).ResultList.Single()
        Assert.Equal(New Object() {"I", 2, #6/1/2024#, 21, 20}, New Object() {row.CategoryCd, row.PriorityNr, row.EffectiveDt, row.FFClinicId, row.FFLocalAgencyId})
    End Sub

    <Fact>
    Public Sub InvestigatorFamilySearchFiltersByAgencyAndType()
        ' Each result becomes its family number joined to the investigator name, and the results
        ' are sorted so the comparison is independent of order.
        Dim families = Function(agency As Integer?, type As String) _
            String.Join(",", Service.InvestigatorFamilySearch(SessionId, agency, type).ResultList.Select(Function(r) r.FFFamilyId & r.InvestigatorNm).OrderBy(Function(s) s))
        Assert.Equal("100Ann Audit", families(10, Nothing))
        Assert.Equal("200Fred Fraud", families(Nothing, "FRAUD"))
        Assert.Equal("", families(10, "FRAUD"))
        ' An empty type string adds no type filter, so both families are returned.
        Assert.Equal("100Ann Audit,200Fred Fraud", families(Nothing, ""))
    End Sub
End Class
