Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    ''' <summary>
    ''' Single statements that the service runs on the database outside the datasets: lookups,
    ''' counters and small updates. Each developer's members live in their own partial file.
    ''' </summary>
    Partial Public Class ClinicServicesDataUtility

        ''' <summary>
        ''' For each submitted sfi, the id of a stored StateFI with the same lines (PCon_ID,
        ''' ItemQt) counted by multiplicity, else Nothing.
        ''' </summary>
        Public Function GetStateFIs(ByVal xml As XDocument) As Dictionary(Of Guid, Guid?)
            Return FindStoredMatches(xml, "sfi", "sfiid", "qty",
                "SELECT c.SFI_ID AS OwnerId, c.PCon_ID AS LineId, c.ItemQt AS LineNr FROM SFIContents c INNER JOIN StateFI s ON s.ID = c.SFI_ID " &
                "WHERE c.SFI_ID IN (SELECT SFI_ID FROM SFIContents WHERE PCon_ID = @id AND ItemQt = @nr)")
        End Function

        ''' <summary>
        ''' For each submitted SRx, the id of a stored StateRx with the same lines (SFI_ID,
        ''' FISeqNr) counted by multiplicity, else Nothing.
        ''' </summary>
        Public Function GetStateRxs(ByVal xml As XDocument) As Dictionary(Of Guid, Guid?)
            Return FindStoredMatches(xml, "SRx", "SRxid", "seqNr",
                "SELECT c.SRx_ID AS OwnerId, c.SFI_ID AS LineId, c.FISeqNr AS LineNr FROM SRxContents c INNER JOIN StateRx s ON s.ID = c.SRx_ID " &
                "WHERE c.SRx_ID IN (SELECT SRx_ID FROM SRxContents WHERE SFI_ID = @id AND FISeqNr = @nr)")
        End Function

        ''' <summary>
        ''' Reads the stored owners that hold the submitted entry's first line and keeps the
        ''' first whose sorted lines equal the submitted ones. An entry without lines matches none.
        ''' </summary>
        Private Function FindStoredMatches(ByVal xml As XDocument, ByVal entryName As String, ByVal idName As String, ByVal numberName As String, ByVal sql As String) As Dictionary(Of Guid, Guid?)
            Dim result As New Dictionary(Of Guid, Guid?)
            For Each entry As XElement In xml.Root.Elements(entryName)
                Dim lines As List(Of String) = (From item In entry.Elements("items").Elements("item")
                                                Select LineKey(item.Element("id").Value, item.Element(numberName).Value)).OrderBy(Function(l) l).ToList()
                Dim match As Guid? = Nothing
                If lines.Count > 0 Then
                    Dim first() As String = lines(0).Split("|"c)
                    Dim candidates As New DataTable()
                    DataAccess.Fill(candidates, sql, "@id", Guid.Parse(first(0)), "@nr", CInt(first(1)))
                    match = (From row In candidates.Rows.Cast(Of DataRow)()
                             Group row By owner = CType(ConvertValue(row("OwnerId"), GetType(Guid)), Guid) Into Group
                             Where Group.Select(Function(r) LineKey(r("LineId"), r("LineNr"))).OrderBy(Function(l) l).SequenceEqual(lines)
                             Select CType(owner, Guid?)).FirstOrDefault()
                End If
                result(Guid.Parse(entry.Element(idName).Value)) = match
            Next
            Return result
        End Function

        Private Shared Function LineKey(ByVal id As Object, ByVal number As Object) As String
            Return CType(ConvertValue(id, GetType(Guid)), Guid).ToString() & "|" & CInt(number).ToString()
        End Function

        Public Function IsStateFIEqual(ByVal stateFI As StateFI, ByVal id As Guid) As Boolean
            Return stateFI.ID.Equals(id)
        End Function

        Public Function IsStateRXEqual(ByVal stateRx As StateRx, ByVal id As Guid) As Boolean
            Return stateRx.ID.Equals(id)
        End Function

        ''' <summary>
        ''' Adds count to the clinic's issued-FI counter.
        ''' </summary>
        Public Sub UpdateFINumbersIssued(ByVal clinicId As Guid, ByVal count As Byte)
            DataAccess.Execute("UPDATE Clinic SET FINumbersIssued = FINumbersIssued + @count WHERE ID = @id", "@count", CInt(count), "@id", clinicId)
        End Sub

        ''' <summary>
        ''' Moves the members named by the comma-separated FF member ids into the family and
        ''' returns a message naming the ids that no member holds; empty when all moved.
        ''' </summary>
        Public Function UpdateRetrieveParticipants(ByVal familyId As Guid, ByVal FFMemberIds As String, ByVal stfpId As Guid) As String
            Dim notMoved As New List(Of String)
            For Each ffMemberId As String In If(FFMemberIds, String.Empty).Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0)
                Dim number As Integer
                If Not Integer.TryParse(ffMemberId, number) OrElse
                    DataAccess.Execute("UPDATE FamilyMember SET BFam_ID = @familyId, ModifyDt = @now WHERE FFMemberId = @ffMemberId",
                                       "@familyId", familyId, "@now", DateTime.UtcNow, "@ffMemberId", number) = 0 Then
                    notMoved.Add(ffMemberId)
                End If
            Next
            If notMoved.Count = 0 Then Return String.Empty
            Return String.Format("The following participants could not be retrieved: {0}", String.Join(", ", notMoved))
        End Function

        ''' <summary>
        ''' True when a check number from firstCheckNr to lastCheckNr of the FMGS is already on
        ''' another participant's checkbook.
        ''' </summary>
        Public Function CheckForFMCoupons(ByVal participantId As Guid, ByVal firstCheckNr As Integer, ByVal lastCheckNr As Integer, ByVal FMGSId As Guid) As Boolean
            Return CInt(DataAccess.Scalar("SELECT COUNT(*) FROM FMCheckBook WHERE FMGS_ID = @fmgs AND Part_ID <> @part AND FirstCheckNr <= @last AND LastCheckNr >= @first",
                                          "@fmgs", FMGSId, "@part", participantId, "@last", lastCheckNr, "@first", firstCheckNr)) > 0
        End Function

    End Class

End Namespace
