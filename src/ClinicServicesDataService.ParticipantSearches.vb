' Implements six participant and caseload searches for the clinic service, all built on the same
' pattern. Each one first confirms the caller's session, then fills a typed dataset from the
' database, and then turns that dataset into a result entity with a matching convertor. Fill calls
' that fail with one of a listed set of SQL error numbers are retried up to three attempts in
' total, with a pause and a dataset reset between attempts. Any other failure, or the last failed
' retry, is logged and rethrown as a WCF FaultException that carries the error log id. No state is
' shared between the methods; each works only on its own local dataset, convertor and counters.
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.DataSetBase.BusinessObjects
Imports TALMEBEX.DataSetBase.Datasets
Imports TALMEBEX.ErrorLoggingServices.Services
Imports TALMEBEX.ActiveSessionService.Services
Imports System.data.sqlclient
Imports System.Threading


Partial Public Class ClinicServicesDataService


    ''' <summary>
    ''' Enables you to search for 
    ''' a participant by either:
    ''' 1. FFLocalAgencyID, FFFamilyID, FFMemberID, or 
    ''' 2. Old Participant ID.
    ''' </summary>	
    Public Function RetrieveParticipantSimpleSearch(ByVal sessionId As System.guid, ByVal FFLocalAgencyID As Nullable(Of Integer), ByVal FFFamilyId As Nullable(Of Integer), ByVal FFMemberID As Nullable(Of Integer), ByVal oldParticipantID As String) As RetParticipantSimpleSearchDatasetEntity Implements IClinicServicesDataService.RetrieveParticipantSimpleSearch


        ' Starts as an empty entity and is replaced only when a fill and conversion succeed, so
        ' the method returns either a loaded result or nothing at all, because every failure path
        ' ends in a throw.
        Dim retParticipantSimpleSearch As New RetParticipantSimpleSearchDatasetEntity
        Dim retParticipantSimpleSearchDataset As New RetParticipantSimpleSearchDataset
        Dim retParticipantSimpleSearchConvertor As New RetParticipantSimpleSearchConvertor
        ' Zero means nothing has been logged yet for this call. After the first log, the returned
        ' id is passed back to later SaveErrorLog calls, so retry and final failures are recorded
        ' under the id chain that this call started.
        Dim errorLogId As Integer = 0
        ' Set only when the session check fails, so the outer handler can skip logging for that
        ' case and still report a fault.
        Dim sessionInvalid As Boolean = False
        Try
            ' The Using block disposes the session service even when the check below throws,
            ' because the throw leaves the block before End Using.
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    ' This exception goes straight to the outer handler. There it becomes a fault
                    ' with error log id 0 and this message as its reason.
                    Throw New Exception("Session does not exist")
                End If
            End Using
            ' Counts failed retryable attempts, and any value of 3 or more ends the loop. Success
            ' also sets it to 3, so one variable controls both normal exit and give-up.
            Dim counter As Integer = 0
            Do While counter < 3
                Try
                    ' The nullable ids and the old id string are passed as given. Any choice
                    ' between searching by the three ids or by the old id is left to Fill.
                    retParticipantSimpleSearchDataset.Fill(FFLocalAgencyID, FFFamilyId, FFMemberID, oldParticipantID)
                    ' The convertor reads the filled dataset and builds a new entity, so it has to
                    ' run after a successful Fill and never on a partly filled one.
                    retParticipantSimpleSearch = retParticipantSimpleSearchConvertor.LoadDatasetIntoCollection(retParticipantSimpleSearchDataset)
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        ' Only these SqlException numbers are treated as retryable. Any other SQL
                        ' error number goes to Case Else and fails on the first attempt.
                        Case -2, 1205, 3, 6, 7, 9
                            counter += 1
                            ' Trace: the first failure makes counter 1 and the loop retries, the
                            ' second makes it 2 and retries again, and the third makes it 3 and
                            ' rethrows. At most three Fill attempts are made.
                            If counter >= 3 Then
                                Throw
                            End If
                            ' Of the retryable numbers, only -2 is logged while retrying. The
                            ' others are retried without a log entry, and they are logged by the
                            ' outer handler only if the third attempt also fails.
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - RetrieveParticipantSimpleSearch")
                                Else
                                    ' Passes the existing id together with the new exception and
                                    ' keeps the id that comes back, so the next log call builds on
                                    ' it.
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - RetrieveParticipantSimpleSearch")
                                End If
                            End If
                            ' Blocks the calling thread for 1200 ms before the next attempt. Two
                            ' retries add up to 2.4 seconds of waiting on top of the query time.
                            Threading.Thread.Sleep(1200)
                            ' Removes any rows a failed Fill may have loaded, so the next attempt
                            ' does not add its rows to leftovers from the failed one.
                            retParticipantSimpleSearchDataset.Clear()
                        Case Else
                            counter = 3
                            ' A Throw inside a Catch block is not caught by the other Catch
                            ' clauses of the same Try, so this exception goes directly to the
                            ' outer handler.
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' A failed session check is not logged, so the fault built below carries an error log
            ' id of 0.
            If Not sessionInvalid Then
                Dim el As New ErrorLoggingService
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - RetrieveParticipantSimpleSearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - RetrieveParticipantSimpleSearch")
                End If
            End If
            ' Copies the message, stack trace, source and inner exception of the final exception,
            ' and adds the latest error log id so callers can find the logged entry.
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            ' The typed fault carries the custom exception as its detail, uses the same message as
            ' its reason and uses the fixed code "Service", which the methods in this file all
            ' share.
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try

        ' Reached only when an attempt succeeded, because every failure path above ends in a
        ' throw.
        Return retParticipantSimpleSearch

    End Function


    ''' <summary>
    ''' Enables you to search for a Dual Participant.
    ''' </summary>	
    Public Function DualParticipantSearch(ByVal sessionId As System.guid, ByVal disconnected As Boolean, ByVal firstName As String, ByVal firstNameWild As Boolean, ByVal lastName As String, ByVal lastNameWild As Boolean, ByVal sex As String, ByVal dateOfBirth As Nullable(Of Date)) As DualParticipantSearchDatasetEntity Implements IClinicServicesDataService.DualParticipantSearch


        ' Replaced by the convertor's output on success. Otherwise the method throws and this
        ' empty entity is never returned.
        Dim dualParticipantSearchResult As New DualParticipantSearchDatasetEntity
        Dim dualParticipantSearchDataset As New DualParticipantSearchDataset
        Dim dualParticipantSearchConvertor As New DualParticipantSearchConvertor
        Dim errorLogId As Integer = 0
        ' Same role as in the simple search: it keeps failed session checks out of the error log.
        Dim sessionInvalid As Boolean = False
        Try
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            Dim counter As Integer = 0
            ' Same three-attempt retry policy as the simple search, applied to the dual
            ' participant query.
            Do While counter < 3
                Try
                    ' The disconnected flag and the wildcard flags for the first and last name are
                    ' passed unchanged. How wildcards or a missing date of birth affect matching
                    ' depends on Fill.
                    dualParticipantSearchDataset.Fill(disconnected, firstName, firstNameWild, lastName, lastNameWild, sex, dateOfBirth)
                    dualParticipantSearchResult = dualParticipantSearchConvertor.LoadDatasetIntoCollection(dualParticipantSearchDataset)
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        Case -2, 1205, 3, 6, 7, 9
                            counter += 1
                            If counter >= 3 Then
                                Throw
                            End If
                            ' Only a -2 failure writes a log entry during retries, and the entry
                            ' is tagged with this operation's name.
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - DualParticipantSearch")
                                Else
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - DualParticipantSearch")
                                End If
                            End If
                            Threading.Thread.Sleep(1200)
                            ' Clearing before the next attempt keeps rows from a failed fill out
                            ' of the converted result.
                            dualParticipantSearchDataset.Clear()
                        Case Else
                            counter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' Skips logging when the session check failed. Otherwise it starts or continues the
            ' log chain with the final exception.
            If Not sessionInvalid Then
                Dim el As New ErrorLoggingService
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - DualParticipantSearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - DualParticipantSearch")
                End If
            End If
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try

        ' Reached only after a successful attempt.
        Return dualParticipantSearchResult

    End Function


    ''' <summary>
    ''' Enables you to search for a BFPC and his/her assigned Participants
    ''' </summary>
    Public Function BFPCCaseloadSearch(ByVal sessionId As System.guid, ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal FFClinicId As Nullable(Of Integer), ByVal soundex As Boolean, ByVal lastName As String, ByVal firstName As String, ByVal BFPCFirstName As String, ByVal BFPCLastName As String, ByVal category As String, ByVal BFPCNotAssigned As Boolean, ByVal BFPCRecentlyAssigned As Boolean, ByVal WICStatusCd As String) As BFPCCaseloadSearchDatasetEntity Implements IClinicServicesDataService.BFPCCaseloadSearch


        Dim bfpcCaseloadSearchResult As New BFPCCaseloadSearchDatasetEntity
        Dim bfpcCaseloadSearchDataset As New BFPCCaseloadSearchDataset
        Dim bfpcCaseloadSearchConvertor As New BFPCCaseloadSearchConvertor
        Dim errorLogId As Integer = 0
        ' Tracks only a failed session check. Here the logging service is created in the outer
        ' handler before this flag is tested.
        Dim sessionInvalid As Boolean = False
        Try
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            Dim counter As Integer = 0
            Do While counter < 3
                Try
                    ' This Fill returns an integer, which is kept as the total count for the
                    ' result.
                    Dim records As Integer = bfpcCaseloadSearchDataset.Fill(FFLocalAgencyId, FFClinicId, soundex, lastName, firstName, BFPCFirstName, BFPCLastName, category, BFPCNotAssigned, BFPCRecentlyAssigned, WICStatusCd)
                    bfpcCaseloadSearchResult = bfpcCaseloadSearchConvertor.LoadDatasetIntoCollection(bfpcCaseloadSearchDataset)
                    ' Set after conversion because the convertor returns a new entity that
                    ' replaces the variable. Setting the count before that line would lose it.
                    bfpcCaseloadSearchResult.TotalCount = records
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        Case -2, 1205, 3, 6, 7, 9
                            ' Each retryable failure moves toward the three-attempt limit, and the
                            ' third one is rethrown.
                            counter += 1
                            If counter >= 3 Then
                                Throw
                            End If
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - BFPCCaseloadSearch")
                                Else
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - BFPCCaseloadSearch")
                                End If
                            End If
                            Threading.Thread.Sleep(1200)
                            ' Resets the dataset so a retried fill starts empty and its row count
                            ' is not mixed with an earlier one.
                            bfpcCaseloadSearchDataset.Clear()
                        Case Else
                            counter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' Created before the session test, so it also exists when logging is skipped for an
            ' invalid session.
            Dim el As New ErrorLoggingService
            If Not sessionInvalid Then
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - BFPCCaseloadSearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - BFPCCaseloadSearch")
                End If
            End If
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            ' Same fault shape as the other searches, so clients handle every search failure the
            ' same way.
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try

        ' The returned entity carries both the converted rows and the count returned by the final
        ' successful Fill.
        Return bfpcCaseloadSearchResult

    End Function


    ''' <summary>
    ''' Enables you to search for a BFPC and his/her assigned and unassigned Participants
    ''' </summary>
    Public Function BFPCAssignmentSearch(ByVal sessionId As System.guid, ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal FFClinicId As Nullable(Of Integer), ByVal soundex As Nullable(Of Boolean), ByVal BFPCFirstName As String, ByVal BFPCLastName As String, ByVal category As String, ByVal BFPCNotAssigned As Nullable(Of Boolean), ByVal BFPCRecentlyAssigned As Nullable(Of Boolean), ByVal WICStatusCd As String) As BFPCAssignmentSearchDatasetEntity Implements IClinicServicesDataService.BFPCAssignmentSearch


        Dim bfpcAssignmentSearchResult As New BFPCAssignmentSearchDatasetEntity
        Dim bfpcAssignmentSearchDataset As New BFPCAssignmentSearchDataset
        Dim bfpcAssignmentSearchConvertor As New BFPCAssignmentSearchConvertor
        Dim errorLogId As Integer = 0
        Dim sessionInvalid As Boolean = False
        Try
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            Dim counter As Integer = 0
            Do While counter < 3
                Try
                    ' Unlike the caseload search, soundex and both assignment flags are nullable
                    ' here and are passed through without defaults, and no participant name
                    ' filters are taken.
                    Dim records As Integer = bfpcAssignmentSearchDataset.Fill(FFLocalAgencyId, FFClinicId, soundex, BFPCFirstName, BFPCLastName, category, BFPCNotAssigned, BFPCRecentlyAssigned, WICStatusCd)
                    bfpcAssignmentSearchResult = bfpcAssignmentSearchConvertor.LoadDatasetIntoCollection(bfpcAssignmentSearchDataset)
                    ' Assigned after conversion for the same reason as in the caseload search: the
                    ' convertor's new entity would otherwise not receive the count.
                    bfpcAssignmentSearchResult.TotalCount = records
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        Case -2, 1205, 3, 6, 7, 9
                            counter += 1
                            If counter >= 3 Then
                                Throw
                            End If
                            ' Only a -2 retry writes a log entry, tagged with this operation's
                            ' name.
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - BFPCAssignmentSearch")
                                Else
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - BFPCAssignmentSearch")
                                End If
                            End If
                            Threading.Thread.Sleep(1200)
                            ' Clears rows from a failed attempt before the loop tries again.
                            bfpcAssignmentSearchDataset.Clear()
                        Case Else
                            counter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' As in the caseload search, the logging service is created even when the session
            ' check failed and nothing will be logged.
            Dim el As New ErrorLoggingService
            If Not sessionInvalid Then
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - BFPCAssignmentSearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - BFPCAssignmentSearch")
                End If
            End If
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try

        ' Returned only when an attempt completed without an exception.
        Return bfpcAssignmentSearchResult

    End Function


    ''' <summary>
    ''' Enables you to search for Waiting Lists
    ''' </summary>
    Public Function WaitingListSearch(ByVal sessionId As System.guid, ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal FFClinicId As Nullable(Of Integer), ByVal category As String, ByVal priority As Nullable(Of Integer), ByVal effStartDate As String, ByVal effEndDate As String) As WaitingListSearchDatasetEntity Implements IClinicServicesDataService.WaitingListSearch


        Dim waitingListSearchResult As New WaitingListSearchDatasetEntity
        Dim waitingListSearchDataset As New WaitingListSearchDataset
        ' This convertor's type name differs in form from the other searches, but it is used the
        ' same way: it is called once per successful fill.
        Dim waitingListSearchConvertor As New WaitingListSearchDatasetConvertor
        Dim errorLogId As Integer = 0
        Dim sessionInvalid As Boolean = False
        Try
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            Dim counter As Integer = 0
            Do While counter < 3
                Try
                    ' The effective start and end dates arrive as strings and are not parsed or
                    ' checked here. Any parsing is left to Fill.
                    waitingListSearchDataset.Fill(FFLocalAgencyId, FFClinicId, category, priority, effStartDate, effEndDate)
                    waitingListSearchResult = waitingListSearchConvertor.LoadDatasetIntoCollection(waitingListSearchDataset)
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        ' Same retryable error set and three-attempt limit as the other searches.
                        Case -2, 1205, 3, 6, 7, 9
                            counter += 1
                            If counter >= 3 Then
                                Throw
                            End If
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - WaitingListSearch")
                                Else
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - WaitingListSearch")
                                End If
                            End If
                            Threading.Thread.Sleep(1200)
                            ' Keeps the waiting-list dataset empty before each retry.
                            waitingListSearchDataset.Clear()
                        Case Else
                            counter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' Logs the final exception unless the session was invalid, and continues the id chain
            ' if a retry already logged something.
            If Not sessionInvalid Then
                Dim el As New ErrorLoggingService
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - WaitingListSearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - WaitingListSearch")
                End If
            End If
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try

        ' Reached only after a successful fill and conversion.
        Return waitingListSearchResult

    End Function


    ''' <summary>
    ''' Enables you to search for Investigator by Family
    '''   -create new Investigastor
    '''   -Maintain Investigators
    ''' </summary>
    Public Function InvestigatorFamilySearch(ByVal sessionId As System.guid, ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal investigatorTypeCode As String) As InvestigatorFamilySearchDatasetEntity Implements IClinicServicesDataService.InvestigatorFamilySearch

        Dim investigatorFamilySearchDataset As New InvestigatorFamilySearchDataset
        Dim investigatorFamilySearchCollection As New InvestigatorFamilySearchDatasetEntity
        Dim investigatorFamilySearchConvertor As New InvestigatorFamilySearchConvertor
        Dim errorLogId As Integer = 0
        Dim sessionInvalid As Boolean = False
        Try
            Using svc As New ActiveSessionService.Services.ActiveSessionService
                If Not svc.IsSessionExist(sessionId) Then
                    sessionInvalid = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            Dim counter As Integer = 0
            Do While counter < 3
                Try
                    ' This dataset is loaded through SearchInvestigatorFamily rather than Fill,
                    ' but the call is retried in exactly the same way.
                    investigatorFamilySearchDataset.SearchInvestigatorFamily(FFLocalAgencyId, investigatorTypeCode)
                    investigatorFamilySearchCollection = investigatorFamilySearchConvertor.LoadDatasetIntoCollection(investigatorFamilySearchDataset)
                    counter = 3
                Catch ex As SqlException
                    Select Case ex.Number
                        Case -2, 1205, 3, 6, 7, 9
                            counter += 1
                            If counter >= 3 Then
                                Throw
                            End If
                            ' Only -2 failures are logged while retrying, tagged with this
                            ' operation's name.
                            If ex.Number = -2 Then
                                Dim el As New ErrorLoggingService
                                If errorLogId = 0 Then
                                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - InvestigatorFamilySearch")
                                Else
                                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - InvestigatorFamilySearch")
                                End If
                            End If
                            Threading.Thread.Sleep(1200)
                            ' Resets the investigator dataset so a retry does not add to rows left
                            ' by the failed call.
                            investigatorFamilySearchDataset.Clear()
                        Case Else
                            counter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    counter = 3
                    Throw
                End Try
            Loop
        Catch ex As Exception
            ' Skips logging for an invalid session, so the fault then carries error log id 0.
            If Not sessionInvalid Then
                Dim el As New ErrorLoggingService
                If errorLogId = 0 Then
                    errorLogId = el.SaveErrorLog(ex, sessionId, "WCF Services - InvestigatorFamilySearch")
                Else
                    errorLogId = el.SaveErrorLog(errorLogId, ex, sessionId, "WCF Services - InvestigatorFamilySearch")
                End If
            End If
            Dim customException As New TALMEBEXServiceException(errorLogId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New System.ServiceModel.FaultException(Of TALMEBEXServiceException)(customException, New System.ServiceModel.FaultReason(customException.Message), New System.ServiceModel.FaultCode("Service"))
        End Try
        ' Returns the converted collection. This line is reached only when no exception escaped
        ' the retry loop.
        Return investigatorFamilySearchCollection

    End Function


End Class
