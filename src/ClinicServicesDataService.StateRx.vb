' Reconciles a benefit family's state FI and state Rx definitions against stored ones, saves only
' the new distinct ones and rewrites participant references to the resolved IDs. UpdateStateRx
' sends FI contents as XML to GetStateFIs and resolves each unmatched FI through CheckSFI and
' CheckSFIContent. It then rewrites the Rx lines to those FI IDs and resolves the Rx definitions
' the same way, so FIs must be resolved before Rx XML is built. The accepted set is saved with a
' bounded retry, then both ID maps are applied to participant Rx, EBT issuance or FI rows.
' UpdateStateRxInformation is a separate path that matches each Rx against the SRxContents table
' by direct SQL and either inserts it or repoints participants.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports TALMEBEX.ErrorLoggingServices.Services

Imports System.Xml.Linq

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService


#Region " Methods "

#Region " Private Methods "

#Region "File Submission"
    Private Sub UpdateStateRx(ByVal sessionId As Guid, ByVal entity As BenefitFamilyDatasetEntity, ByVal isEBTState As Boolean, ByRef errorId As Integer)

        Try
            ' Maps each submitted FI ID to the ID it resolves to; the code treats a value of
            ' Nothing or Guid.Empty as unresolved.
            Dim returnStateFI As Dictionary(Of Guid, Guid?) = New Dictionary(Of Guid, Guid?)
            Dim returnStateSRx As Dictionary(Of Guid, Guid?) = New Dictionary(Of Guid, Guid?)
            Dim dbSFIList As ServiceList(Of StateFI) = New ServiceList(Of StateFI)
            Dim dbSRxList As Dictionary(Of Guid, StateRx) = New Dictionary(Of Guid, StateRx)
            ' Collects only the FI and Rx definitions that turn out to be new and distinct; this
            ' is what gets converted and saved later.
            Dim updatedInformation As BenefitFamilyDatasetEntity = New BenefitFamilyDatasetEntity
            Dim dataUtility As New ClinicServicesDataUtility

            'SFI portion of the	update
            Dim xmlParam As XDocument = New XDocument(New XElement("sfis"))
            Dim root As XElement = xmlParam.Root
            'LOOP over SFIs and item
            For Each StateFI In entity.StateFIList
                ' Each FI becomes an sfi element holding its sfiid and an items list of id/qty
                ' pairs, taken from product content ID and item quantity.
                Dim sfi As XElement = New XElement("sfi", New XElement("sfiid", New XText(StateFI.ID.ToString)))
                Dim items As XElement = New XElement("items")
                sfi.Add(items)

                For Each item In StateFI.SFIContentsList
                    Dim itemElement As XElement = New XElement("item", New XElement("id", New XText(item.PCon_ID.ToString)), New XElement("qty", New XText(item.ItemQt.ToString)))
                    items.Add(itemElement)
                Next
                root.Add(sfi)
            Next
            'GetList of SFIs
            returnStateFI = dataUtility.GetStateFIs(xmlParam)
            'enter into updateResult
            Dim updatedResultSFi As Dictionary(Of Guid, Guid?) = New Dictionary(Of Guid, Guid?)
            ' The loop below walks a copy of the keys, so it can write returnStateFI(key) without
            ' enumerating the dictionary it changes.
            For Each key In returnStateFI.Keys
                updatedResultSFi.Add(key, returnStateFI(key))
            Next

            For Each key In updatedResultSFi.Keys

                Dim id As Guid = key
                ' An unresolved FI is looked up among the submitted ones; if found it keeps its
                ' own ID and is queued for saving unless an identical one is already queued.
                If Not returnStateFI(key).HasValue OrElse returnStateFI(key).Equals(Guid.Empty) Then
                    'wasn't found
                    Dim existingSFI As StateFI = (From stFI As StateFI In entity.StateFIList _
                                               Where New ClinicServicesDataUtility().IsStateFIEqual(stFI, id)).FirstOrDefault

                    ' CheckSFI gets returnStateFI(key) ByRef, so when an identical FI is already
                    ' in updatedInformation VB writes that FI's ID back into the dictionary entry
                    ' and the duplicate is not added; e.g. two submitted FIs both holding product
                    ' P x2 both resolve to the first one's ID.
                    If Not existingSFI Is Nothing Then
                        'INSERT value into updateResult
                        returnStateFI(key) = key
                        'insert into sfi list
                        If CheckSFI(updatedInformation, existingSFI, returnStateFI(key)) Then
                            returnStateFI(key) = key
                            updatedInformation.StateFIList.Add(existingSFI)
                        End If

                    End If
                    'doing this to make sure it is being found again for the SRx portion

                End If
            Next

            'Build xmlparam
            xmlParam = New XDocument(New XElement("SRxs"))
            root = xmlParam.Root
            For Each stateRx As StateRx In entity.StateRxList
                Dim srx As XElement = New XElement("SRx", New XElement("SRxid", New XText(stateRx.ID.ToString)))
                Dim srxitems As XElement = New XElement("items")
                srx.Add(srxitems)
                Dim content As String
                content = String.Empty
                For Each item In stateRx.SRxContentsList
                    ' Rewrites the submitted Rx lines in place to the resolved FI IDs, so
                    ' duplicate FIs collapse and Rx comparison works on resolved IDs.
                    If returnStateFI.ContainsKey(item.SFI_ID) Then item.SFI_ID = returnStateFI.Item(item.SFI_ID)
                    Dim itemElement As XElement = New XElement("item", New XElement("id", New XText(item.SFI_ID.ToString)), New XElement("seqNr", New XText(item.FISeqNr.ToString)))
                    srxitems.Add(itemElement)
                Next
                root.Add(srx)
            Next
            'GetList of SRx
            returnStateSRx = dataUtility.GetStateRxs(xmlParam)
            'enter into updateResult
            Dim updatedSRxResult As Dictionary(Of Guid, Guid?) = New Dictionary(Of Guid, Guid?)
            For Each key In returnStateSRx.Keys
                updatedSRxResult.Add(key, returnStateSRx(key))
            Next
            For Each key In updatedSRxResult.Keys

                Dim id As Guid = key
                ' Same resolution as for FIs: an unresolved Rx keeps its own ID unless CheckSRx
                ' finds an identical accepted Rx, whose ID then comes back through the ByRef
                ' argument.
                If Not returnStateSRx(key).HasValue OrElse returnStateSRx(key).Equals(Guid.Empty) Then
                    'SRx wasn't found
                    Dim existingSRx As StateRx = (From stRx As StateRx In entity.StateRxList _
                                               Where New ClinicServicesDataUtility().IsStateRXEqual(stRx, id)).FirstOrDefault
                    If Not existingSRx Is Nothing Then
                        'INSERT value into updateResult
                        returnStateSRx(key) = key
                        'insert into the SRx list
                        If CheckSRx(updatedInformation, existingSRx, returnStateSRx(key)) Then
                            returnStateSRx(key) = key
                            updatedInformation.StateRxList.Add(existingSRx)
                        End If
                    End If
                End If
            Next

            'create new dataset with sfis and srxs and save state rx
            Dim updatedDataSet As New BenefitFamilyDataset


            Dim dsc As New BenefitFamilyConvertor
            ' Only the accepted new FI and Rx definitions become dataset rows; resolved ones are
            ' not saved again.
            dsc.LoadCollectionIntoDataset(updatedDataSet, updatedInformation)
            'save dataset
            Dim tryAttempt As Integer = 0
            ' Up to three save attempts: the listed SQL error numbers are retried after a 1.2
            ' second pause, the third such failure is rethrown, and any other error ends the loop
            ' and is rethrown at once.
            While tryAttempt < 3
                Try
                    updatedDataSet.SaveStateRxDataset()
                    tryAttempt = 3
                Catch ex As System.Data.SqlClient.SqlException
                    Select Case ex.Number
                        Case -2, 3, 6, 7, 9, 1205
                            'Deadlock condition...retry 3 times
                            tryAttempt = tryAttempt + 1
                            If tryAttempt >= 3 Then
                                Throw
                            End If
                            ' Only error -2 is logged; the first log creates errorId, later ones
                            ' pass it back in, and the ByRef parameter hands it to the caller.
                            If ex.Number = -2 Then
                                Dim errorLoggingService As New ErrorLoggingService
                                If errorId = 0 Then
                                    errorId = errorLoggingService.SaveErrorLog(ex, sessionId, "WCF Services - UpdateStateRx")
                                Else
                                    errorId = errorLoggingService.SaveErrorLog(errorId, ex, sessionId, "WCF Services - UpdateStateRx")
                                End If
                            End If
                            System.Threading.Thread.Sleep(1200)
                        Case Else
                            tryAttempt = 3
                            Throw
                    End Select
                Catch exc As Exception
                    ' A Throw inside the SqlException handler does not land here, because sibling
                    ' Catch blocks of one Try do not handle each other's exceptions.
                    tryAttempt = 3
                    Throw
                End Try
            End While

            'updating child tables with FI savingDC
            For Each fm As FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                ' Only the first benefit family is walked, so BenefitFamilyList must hold at least
                ' one entry.
                For Each part As Participant In fm.ParticipantList
                    For Each partRx As ParticipantRX In part.ParticipantRXList
                        ' Only new or changed participant Rx rows are remapped; each of the three
                        ' Rx references is replaced when its ID is a key of returnStateSRx, and
                        ' empty optional references are skipped.
                        If partRx.isChanged OrElse partRx.isNew Then
                            'update with sRx id
                            If returnStateSRx.ContainsKey(partRx.SRx_ID) Then
                                partRx.SRx_ID = returnStateSRx(partRx.SRx_ID)
                            End If
                            If partRx.SRx1_ID.HasValue AndAlso returnStateSRx.ContainsKey(partRx.SRx1_ID.Value) Then
                                partRx.SRx1_ID = returnStateSRx(partRx.SRx1_ID.Value)
                            End If
                            If partRx.SRX2_ID.HasValue AndAlso returnStateSRx.ContainsKey(partRx.SRX2_ID.Value) Then
                                partRx.SRX2_ID = returnStateSRx(partRx.SRX2_ID.Value)
                            End If
                        End If
                    Next
                    ' With isEBTState set the FI IDs are rewritten on EBT issuance rows, otherwise
                    ' on FI rows.
                    If isEBTState Then
                        For Each ebtiss As ParticipantEBTIssuance In part.ParticipantEBTIssuanceList
                            'matching sfi's found replacing ids
                            If returnStateFI.ContainsKey(ebtiss.SFI_ID) Then
                                ebtiss.SFI_ID = returnStateFI.Item(ebtiss.SFI_ID)
                            End If
                        Next
                    Else
                        For Each aFI As FI In part.FIList
                            If returnStateFI.ContainsKey(aFI.SFI_ID) Then
                                aFI.SFI_ID = returnStateFI.Item(aFI.SFI_ID)
                            End If
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when no accepted Rx with the same line count has identical contents; at the
    ''' first identical one it returns False and sets srxId to that Rx's ID, otherwise srxId is
    ''' untouched. An empty StateRxList returns True.
    ''' </summary>
    Private Function CheckSRx(ByVal stateRxEntity As BenefitFamilyDatasetEntity, ByVal sourceSrx As StateRx, ByRef srxId As Guid) As Boolean

        Dim rtnValue As Boolean = True
        For Each entitySrx As StateRx In stateRxEntity.StateRxList
            'check it has the same number of lines
            If entitySrx.SRxContentsList.Count() = sourceSrx.SRxContentsList.Count Then
                rtnValue = CheckSRxContent(entitySrx, sourceSrx)
                If rtnValue = False Then
                    srxId = entitySrx.ID
                    Exit For
                End If
            End If
        Next

        Return rtnValue
    End Function
    ''' <summary>
    ''' Returns True when the two differ: every source line must find a db line with the same SFI_ID
    ''' and FISeqNr. Lines are not consumed, so repeated source lines may all match one db line. A
    ''' source with no lines yields True.
    ''' </summary>
    Private Function CheckSRxContent(ByVal dbSrx As StateRx, ByVal sourceSRx As StateRx) As Boolean
        Dim constraintTable As Collections.Hashtable = New Hashtable
        Dim rtnValue As Boolean = False

        For Each sc As SRxContents In sourceSRx.SRxContentsList
            constraintTable.Clear()
            constraintTable.Add("SFI_ID", sc.SFI_ID)
            constraintTable.Add("FISeqNr", sc.FISeqNr)
            ' Parsed as (… Is Nothing) = False, so rtnValue is True when a matching line exists.
            rtnValue = dbSrx.SRxContentsList.FindFirstInTheList(constraintTable) Is Nothing = False
            If rtnValue = False Then Exit For
        Next
        Return Not rtnValue
    End Function

    ''' <summary>
    ''' Same rules as CheckSRx, but for FIs: False with sfiId set means an identical accepted FI was
    ''' found.
    ''' </summary>
    Private Function CheckSFI(ByVal stateRxEntity As BenefitFamilyDatasetEntity, ByVal sourceSFI As StateFI, ByRef sfiId As Guid) As Boolean
        Dim rtnValue As Boolean = True
        For Each entitySFI As StateFI In stateRxEntity.StateFIList
            'check it has the same number of lines
            If entitySFI.SFIContentsList.Count() = sourceSFI.SFIContentsList.Count Then
                rtnValue = CheckSFIContent(entitySFI, sourceSFI)
                If rtnValue = False Then
                    sfiId = entitySFI.ID
                    Exit For
                End If
            End If
        Next
        Return rtnValue
    End Function
    Private Function CheckSFIContent(ByVal dbSFI As StateFI, ByVal sourceSFI As StateFI) As Boolean
        Dim constraintTable As Collections.Hashtable = New Hashtable
        Dim rtnValue As Boolean = False
        ' Matched db lines are removed from this copy so each pairs with only one source line;
        ' e.g. source {P x2, P x2} against db {P x2, Q x1} matches the first line, fails on the
        ' second, and returns True.
        Dim dbContents As ServiceList(Of SFIContents) = New ServiceList(Of SFIContents)
        For Each sfi As SFIContents In dbSFI.SFIContentsList
            dbContents.Add(sfi)
        Next
        For Each sc As SFIContents In sourceSFI.SFIContentsList
            constraintTable.Clear()

            constraintTable.Add("PCon_ID", sc.PCon_ID)
            constraintTable.Add("ItemQt", sc.ItemQt)
            Dim item As SFIContents = dbContents.FindFirstInTheList(constraintTable)
            rtnValue = Not item Is Nothing
            If rtnValue = False Then
                Exit For
            Else
                dbContents.Remove(item)
            End If
        Next

        Return Not rtnValue
    End Function

    ''' <summary>
    ''' Each candidate ID with the same line count is loaded in turn, last row first, and checked
    ''' line by line until one holds every submitted line.
    ''' </summary>
    Private Sub UpdateStateRxInformation(ByVal entity As BenefitFamilyDatasetEntity, ByVal connectionString As String)
        For Each sRx In entity.StateRxList
            Dim connection As New SqlConnection(connectionString)
            Dim command As String = "select sRx_id, count(*) from SRxContents group by sRx_id having count(*) = @count"
            Dim com As New SqlCommand(command, connection)
            Dim param As New SqlParameter("@Count", SqlDbType.Int)
            param.Value = sRx.SRxContentsList.Count
            com.Parameters.Add(param)

            Dim da As New SqlDataAdapter(com)
            Dim dt As New DataTable("PossibleMatches")
            ' Fill opens and closes the connection itself. A submitted Rx with no lines gets no
            ' candidates, since HAVING count(*) = 0 matches no group, so it is inserted.
            da.Fill(dt)
            Dim notMatchDbSrxContent As Guid = Guid.Empty
            Dim matchDbSrxContent As Guid = Guid.Empty

            Dim i As Integer = dt.Rows.Count
            Dim result As Boolean = False
            While i > 0 And result = False

                command = "select SFI_ID, FISeqNr from SRXContents where SRx_ID=@srxId"
                com = New SqlCommand(command, connection)
                param = New SqlParameter("@srxId", SqlDbType.UniqueIdentifier)
                param.Value = dt.Rows(i - 1).Item("SRx_ID")
                com.Parameters.Add(param)

                da = New SqlDataAdapter(com)
                Dim dtCurrent As New DataTable("CurrentSet")
                da.Fill(dtCurrent)
                'Loop Thorough sRx entitySet
                Dim fullCheck As Boolean = False
                For Each sRxContent In sRx.SRxContentsList
                    fullCheck = StateRXInTable(sRxContent, dtCurrent)
                    If fullCheck = False Then
                        Exit For
                    End If
                Next
                If fullCheck = True Then
                    'equal confirm
                    matchDbSrxContent = sRx.SRxContentsList(0).SRx_ID
                    result = True
                    notMatchDbSrxContent = CType(dt.Rows(i - 1).Item("SRx_ID"), Guid)
                End If

                i = i - 1
            End While

            If result = False Then
                'UPDATE IN NOT EXISTS
                AddStateRx(sRx, connectionString)
                For Each sRxContent In sRx.SRxContentsList
                    AddStateRxContents(sRxContent, connectionString)
                Next
            Else
                'UPDATE PARTICIPANTRx
                UpdateParticipantRX(entity, matchDbSrxContent, notMatchDbSrxContent)
            End If

            ' Every processed Rx is emptied and marked with Guid.Empty; the marked entries are
            ' removed after the loop rather than while it enumerates the list.
            sRx.SRxContentsList.Clear()
            sRx.ID = Guid.Empty
        Next
        Dim removeSrxList As ServiceList(Of StateRx) = New ServiceList(Of StateRx)
        entity.StateRxList.FindInTheList(New Collections.Hashtable From {{"ID", Guid.Empty}}, removeSrxList)
        For Each remove In removeSrxList
            entity.StateRxList.Remove(remove)
        Next

    End Sub

    ''' <summary>
    ''' Scans rows from last to first and stops at the first with the same SFI_ID and FISeqNr; an
    ''' empty table returns False.
    ''' </summary>
    Private Function StateRXInTable(ByVal stateRXContents As SRxContents, ByVal dt As DataTable) As Boolean
        Dim result As Boolean = False
        Dim i As Integer = dt.Rows.Count

        While i > 0 And result = False
            result = StateRXCompareValues(stateRXContents, dt.Rows(i - 1))
            i = i - 1
        End While

        Return result
    End Function
    Private Function StateRXCompareValues(ByVal stateRXContents As SRxContents, ByVal sRxRow As DataRow) As Boolean
        Dim result As Boolean = True
        ' SFI_ID is compared with Equals on the boxed column value and FISeqNr with a late-bound
        ' =; Or evaluates both sides.
        If (Not sRxRow("SFI_ID").Equals(stateRXContents.SFI_ID)) _
            Or _
            (Not sRxRow("FISeqNr") = stateRXContents.FISeqNr) _
        Then
            result = False
        End If
        'no check of Pcon necessary

        Return result
    End Function

#End Region

#End Region

#End Region

End Class
