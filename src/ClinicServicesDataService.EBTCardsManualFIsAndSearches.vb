Option Strict On

Imports System.ServiceModel 'Allows for FaultExceptions to be thrown
Imports Microsoft.ServiceModel.Samples
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports TALMEBEX.Services.Disconnected.BusinessObjects

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService

    Function SaveEBTCard(ByVal entity As EBTCardDataSetEntity) As EBTCardDataSetEntity Implements IClinicServicesDataService.SaveEBTCard
        Dim dataset As EBTCardDataSet = New EBTCardDataSet()
        Dim convertor As EBTCardConvertor = New EBTCardConvertor()
        ' Disconnected and Version are copied out now because entity is reassigned after the save.
        ' Later code must read these locals, not the entity.
        Dim disconnected As Boolean = entity.Disconnected
        Dim version As String = entity.Version
        ' errorId persists across retries so that the timeouts logged during retries and the final
        ' failure share one log entry id.
        Dim errorId As Integer = 0, isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                ' The session is checked before any work. An unknown session ends the call with a
                ' fault, and no data is read or written.
                If activeSessionService.IsSessionExist(entity.SessionID) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' The incoming entity is compressed before the save loop because the loop replaces
            ' entity with the reloaded result. The diffgram stored below must hold what the caller
            ' sent, not what came back from the database.
            Dim compressedByteArray As Byte()
            compressedByteArray = Nothing
            If entity.Disconnected Then
                Using gzipCompression As New GZipCompression(Of EBTCardDataSetEntity)
                    compressedByteArray = gzipCompression.Compress(entity)
                End Using
            End If

            'We want to retry saving 3 times if there is a concurrency/deadlock error
            'in SQL Server.  We do this by catching the exception and retrying again
            Dim i As Integer = 0
            ' Set once the save has committed, so a retry of the reload does not save again.
            Dim saved As Boolean = False
            While i < 3
                Try
                    'We only want to affect the rows that were passed in.
                    'First we need to get the other participants.  To do this,
                    'it depends on the criteria - whether we were passed a CardNr 
                    '(i.e. we were searching on a FI - get all the participants associated
                    'with this FI)

                    Dim count As Integer = entity.EBTCardList.Count

                    ' A single card is filled directly. Any other count, including an empty list,
                    ' takes the multi-card path. With an empty list that path fills no rows before
                    ' the collection is loaded.
                    If count = 1 Then
                        'Optimization - only one participant passed in, so we only populate the 
                        'dataset with that one specific participant
                        dataset.FillEBTCardDataset(entity.EBTCardList(0).CardNr)

                        'Now that we have the data merged, we need to put our updates into it
                        If Not saved Then convertor.LoadCollectionIntoDataset(dataset, entity)

                        'Save our participant
                        If Not saved Then dataset.SaveEBTCardDataSet()
                        saved = True

                        'Execute a clear so that all of the rows are marked as Unchanged
                        'and then reload with just the data we were passed in.
                        dataset.Clear()
                        ' The data is reloaded from the database after Clear, so the returned
                        ' entity reflects the saved state and not the in-memory rows.
                        dataset.FillEBTCardDataset(entity.EBTCardList(0).CardNr)

                        ' From here on entity is the reloaded data. Code below that needs the
                        ' caller's input must use the locals captured at the top.
                        entity = convertor.LoadDatasetIntoCollection(dataset)
                    Else
                        Dim firstTime As Boolean = True

                        'Step 1 is to populate the DataSet with all of the participants
                        'associated with the criteria (Participant ID or FI Number)
                        For Each card In entity.EBTCardList
                            If firstTime Then
                                firstTime = False
                                ' The first card fills the main dataset. Each later card is filled
                                ' into its own dataset and merged in, so the main dataset holds
                                ' every passed card's rows before the updates are applied.
                                dataset.FillEBTCardDataset(card.CardNr)
                            Else
                                'Get the other participants and merge them into the dataset
                                Dim dataset2 As EBTCardDataSet = New EBTCardDataSet()
                                dataset2.FillEBTCardDataset(card.CardNr)
                                dataset.Merge(dataset2)
                            End If
                        Next

                        'Step 2 is to load the collection which was passed into the web
                        'service (with the updates we want to save) into the dataset.
                        If Not saved Then convertor.LoadCollectionIntoDataset(dataset, entity)

                        'Save our participants
                        If Not saved Then dataset.SaveEBTCardDataSet()
                        saved = True

                        'Execute a clear so that all of the rows are marked as Unchanged
                        'and then reload with just the data we were passed in.
                        dataset.Clear()

                        ' The refill repeats the fill and merge order used before the save, over
                        ' the same card list, so the returned rows cover exactly the cards that
                        ' were passed in.
                        firstTime = True
                        'Step 1 is to populate the DataSet with all of the participants
                        'associated with the criteria (Participant ID or FI Number)
                        For Each card In entity.EBTCardList
                            If firstTime Then
                                firstTime = False
                                dataset.FillEBTCardDataset(card.CardNr)
                            Else
                                'Get the other participants and merge them into the dataset
                                Dim dataset2 As EBTCardDataSet = New EBTCardDataSet()
                                dataset2.FillEBTCardDataset(card.CardNr)
                                dataset.Merge(dataset2)
                            End If
                        Next

                        entity = convertor.LoadDatasetIntoCollection(dataset)

                    End If

                    'If we save successfully, we need to set count to 3
                    'to get out of the loop
                    i = 3
                Catch exSql As SqlClient.SqlException
                    'If we have a concurrency/deadlock error, we need to retry the update
                    'If we have an unhandled exception, or we have reached our maximum retry
                    'count of 3, then we want to just throw the exception to the outer catch
                    Select Case exSql.Number
                        ' Only these SqlException numbers are retried; -2 is the SqlClient timeout
                        ' and 1205 is the deadlock victim error. Any other number is rethrown at
                        ' once with no retry.
                        Case -2, 3, 6, 7, 9, 1205
                            ' i counts failed attempts, so there are at most 3 tries in total. The
                            ' third failure rethrows instead of sleeping. In the worst case the
                            ' loop adds 2 sleeps of 1.2 s, which is 2.4 s on top of the query
                            ' time.
                            i = i + 1
                            If i >= 3 Then
                                Throw
                            End If

                            ' Only timeouts are logged while retrying. Deadlocks and the other
                            ' retried numbers leave no log entry unless the final attempt also
                            ' fails.
                            If exSql.Number = -2 Then
                                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                                ' The first log call returns an id. Later calls pass that id back,
                                ' so every retry and the final failure for this request are
                                ' recorded under one error id.
                                If errorId = 0 Then
                                    errorId = errorLoggingService.SaveErrorLog(exSql, entity.SessionID, "WCF Services - EBTCardDataSetEntity")
                                Else
                                    errorId = errorLoggingService.SaveErrorLog(errorId, exSql, entity.SessionID, "WCF Services - EBTCardDataSetEntity")
                                End If
                            End If

                            ' This blocks the service thread for 1.2 s between attempts.
                            System.Threading.Thread.Sleep(1200)
                            ' The dataset is cleared before the next attempt so the refill does
                            ' not add rows on top of whatever the failed attempt loaded.
                            dataset.Clear()
                        Case Else
                            'This is an error, but not a concurrency/deadlock,
                            'so we will throw the error
                            'We will throw the SQLException to the outer catch block
                            i = 3
                            Throw
                    End Select
                Catch exDs As Exception
                    i = 3
                    Throw
                End Try
            End While

            ' The diffgram is stored only after the save loop succeeds, because any exception
            ' jumps to the outer catch first. A failed save never leaves a stored diffgram.
            If disconnected Then
                ' compressedByteArray is set only when the entity arrived with Disconnected set.
                If Not compressedByteArray Is Nothing Then
                    Using disconnectedDiffgramService As New Disconnected.Services.DisconnectedDiffgramService
                        Dim disconnectedDiffgramDatasetEntity As New DisconnectedDiffgramDatasetEntity
                        Dim laptopDiffgram As New LaptopDiffgram
                        laptopDiffgram.ID = Guid.NewGuid()
                        ' The stored dataset name and version let the diffgram be tied back to the
                        ' entity type and version it was compressed from.
                        laptopDiffgram.DatasetNm = "EBTCardDataSetEntity"
                        laptopDiffgram.DatasetVersion = version
                        laptopDiffgram.Diffgram = compressedByteArray
                        ' Both timestamps are recorded in UTC.
                        laptopDiffgram.InsertDt = DateTime.UtcNow
                        laptopDiffgram.UpdateDt = DateTime.UtcNow
                        laptopDiffgram.isNew = True
                        disconnectedDiffgramDatasetEntity.LaptopDiffgramList.Add(laptopDiffgram)

                        disconnectedDiffgramService.SaveDiffgrams(disconnectedDiffgramDatasetEntity)
                    End Using
                End If
            End If

            compressedByteArray = Nothing
            dataset.Clear()
            dataset = Nothing
            convertor = Nothing
        Catch ex
            ' isError is set only when the session check fails. That failure is not logged,
            ' errorId stays 0, and the caller still receives a fault.
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                Dim compressedByteArray As Byte()
                compressedByteArray = Nothing

                ' This compresses entity as it is now. If the failure came after a successful
                ' save, such as from the diffgram service, this is the reloaded result and not the
                ' caller's input.
                Using gzipCompression As New GZipCompression(Of EBTCardDataSetEntity)
                    compressedByteArray = gzipCompression.Compress(entity)
                End Using
                ' When a timeout was already logged during retries, errorId is nonzero and this
                ' final entry is added under the same id.
                If errorId = 0 Then
                    errorId = errorLoggingService.SaveErrorLog(compressedByteArray, disconnected, ex, entity.SessionID, "WCF Services - EBTCardDataSetEntity")
                Else
                    errorId = errorLoggingService.SaveErrorLog(compressedByteArray, disconnected, errorId, ex, entity.SessionID, "WCF Services - EBTCardDataSetEntity")
                End If
            End If
            ' Every failure is returned as a typed FaultException carrying the error id. This
            ' includes a session failure and a retry limit being reached, so callers can match the
            ' fault to its log entry.
            Dim fault As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

    Function SaveManualFI(ByVal entity As ManualFIDataSetEntity) As ManualFIDataSetEntity Implements IClinicServicesDataService.SaveManualFI
        Dim dataset As ManualFIDataSet = New ManualFIDataSet()
        Dim convertor As ManualFIConvertor = New ManualFIConvertor()
        Dim isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                If activeSessionService.IsSessionExist(entity.SessionID) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim dataUtil As ClinicServicesDataUtility = New ClinicServicesDataUtility()

            ' Each FI is updated by its own call and there is no retry loop. A SQL timeout or
            ' deadlock here goes straight to the catch.
            For Each FI As FI In entity.FIList

                ' A missing first-use date is sent as DateTime.MinValue and not as null.
                Dim firstUseDt As DateTime = DateTime.MinValue
                If FI.FirstUseDt.HasValue Then
                    firstUseDt = FI.FirstUseDt.Value.DateTime
                End If

                Dim lastUseDt As DateTime = DateTime.MinValue
                If FI.LastUseDt.HasValue Then
                    lastUseDt = FI.LastUseDt.Value.DateTime
                End If

                ' Part_ID must have a value, because reading .Value on an empty Nullable throws.
                ' That exception goes to the catch below and is logged as a failure.
                dataUtil.ManualFIUpdate(FI.ID, FI.Part_ID.Value, firstUseDt, lastUseDt)

            Next
        Catch ex
            Dim errorId As Integer = 0
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                Dim compressedByteArray As Byte()
                compressedByteArray = Nothing

                Using gzipCompression As New GZipCompression(Of ManualFIDataSetEntity)
                    compressedByteArray = gzipCompression.Compress(entity)
                End Using
                ' This log overload takes no disconnected flag and no prior error id, since this
                ' method has no retry loop that could have logged earlier.
                errorId = errorLoggingService.SaveErrorLog(compressedByteArray, ex, entity.SessionID, "WCF Services - ManualFIDataSetEntity")
            End If
            Dim fault As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        ' The caller's entity is returned unchanged; nothing is reloaded after the updates.
        Return entity
    End Function

    Public Function SimpleSearch(ByVal sessionId As System.Guid, ByVal FFFamilyId As System.Nullable(Of Integer), ByVal FFMemberId As System.Nullable(Of Integer), _
       ByVal oldMemberId As String, ByVal FINumber As String, ByVal FmgsYear As String, ByVal checkNumber As System.Nullable(Of Integer), ByVal EbtCardNumber As System.Nullable(Of Decimal), _
       ByVal economicUnitNumber As System.Nullable(Of Long)) As FamilySearchDatasetEntity Implements IClinicServicesDataService.SimpleSearch

        Dim dataset As FamilySearchDataset = New FamilySearchDataset()
        Dim entity As FamilySearchDatasetEntity = New FamilySearchDatasetEntity()
        Dim convertor As FamilySearchConvertor = New FamilySearchConvertor()
        Dim errorId As Integer = 0, isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                If activeSessionService.IsSessionExist(sessionId) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            'We want to retry saving 3 times if there is a concurrency/deadlock error
            'in SQL Server.  We do this by catching the exception and retrying again
            Dim i As Integer = 0
            While i < 3
                Try
                    ' Searches use the same retry rules as saves, so a timeout or deadlock on a
                    ' read is retried up to 3 times in total.
                    dataset.SearchFamily(FFFamilyId, FFMemberId, oldMemberId, FINumber, FmgsYear, checkNumber, EbtCardNumber, economicUnitNumber)
                    ' entity keeps the new empty instance until a fill and convert both succeed,
                    ' but a failure always ends in a fault, so the empty instance is never
                    ' returned.
                    entity = convertor.LoadDatasetIntoCollection(dataset)

                    'If we save successfully, we need to set count to 3
                    'to get out of the loop
                    i = 3
                Catch exSql As SqlClient.SqlException
                    'If we have a concurrency/deadlock error, we need to retry the update
                    'If we have an unhandled exception, or we have reached our maximum retry
                    'count of 3, then we want to just throw the exception to the outer catch
                    Select Case exSql.Number
                        Case -2, 3, 6, 7, 9, 1205
                            i = i + 1
                            If i >= 3 Then
                                Throw
                            End If

                            If exSql.Number = -2 Then
                                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                                If errorId = 0 Then
                                    errorId = errorLoggingService.SaveErrorLog(exSql, sessionId, "WCF Services - SimpleSearch")
                                Else
                                    errorId = errorLoggingService.SaveErrorLog(errorId, exSql, sessionId, "WCF Services - SimpleSearch")
                                End If
                            End If

                            System.Threading.Thread.Sleep(1200)
                            ' Clearing before the next attempt keeps a partial fill from a failed
                            ' attempt out of the results.
                            dataset.Clear()
                        Case Else
                            'This is an error, but not a concurrency/deadlock,
                            'so we will throw the error
                            'We will throw the SQLException to the outer catch block
                            i = 3
                            Throw
                    End Select
                Catch exDs As Exception
                    i = 3
                    Throw
                End Try
            End While

            dataset.Clear()
            dataset = Nothing
            convertor = Nothing
        Catch ex
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                If errorId = 0 Then
                    errorId = errorLoggingService.SaveErrorLog(ex, sessionId, "WCF Services - SimpleSearch")
                Else
                    errorId = errorLoggingService.SaveErrorLog(errorId, ex, sessionId, "WCF Services - SimpleSearch")
                End If
            End If
            Dim fault As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

    Public Function AdvancedSearch(ByVal sessionId As System.Guid, ByVal FFLocalAgencyID As System.Nullable(Of Integer), ByVal FFClinicID As System.Nullable(Of Integer), _
        ByVal soundex As System.Nullable(Of Boolean), ByVal [alias] As System.Nullable(Of Boolean), ByVal waitingList As System.Nullable(Of Boolean), ByVal lastName As String, ByVal firstName As String, _
        ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String) As FamilySearchNonSimpleDatasetEntity Implements IClinicServicesDataService.AdvancedSearch

        Dim dataset As FamilySearchNonSimpleDataset = New FamilySearchNonSimpleDataset()
        Dim entity As FamilySearchNonSimpleDatasetEntity = New FamilySearchNonSimpleDatasetEntity()
        Dim convertor As FamilySearchNonSimpleConvertor = New FamilySearchNonSimpleConvertor()
        Dim errorId As Integer = 0, isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                If activeSessionService.IsSessionExist(sessionId) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            'We want to retry saving 3 times if there is a concurrency/deadlock error
            'in SQL Server.  We do this by catching the exception and retrying again
            Dim i As Integer = 0
            While i < 3
                Try
                    dataset.AdvancedSearch(FFLocalAgencyID, FFClinicID, soundex, [alias], waitingList, lastName,
                        firstName, birthDate, mailingZip, homePhoneAreaCode, homePhoneNumber)
                    entity = convertor.LoadDatasetIntoCollection(dataset)

                    'If we save successfully, we need to set count to 3
                    'to get out of the loop
                    i = 3
                Catch exSql As SqlClient.SqlException
                    'If we have a concurrency/deadlock error, we need to retry the update
                    'If we have an unhandled exception, or we have reached our maximum retry
                    'count of 3, then we want to just throw the exception to the outer catch
                    Select Case exSql.Number
                        Case -2, 3, 6, 7, 9, 1205
                            i = i + 1
                            If i >= 3 Then
                                Throw
                            End If

                            If exSql.Number = -2 Then
                                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                                If errorId = 0 Then
                                    errorId = errorLoggingService.SaveErrorLog(exSql, sessionId, "WCF Services - AdvancedSearch")
                                Else
                                    errorId = errorLoggingService.SaveErrorLog(errorId, exSql, sessionId, "WCF Services - AdvancedSearch")
                                End If
                            End If

                            System.Threading.Thread.Sleep(1200)
                            dataset.Clear()
                        Case Else
                            'This is an error, but not a concurrency/deadlock,
                            'so we will throw the error
                            'We will throw the SQLException to the outer catch block
                            i = 3
                            Throw
                    End Select
                Catch exDs As Exception
                    i = 3
                    Throw
                End Try
            End While

            dataset.Clear()
            dataset = Nothing
            convertor = Nothing
        Catch ex
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                If errorId = 0 Then
                    errorId = errorLoggingService.SaveErrorLog(ex, sessionId, "WCF Services - AdvancedSearch")
                Else
                    errorId = errorLoggingService.SaveErrorLog(errorId, ex, sessionId, "WCF Services - AdvancedSearch")
                End If
            End If
            Dim fault As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

    Public Function ParticipantSketchSearch(ByVal sessionId As System.Guid, ByVal FFLocalAgencyID As System.Nullable(Of Integer), ByVal FFClinicID As System.Nullable(Of Integer), ByVal soundex As System.Nullable(Of Boolean), ByVal waitingList As System.Nullable(Of Boolean), ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String, ByVal FFMemberID As Integer) As FamilySearchNonSimpleDatasetEntity Implements IClinicServicesDataService.ParticipantSketchSearch
        Dim dataset As FamilySearchNonSimpleDataset = New FamilySearchNonSimpleDataset()
        Dim entity As FamilySearchNonSimpleDatasetEntity = New FamilySearchNonSimpleDatasetEntity()
        Dim convertor As FamilySearchNonSimpleConvertor = New FamilySearchNonSimpleConvertor()
        Dim isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                If activeSessionService.IsSessionExist(sessionId) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' Unlike the other searches, this one has no retry loop. A timeout or deadlock becomes
            ' a fault on the first failure.
            dataset.ParticipantSketchSearch(FFLocalAgencyID, FFClinicID, soundex, waitingList, lastName, _
                firstName, birthDate, mailingZip, homePhoneAreaCode, homePhoneNumber, FFMemberID)
            entity = convertor.LoadDatasetIntoCollection(dataset)

            dataset.Clear()
            dataset = Nothing
            convertor = Nothing
        Catch ex
            Dim errorID As Integer = 0
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                ' With no retry loop there is no earlier error id to chain to, so errorID starts
                ' at 0 for each call.
                errorID = errorLoggingService.SaveErrorLog(ex, sessionId, "WCF Services - ParticipantSketchSearch")
            End If
            Dim fault As New TALMEBEXServiceException(errorID, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

    Public Function RetrieveParticipantAdvancedSearch(ByVal sessionId As System.Guid, ByVal currentFamilyId As System.Nullable(Of Integer), ByVal FFLocalAgencyID As System.Nullable(Of Integer), ByVal FFClinicID As System.Nullable(Of Integer), ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String, ByVal useSoundexSearch As System.Nullable(Of Boolean), ByVal aliasName As System.Nullable(Of Boolean), ByVal zipCode As String, ByVal areaCode As String, ByVal phoneNumber As String) As RetParticipantAdvSearchDatasetEntity Implements IClinicServicesDataService.RetrieveParticipantAdvancedSearch

        Dim entity As New RetParticipantAdvSearchDatasetEntity
        Dim dataset As New RetParticipantAdvSearchDataset
        Dim convertor As New RetParticipantAdvancedSearchConvertor
        Dim errorId As Integer = 0, isError As Boolean = False
        Dim ex As Exception

        Try
            'Check if session exists
            Using activeSessionService As New ActiveSessionService.Services.ActiveSessionService
                If activeSessionService.IsSessionExist(sessionId) = False Then
                    isError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            'We want to retry saving 3 times if there is a concurrency/deadlock error
            'in SQL Server.  We do this by catching the exception and retrying again
            Dim i As Integer = 0
            While i < 3
                Try
                    ' This follows the same retry rules as the other searches, but the dataset is
                    ' not cleared after a successful load.
                    dataset.Fill(currentFamilyId, FFLocalAgencyID, FFClinicID, lastName, firstName, birthDate, useSoundexSearch, aliasName, zipCode, areaCode, phoneNumber)
                    entity = convertor.LoadDatasetIntoCollection(dataset)

                    'If we save successfully, we need to set count to 3
                    'to get out of the loop
                    i = 3
                Catch exSql As SqlClient.SqlException
                    'If we have a concurrency/deadlock error, we need to retry the update
                    'If we have an unhandled exception, or we have reached our maximum retry
                    'count of 3, then we want to just throw the exception to the outer catch
                    Select Case exSql.Number
                        Case -2, 3, 6, 7, 9, 1205
                            i = i + 1
                            If i >= 3 Then
                                Throw
                            End If

                            If exSql.Number = -2 Then
                                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                                If errorId = 0 Then
                                    errorId = errorLoggingService.SaveErrorLog(exSql, sessionId, "WCF Services - RetrieveParticipantAdvancedSearch")
                                Else
                                    errorId = errorLoggingService.SaveErrorLog(errorId, exSql, sessionId, "WCF Services - RetrieveParticipantAdvancedSearch")
                                End If
                            End If

                            System.Threading.Thread.Sleep(1200)
                            dataset.Clear()
                        Case Else
                            'This is an error, but not a concurrency/deadlock,
                            'so we will throw the error
                            'We will throw the SQLException to the outer catch block
                            i = 3
                            Throw
                    End Select
                Catch exDs As Exception
                    i = 3
                    Throw
                End Try
            End While
        Catch ex
            If isError = False Then
                Dim errorLoggingService As New ErrorLoggingServices.Services.ErrorLoggingService
                If errorId = 0 Then
                    errorId = errorLoggingService.SaveErrorLog(ex, sessionId, "WCF Services - RetrieveParticipantAdvancedSearch")
                Else
                    errorId = errorLoggingService.SaveErrorLog(errorId, ex, sessionId, "WCF Services - RetrieveParticipantAdvancedSearch")
                End If
            End If
            Dim fault As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(fault, New FaultReason(fault.Message), New FaultCode("Service"))
        End Try

        Return entity
    End Function

End Class
