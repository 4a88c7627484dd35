' Implements two WCF service operations of the clinic data service: one loads a scanned document
' by id, the other saves a benefit family. Both first confirm the caller's session through
' ActiveSessionService. Both turn any exception into a FaultException carrying a
' TALMEBEXServiceException. Session failures are flagged so they skip the error log and leave the
' log id at zero. The save compresses the incoming entity when it is marked disconnected, updates
' state Rx data, counts newly issued FIs, delegates to a SaveBenefitFamily overload, records the
' issued count, and then stores the compressed snapshot as a laptop diffgram.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports TALMEBEX.ActiveSessionService.Services
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.ErrorLoggingServices.Services
Imports TALMEBEX.Disconnected.Services
Imports DisconnectedDS = TALMEBEX.Services.Disconnected.BusinessObjects
Imports TALMEBEX.Disconnected.Services.DisconnectedDiffgramService
Imports Microsoft.ServiceModel.Samples

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService, IDisposable


#Region "Functions"
    Public Function GetScannedDocument(ByVal sessionId As System.Guid, ByVal id As System.Guid) As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.ScannedDocumentDatasetEntity Implements IClinicServicesDataService.GetScannedDocument
        Dim entity As ScannedDocumentDatasetEntity = New ScannedDocumentDatasetEntity
        Dim ds As ScannedDocumentDataset = New ScannedDocumentDataset
        Dim convertor As ScannedDocumentConvertor = New ScannedDocumentConvertor
        ' Set only just before the session exception is thrown, so the catch block can tell that
        ' failure apart and not log it.
        Dim isSessionException As Boolean = False

        Try
            'Checks to see if the calling client is currently in a session.
            Using session As New Global.TALMEBEX.ActiveSessionService.Services.ActiveSessionService
                If (Not session.IsSessionExist(sessionId)) Then
                    isSessionException = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ds.FillScannedDocument(id)

            ' The converter maps the filled dataset into the returned entity; on any failure the
            ' method throws instead of returning the empty entity created above.
            entity = convertor.LoadDatasetIntoCollection(ds)
        Catch ex As Exception
            ' Stays zero for a missing session, so the client fault then carries log id 0.
            Dim errorLogID As Integer = 0

            If Not isSessionException Then
                Dim errorLogger As New ErrorLoggingService
                errorLogID = errorLogger.SaveErrorLog(ex, sessionId, "WCF Services - GetScannedDocument")
            End If
            Dim exc As New TALMEBEXServiceException(errorLogID, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exc, New FaultReason(exc.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

    Public Function SaveBenefitFamily(ByVal entity As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.BenefitFamilyDatasetEntity, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.BenefitFamilyDatasetEntity Implements IClinicServicesDataService.SaveBenefitFamily
        Dim ds As BenefitFamilyDataset = New BenefitFamilyDataset
        Dim convertor As BenefitFamilyConvertor = New BenefitFamilyConvertor
        ' Captured up front because entity is replaced by the overload's return value below, and
        ' the diffgram step must use the values sent by the client.
        Dim packageDiffgramEnabled As Boolean = entity.Disconnected
        Dim packageDiffgramDatasetVersion As String = entity.Version
        Dim errorLogID As Integer = 0
        Dim isSessionException As Boolean = False
        Dim compressedByteArray() As Byte
        Try
            'Checks to see if the calling client is currently in a session.
            Using session As New Global.TALMEBEX.ActiveSessionService.Services.ActiveSessionService
                If (Not session.IsSessionExist(entity.SessionID)) Then
                    isSessionException = True

                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' The snapshot is taken before any save work, so the diffgram holds the entity exactly
            ' as received.
            compressedByteArray = Nothing
            If entity.Disconnected Then
                Using gzipCompression As New GZipCompression(Of BenefitFamilyDatasetEntity)
                    compressedByteArray = gzipCompression.Compress(entity)
                End Using
            End If

            ' And is not short-circuiting, so both counts are read; Rx is updated only when both
            ' lists are non-empty.
            If entity.StateFIList.Count > 0 And entity.StateRxList.Count > 0 Then
                UpdateStateRx(entity.SessionID, entity, isEBTState, errorLogID)
            End If

            Dim FINumbersIssued As Integer = 0
            Dim ClnID As Guid = Guid.Empty
            ' Only the first benefit family is scanned. ClnID ends as the Cln_ID of the last new
            ' FI met, and each new FI adds one, e.g. two participants with 2 and 1 new FIs give 3.
            If entity.BenefitFamilyList.Count > 0 Then
                For Each FamilyMember As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                    For Each Participant As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.Participant In FamilyMember.ParticipantList
                        For Each FI As Global.TALMEBEX.Services.ClinicServices.BusinessObjects.FI In Participant.FIList
                            If FI.isNew Then
                                ClnID = FI.Cln_ID
                                FINumbersIssued += 1
                            End If
                        Next
                    Next
                Next
            End If


            ' The overload does the actual save, and its returned entity replaces the one passed
            ' in for the rest of the method.
            entity = SaveBenefitFamily(0, entity.SessionID, ds, entity, isEBTState, isMergeUtility, isFarmersMarketState, True, errorLogID)

            ' Skipped when no new FI was found or the last one had an empty clinic id.
            If FINumbersIssued > 0 AndAlso Not ClnID.Equals(Guid.Empty) Then
                Dim clnservicesDataUtility As New ClinicServicesDataUtility
                ' CByte throws OverflowException for counts above 255, which lands in the catch
                ' block after the family is already saved.
                clnservicesDataUtility.UpdateFINumbersIssued(ClnID, CByte(FINumbersIssued))
            End If

            'Save Diffgram
            If packageDiffgramEnabled Then
                ' Nothing here means the entity was not disconnected or compression produced no
                ' bytes, so no diffgram row is written.
                If compressedByteArray IsNot Nothing Then
                    Using diffgramService As New DisconnectedDiffgramService
                        Dim disDiffDt As DisconnectedDS.DisconnectedDiffgramDatasetEntity = New DisconnectedDS.DisconnectedDiffgramDatasetEntity
                        Dim disDiffEty As DisconnectedDS.LaptopDiffgram = New DisconnectedDS.LaptopDiffgram
                        disDiffEty.ID = Guid.NewGuid()
                        ' Fixed dataset name and the client's version label tag the stored blob;
                        ' insert and update times are the same UTC instant.
                        disDiffEty.DatasetNm = "BenefitFamilyDataSetEntity"
                        disDiffEty.DatasetVersion = packageDiffgramDatasetVersion
                        disDiffEty.Diffgram = compressedByteArray
                        disDiffEty.InsertDt = DateTime.UtcNow
                        disDiffEty.UpdateDt = DateTime.UtcNow
                        disDiffEty.isNew = True

                        disDiffDt.LaptopDiffgramList.Add(disDiffEty)

                        ' Saves a dataset holding just this one new diffgram row.
                        diffgramService.SaveDiffgrams(disDiffDt)
                    End Using
                End If
            End If

        Catch ex As Exception
            If Not isSessionException Then
                Dim errorLogger As New ErrorLoggingService
                ' Compresses entity as it stands at the failure, which is the overload's result if
                ' the exception came after the save call.
                Dim excpEntity() As Byte = Nothing

                Using gzipCompression As New GZipCompression(Of BenefitFamilyDatasetEntity)
                    excpEntity = gzipCompression.Compress(entity)
                End Using


                ' A non-zero id means an earlier step already produced a log entry, so the
                ' overload taking that id is used instead of starting a new one.
                If errorLogID = 0 Then
                    errorLogID = errorLogger.SaveErrorLog(excpEntity, packageDiffgramEnabled, ex, entity.SessionID, "WCF Services - SaveBenefitFamily")
                Else
                    errorLogID = errorLogger.SaveErrorLog(excpEntity, packageDiffgramEnabled, errorLogID, ex, entity.SessionID, "WCF Services - SaveBenefitFamily")
                End If


            End If

            Dim exc As New TALMEBEXServiceException(errorLogID, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exc, New FaultReason(exc.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

#End Region

End Class
