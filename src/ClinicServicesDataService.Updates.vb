Imports System.ServiceModel

Imports TALMEBEX.Disconnected.Services
Imports TALMEBEX.Services.Disconnected.BusinessObjects
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports Microsoft.ServiceModel.Samples

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService

    ''' <summary>
    ''' Flow: check the session, keep a compressed copy of the submitted entity when it is
    ''' disconnected, resolve state FIs and SRxs, count new FIs, save the family, update FI numbers
    ''' issued and the retrieve-participants data, then reload the family from storage and return
    ''' it. For a disconnected entity the earlier copy is then saved as a diffgram. Every exception
    ''' leaves as a FaultException carrying the error log id, which is 0 when nothing was logged.
    ''' </summary>
    Public Overloads Function RetrieveParticipants(ByVal entity As BenefitFamilyDatasetEntity, ByVal FFMemberIds As String, ByVal StfpId As System.Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity Implements IClinicServicesDataService.RetrieveParticipants
        Dim ds As New BenefitFamilyDataset
        Dim convertor As New BenefitFamilyConvertor
        ' Disconnected and Version are read here because entity is reassigned to the reloaded
        ' family at 640, and the diffgram below must carry the submitted values.
        Dim isEntityDisconnected As Boolean = entity.Disconnected
        Dim version As String = entity.Version
        Dim messages As New ServiceList(Of String)
        ' Shared ByRef with UpdateStateRx and SaveBenefitFamily. A retried timeout there creates a
        ' log entry, and the final error in the Catch below is added to that same entry instead of
        ' starting a new one. Zero means nothing has been logged yet.
        Dim errorLogId As Integer = 0
        ' Set only when the session check fails. The Catch then skips logging, but it still throws
        ' a fault, with error log id 0.
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(entity.SessionID) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' Compressed before UpdateStateRx and SaveBenefitFamily change the entity's ids, so
            ' the diffgram holds the entity as it was submitted. It stays Nothing for a connected
            ' entity.
            Dim benefitFamilyDS As Byte()
            benefitFamilyDS = Nothing
            If entity.Disconnected Then
                Using GZip As New GZipCompression(Of BenefitFamilyDatasetEntity)
                    benefitFamilyDS = GZip.Compress(entity)
                End Using
            End If

            ' And evaluates both counts. State FI and SRx resolution runs only when both lists
            ' have entries. It repoints participant prescriptions, issuances and FIs to stored
            ' ids, and this must happen before the save at 628 writes those ids.
            If entity.StateFIList.Count > 0 And entity.StateRxList.Count > 0 Then
                UpdateStateRx(entity.SessionID, entity, isEBTState, errorLogId)
            End If

            ' Counts FIs flagged isNew in the submitted entity before the save. newCln_ID keeps
            ' the Cln_ID of the last new FI visited. For example, three new FIs give a count of 3,
            ' all reported under that one clinic id.
            Dim FINumberCount As Integer = 0
            Dim newCln_ID As Guid = Guid.Empty

            ' This guards the (0) index below. UpdateStateRx, however, indexes the first family
            ' without such a check.
            If entity.BenefitFamilyList.Count > 0 Then
                For Each Fmem As FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                    For Each aParticipant As Participant In Fmem.ParticipantList
                        For Each aFI As FI In aParticipant.FIList
                            If aFI.isNew Then
                                newCln_ID = aFI.Cln_ID
                                FINumberCount = FINumberCount + 1
                            End If
                        Next
                    Next
                Next
            End If

            ' The dataset ds is passed in here and is cleared and refilled from storage after the
            ' save, at 638 and 639.
            SaveBenefitFamily(0, entity.SessionID, ds, entity, isEBTState, isMergeUtility, isFarmersMarketState, False, errorLogId)
            Dim dataUtility As ClinicServicesDataUtility = Nothing
            Dim updateSerMessage As String = String.Empty
            ' Skipped when there are no new FIs or the last one has an empty Cln_ID. CByte throws
            ' OverflowException above 255, and that exception reaches the Catch after the save at
            ' 628 has already run.
            If FINumberCount > 0 AndAlso (Not newCln_ID.Equals(Guid.Empty)) Then
                dataUtility = New ClinicServicesDataUtility
                dataUtility.UpdateFINumbersIssued(newCln_ID, CByte(FINumberCount))
            End If
            ' dataUtility is reused if it was created at 632, so 637 always has an instance.
            If dataUtility Is Nothing Then dataUtility = New ClinicServicesDataUtility

            ' The returned message is kept in a local variable because entity is replaced at 640.
            ' It is added to the reloaded entity's ServiceMessages only when it is non-empty.
            updateSerMessage = dataUtility.UpdateRetrieveParticipants(entity.FamilyId, FFMemberIds, StfpId)
            ' The dataset is cleared and refilled from storage for the family id. The caller
            ' therefore gets the stored state, including ids assigned or repointed during the
            ' save, not the objects it sent.
            ds.Clear()
            ds.FillBenefitFamilyDataset(entity.FamilyId, isEBTState, isMergeUtility, isFarmersMarketState)
            entity = convertor.LoadDatasetIntoCollection(ds)

            If Not String.IsNullOrEmpty(updateSerMessage) Then
                entity.ServiceMessages.Add(updateSerMessage)
            End If

            'If needed, send diffgrams for the disconnected entity
            If isEntityDisconnected Then
                ' benefitFamilyDS is set only when entity.Disconnected was True at 602. The
                ' diffgram gets a new id, the name "RetrieveParticipants", the submitted version
                ' and UTC times.
                If (Not benefitFamilyDS Is Nothing) Then
                    Using diffgramService As New DisconnectedDiffgramService
                        Dim dDiffgramDatasetEntity As New DisconnectedDiffgramDatasetEntity
                        Dim dLaptopDiffgram As New LaptopDiffgram

                        dLaptopDiffgram.ID = Guid.NewGuid()
                        dLaptopDiffgram.DatasetNm = "RetrieveParticipants"
                        dLaptopDiffgram.DatasetVersion = version
                        dLaptopDiffgram.Diffgram = benefitFamilyDS
                        dLaptopDiffgram.InsertDt = DateTime.UtcNow
                        dLaptopDiffgram.UpdateDt = DateTime.UtcNow
                        dLaptopDiffgram.isNew = True
                        dDiffgramDatasetEntity.LaptopDiffgramList.Add(dLaptopDiffgram)

                        diffgramService.SaveDiffgrams(dDiffgramDatasetEntity)

                    End Using
                End If
            End If
            ' Drops the reference to the compressed array once it has been stored.
            benefitFamilyDS = Nothing
        Catch ex As Exception
            ' A missing session is not logged. For any other failure, the current entity is
            ' compressed and attached to the log. If the failure comes after 640, that is the
            ' reloaded entity rather than the submitted one.
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                Dim compressedByteArray As Byte() = Nothing
                'Get the byte() of benefitFamilyDataset
                Using GZip As New GZipCompression(Of BenefitFamilyDatasetEntity)
                    compressedByteArray = GZip.Compress(entity)
                End Using
                ' A nonzero id means a retried save already logged. The overload that takes
                ' errorLogId adds to that entry.
                If errorLogId = 0 Then
                    errorLogId = errorLogger.SaveErrorLog(compressedByteArray, isEntityDisconnected, ex, entity.SessionID, "WCF Services - RetrieveParticipants")
                Else
                    errorLogId = errorLogger.SaveErrorLog(compressedByteArray, isEntityDisconnected, errorLogId, ex, entity.SessionID, "WCF Services - RetrieveParticipants")
                End If

            End If

            ' The original message, stack trace, source and inner exception are copied into the
            ' fault detail. The fault reason uses the fault's Message, and the fault code is
            ' "Service".
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
        ' This cleanup runs only on success, because the Catch always throws.
        ds.Clear()
        ds = Nothing
        convertor = Nothing
        Return entity

    End Function
    ''' <summary>
    ''' Updates are applied one at a time in list order through one data utility. If one fails, the
    ''' loop stops and the remaining updates are not applied. Updates already made are not undone by
    ''' this method, which begins no transaction.
    ''' </summary>
    Public Overloads Sub WaitingListUpdate(ByVal sessionId As System.Guid, ByVal waitingListUpdates As System.Collections.Generic.List(Of WaitingListUpdateParticipant), ByVal StfpId As System.Guid) Implements IClinicServicesDataService.WaitingListUpdate
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(sessionId) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim dataUtility As New ClinicServicesDataUtility()
            For Each listUpdate As WaitingListUpdateParticipant In waitingListUpdates
                dataUtility.WaitingListUpdate(listUpdate.Part_ID, listUpdate.Action, StfpId)
            Next
        Catch ex As Exception
            ' Declared inside the Catch, so a fault for a missing session carries 0. Each failure
            ' creates its own log entry, without any compressed payload.
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                errorLogId = errorLogger.SaveErrorLog(ex, sessionId, "WCF Services - WaitingListUpdates")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
    End Sub
    ''' <summary>
    ''' stfpID is nullable and is passed through unchanged to the data utility.
    ''' </summary>
    Public Overloads Sub UpdateAppointmentForTodayToSeen(ByVal sessionId As System.Guid, ByVal benefitFamilyId As System.Guid, ByVal stfpID As Nullable(Of System.Guid)) Implements IClinicServicesDataService.UpdateAppointmentForTodayToSeen
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(sessionId) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim dataUtility As New ClinicServicesDataUtility()
            dataUtility.UpdateAppointmentForTodayToSeen(benefitFamilyId, stfpID)
        Catch ex As Exception
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                errorLogId = errorLogger.SaveErrorLog(ex, sessionId, "WCF Services - UpdateAppointmentForTodayToSeen")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as WaitingListUpdate: one call per assignment in order, stopping at the first
    ''' failure. Assignments already made stay applied.
    ''' </summary>
    Public Overloads Sub BFPCAssignment(ByVal sessionId As System.Guid, ByVal BFPCAssignments As System.Collections.Generic.List(Of BFPCAssignment), ByVal StfpId As System.Guid) Implements IClinicServicesDataService.BFPCAssignment
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(sessionId) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim dataUtility As New ClinicServicesDataUtility()
            For Each anAssignment As BFPCAssignment In BFPCAssignments
                dataUtility.BFPCAssignment(anAssignment.BFam_ID, anAssignment.BFPC_ID, StfpId)
            Next
        Catch ex As Exception
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                errorLogId = errorLogger.SaveErrorLog(ex, sessionId, "WCF Services - BFPCAssignment")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
    End Sub

    ''' <summary>
    ''' The clinic's stored roster is filled first and the entity is loaded into that dataset. The
    ''' dataset is saved, then cleared and refilled, so the returned entity reflects the stored rows
    ''' after the save.
    ''' </summary>
    Public Function SaveRosterFamilyIds(ByVal clinicId As System.Guid, ByVal entity As FamilyRosterDatasetEntity) As FamilyRosterDatasetEntity Implements IClinicServicesDataService.SaveRosterFamilyIds
        Dim ds As New FamilyRosterDataset
        Dim convertor As New FamilyRosterConvertor
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(entity.SessionID) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' The clinic id, not the entity, selects which stored rows are loaded both before and
            ' after the save.
            ds.FillFamilyRosterDataset(clinicId)
            convertor.LoadCollectionIntoDataset(ds, entity)
            ds.SaveFamilyRosterDataset()
            ds.Clear()
            ds.FillFamilyRosterDataset(clinicId)
            entity = convertor.LoadDatasetIntoCollection(ds)
            ds.Clear()
            ds = Nothing
            convertor = Nothing

        Catch ex As Exception
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService

                ' The compressed entity is attached to the log. Here the overload without an
                ' existing error id is used, so each failure gets a new entry.
                Dim compressedByteArray As Byte() = Nothing
                'Get byte() of roster family Id object and pass that byte() to SaveErrorlog() method
                Using GZip As New GZipCompression(Of FamilyRosterDatasetEntity)
                    compressedByteArray = GZip.Compress(entity)
                End Using

                errorLogId = errorLogger.SaveErrorLog(compressedByteArray, ex, entity.SessionID, "WCF Services - SaveRosterFamilyIds")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
        Return entity
    End Function

    ''' <summary>
    ''' Mirrors SaveRosterFamilyIds for member rosters: fill by clinic, load the entity into the
    ''' dataset, save, refill, and convert back.
    ''' </summary>
    Public Function SaveRosterMembersIds(ByVal clinicId As System.Guid, ByVal entity As MemberRosterDatasetEntity) As MemberRosterDatasetEntity Implements IClinicServicesDataService.SaveRosterMembersIds
        Dim ds As New MemberRosterDataset
        Dim convertor As New MemberRosterConvertor
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(entity.SessionID) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ds.FillMemberRosterDataset(clinicId)
            convertor.LoadCollectionIntoDataset(ds, entity)
            ds.SaveMemberRosterDataset()
            ds.Clear()
            ds.FillMemberRosterDataset(clinicId)
            entity = convertor.LoadDatasetIntoCollection(ds)
            ds.Clear()
            ds = Nothing
            convertor = Nothing

        Catch ex As Exception
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                Dim compressedByteArray As Byte() = Nothing
                'Get byte() of roster member Id object and pass that byte() to SaveErrorlog() method
                Using GZip As New GZipCompression(Of MemberRosterDatasetEntity)
                    compressedByteArray = GZip.Compress(entity)
                End Using

                errorLogId = errorLogger.SaveErrorLog(compressedByteArray, ex, entity.SessionID, "WCF Services - SaveRosterMembersIds")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
        Return entity
    End Function

    ''' <summary>
    ''' Works like RetrieveParticipants without the state Rx step. It keeps a compressed copy when
    ''' disconnected, saves, reloads by family member and stores the copy as a diffgram.
    ''' </summary>
    Public Function SaveCertificationSnapshot(ByVal entity As CertificationSnapshotDataSetEntity) As CertificationSnapshotDataSetEntity Implements IClinicServicesDataService.SaveCertificationSnapshot

        Dim ds As New CertificationSnapshotDataSet
        Dim convertor As New CertificationSnapshotConvertor
        Dim isEntityDisconnected As Boolean = entity.Disconnected
        Dim version As String = entity.Version
        Dim sessionError As Boolean = False

        Try
            'Check if the session is active
            Using session As New ActiveSessionService.Services.ActiveSessionService
                If Not session.IsSessionExist(entity.SessionID) Then
                    sessionError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim certificationSnapshotDS As Byte()
            certificationSnapshotDS = Nothing
            If entity.Disconnected Then
                Using GZip As New GZipCompression(Of CertificationSnapshotDataSetEntity)
                    certificationSnapshotDS = GZip.Compress(entity)
                End Using
            End If

            ' The dataset is keyed by the first snapshot's FMem_ID. An empty list throws on the
            ' index, and a null FMem_ID throws InvalidOperationException from Value; both end as
            ' faults.
            ds.FillCertificationSnapshotDataSet(entity.CertificationSnapshotList(0).FMem_ID.Value)
            convertor.LoadCollectionIntoDataset(ds, entity)
            ds.SaveCertificationSnapshotDataSet()
            ds.Clear()

            ' Reloads for the same family member, so the returned entity contains only that
            ' member's stored snapshots.
            ds.FillCertificationSnapshotDataSet(entity.CertificationSnapshotList(0).FMem_ID.Value)
            entity = convertor.LoadDatasetIntoCollection(ds)

            If isEntityDisconnected Then
                If (Not certificationSnapshotDS Is Nothing) Then
                    Using diffgramService As New DisconnectedDiffgramService
                        Dim dDiffgramDatasetEntity As New DisconnectedDiffgramDatasetEntity
                        Dim dLaptopDiffgram As New LaptopDiffgram

                        dLaptopDiffgram.ID = Guid.NewGuid()
                        ' This name differs from the "RetrieveParticipants" name used above, so
                        ' each diffgram is stored under the dataset it came from.
                        dLaptopDiffgram.DatasetNm = "CertificationSnapshotDataSetEntity"
                        dLaptopDiffgram.DatasetVersion = version
                        dLaptopDiffgram.Diffgram = certificationSnapshotDS
                        dLaptopDiffgram.InsertDt = DateTime.UtcNow
                        dLaptopDiffgram.UpdateDt = DateTime.UtcNow
                        dLaptopDiffgram.isNew = True
                        dDiffgramDatasetEntity.LaptopDiffgramList.Add(dLaptopDiffgram)

                        diffgramService.SaveDiffgrams(dDiffgramDatasetEntity)
                    End Using
                    ' Drops the reference to the compressed array once it has been stored.
                    certificationSnapshotDS = Nothing
                End If
            End If

            ds.Clear()
            ds = Nothing
            convertor = Nothing
        Catch ex As Exception
            Dim errorLogId As Integer = 0
            If Not sessionError Then
                Dim errorLogger As New ErrorLoggingServices.Services.ErrorLoggingService
                Dim compressedByteArray As Byte() = Nothing
                'Get byte() of cert snapshot  and pass that byte() to SaveErrorlog() method
                Using GZip As New GZipCompression(Of CertificationSnapshotDataSetEntity)
                    ' If the failure comes after 887, the entity compressed here is the reloaded
                    ' one, not the submitted one.
                    compressedByteArray = GZip.Compress(entity)
                End Using

                errorLogId = errorLogger.SaveErrorLog(compressedByteArray, ex, entity.SessionID, "WCF Services - SaveCertificationSnapshot")
            End If
            Dim TALMEBEXFault As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(TALMEBEXFault, New FaultReason(TALMEBEXFault.Message), New FaultCode("Service"))
        End Try
        ' Reached only on success. Every failure path in the Catch throws.
        Return entity


    End Function


End Class
