' Serves read requests for benefit families, clinic rosters, certification snapshots, statewide
' member lists, EBT cards, manual FIs, available benefits and clinic ids. Most operations follow
' the same path: check the session id with ActiveSessionService, have a typed dataset fill itself
' from the database, then pass that dataset to a matching convertor whose
' LoadDatasetIntoCollection builds the entity that is returned. GetLightBenefitFamily,
' GetBenefitFamilyById and GetBenefitsAvailable put the fill and the conversion inside a loop that
' makes up to three attempts on selected SqlException numbers, sleeping between attempts. Failures
' are logged through ErrorLoggingService, except a failed session check, and are rethrown as a
' FaultException that carries a TALMEBEXServiceException with the log id. None of these methods
' reads or writes the class's field; each builds its own dataset, convertor and logging objects.
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Threading
Imports TALMEBEX.ClinicServices.ClinicServicesBO
Imports TALMEBEX.Services.ClinicServices.Datasets
Imports System.ServiceModel
Imports TALMEBEX.ErrorLoggingServices.Services
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects


Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService, IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls
#End Region

#Region "GetLightBenefitFamily"


    ''' <summary>
    ''' Returns the light benefit family entity for Id, passing isEBTState straight to the dataset
    ''' fill. The result stays Nothing until a fill and a conversion succeed, but every failing path
    ''' throws a fault, so an error never leads to a Nothing return.
    ''' </summary>
    Public Function GetLightBenefitFamily(ByVal sessionId As Guid, ByVal Id As Guid, ByVal isEBTState As Boolean) As LightBenefitFamilyDatasetEntity Implements IClinicServicesDataService.GetLightBenefitFamily
        Dim objLightBenefitFamilyDatasetEntity As LightBenefitFamilyDatasetEntity = Nothing
        ' The retry loop and the outer handler share errorId so that a timeout logged during a
        ' retry and the final failure are linked. Once errorId is nonzero, later SaveErrorLog
        ' calls use the overload that takes the earlier id.
        Dim errorId As Integer = 0
        ' Set only when the session check fails, so the outer handler skips logging for that case
        ' and the fault carries error id 0.
        Dim isSessionIdError As Boolean = False
        Try
            ' The session check runs before any database work. Throwing inside Using still
            ' disposes the session service before the outer Catch runs.
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            Dim objLightBenefitFamilyDataset As New LightBenefitFamilyDataset()
            Dim objLightBenefitFamilyConvertor As New LightBenefitFamilyConvertor()

            ' Counts failed attempts that may be retried. The loop also uses it as its exit flag,
            ' because success and non-retryable errors both force it to 3.
            Dim deadLockCount As Integer = 0
            While deadLockCount < 3
                Try
                    ' Fill and conversion share the inner Try, so a SqlException from either step
                    ' is classified by the Select below.
                    objLightBenefitFamilyDataset.FillLightBenefitFamily(Id, isEBTState)

                    objLightBenefitFamilyDatasetEntity = objLightBenefitFamilyConvertor.LoadDatasetIntoCollection(objLightBenefitFamilyDataset)

                    ' to stop looping if no error
                    deadLockCount = 3
                Catch sqlex As SqlClient.SqlException
                    ' sql deadlock, timeout
                    Select Case sqlex.Number
                        ' Each listed number goes either to ContinueLoop1 (retry) or to StopLoop
                        ' (rethrow at once), and any number not listed also goes to StopLoop.
                        ' Moving a Case between these targets changes whether that error is
                        ' retried or fails the call immediately.
                        Case 1205 ' deadlock
                            GoTo ContinueLoop1
                        Case 3
                            GoTo ContinueLoop1
                        Case 4
                            GoTo StopLoop 'in case column added
                        Case 6
                            GoTo ContinueLoop1
                        Case -2 'timeout
                            GoTo ContinueLoop1
                        Case 5
                            GoTo StopLoop 'in case column removed
                        Case 7
                            GoTo ContinueLoop1
                        Case 8
                            GoTo StopLoop 'in case column removed
                        Case 9
                            GoTo ContinueLoop1
                        Case Else
                            GoTo StopLoop
                    End Select
' Retry path. Example: a first failure with 1205 sets the count to 1 and retries, a second sets 2
' and retries, and a third sets 3 and rethrows, so at most three fill attempts are made.
ContinueLoop1:
                    deadLockCount = deadLockCount + 1
                    If deadLockCount >= 3 Then
                        ' A bare Throw rethrows the SqlException with its original stack. An
                        ' exception raised inside a Catch block is not caught by the sibling Catch
                        ' ex, so it goes straight to the outer handler.
                        Throw
                    End If

                    ' Timeouts are logged only here during retries, and only for the first two
                    ' failures, because the third failure rethrows before reaching this line. The
                    ' outer handler then logs that final failure using the same errorId.
                    If sqlex.Number = -2 Then
                        Dim logService As New ErrorLoggingService()
                        If errorId = 0 Then
                            errorId = logService.SaveErrorLog(sqlex, sessionId, "WCF Services - GetLightBenefitFamily")
                        Else
                            errorId = logService.SaveErrorLog(errorId, sqlex, sessionId, "WCF Services - GetLightBenefitFamily")
                        End If
                    End If

                    ' Waits 1.2 seconds before the next attempt, blocking the thread that is
                    ' handling this service call.
                    System.Threading.Thread.Sleep(1200)
                    ' Empties the dataset so the next attempt starts without rows left over from
                    ' the failed one.
                    objLightBenefitFamilyDataset.Clear()

                    ' Jumps to the label at the end of this Catch block, which leaves the Try so
                    ' the While condition is checked again with the raised count.
                    GoTo StartLoop1   ' retry code
' Reached only from the Select. Forces the loop's exit condition and rethrows the SqlException to
' the outer handler.
StopLoop:
                    deadLockCount = 3
                    Throw

StartLoop1:
                Catch ex As Exception
                    ' Any exception that is not a SqlException ends the loop at once with no
                    ' retry.
                    deadLockCount = 3
                    Throw
                End Try
            End While

            ' Runs only after a successful attempt, once the convertor has built the entity from
            ' the dataset.
            objLightBenefitFamilyDataset.Clear()
            objLightBenefitFamilyDataset = Nothing
            objLightBenefitFamilyConvertor = Nothing


        Catch ex As Exception

            Dim loggingservice As New ErrorLoggingService()

            ' The missing-session exception is not logged. Every other failure is logged,
            ' continuing from the earlier timeout entry when errorId is already set.
            If isSessionIdError = False Then
                If errorId = 0 Then
                    errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetLightBenefitFamily")
                Else
                    errorId = loggingservice.SaveErrorLog(errorId, ex, sessionId, "WCF Services - GetLightBenefitFamily")
                End If
            End If

            ' The service exception carries the log id so a client can match the fault to the
            ' logged entry. For a missing session that id is 0.
            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            ' Wraps the service exception in a typed WCF fault with the original message as the
            ' reason and code "Service", so callers receive a fault contract rather than a raw
            ' exception.
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return objLightBenefitFamilyDatasetEntity

    End Function
#End Region

#Region "GetBenefitFamilyById"
    ''' <summary>
    ''' Uses the same session check, retry loop and fault handling as GetLightBenefitFamily, but
    ''' fills the full benefit family dataset using the three state flags. The entity starts as a
    ''' new empty object and is replaced by the convertor's result on success.
    ''' </summary>
    Public Function GetBenefitFamilyById(ByVal sessionId As Guid, ByVal id As Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity Implements IClinicServicesDataService.GetBenefitFamilyById
        Dim objBenefitFamilyDataset As New BenefitFamilyDataset()
        Dim objBenefitFamilyDatasetEntity As New BenefitFamilyDatasetEntity()
        Dim objBenefitFamilyConvertor As New BenefitFamilyConvertor()
        Dim errorId As Integer = 0
        Dim isSessionIdError As Boolean = False
        Try

            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' Up to three attempts, following the same rules as the loop in GetLightBenefitFamily.
            Dim deadLockCount As Integer = 0
            While deadLockCount < 3
                Try

                    objBenefitFamilyDataset.FillBenefitFamilyDataset(id, isEBTState, isMergeUtility, isFarmersMarketState)

                    objBenefitFamilyDatasetEntity = objBenefitFamilyConvertor.LoadDatasetIntoCollection(objBenefitFamilyDataset)

                    ' to stop looping if no error
                    deadLockCount = 3
                Catch sqlex As SqlClient.SqlException
                    ' sql deadlock, timeout
                    Select Case sqlex.Number
                        ' Routes SqlException numbers exactly as GetLightBenefitFamily does: the
                        ' numbers sent to ContinueLoop1 retry, and the rest, along with any
                        ' unlisted number, rethrow immediately.
                        Case 1205 ' deadlock
                            GoTo ContinueLoop1
                        Case 3
                            GoTo ContinueLoop1
                        Case 4
                            GoTo StopLoop 'in case column added
                        Case 6
                            GoTo ContinueLoop1
                        Case -2 'timeout
                            GoTo ContinueLoop1
                        Case 5
                            GoTo StopLoop 'in case column removed
                        Case 7
                            GoTo ContinueLoop1
                        Case 8
                            GoTo StopLoop 'in case column removed
                        Case 9
                            GoTo ContinueLoop1
                        Case Else
                            GoTo StopLoop
                    End Select
ContinueLoop1:
                    deadLockCount = deadLockCount + 1
                    If deadLockCount >= 3 Then
                        Throw
                    End If

                    ' Timeouts during retries are logged under this method's name, so the log
                    ' shows which operation stalled.
                    If sqlex.Number = -2 Then
                        Dim logService As New ErrorLoggingService()
                        If errorId = 0 Then
                            errorId = logService.SaveErrorLog(sqlex, sessionId, "WCF Services - GetBenefitFamilyById")
                        Else
                            errorId = logService.SaveErrorLog(errorId, sqlex, sessionId, "WCF Services - GetBenefitFamilyById")
                        End If
                    End If

                    System.Threading.Thread.Sleep(1200)
                    ' Clears rows from the failed attempt before the retry fills the dataset
                    ' again.
                    objBenefitFamilyDataset.Clear()

                    GoTo StartLoop1   ' retry code
StopLoop:
                    deadLockCount = 3
                    Throw

StartLoop1:
                Catch ex As Exception
                    deadLockCount = 3
                    Throw
                End Try
            End While

            ' Reached only after a successful fill and conversion.
            objBenefitFamilyDataset.Clear()
            objBenefitFamilyDataset = Nothing
            objBenefitFamilyConvertor = Nothing

        Catch ex As Exception
            Dim loggingservice As New ErrorLoggingService()
            ' Same logging rule as the other retrying methods: a missing session is not logged,
            ' and a retry's timeout entry is continued when errorId is set.
            If isSessionIdError = False Then
                If errorId = 0 Then
                    errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetBenefitFamilyById")
                Else
                    errorId = loggingservice.SaveErrorLog(errorId, ex, sessionId, "WCF Services - GetBenefitFamilyById")
                End If
            End If


            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try


        Return objBenefitFamilyDatasetEntity
    End Function

    ''' <summary>
    ''' Looks up the benefit family by an integer family id instead of a Guid, calling the
    ''' FillBenefitFamilyDataset overload that takes an Integer. Unlike GetBenefitFamilyById it has
    ''' no retry loop, so any SqlException, including a deadlock or a timeout, fails the call at
    ''' once.
    ''' </summary>
    Public Function GetBenefitFamilyByFFFamilyId(ByVal sessionId As Guid, ByVal FFFamilyId As Integer, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity Implements IClinicServicesDataService.GetBenefitFamilyByFFFamilyId

        Dim objBenefitFamilyDataset As New BenefitFamilyDataset()
        Dim objBenefitFamilyDatasetEntity As New BenefitFamilyDatasetEntity()
        Dim objBenefitFamilyConvertor As New BenefitFamilyConvertor()
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            objBenefitFamilyDataset.FillBenefitFamilyDataset(FFFamilyId, isEBTState, isMergeUtility, isFarmersMarketState)

            objBenefitFamilyDatasetEntity = objBenefitFamilyConvertor.LoadDatasetIntoCollection(objBenefitFamilyDataset)
            objBenefitFamilyDataset.Clear()
            objBenefitFamilyDataset = Nothing
            objBenefitFamilyConvertor = Nothing


        Catch ex As Exception
            ' errorId is local to the handler here because, with no retries, there is never an
            ' earlier log entry to continue from.
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetBenefitFamilyByFFFamilyId")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try


        Return objBenefitFamilyDatasetEntity
    End Function
#End Region

#Region "Get family roster"

    ''' <summary>
    ''' Returns the family roster for one clinic. The dataset is filled by clinic id and converted
    ''' in a single attempt, with no retry.
    ''' </summary>
    Public Function GetRosterFamilyIds(ByVal sessionId As System.Guid, ByVal clinicId As System.Guid) As FamilyRosterDatasetEntity Implements IClinicServicesDataService.GetRosterFamilyIds
        Dim entity As New FamilyRosterDatasetEntity()
        Dim convertor As New FamilyRosterConvertor()
        Dim dataset As New FamilyRosterDataset()
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            dataset.FillFamilyRosterDataset(clinicId)
            entity = convertor.LoadDatasetIntoCollection(dataset)

        Catch ex As Exception
            ' A missing session produces a fault with id 0; any other failure is logged under this
            ' method's name first.
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetRosterFamilyIds")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity

    End Function

    ''' <summary>
    ''' Member roster counterpart of GetRosterFamilyIds, with the same single-attempt structure,
    ''' filling by clinic id.
    ''' </summary>
    Public Function GetRosterMemberIds(ByVal sessionId As System.Guid, ByVal clinicId As System.Guid) As MemberRosterDatasetEntity Implements IClinicServicesDataService.GetRosterMemberIds
        Dim entity As New MemberRosterDatasetEntity
        Dim convertor As New MemberRosterConvertor
        Dim dataset As New MemberRosterDataset
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            dataset.FillMemberRosterDataset(clinicId)
            entity = convertor.LoadDatasetIntoCollection(dataset)

        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetRosterMemberIds")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity

    End Function

#End Region

#Region "Certification Snapshot"
    ''' <summary>
    ''' Loads the certification snapshot for one family member in a single attempt, clearing the
    ''' dataset after conversion.
    ''' </summary>
    Public Function GetCertificationSnapshotByFamilyMemberId(ByVal sessionId As System.Guid, ByVal familyMemberId As System.Guid) As CertificationSnapshotDataSetEntity Implements IClinicServicesDataService.GetCertificationSnapshotByFamilyMemberId
        Dim objCertificationSnapshotDataSet As New CertificationSnapshotDataSet()
        Dim objCertificationSnapshotEntity As New CertificationSnapshotDataSetEntity()
        Dim objCertificationSnapshotConvertor As New CertificationSnapshotConvertor()
        Dim isSessionIdError As Boolean = False
        Try

            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            ' Runs only after the session check has passed; the dataset is filled from the family
            ' member id alone.
            objCertificationSnapshotDataSet.FillCertificationSnapshotDataSet(familyMemberId)
            objCertificationSnapshotEntity = objCertificationSnapshotConvertor.LoadDatasetIntoCollection(objCertificationSnapshotDataSet)
            objCertificationSnapshotDataSet.Clear()
            objCertificationSnapshotDataSet = Nothing
            objCertificationSnapshotConvertor = Nothing
        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetCertificationSnapshotByFamilyMemberId")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return objCertificationSnapshotEntity
    End Function

#End Region

#Region "Statewide member list"
    ''' <summary>
    ''' Loads the statewide list for an integer member id using the same single-attempt pattern.
    ''' </summary>
    Public Function GetStatewideListByFFMemberId(ByVal sessionId As System.Guid, ByVal FFMemberId As Integer) As StatewideListDataSetEntity Implements IClinicServicesDataService.GetStatewideListByFFMemberId
        Dim dataset As New StatewideListDataSet()
        Dim entity As New StatewideListDataSetEntity()
        Dim convertor As New StatewideListConvertor()
        Dim isSessionIdError As Boolean = False
        Try

            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            dataset.FillStatewideListDataSet(FFMemberId)
            entity = convertor.LoadDatasetIntoCollection(dataset)
            dataset.Clear()
            dataset = Nothing
            convertor = Nothing
        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetStatewideListByFFMemberId")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity
    End Function

#End Region

#Region "EBT"
    ''' <summary>
    ''' Looks up EBT card data for one card number, passed as a Decimal to the dataset fill.
    ''' </summary>
    Public Function GetEBTCardByCardNumber(ByVal sessionId As System.Guid, ByVal cardNumber As Decimal) As EBTCardDataSetEntity Implements IClinicServicesDataService.GetEBTCardByCardNumber
        Dim ds As New EBTCardDataSet()
        Dim entity As New EBTCardDataSetEntity()
        Dim convertor As New EBTCardConvertor()
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            ds.FillEBTCardDataset(cardNumber)
            entity = convertor.LoadDatasetIntoCollection(ds)
            ds.Clear()
            ds = Nothing
            convertor = Nothing
        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetEBTCardByCardNumber")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity

    End Function

    ''' <summary>
    ''' Two-number variant that calls the FillEBTCardDataset overload taking both card numbers. It
    ''' returns the same EBTCardDataSetEntity type as the single-number lookup.
    ''' </summary>
    Public Function GetEBTCardByCardNumbers(ByVal sessionId As Guid, ByVal cardNumber1 As Decimal, ByVal cardNumber2 As Decimal) As EBTCardDataSetEntity Implements IClinicServicesDataService.GetEBTCardByCardNumbers
        Dim ds As New EBTCardDataSet()
        Dim entity As New EBTCardDataSetEntity()
        Dim convertor As New EBTCardConvertor()
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            ds.FillEBTCardDataset(cardNumber1, cardNumber2)
            entity = convertor.LoadDatasetIntoCollection(ds)
            ds.Clear()
            ds = Nothing
            convertor = Nothing
        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetEBTCardByCardNumbers")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity

    End Function
#End Region

#Region "Manual FI"
    ''' <summary>
    ''' FINumbers is a single string passed unchanged to FillManualFIDataset; this method neither
    ''' parses nor validates it.
    ''' </summary>
    Public Function GetManualFIDatasetByFINumbers(ByVal sessionId As System.Guid, ByVal FINumbers As String) As ManualFIDataSetEntity Implements IClinicServicesDataService.GetManualFIDatasetByFINumbers
        Dim ds As New ManualFIDataSet()
        Dim entity As New ManualFIDataSetEntity()
        Dim convertor As New ManualFIConvertor()
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using
            ds.FillManualFIDataset(FINumbers)
            entity = convertor.LoadDatasetIntoCollection(ds)
            ds.Clear()
            ds = Nothing
            convertor = Nothing
        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetManualFIDatasetByFINumbers")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity
    End Function
#End Region

#Region "Benefit Available"
    ''' <summary>
    ''' Fills the benefits-available dataset from three optional Guids and an economic unit number
    ''' string, all passed through unchanged and not checked for null here. Uses the same
    ''' three-attempt retry loop as the benefit family lookups.
    ''' </summary>
    Public Function GetBenefitsAvailable(ByVal sessionId As System.Guid, ByVal LA_ID As System.Nullable(Of System.Guid), ByVal clinicID As System.Nullable(Of System.Guid), ByVal stfpID As System.Nullable(Of System.Guid), ByVal economicUnitNumber As String) As BenefitsAvailableDataSetEntity Implements IClinicServicesDataService.GetBenefitsAvailable
        Dim dataset As New BenefitsAvailableDataSet()
        Dim entity As New BenefitsAvailableDataSetEntity()
        Dim convertor As New BenefitsAvailableConvertor()
        ' Declared outside the Try so the outer handler can see timeout entries logged by the
        ' retry loop.
        Dim errorId As Integer = 0
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' Up to three attempts, ended early by success or by a non-retryable error.
            Dim deadLockCount As Integer = 0
            While deadLockCount < 3
                Try

                    dataset.FillBenefitsAvailableDataSet(LA_ID, clinicID, stfpID, economicUnitNumber)
                    entity = convertor.LoadDatasetIntoCollection(dataset)

                    ' to stop looping if no error
                    deadLockCount = 3
                Catch sqlex As SqlClient.SqlException
                    ' sql deadlock, timeout
                    Select Case sqlex.Number
                        ' Same number routing as the other retry loops: only the numbers sent to
                        ' ContinueLoop1 are retried.
                        Case 1205 ' deadlock
                            GoTo ContinueLoop1
                        Case 3
                            GoTo ContinueLoop1
                        Case 4
                            GoTo StopLoop 'in case column added
                        Case 6
                            GoTo ContinueLoop1
                        Case -2 'timeout
                            GoTo ContinueLoop1
                        Case 5
                            GoTo StopLoop 'in case column removed
                        Case 7
                            GoTo ContinueLoop1
                        Case 8
                            GoTo StopLoop 'in case column removed
                        Case 9
                            GoTo ContinueLoop1
                        Case Else
                            GoTo StopLoop
                    End Select
ContinueLoop1:
                    deadLockCount = deadLockCount + 1
                    If deadLockCount >= 3 Then
                        Throw
                    End If

                    ' Timeouts during retries are logged under GetBenefitsAvailable and linked
                    ' through errorId.
                    If sqlex.Number = -2 Then
                        Dim logService As New ErrorLoggingService()
                        If errorId = 0 Then
                            errorId = logService.SaveErrorLog(sqlex, sessionId, "WCF Services - GetBenefitsAvailable")
                        Else
                            errorId = logService.SaveErrorLog(errorId, sqlex, sessionId, "WCF Services - GetBenefitsAvailable")
                        End If
                    End If

                    System.Threading.Thread.Sleep(1200)
                    ' Empties the dataset so the retry does not keep rows from the failed attempt.
                    dataset.Clear()

                    GoTo StartLoop1   ' retry code
StopLoop:
                    deadLockCount = 3
                    Throw

StartLoop1:
                Catch ex As Exception
                    deadLockCount = 3
                    Throw
                End Try
            End While

            dataset.Clear()
            dataset = Nothing
            convertor = Nothing

        Catch ex As Exception
            ' Skips logging for a missing session; otherwise it logs, continuing the timeout entry
            ' when one exists.
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                If errorId = 0 Then
                    errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetBenefitsAvailable")
                Else
                    errorId = loggingservice.SaveErrorLog(errorId, ex, sessionId, "WCF Services - GetBenefitsAvailable")
                End If
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))

        End Try

        Return entity
    End Function
#End Region

#Region "Get ClinicId By Econmic Unit Number"
    ''' <summary>
    ''' Returns the clinic id for a numeric economic unit number by calling
    ''' ClinicServicesDataUtility directly. No dataset, convertor or retry is involved.
    ''' </summary>
    Public Function GetClinicIdByEconmicUnitNumber(ByVal sessionId As System.Guid, ByVal economicUnitNumber As Long) As System.Nullable(Of System.Guid) Implements IClinicServicesDataService.GetClinicIdByEconmicUnitNumber
        Dim clinicId As System.Nullable(Of System.Guid)
        ' Starts empty so the variable has a defined value; on success it is overwritten by the
        ' utility's result.
        clinicId = Nothing
        Dim isSessionIdError As Boolean = False
        Try
            Using service As New ActiveSessionService.Services.ActiveSessionService
                If (service.IsSessionExist(sessionId) = False) Then
                    isSessionIdError = True
                    Throw New Exception("Session does not exist")
                End If
            End Using

            ' Fully qualified from Global to name the utility in the Datasets namespace
            ' explicitly.
            Dim utility As New Global.TALMEBEX.Services.ClinicServices.Datasets.ClinicServicesDataUtility()
            clinicId = utility.GetClinicIdByEconmicUnitNumber(economicUnitNumber)

        Catch ex As Exception
            Dim errorId As Integer = 0
            If isSessionIdError = False Then
                Dim loggingservice As New ErrorLoggingService()
                errorId = loggingservice.SaveErrorLog(ex, sessionId, "WCF Services - GetClinicIdByEconmicUnitNumber")
            End If

            Dim exp As New TALMEBEXServiceException(errorId, ex.Message, ex.StackTrace, ex.Source, ex.InnerException)
            Throw New FaultException(Of TALMEBEXServiceException)(exp, New FaultReason(exp.Message), New FaultCode("Service"))
        End Try
        ' Reached only on success, because every failure path throws a fault.
        Return clinicId
    End Function
#End Region

End Class
