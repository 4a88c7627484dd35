' Defines the WCF service contract for reading, saving and searching WIC benefit families, clinic
' rosters, certification snapshots, EBT cards, manual FIs, scanned documents and waiting or BFPC
' caseloads. Get and search operations take a session Guid as their first parameter, while
' SaveBenefitFamily, RetrieveParticipants and the Save operations take the dataset entity itself,
' with or without a clinic Guid. Most operations exchange whole dataset entities, so a client
' reads an entity, changes it and sends it back to a Save operation, which returns an entity in
' turn.
Imports System.ServiceModel
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

''' <summary>
''' Every operation declares TALMEBEXServiceException as its typed fault; any other exception
''' reaches clients as an untyped fault. Operation names, parameter names and parameter order form
''' the wire contract, so renaming or reordering them breaks deployed clients.
''' </summary>
<ServiceContract()> _
Public Interface IClinicServicesDataService

    ''' <summary>
    ''' Takes only the EBT flag, whereas the full GetBenefitFamilyById also takes the merge-utility
    ''' and farmers-market flags.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetLightBenefitFamily(ByVal sessionId As Guid, ByVal Id As Guid, ByVal isEBTState As Boolean) As LightBenefitFamilyDatasetEntity

    ''' <summary>
    ''' The same three Boolean flags, in the same order, also appear on
    ''' GetBenefitFamilyByFFFamilyId, SaveBenefitFamily and RetrieveParticipants.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetBenefitFamilyById(ByVal sessionId As Guid, ByVal id As Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity

    ''' <summary>
    ''' Looks the family up by an Integer family number instead of the Guid key that
    ''' GetBenefitFamilyById uses.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetBenefitFamilyByFFFamilyId(ByVal sessionId As Guid, ByVal FFFamilyId As Integer, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetRosterFamilyIds(ByVal sessionId As Guid, ByVal clinicId As Guid) As FamilyRosterDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetRosterMemberIds(ByVal sessionId As Guid, ByVal clinicId As Guid) As MemberRosterDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetCertificationSnapshotByFamilyMemberId(ByVal sessionId As Guid, ByVal familyMemberId As Guid) As CertificationSnapshotDataSetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetStatewideListByFFMemberId(ByVal sessionId As Guid, ByVal FFMemberId As Integer) As StatewideListDataSetEntity

    ''' <summary>
    ''' The card number travels as a Decimal, so it is a number rather than text and any leading
    ''' zeros are not kept.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetEBTCardByCardNumber(ByVal sessionId As Guid, ByVal cardNumber As Decimal) As EBTCardDataSetEntity

    ''' <summary>
    ''' Takes two card numbers in one request and returns a single EBTCardDataSetEntity.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetEBTCardByCardNumbers(ByVal sessionId As Guid, ByVal cardNumber1 As Decimal, ByVal cardNumber2 As Decimal) As EBTCardDataSetEntity

    ''' <summary>
    ''' Several FI numbers travel in one String, so how they are separated is settled by the
    ''' implementation rather than by this contract.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetManualFIDatasetByFINumbers(ByVal sessionId As Guid, ByVal FINumbers As String) As ManualFIDataSetEntity

    ''' <summary>
    ''' Each Guid? filter may be Nothing, which is sent as null. The economic unit number is a
    ''' String here, but a Long in GetClinicIdByEconmicUnitNumber and SimpleSearch.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetBenefitsAvailable(ByVal sessionId As Guid, ByVal LA_ID As Guid?, ByVal clinicID As Guid?, ByVal stfpID As Guid?, ByVal economicUnitNumber As String) As BenefitsAvailableDataSetEntity

    ''' <summary>
    ''' The nullable Guid return type lets the operation answer with null instead of a clinic ID.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetClinicIdByEconmicUnitNumber(ByVal sessionId As Guid, ByVal economicUnitNumber As Long) As Guid?

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function GetScannedDocument(ByVal sessionId As Guid, ByVal id As Guid) As ScannedDocumentDatasetEntity

    ''' <summary>
    ''' Carries no session ID. The saved family comes back as the return value, so a client should
    ''' keep using the returned entity.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveBenefitFamily(ByVal entity As BenefitFamilyDatasetEntity, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity

    ''' <summary>
    ''' Member numbers are passed as a single String of FFMemberIds, together with the same three
    ''' family flags used by SaveBenefitFamily.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function RetrieveParticipants(ByVal entity As BenefitFamilyDatasetEntity, ByVal FFMemberIds As String, ByVal StfpId As Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean) As BenefitFamilyDatasetEntity

    ''' <summary>
    ''' Takes the clinic Guid ahead of the roster entity and no session ID, as does
    ''' SaveRosterMembersIds.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveRosterFamilyIds(ByVal clinicId As Guid, ByVal entity As FamilyRosterDatasetEntity) As FamilyRosterDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveRosterMembersIds(ByVal clinicId As Guid, ByVal entity As MemberRosterDatasetEntity) As MemberRosterDatasetEntity

    ''' <summary>
    ''' Without IsOneWay, this Sub is still request-reply, so the client waits for completion and
    ''' typed faults come back to it.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Sub WaitingListUpdate(ByVal sessionId As Guid, ByVal waitingListUpdates As List(Of WaitingListUpdateParticipant), ByVal StfpId As Guid)

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Sub BFPCAssignment(ByVal sesionId As Guid, ByVal BFPCAssignments As List(Of BFPCAssignment), ByVal StfpId As Guid)

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveCertificationSnapshot(ByVal entity As CertificationSnapshotDataSetEntity) As CertificationSnapshotDataSetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveEBTCard(ByVal entity As EBTCardDataSetEntity) As EBTCardDataSetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SaveManualFI(ByVal entity As ManualFIDataSetEntity) As ManualFIDataSetEntity

    ''' <summary>
    ''' stfpID is nullable, so a client may omit it.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Sub UpdateAppointmentForTodayToSeen(ByVal sessionId As Guid, ByVal benefitFamilyId As Guid, ByVal stfpID As Guid?)

    ''' <summary>
    ''' Every criterion is either nullable or a String, so a client fills only the fields it
    ''' searches on and leaves the rest as Nothing.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function SimpleSearch(ByVal sessionId As Guid, ByVal FFFamilyId As Integer?, ByVal FFMemberId As Integer?, ByVal oldMemberId As String, ByVal FINumber As String, ByVal FmgsYear As String, ByVal checkNumber As Integer?, ByVal EbtCardNumber As Decimal?, ByVal economicUnitNumber As Long?) As FamilySearchDatasetEntity

    ''' <summary>
    ''' The brackets around alias escape a Visual Basic keyword. The parameter's name on the wire is
    ''' plain alias.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function AdvancedSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal [alias] As Boolean?, ByVal waitingList As Boolean?, ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String) As FamilySearchNonSimpleDatasetEntity

    ''' <summary>
    ''' Unlike the other filters, FFMemberID is a plain Integer, so a value is always sent; when the
    ''' client sets nothing, that value is 0.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function ParticipantSketchSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal waitingList As Boolean?, ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String, ByVal mailingZip As String, ByVal homePhoneAreaCode As String, ByVal homePhoneNumber As String, ByVal FFMemberID As Integer) As FamilySearchNonSimpleDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function RetrieveParticipantSimpleSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyID As Integer?, ByVal FFFamilyId As Integer?, ByVal FFMemberId As Integer?, ByVal oldParticipantId As String) As RetParticipantSimpleSearchDatasetEntity

    ''' <summary>
    ''' currentFamilyId is the only family identifier here. Soundex and alias matching are nullable
    ''' flags, as in AdvancedSearch.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function RetrieveParticipantAdvancedSearch(ByVal sessionId As Guid, ByVal currentFamilyId As Integer?, ByVal FFLocalAgencyID As Integer?, ByVal FFClinicID As Integer?, ByVal lastName As String, ByVal firstName As String, ByVal birthDate As String, ByVal useSoundexSearch As Boolean?, ByVal aliasName As Boolean?, ByVal zipCode As String, ByVal areaCode As String, ByVal phoneNumber As String) As RetParticipantAdvSearchDatasetEntity

    ''' <summary>
    ''' birthDate is a nullable DateTime here, while the other searches take birth dates as Strings.
    ''' Each name has its own wildcard flag.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function DualParticipantSearch(ByVal sessionId As Guid, ByVal disonnected As Boolean, ByVal firstName As String, ByVal firstNameWild As Boolean, ByVal lastName As String, ByVal lastNameWild As Boolean, ByVal sex As String, ByVal birthDate As DateTime?) As DualParticipantSearchDatasetEntity

    ''' <summary>
    ''' soundex and the two BFPC flags are plain Booleans here, while BFPCAssignmentSearch takes
    ''' them as Boolean?, so this operation always receives a value for each.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function BFPCCaseloadSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean, ByVal lastName As String, ByVal firstName As String, ByVal BFPCFirstName As String, ByVal BFPCLastName As String, ByVal category As String, ByVal BFPCNotAssigned As Boolean, ByVal BFPCRecentlyAssigned As Boolean, ByVal WICStatusCd As String) As BFPCCaseloadSearchDatasetEntity

    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function BFPCAssignmentSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal soundex As Boolean?, ByVal BFPCFirstName As String, ByVal BFPCLastName As String, ByVal category As String, ByVal BFPCNotAssigned As Boolean?, ByVal BFPCRecentlyAssigned As Boolean?, ByVal WICStatusCd As String) As BFPCAssignmentSearchDatasetEntity

    ''' <summary>
    ''' The effective start and end dates travel as Strings, so how they are parsed is decided by
    ''' the implementation.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function WaitingListSearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal FFClinicId As Integer?, ByVal category As String, ByVal priority As Integer?, ByVal effStartDate As String, ByVal effEndDate As String) As WaitingListSearchDatasetEntity

    ''' <summary>
    ''' Filters only on the local agency number and an investigator type code.
    ''' </summary>
    <OperationContract()> _
    <FaultContract(GetType(TALMEBEXServiceException))> _
    Function InvestigatorFamilySearch(ByVal sessionId As Guid, ByVal FFLocalAgencyId As Integer?, ByVal investigatorTypeCode As String) As InvestigatorFamilySearchDatasetEntity

End Interface
