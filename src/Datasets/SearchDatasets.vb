Imports System.Globalization

Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    ''' <summary>
    ''' The WHERE clause of a search. A criterion adds its condition and parameters only when its
    ''' values are given (not Nothing, not empty). A name sought by Soundex is checked on the rows
    ''' found, as the code is computed here.
    ''' </summary>
    Friend Class SearchFilter
        Public ReadOnly Conditions As New List(Of String)
        Public ReadOnly Args As New List(Of Object)
        Private ReadOnly _soundexCodes As New List(Of KeyValuePair(Of String, String))

        ''' <summary>
        ''' Adds the condition when every value of the name/value pairs is given.
        ''' </summary>
        Public Sub Add(ByVal condition As String, ByVal ParamArray nameValues() As Object)
            For i As Integer = 1 To nameValues.Length - 1 Step 2
                If nameValues(i) Is Nothing OrElse "".Equals(nameValues(i)) Then Return
            Next
            Conditions.Add(condition)
            Args.AddRange(nameValues)
        End Sub

        ''' <summary>
        ''' EXISTS (subquery AND the inner conditions), when the inner filter holds any.
        ''' </summary>
        Public Sub Exists(ByVal subquery As String, ByVal inner As SearchFilter)
            If inner.Conditions.Count > 0 Then Add("EXISTS (" & subquery & " AND " & String.Join(" AND ", inner.Conditions) & ")", inner.Args.ToArray())
        End Sub

        Public Sub Place(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?)
            Add("a.FFLocalAgencyId = @FFLocalAgencyId", "@FFLocalAgencyId", FFLocalAgencyId)
            Add("c.FFClinicId = @FFClinicId", "@FFClinicId", FFClinicId)
        End Sub

        ''' <summary>
        ''' A name in column: the same name in any case, a prefix when wild, or the same Soundex
        ''' code (the same first letter in SQL, the code checked on resultColumn of the rows).
        ''' </summary>
        Public Sub Name(ByVal column As String, ByVal resultColumn As String, ByVal parameter As String, ByVal value As String, ByVal soundex As Boolean, Optional ByVal wild As Boolean = False)
            If String.IsNullOrEmpty(value) Then Return
            If soundex Then
                Dim code As String = SoundexCode(value)
                Add("UPPER(" & column & ") LIKE " & parameter, parameter, Left(code, 1) & "%")
                _soundexCodes.Add(New KeyValuePair(Of String, String)(resultColumn, code))
            Else
                Add("UPPER(" & column & ")" & If(wild, " LIKE ", " = ") & "UPPER(" & parameter & ")", parameter, value & If(wild, "%", ""))
            End If
        End Sub

        ''' <summary>
        ''' The column's value falls on the given day.
        ''' </summary>
        Public Sub Day(ByVal column As String, ByVal day As Date?)
            If day.HasValue Then Add(column & " >= @DayFrom AND " & column & " < @DayTo", "@DayFrom", day.Value.Date, "@DayTo", day.Value.Date.AddDays(1))
        End Sub

        Public Function Where() As String
            Return If(Conditions.Count = 0, "", " WHERE " & String.Join(" AND ", Conditions))
        End Function

        ''' <summary>
        ''' Removes the rows whose names do not have the Soundex codes sought, and the repeats of
        ''' a key; returns the number of rows left.
        ''' </summary>
        Public Function Keep(ByVal table As DataTable, ByVal key As String) As Integer
            Dim seen As New HashSet(Of Object)
            For Each row As DataRow In table.Select()
                If _soundexCodes.Any(Function(c) SoundexCode(If(TryCast(row(c.Key), String), "")) <> c.Value) OrElse
                    (key IsNot Nothing AndAlso Not seen.Add(row(key))) Then table.Rows.Remove(row)
            Next
            Return table.Rows.Count
        End Function

        Public Shared Function ParseDate(ByVal value As String) As Date?
            If String.IsNullOrEmpty(value) Then Return Nothing
            Return DateTime.Parse(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The American Soundex code: the first letter, then the digits of the following
        ''' consonants, a digit repeated only across a vowel, padded with zeros to four.
        ''' </summary>
        Public Shared Function SoundexCode(ByVal name As String) As String
            Const digits As String = "01230120022455012623010202"
            Dim letters As Char() = name.ToUpperInvariant().Where(Function(ch) ch >= "A"c AndAlso ch <= "Z"c).ToArray()
            If letters.Length = 0 Then Return ""
            Dim code As String = letters(0)
            Dim last As Char = digits(AscW(letters(0)) - 65)
            For Each ch As Char In letters.Skip(1)
                Dim digit As Char = digits(AscW(ch) - 65)
                If digit <> "0"c AndAlso digit <> last Then code &= digit
                If ch <> "H"c AndAlso ch <> "W"c Then last = digit
            Next
            Return (code & "000").Substring(0, 4)
        End Function
    End Class

    ''' <summary>
    ''' A search: fills the table ResultTable with the rows that the given criteria select.
    ''' </summary>
    Public MustInherit Class SearchDataset
        Inherits ClinicDataSet

        Public Const ResultTable As String = "SearchResult"
        Friend Const MemberColumns As String = "m.BFam_ID, f.FFFamilyId, m.ID AS FMem_ID, m.FFMemberId, m.OldMemberId, m.FirstName, m.LastName, m.BirthDt, m.Sex, " &
            "f.MailingZip, f.HomePhoneAreaCd, f.HomePhoneNr, c.FFClinicId, a.FFLocalAgencyId"

        ''' <summary>
        ''' Joins the clinic (c) of clinicColumn and its local agency (a).
        ''' </summary>
        Friend Shared Function Places(ByVal clinicColumn As String) As String
            Return " LEFT JOIN Clinic c ON c.ID = " & clinicColumn & " LEFT JOIN LocalAgency a ON a.ID = c.LA_ID"
        End Function

        Friend Function Search(ByVal sql As String, ByVal filter As SearchFilter, Optional ByVal key As String = Nothing) As Integer
            FillTable(ResultTable, sql & filter.Where(), filter.Args.ToArray())
            Return filter.Keep(Tables(ResultTable), key)
        End Function

        ''' <summary>
        ''' Members (m) of their family (f); n holds the names a filter seeks: the member's own,
        ''' and with alias its other names too.
        ''' </summary>
        Friend Function FindMembers(ByVal filter As SearchFilter, Optional ByVal [alias] As Boolean = False) As Integer
            Return Search("SELECT " & MemberColumns & ", n.FirstName AS NameFirst, n.LastName AS NameLast FROM FamilyMember m JOIN BenefitFamily f ON f.ID = m.BFam_ID" &
                Places("f.Cln_ID") & " JOIN " &
                If([alias], "(SELECT ID, FirstName, LastName FROM FamilyMember UNION SELECT FMem_ID, FirstName, LastName FROM MemberAlias) n", "FamilyMember n") &
                " ON n.ID = m.ID", filter, "FMem_ID")
        End Function

        ''' <summary>
        ''' The criteria of the advanced searches; birthDate is a date string (invariant culture).
        ''' </summary>
        Friend Shared Function PersonFilter(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal waitingList As Boolean?, ByVal lastName As String, ByVal firstName As String,
                                             ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String) As SearchFilter
            Dim filter As New SearchFilter()
            filter.Place(FFLocalAgencyId, FFClinicId)
            filter.Name("n.LastName", "NameLast", "@LastName", lastName, soundex.GetValueOrDefault())
            filter.Name("n.FirstName", "NameFirst", "@FirstName", firstName, soundex.GetValueOrDefault())
            filter.Day("m.BirthDt", SearchFilter.ParseDate(birthDate))
            filter.Add("f.MailingZip = @MailingZip", "@MailingZip", mailingZip)
            filter.Add("f.HomePhoneAreaCd = @AreaCd", "@AreaCd", homePhoneAreaCode)
            filter.Add("f.HomePhoneNr = @PhoneNr", "@PhoneNr", homePhoneNumber)
            If waitingList.GetValueOrDefault() Then filter.Add("EXISTS (SELECT 1 FROM Participant p JOIN WaitingList w ON w.Part_ID = p.ID WHERE p.FMem_ID = m.ID)")
            Return filter
        End Function

        ''' <summary>
        ''' Participants (p) with their family's peer counsellor (b).
        ''' </summary>
        Friend Function FindBFPC(ByVal filter As SearchFilter, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal BFPCFirstName As String, ByVal BFPCLastName As String,
                                 ByVal soundex As Boolean, ByVal category As String, ByVal BFPCNotAssigned As Boolean, ByVal BFPCRecentlyAssigned As Boolean, ByVal WICStatusCd As String) As Integer
            filter.Place(FFLocalAgencyId, FFClinicId)
            filter.Name("b.FirstName", "BFPCFirstName", "@BFPCFirstName", BFPCFirstName, soundex)
            filter.Name("b.LastName", "BFPCLastName", "@BFPCLastName", BFPCLastName, soundex)
            filter.Add("p.CategoryCd = @CategoryCd", "@CategoryCd", category)
            filter.Add("p.WICStatusCd = @WICStatusCd", "@WICStatusCd", WICStatusCd)
            If BFPCNotAssigned Then filter.Add("f.BFPC_ID IS NULL")
            If BFPCRecentlyAssigned Then filter.Add("f.BFPCAssignDt >= @AssignedSince", "@AssignedSince", DateTime.Today.AddDays(-30))
            Return Search("SELECT " & MemberColumns & ", p.CategoryCd, p.WICStatusCd, b.FirstName AS BFPCFirstName, b.LastName AS BFPCLastName, f.BFPCAssignDt " &
                "FROM FamilyMember m JOIN BenefitFamily f ON f.ID = m.BFam_ID JOIN Participant p ON p.FMem_ID = m.ID LEFT JOIN BFPC b ON b.ID = f.BFPC_ID" & Places("f.Cln_ID"), filter)
        End Function
    End Class

    Public Class FamilySearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' The members that match every given criterion; the FMGS year and check number match
        ''' one checkbook of the member, the EBT card one of the family.
        ''' </summary>
        Public Sub SearchFamily(ByVal FFFamilyId As Integer?, ByVal FFMemberId As Integer?, ByVal oldMemberId As String, ByVal FINumber As String, ByVal FmgsYear As String, ByVal checkNumber As Integer?,
                                ByVal EbtCardNumber As Decimal?, ByVal economicUnitNumber As Long?)
            Dim filter As New SearchFilter()
            filter.Add("f.FFFamilyId = @FFFamilyId", "@FFFamilyId", FFFamilyId)
            filter.Add("m.FFMemberId = @FFMemberId", "@FFMemberId", FFMemberId)
            filter.Add("m.OldMemberId = @OldMemberId", "@OldMemberId", oldMemberId)
            filter.Add("EXISTS (SELECT 1 FROM Participant p JOIN FI i ON i.Part_ID = p.ID WHERE p.FMem_ID = m.ID AND i.FI_Nr = @FINumber)", "@FINumber", FINumber)
            Dim checkBook As New SearchFilter()
            checkBook.Add("g.FmgsYear = @FmgsYear", "@FmgsYear", FmgsYear)
            checkBook.Add("@CheckNr BETWEEN b.FirstCheckNr AND b.LastCheckNr", "@CheckNr", checkNumber)
            filter.Exists("SELECT 1 FROM Participant p JOIN FMCheckBook b ON b.Part_ID = p.ID JOIN FMGS g ON g.ID = b.FMGS_ID WHERE p.FMem_ID = m.ID", checkBook)
            filter.Add("EXISTS (SELECT 1 FROM IncomeFamily i JOIN EBTCard e ON e.IncF_ID = i.ID WHERE i.BFam_ID = f.ID AND e.CardNr = @CardNr)",
                "@CardNr", If(EbtCardNumber.HasValue, CObj(Decimal.ToInt64(EbtCardNumber.Value)), Nothing))
            filter.Add("f.EconomicUnitNr = @EconomicUnitNr", "@EconomicUnitNr", economicUnitNumber)
            FindMembers(filter)
        End Sub
    End Class

    Public Class FamilySearchNonSimpleDataset
        Inherits SearchDataset

        Public Sub AdvancedSearch(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal [alias] As Boolean?, ByVal waitingList As Boolean?, ByVal lastName As String,
                                  ByVal firstName As String, ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String)
            FindMembers(PersonFilter(FFLocalAgencyId, FFClinicId, soundex, waitingList, lastName, firstName, birthDate, mailingZip, homePhoneAreaCode, homePhoneNumber), [alias].GetValueOrDefault())
        End Sub

        ''' <summary>
        ''' As AdvancedSearch without aliases; an FFMemberID of 0 is no criterion.
        ''' </summary>
        Public Sub ParticipantSketchSearch(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal waitingList As Boolean?, ByVal lastName As String, ByVal firstName As String,
                                           ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String, ByVal FFMemberID As Integer)
            Dim filter As SearchFilter = PersonFilter(FFLocalAgencyId, FFClinicId, soundex, waitingList, lastName, firstName, birthDate, mailingZip, homePhoneAreaCode, homePhoneNumber)
            If FFMemberID <> 0 Then filter.Add("m.FFMemberId = @FFMemberId", "@FFMemberId", FFMemberID)
            FindMembers(filter)
        End Sub
    End Class

    Public Class RetParticipantSimpleSearchDataset
        Inherits SearchDataset

        Public Sub Fill(ByVal FFLocalAgencyID As Integer?, ByVal FFFamilyId As Integer?, ByVal FFMemberID As Integer?, ByVal oldParticipantID As String)
            Dim filter As New SearchFilter()
            filter.Place(FFLocalAgencyID, Nothing)
            filter.Add("f.FFFamilyId = @FFFamilyId", "@FFFamilyId", FFFamilyId)
            filter.Add("m.FFMemberId = @FFMemberId", "@FFMemberId", FFMemberID)
            filter.Add("m.OldMemberId = @OldMemberId", "@OldMemberId", oldParticipantID)
            FindMembers(filter)
        End Sub
    End Class

    Public Class RetParticipantAdvSearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' As AdvancedSearch, leaving out the members of the family currentFamilyId (an FF family
        ''' number).
        ''' </summary>
        Public Sub Fill(ByVal currentFamilyId As Integer?, ByVal FFLocalAgencyID As Integer?, ByVal FFClinicID As Integer?, ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String,
                        ByVal useSoundexSearch As Boolean?, ByVal aliasName As Boolean?, ByVal zipCode As String, ByVal areaCode As String, ByVal phoneNumber As String)
            Dim filter As SearchFilter = PersonFilter(FFLocalAgencyID, FFClinicID, useSoundexSearch, Nothing, lastName, firstName, birthDate, zipCode, areaCode, phoneNumber)
            filter.Add("(f.FFFamilyId IS NULL OR f.FFFamilyId <> @CurrentFamilyId)", "@CurrentFamilyId", currentFamilyId)
            FindMembers(filter, aliasName.GetValueOrDefault())
        End Sub
    End Class

    Public Class DualParticipantSearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' Members in every family by name (a prefix when wild), sex and birth date; disconnected
        ''' has no bearing on the search.
        ''' </summary>
        Public Sub Fill(ByVal disconnected As Boolean, ByVal firstName As String, ByVal firstNameWild As Boolean, ByVal lastName As String, ByVal lastNameWild As Boolean, ByVal sex As String, ByVal dateOfBirth As Date?)
            Dim filter As New SearchFilter()
            filter.Name("m.FirstName", "FirstName", "@FirstName", firstName, False, firstNameWild)
            filter.Name("m.LastName", "LastName", "@LastName", lastName, False, lastNameWild)
            filter.Add("m.Sex = @Sex", "@Sex", sex)
            filter.Day("m.BirthDt", dateOfBirth)
            FindMembers(filter)
        End Sub
    End Class

    Public Class BFPCCaseloadSearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' Participants by their names (soundex applies to these), their family's counsellor and
        ''' their category and WIC status; returns the number of rows found.
        ''' </summary>
        Public Function Fill(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean, ByVal lastName As String, ByVal firstName As String, ByVal BFPCFirstName As String,
                             ByVal BFPCLastName As String, ByVal category As String, ByVal BFPCNotAssigned As Boolean, ByVal BFPCRecentlyAssigned As Boolean, ByVal WICStatusCd As String) As Integer
            Dim filter As New SearchFilter()
            filter.Name("m.LastName", "LastName", "@LastName", lastName, soundex)
            filter.Name("m.FirstName", "FirstName", "@FirstName", firstName, soundex)
            Return FindBFPC(filter, FFLocalAgencyId, FFClinicId, BFPCFirstName, BFPCLastName, False, category, BFPCNotAssigned, BFPCRecentlyAssigned, WICStatusCd)
        End Function
    End Class

    Public Class BFPCAssignmentSearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' Participants by their family's counsellor (soundex applies to the counsellor's names),
        ''' category and WIC status; returns the number of rows found.
        ''' </summary>
        Public Function Fill(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal BFPCFirstName As String, ByVal BFPCLastName As String, ByVal category As String,
                             ByVal BFPCNotAssigned As Boolean?, ByVal BFPCRecentlyAssigned As Boolean?, ByVal WICStatusCd As String) As Integer
            Return FindBFPC(New SearchFilter(), FFLocalAgencyId, FFClinicId, BFPCFirstName, BFPCLastName, soundex.GetValueOrDefault(), category,
                BFPCNotAssigned.GetValueOrDefault(), BFPCRecentlyAssigned.GetValueOrDefault(), WICStatusCd)
        End Function
    End Class

    Public Class WaitingListSearchDataset
        Inherits SearchDataset

        ''' <summary>
        ''' Waiting-list entries by their clinic, category, priority and effective date, from
        ''' effStartDate through effEndDate (date strings, invariant culture).
        ''' </summary>
        Public Sub Fill(ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal category As String, ByVal priority As Integer?, ByVal effStartDate As String, ByVal effEndDate As String)
            Dim filter As New SearchFilter()
            filter.Place(FFLocalAgencyId, FFClinicId)
            filter.Add("w.CategoryCd = @CategoryCd", "@CategoryCd", category)
            filter.Add("w.PriorityNr = @PriorityNr", "@PriorityNr", priority)
            filter.Add("w.EffectiveDt >= @EffStart", "@EffStart", SearchFilter.ParseDate(effStartDate))
            filter.Add("w.EffectiveDt < @EffEnd", "@EffEnd", SearchFilter.ParseDate(effEndDate)?.AddDays(1))
            Search("SELECT " & MemberColumns & ", w.Part_ID, w.CategoryCd, w.PriorityNr, w.EffectiveDt FROM WaitingList w JOIN Participant p ON p.ID = w.Part_ID " &
                "JOIN FamilyMember m ON m.ID = p.FMem_ID JOIN BenefitFamily f ON f.ID = m.BFam_ID" & Places("w.Cln_ID"), filter)
        End Sub
    End Class

    Public Class InvestigatorFamilySearchDataset
        Inherits SearchDataset

        Public Sub SearchInvestigatorFamily(ByVal FFLocalAgencyId As Integer?, ByVal investigatorTypeCode As String)
            Dim filter As New SearchFilter()
            filter.Place(FFLocalAgencyId, Nothing)
            filter.Add("i.InvestigatorTypeCd = @InvestigatorTypeCd", "@InvestigatorTypeCd", investigatorTypeCode)
            Search("SELECT i.ID, i.BFam_ID, f.FFFamilyId, i.InvestigatorTypeCd, i.InvestigatorNm, c.FFClinicId, a.FFLocalAgencyId " &
                "FROM FamilyInvestigator i JOIN BenefitFamily f ON f.ID = i.BFam_ID" & Places("f.Cln_ID"), filter)
        End Sub
    End Class

End Namespace
