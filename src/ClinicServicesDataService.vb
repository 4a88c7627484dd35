' Saves a benefit family edited by the client through a typed BenefitFamilyDataset, after checking
' the client's object graph against what is stored now. For an existing family, a first phase
' collects deleted medical documentation and deleted income families. If there are any, it reloads
' the family, nulls the stored references to them and saves that change by itself. A second phase
' reloads the family again and checks food packages, FIs, EBT issuances and farmers market check
' books against the stored rows, removing rejected items from the entity and collecting user
' messages. It then loads the entity into the dataset, saves it, and can reload the family to
' return it. Both phases retry on concurrency errors and on certain SQL error numbers, and they
' share the ByRef ErrorId through ErrorLoggingService.
Option Strict On

Imports System.Data.SqlClient
Imports System.Text
Imports TALMEBEX.ErrorLoggingServices.Services
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.ClinicServices
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService

#Region "Save"

#Region "Save Determination"

#Region "Save Large Families"
    ''' <summary>
    ''' The entity is changed in place: lists are trimmed and MedDoc_ID values are reset. When
    ''' loadFamilyBack is True, entity is replaced by a freshly loaded copy that carries any
    ''' ServiceMessages. Otherwise the changed input instance is returned without messages. ErrorId
    ''' is zero until the first retry is logged; later logs pass the existing id to SaveErrorLog,
    ''' and the caller sees the last value. The result is Nothing when loadFamilyBack is set but
    ''' neither BenefitFamilyList nor FamilyId names a family to reload.
    ''' </summary>
    Private Function SaveBenefitFamily(ByVal retries As Byte, ByVal sessionId As System.Guid, ByVal ds As Datasets.BenefitFamilyDataset, ByVal entity As BusinessObjects.BenefitFamilyDatasetEntity, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean, ByVal loadFamilyBack As Boolean, ByRef ErrorId As Integer) As BusinessObjects.BenefitFamilyDatasetEntity

        ' The outer handler rethrows every exception unchanged with Throw. A retry loop that runs
        ' out of attempts, or any error that is not retried, therefore reaches the caller.
        Try
            ' This holds new or changed food containers that point at a non-empty medical
            ' document. The validation phase later checks that document against the reloaded rows
            ' and unlinks the container if the document is gone.
            Dim ParticipantRxProdContainerList As New List(Of BusinessObjects.ParticipantRxProdContainer)
            ' This holds medical documents the client added in this session. They have no stored
            ' row yet, so a container that points at one of them is still valid during validation.
            Dim MedicalDocumentationList As New List(Of BusinessObjects.MedicalDocumentation)

            ' Reconciliation applies only to an existing family, meaning the first list entry is
            ' not new. A new family has no stored rows to compare against. Only the first
            ' BenefitFamily entry is examined.
            If entity.BenefitFamilyList.Count > 0 AndAlso Not entity.BenefitFamilyList(0).isNew Then
                Dim deletedMedDocIds As List(Of Guid) = New List(Of Guid)
                Dim deletedIncomeFamilyIds As List(Of Guid) = New List(Of Guid)

                ' Here and in the validation phase, only the first participant of each family
                ' member is examined.
                For Each FM As BusinessObjects.FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                    If FM.ParticipantList.Count > 0 Then
                        For Each prtRx As BusinessObjects.ParticipantRX In FM.ParticipantList(0).ParticipantRXList
                            For Each medDoc As BusinessObjects.MedicalDocumentation In prtRx.MedicalDocumentationDeletedList
                                deletedMedDocIds.Add(medDoc.ID)
                            Next

                            For Each newMedDoc As BusinessObjects.MedicalDocumentation In prtRx.MedicalDocumentationList
                                If newMedDoc.isNew Then
                                    MedicalDocumentationList.Add(newMedDoc)
                                End If
                            Next

                            ' A container is collected only when it is new or changed and has a
                            ' non-empty MedDoc_ID. Containers with no document have nothing to
                            ' verify.
                            For Each prtContainer As BusinessObjects.ParticipantRxProdContainer In prtRx.ParticipantRxProdContainerList
                                If prtContainer.isChanged OrElse prtContainer.isNew Then
                                    If prtContainer.MedDoc_ID.HasValue AndAlso Not prtContainer.MedDoc_ID.Value.Equals(Guid.Empty) Then
                                        ParticipantRxProdContainerList.Add(prtContainer)
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next

                ' Only deleted income families that still list EBT cards are recorded. Their IDs
                ' are used to null EBTCard.IncF_ID in the stored rows, so the cards stay in place
                ' without the income family.
                For Each incFam As IncomeFamily In entity.BenefitFamilyList(0).IncomeFamilyDeletedList
                    If incFam.EBTCardList IsNot Nothing AndAlso incFam.EBTCardList.Count > 0 Then
                        deletedIncomeFamilyIds.Add(incFam.ID)
                    End If
                Next

                ' This pre-save runs only when something needs unlinking. It commits the nulled
                ' references first, so by the time the main save removes those documents or income
                ' families, no stored container or EBT card row still refers to them.
                If deletedMedDocIds.Count > 0 OrElse deletedIncomeFamilyIds.Count > 0 Then
                    Dim cnt As Integer = 0

                    ' cnt counts failed attempts. A successful attempt sets it to 3 to leave the
                    ' loop, and the third failure of a retried kind rethrows.
                    While cnt < 3
                        Try
                            ' The family is refilled on every attempt because a failed attempt
                            ' clears ds before the retry.
                            If entity.BenefitFamilyList.Count = 1 Then
                                ds.FillBenefitFamilyDataset(entity.BenefitFamilyList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState)
                            ElseIf entity.BenefitFamilyDeletedList.Count = 1 Then
                                ds.FillBenefitFamilyDataset(entity.BenefitFamilyDeletedList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState)
                            End If

                            ' Reading row 0 throws if the fill returned no family row. That error
                            ' falls to the general handler and is rethrown without a retry.
                            Dim bf As Datasets.BenefitFamilyDataset.BenefitFamilyRow = CType(ds.BenefitFamily.Rows(0), Datasets.BenefitFamilyDataset.BenefitFamilyRow)
                            If deletedMedDocIds.Count > 0 Then
                                For Each prtRxRw As Datasets.BenefitFamilyDataset.ParticipantRxProdContainerRow In ds.ParticipantRxProdContainer.Rows
                                    ' The null check comes first because the typed MedDoc_ID
                                    ' getter throws on a DBNull column. Each matching container
                                    ' row keeps its row but loses the link.
                                    If Not prtRxRw.IsMedDoc_IDNull AndAlso deletedMedDocIds.Contains(prtRxRw.MedDoc_ID) Then
                                        prtRxRw.SetMedDoc_IDNull()
                                    End If
                                Next
                            End If

                            If deletedIncomeFamilyIds.Count > 0 Then
                                For Each ebtRw As Datasets.BenefitFamilyDataset.EBTCardRow In ds.EBTCard.Rows
                                    If Not ebtRw.IsIncF_IDNull AndAlso deletedIncomeFamilyIds.Contains(ebtRw.IncF_ID) Then
                                        ebtRw.SetIncF_IDNull()
                                    End If
                                Next
                            End If

                            ' This save commits only the nulled references. Clearing ds afterwards
                            ' lets the main loop start from an empty dataset.
                            Call ds.SaveBenefitFamilyDataset(isEBTState, isMergeUtility, isFarmersMarketState)
                            Call ds.Clear()

                            cnt = 3
                        Catch ex As DBConcurrencyException
                            ' A concurrency failure counts as an attempt. On the third failure it
                            ' is rethrown with Throw, so the original stack trace is kept.
                            cnt += 1

                            If cnt >= 3 Then
                                Throw
                            Else
                                Dim elservice As New ErrorLoggingService
                                ' ErrorId 0 means nothing has been logged yet. Once an id exists,
                                ' the overload that takes it is used, so all retries of this call
                                ' log against the same error record.
                                If ErrorId = 0 Then
                                    ErrorId = elservice.SaveErrorLog(ex, sessionId, "WCF Services - SaveBenefitFamily")
                                Else
                                    ErrorId = elservice.SaveErrorLog(ErrorId, ex, sessionId, "WCF Services - SaveBenefitFamily")
                                End If

                                'Give some time between retry attempts
                                System.Threading.Thread.Sleep(1200)

                                'First time though empty the dataset and try to re-save it
                                ds.Clear()
                            End If
                        Catch ex As SqlException
                            ' Only the listed SQL error numbers are retried. Any other SQL error
                            ' ends the loop at once and is rethrown.
                            Select Case ex.Number
                                Case -2, 3, 6, 7, 9, 1205
                                    ' -2=Timout, 3, 6, 7, 9=Log Full. 1205=Deadlock
                                    cnt += 1
                                    If cnt >= 3 Then
                                        Throw
                                    Else
                                        ' Only a timeout is logged before retrying. The other
                                        ' retried numbers sleep and retry without an entry in the
                                        ' error log.
                                        If ex.Number = -2 Then
                                            Dim elservice As New ErrorLoggingService
                                            If ErrorId = 0 Then
                                                ErrorId = elservice.SaveErrorLog(ex, sessionId, "WCF Services - SaveBenefitFamily")
                                            Else
                                                ErrorId = elservice.SaveErrorLog(ErrorId, ex, sessionId, "WCF Services - SaveBenefitFamily")
                                            End If
                                        End If
                                        'Give some time between retry attempts
                                        System.Threading.Thread.Sleep(1200)

                                        'First time though empty the dataset and try to re-save it
                                        ds.Clear()
                                    End If
                                Case Else
                                    cnt = 3
                                    Throw
                            End Select
                        Catch ex As Exception
                            'Throw all other errors so they can be handled at a higher level
                            cnt = 3
                            Throw
                        End Try
                    End While
                End If
            End If

            ' The same convertor is used in both directions: entity to dataset before the batch
            ' save, and dataset back to entity when the family is reloaded.
            Dim dsConvtr As New BusinessObjects.BenefitFamilyConvertor

            Dim cnter As Integer = 0
            ' Set once the save has committed, so a retry of the reload does not save again.
            Dim saved As Boolean = False

            ' Each attempt starts from an empty ds, refills it, and reruns every check against the
            ' fresh rows. The checks remove items from the entity's lists, so a retry sees the
            ' already trimmed entity.
            While cnter < 3
                Try
                    ' The message list is rebuilt on each attempt, so messages from a failed
                    ' attempt are dropped. The final list is attached to the result only when
                    ' loadFamilyBack is set.
                    Dim SrvLstErrorMessages As New ServiceList(Of String)
                    'added for certification lock
                    Dim blnSave As Boolean = False
                    ' blnSave becomes True only when the entity names a family through
                    ' BenefitFamilyList or BenefitFamilyDeletedList. When only FamilyId is given,
                    ' the family is filled but nothing is saved.
                    If entity.BenefitFamilyList.Count = 1 Then
                        If entity.CertificationSnapshotList.Count > 0 Then
                            'If family is certified
                            Dim cert As StringBuilder = New StringBuilder
                            For Each certentity As BusinessObjects.CertificationSnapshot In entity.CertificationSnapshotList
                                If certentity.isNew OrElse certentity.isChanged Then
                                    ' Each new or changed snapshot ID is quoted and followed by a
                                    ' comma. For example, two changed snapshots with IDs a and b
                                    ' give 'a','b', and TrimEnd then removes the last comma before
                                    ' the list is passed to the fill.
                                    cert.AppendFormat("'{0}',", certentity.ID.ToString)
                                End If
                            Next
                            Dim certids As String = cert.ToString.TrimEnd(CChar(","))
                            ds.FillBenefitFamilyDataset(entity.BenefitFamilyList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState, certids)
                        Else
                            ds.FillBenefitFamilyDataset(entity.BenefitFamilyList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState)
                        End If
                        blnSave = True
                    ElseIf entity.BenefitFamilyDeletedList.Count = 1 Then
                        ' When BenefitFamilyList is empty, as it is for a family being deleted,
                        ' the validation block below does not run. The deleted family goes
                        ' straight to the batch save.
                        ds.FillBenefitFamilyDataset(entity.BenefitFamilyDeletedList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState)
                        blnSave = True
                    ElseIf Not entity.FamilyId.Equals(Nothing) AndAlso Not entity.FamilyId.Equals(Guid.Empty) Then
                        ds.FillBenefitFamilyDataset(entity.FamilyId, isEBTState, isMergeUtility, isFarmersMarketState)
                    End If

                    ' The checks need stored rows to compare against, so they run only for an
                    ' existing family. bf is the family row just filled.
                    If entity.BenefitFamilyList.Count > 0 AndAlso Not entity.BenefitFamilyList(0).isNew Then
                        Dim bf As Datasets.BenefitFamilyDataset.BenefitFamilyRow = CType(ds.BenefitFamily.Rows(0), Datasets.BenefitFamilyDataset.BenefitFamilyRow)

                        'validation for assigning food package to deleted medial documents
                        'and unlink them 
                        Dim blnMedDocDel As Boolean = False
                        ' A container's document must exist either among the stored
                        ' MedicalDocumentation rows or among the new documents collected earlier.
                        ' For example, if another user deleted the document a container points to,
                        ' it is found in neither place, MedDoc_ID is reset to Guid.Empty, and one
                        ' shared message is added.
                        For Each CurrentContainer As ParticipantRxProdContainer In ParticipantRxProdContainerList
                            Dim blnFound As Boolean = False
                            For Each CurrentMedDocFilled As Datasets.BenefitFamilyDataset.MedicalDocumentationRow In ds.MedicalDocumentation.Rows
                                If CurrentContainer.MedDoc_ID.HasValue AndAlso CurrentContainer.MedDoc_ID.Value.Equals(CurrentMedDocFilled.ID) Then
                                    blnFound = True
                                    Exit For
                                End If
                            Next

                            If Not blnFound Then
                                For Each CurrentMedDoc As MedicalDocumentation In MedicalDocumentationList
                                    If CurrentContainer.MedDoc_ID.HasValue AndAlso CurrentContainer.MedDoc_ID.Value.Equals(CurrentMedDoc.ID) Then
                                        blnFound = True
                                        Exit For
                                    End If
                                Next
                            End If

                            If Not blnFound Then
                                CurrentContainer.MedDoc_ID = Guid.Empty
                                blnMedDocDel = True
                            End If
                        Next
                        If blnMedDocDel Then
                            SrvLstErrorMessages.Add("One or more food rows were assigned to deleted Medical Documentation")
                        End If

                        'validation for deleted Food Package
                        Dim dicFI As New Dictionary(Of Guid, Datasets.BenefitFamilyDataset.FIRow())
                        Dim dicEbtIssuance As New Dictionary(Of Guid, Datasets.BenefitFamilyDataset.ParticipantEBTIssuanceRow())
                        Dim dicPrt As New Dictionary(Of Guid, Datasets.BenefitFamilyDataset.ParticipantRXRow())
                        ' blnDelRx is shared by all family members. Once one member's issuance
                        ' check sets it, the EBT loop is skipped for every later member, and all
                        ' new issuances of the whole family are removed after the loop.
                        Dim blnDelRx As Boolean = False
                        For Each prtRw As Datasets.BenefitFamilyDataset.ParticipantRow In ds.Participant.Rows
                            dicFI.Add(prtRw.ID, prtRw.GetFIRows)
                            dicEbtIssuance.Add(prtRw.ID, prtRw.GetParticipantEBTIssuanceRows)
                            dicPrt.Add(prtRw.ID, prtRw.GetParticipantRXRows)
                        Next

                        For Each FM As BusinessObjects.FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                            If FM.ParticipantList.Count > 0 Then
                                For Each prtRxObj As BusinessObjects.ParticipantRX In FM.ParticipantList(0).ParticipantRXList
                                    'Determine if the package already exist in database with the same EffectiveBegDt
                                    If prtRxObj.isNew Then
                                        For Each FmRow As Datasets.BenefitFamilyDataset.FamilyMemberRow In bf.GetFamilyMemberRows
                                            If FmRow.ID.Equals(FM.ID) Then
                                                Dim prtRws As Datasets.BenefitFamilyDataset.ParticipantRow() = FmRow.GetParticipantRows
                                                If prtRws IsNot Nothing AndAlso prtRws.GetLength(0) > 0 Then
                                                    For Each prtRxRw As Datasets.BenefitFamilyDataset.ParticipantRXRow In prtRws(0).GetParticipantRXRows
                                                        If prtRxRw.EffectiveBegDt.ToLocalTime.Date.Equals(prtRxObj.EffectiveBegDt.ToLocalTime.Date) Then
                                                            prtRxRw.DuplicateIn = True
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                Next

                                ' The index advances only when a package stays in the list,
                                ' because RemoveAt shifts the next package into the current index.
                                Dim indx As Integer = 0
                                While indx < FM.ParticipantList(0).ParticipantRXDeletedList.Count
                                    Dim prtRx As BusinessObjects.ParticipantRX = FM.ParticipantList(0).ParticipantRXDeletedList(indx)

                                    Dim delSuccess As Boolean = True

                                    ' These lists collect the stored FI and EBT issuance rows that
                                    ' reference the package being deleted. A null PRX_ID on an FI
                                    ' row is skipped.
                                    Dim prtFIRows As New List(Of Datasets.BenefitFamilyDataset.FIRow)
                                    Dim prtEBTIssuanceRows As New List(Of Datasets.BenefitFamilyDataset.ParticipantEBTIssuanceRow)
                                    For Each fiR As Datasets.BenefitFamilyDataset.FIRow In dicFI(FM.ParticipantList(0).ID)
                                        If Not fiR.IsPRX_IDNull AndAlso fiR.PRX_ID.Equals(prtRx.ID) Then
                                            prtFIRows.Add(fiR)
                                        End If
                                    Next

                                    For Each ebt As Datasets.BenefitFamilyDataset.ParticipantEBTIssuanceRow In dicEbtIssuance(FM.ParticipantList(0).ID)
                                        If ebt.PRx_ID.Equals(prtRx.ID) Then
                                            prtEBTIssuanceRows.Add(ebt)
                                        End If
                                    Next

                                    ' A deletion is allowed only if every stored FI for the
                                    ' package, matched by FI_Nr, and every stored issuance,
                                    ' matched by ID, is also in the client's deleted lists. For
                                    ' example, if two FIs are stored and only one is in
                                    ' FIDeletedList, the deletion is refused.
                                    If prtFIRows.Count > 0 Then
                                        For Each fiRw As Datasets.BenefitFamilyDataset.FIRow In prtFIRows
                                            Dim found As Boolean = False
                                            For Each fiObj As BusinessObjects.FI In FM.ParticipantList(0).FIDeletedList
                                                If fiObj.FI_Nr.Equals(fiRw.FI_Nr) Then
                                                    found = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not found Then
                                                delSuccess = False
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    If prtEBTIssuanceRows.Count > 0 Then
                                        For Each ebt As Datasets.BenefitFamilyDataset.ParticipantEBTIssuanceRow In prtEBTIssuanceRows
                                            Dim found As Boolean = False
                                            For Each ebtObj As BusinessObjects.ParticipantEBTIssuance In FM.ParticipantList(0).ParticipantEBTIssuanceDeletedList
                                                If ebtObj.ID.Equals(ebt.ID) Then
                                                    found = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not found Then
                                                delSuccess = False
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    If Not delSuccess Then
                                        SrvLstErrorMessages.Add(String.Format("Package dated {0} for {1} {2} cannot be deleted because there were benefits issued against it already.", prtRx.EffectiveBegDt.ToString("MM/dd/yyyy"), FM.FirstName, FM.LastName))
                                        ' The refused package is dropped from
                                        ' ParticipantRXDeletedList, so the entity no longer asks
                                        ' for it to be deleted. The user gets a message naming its
                                        ' date and the member.
                                        FM.ParticipantList(0).ParticipantRXDeletedList.RemoveAt(indx)
                                    Else
                                        indx += 1
                                    End If
                                End While

                                indx = 0
                                While indx < FM.ParticipantList(0).ParticipantRXList.Count
                                    Dim prtRXObj As BusinessObjects.ParticipantRX = FM.ParticipantList(0).ParticipantRXList(indx)

                                    If prtRXObj.isChanged Then
                                        Dim blnInactive As Boolean = False
                                        ' blnInactive becomes True when the stored row's SRx_ID,
                                        ' SRx1_ID or SRX2_ID differs from the client's values,
                                        ' meaning the package contents were edited. Stored null
                                        ' columns are read as Guid.Empty.
                                        For Each prt As Datasets.BenefitFamilyDataset.ParticipantRXRow In dicPrt(FM.ParticipantList(0).ID)
                                            If prt.ID.Equals(prtRXObj.ID) Then
                                                Dim SRx1_ID As Guid = Guid.Empty
                                                If Not prt.IsSRx1_IDNull Then
                                                    SRx1_ID = prt.SRx1_ID
                                                End If
                                                Dim SRX2_ID As Guid = Guid.Empty
                                                If Not prt.IsSRX2_IDNull Then
                                                    SRX2_ID = prt.SRX2_ID
                                                End If
                                                If prt.SRx_ID.Equals(prtRXObj.SRx_ID) AndAlso SRx1_ID.Equals(prtRXObj.SRx1_ID) AndAlso SRX2_ID.Equals(prtRXObj.SRX2_ID) Then
                                                    Exit For
                                                Else
                                                    blnInactive = True
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        ' hasIssuance starts True and turns False as soon as any
                                        ' stored FI or EBT issuance row references the package.
                                        Dim hasIssuance As Boolean = True
                                        For Each fiRw As Datasets.BenefitFamilyDataset.FIRow In dicFI(FM.ParticipantList(0).ID)
                                            If Not fiRw.IsPRX_IDNull AndAlso fiRw.PRX_ID.Equals(prtRXObj.ID) Then
                                                hasIssuance = False
                                                Exit For
                                            End If
                                        Next
                                        For Each ebtRw As Datasets.BenefitFamilyDataset.ParticipantEBTIssuanceRow In dicEbtIssuance(FM.ParticipantList(0).ID)
                                            If ebtRw.PRx_ID.Equals(prtRXObj.ID) Then
                                                hasIssuance = False
                                                Exit For
                                            End If
                                        Next

                                        ' There are four outcomes. If the contents changed and
                                        ' issuances exist, the update is refused: the package and
                                        ' its FIs and EBT issuances are removed from the entity.
                                        ' If the contents changed and no issuances exist, the
                                        ' package is kept. If the contents are unchanged and
                                        ' issuances exist, EditableIn is set to False. If neither
                                        ' applies, the package is kept as it is.
                                        If blnInactive Then
                                            If Not hasIssuance Then
                                                SrvLstErrorMessages.Add(String.Format("Package dated {0} for {1} {2} cannot be updated because there were benefits issued against it already.", prtRXObj.EffectiveBegDt.ToString("MM/dd/yyyy"), FM.FirstName, FM.LastName))
                                                FM.ParticipantList(0).ParticipantRXList.RemoveAt(indx)
                                                If FM.ParticipantList(0).FIList.Count > 0 Then
                                                    FM.ParticipantList(0).FIList.RemoveAll(Function(o) o.PRX_ID.Equals(prtRXObj.ID))
                                                End If
                                                If FM.ParticipantList(0).ParticipantEBTIssuanceList.Count > 0 Then
                                                    FM.ParticipantList(0).ParticipantEBTIssuanceList.RemoveAll(Function(o) o.PRx_ID.Equals(prtRXObj.ID))
                                                End If
                                            Else
                                                indx += 1
                                            End If
                                        Else
                                            If Not hasIssuance Then
                                                prtRXObj.EditableIn = False
                                            End If
                                            indx += 1
                                        End If
                                    Else
                                        indx += 1
                                    End If
                                End While

                                indx = 0

                                'validation for deleted FI
                                Dim acceptedRxIds As New List(Of Guid)
                                Dim deletedRxIds As New List(Of Guid)
                                Dim updatedRxIds As New List(Of Guid)
                                ' Each message's {0} is filled with the rejected FI numbers, one
                                ' per line.
                                Dim srv_msg As String = "Cannot save the following FIs because their Food Packages have been deleted by another user.  Please refresh your data and print the FIs again. " & vbCrLf & "{0}"
                                Dim srv_msg1 As String = "Cannot save the following FIs because their Food Packages have been updated by another user.  Please refresh your data and print the FIs again. " & vbCrLf & "{0}"
                                Dim del_FI As String = String.Empty
                                Dim upd_FI As String = String.Empty
                                ' New FIs are grouped by PRX_ID. Each package's verdict is kept in
                                ' acceptedRxIds (accept), deletedRxIds (deleted) or updatedRxIds
                                ' (updated), so each package is checked only once. Rejected FI
                                ' numbers are joined with vbCrLf.
                                While indx < FM.ParticipantList(0).FIList.Count
                                    Dim curFI As BusinessObjects.FI = FM.ParticipantList(0).FIList(indx)

                                    If curFI.isNew Then
                                        Dim fiRxId As Guid
                                        ' A new FI must carry PRX_ID. Reading .Value throws when
                                        ' it has none, and that error is rethrown without a retry.
                                        fiRxId = curFI.PRX_ID.Value
                                        If acceptedRxIds.Contains(fiRxId) Then
                                            indx += 1
                                        ElseIf deletedRxIds.Contains(fiRxId) Then
                                            If String.IsNullOrEmpty(del_FI) Then
                                                del_FI = curFI.FI_Nr
                                            Else
                                                del_FI &= vbCrLf & curFI.FI_Nr
                                            End If
                                            FM.ParticipantList(0).FIList.RemoveAt(indx)
                                        ElseIf updatedRxIds.Contains(fiRxId) Then
                                            If String.IsNullOrEmpty(upd_FI) Then
                                                upd_FI = curFI.FI_Nr
                                            Else
                                                upd_FI &= vbCrLf & curFI.FI_Nr
                                            End If
                                            FM.ParticipantList(0).FIList.RemoveAt(indx)
                                        Else
                                            ' This is the first FI seen for this package. The
                                            ' verdict reached here is cached in one of the three
                                            ' lists, so later FIs of the same package take the
                                            ' shortcut branches above.
                                            Dim foundIt As Boolean = False
                                            Dim prtRxRw As Datasets.BenefitFamilyDataset.ParticipantRXRow = Nothing
                                            For Each prtRxRw1 As Datasets.BenefitFamilyDataset.ParticipantRXRow In dicPrt(FM.ParticipantList(0).ID)
                                                If prtRxRw1.ID.Equals(fiRxId) Then
                                                    prtRxRw = prtRxRw1
                                                    foundIt = True
                                                    Exit For
                                                End If
                                            Next

                                            ' No stored row exists for the package. If the client
                                            ' holds it as a new package, it is saved in this same
                                            ' batch and its FIs are accepted. Otherwise it was
                                            ' deleted elsewhere, and the FI is rejected.
                                            If Not foundIt Then
                                                Dim wasItSaved As Boolean = False
                                                For Each prtObj As BusinessObjects.ParticipantRX In FM.ParticipantList(0).ParticipantRXList
                                                    If prtObj.ID.Equals(fiRxId) And prtObj.isNew Then
                                                        wasItSaved = True
                                                        Exit For
                                                    End If
                                                Next

                                                If wasItSaved Then
                                                    acceptedRxIds.Add(fiRxId)
                                                    indx += 1
                                                Else
                                                    deletedRxIds.Add(fiRxId)
                                                    If String.IsNullOrEmpty(del_FI) Then
                                                        del_FI = curFI.FI_Nr
                                                    Else
                                                        del_FI &= vbCrLf & curFI.FI_Nr
                                                    End If
                                                    FM.ParticipantList(0).FIList.RemoveAt(indx)
                                                End If
                                            Else
                                                ' If the client no longer holds the package at all,
                                                ' the FI is accepted without comparison. That
                                                ' verdict is not cached, so each FI of the package
                                                ' repeats the search.
                                                Dim prtRxObj As BusinessObjects.ParticipantRX = FM.ParticipantList(0).ParticipantRXList.FirstOrDefault(Function(c) c.ID.Equals(fiRxId))

                                                If prtRxObj IsNot Nothing Then
                                                    Dim SRx_ID As Guid
                                                    ' A non-empty Original value takes the place of the
                                                    ' current one. The comparison then uses the IDs the
                                                    ' client started from, so this session's own edits
                                                    ' to the package do not count as a change made
                                                    ' elsewhere.
                                                    If prtRxObj.OriginalSRx_ID.HasValue AndAlso Not prtRxObj.OriginalSRx_ID.Value.Equals(Guid.Empty) Then
                                                        SRx_ID = prtRxObj.OriginalSRx_ID.Value
                                                    Else
                                                        SRx_ID = prtRxObj.SRx_ID
                                                    End If
                                                    Dim SRx1_ID As Guid
                                                    If prtRxObj.OriginalSRx1_ID.HasValue AndAlso Not prtRxObj.OriginalSRx1_ID.Value.Equals(Guid.Empty) Then
                                                        SRx1_ID = prtRxObj.OriginalSRx1_ID.Value
                                                    Else
                                                        SRx1_ID = prtRxObj.SRx1_ID.GetValueOrDefault()
                                                    End If
                                                    Dim SRx2_ID As Guid
                                                    If prtRxObj.OriginalSRX2_ID.HasValue AndAlso Not prtRxObj.OriginalSRX2_ID.Value.Equals(Guid.Empty) Then
                                                        SRx2_ID = prtRxObj.OriginalSRX2_ID.Value
                                                    Else
                                                        SRx2_ID = prtRxObj.SRX2_ID.GetValueOrDefault()
                                                    End If
                                                    Dim storedSRx1_ID As Guid = Guid.Empty
                                                    If Not prtRxRw.IsSRx1_IDNull Then
                                                        storedSRx1_ID = prtRxRw.SRx1_ID
                                                    End If

                                                    Dim storedSRx2_ID As Guid = Guid.Empty
                                                    If Not prtRxRw.IsSRX2_IDNull Then
                                                        storedSRx2_ID = prtRxRw.SRX2_ID
                                                    End If
                                                    'DE9834-3/8/2013-START
                                                    Dim isUnchanged As Boolean = SRx_ID.Equals(prtRxRw.SRx_ID) AndAlso SRx1_ID.Equals(storedSRx1_ID) AndAlso SRx2_ID.Equals(storedSRx2_ID)
                                                    Dim dateswitched As Boolean = prtRxObj.ModifyDt <> prtRxRw.ModifyDt
                                                    ' isUnchanged is True when the three IDs match the
                                                    ' stored row. Taken together, the FIs are rejected
                                                    ' only when the IDs differ, ModifyDt is equal and
                                                    ' ModifyStfpID differs.
                                                    If isUnchanged Or (dateswitched Or (prtRxObj.ModifyStfpID.Equals(prtRxRw.ModifyStfpID) AndAlso prtRxObj.ModifyDt = prtRxRw.ModifyDt)) Then
                                                        acceptedRxIds.Add(fiRxId)
                                                        indx += 1
                                                    Else
                                                        ' A rejected package is also removed from
                                                        ' ParticipantRXList, so the client's edits to it are
                                                        ' not saved. Later FIs for it hit the updatedRxIds
                                                        ' branch.
                                                        updatedRxIds.Add(fiRxId)
                                                        If String.IsNullOrEmpty(upd_FI) Then
                                                            upd_FI = curFI.FI_Nr
                                                        Else
                                                            upd_FI &= vbCrLf & curFI.FI_Nr
                                                        End If
                                                        FM.ParticipantList(0).FIList.RemoveAt(indx)
                                                        FM.ParticipantList(0).ParticipantRXList.Remove(prtRxObj)
                                                    End If
                                                    'DE9834-3/8/2013-END
                                                Else
                                                    indx += 1
                                                End If
                                            End If
                                        End If
                                    Else
                                        indx += 1
                                    End If
                                End While

                                ' A deleted or updated package blocks the batch save for the whole
                                ' family, not just for this member, because blnSave stays False
                                ' for the rest of the attempt. The family is still reloaded when
                                ' loadFamilyBack is set.
                                If Not String.IsNullOrEmpty(del_FI) Then
                                    SrvLstErrorMessages.Add(String.Format(srv_msg, del_FI))
                                    blnSave = False
                                End If

                                If Not String.IsNullOrEmpty(upd_FI) Then
                                    SrvLstErrorMessages.Add(String.Format(srv_msg1, upd_FI))
                                    blnSave = False
                                End If

                                'DE9551-12/17/2012-Start
                                'If any issuance happend to the same FI in a different check do not save it
                                Dim srv_msg2 As String = "Cannot Save the Following FIs. Other checks were already created and printed " & vbCrLf & "{0}"
                                Dim nr_Fi As String = String.Empty

                                indx = 0
                                While indx < FM.ParticipantList(0).FIList.Count
                                    Dim curFI As BusinessObjects.FI = FM.ParticipantList(0).FIList(indx)

                                    ' Only new FIs without an OriginalFINr are checked. FirstUseDt
                                    ' must have a value, because .Value is read below.
                                    If curFI.isNew AndAlso String.IsNullOrWhiteSpace(curFI.OriginalFINr) Then

                                        Dim blnRmv As Boolean = False
                                        For Each fis As Datasets.BenefitFamilyDataset.FIRow In dicFI(FM.ParticipantList(0).ID)
                                            ' A conflict needs a stored FI that is not voided, has
                                            ' the same first-use date and FISeqNr, was inserted by
                                            ' a different staff member, and was created less than
                                            ' 60 minutes ago. For example, such an FI created 20
                                            ' minutes ago removes the new FI, while one created 90
                                            ' minutes ago does not.
                                            If fis.IsVoidReasonCdNull OrElse String.IsNullOrWhiteSpace(fis.VoidReasonCd) Then
                                                If fis.FirstUseDt.Date = curFI.FirstUseDt.Value.Date AndAlso fis.FISeqNr = curFI.FISeqNr Then
                                                    If Not fis.InsertStfpID.Equals(curFI.InsertStfpID) Then
                                                        If DateDiff(DateInterval.Minute, fis.CreateDt.ToLocalTime.DateTime, Date.Now) < 60 Then
                                                            If String.IsNullOrWhiteSpace(nr_Fi) Then
                                                                nr_Fi = curFI.FI_Nr
                                                            Else
                                                                nr_Fi &= vbCrLf & curFI.FI_Nr
                                                            End If
                                                            ' After RemoveAt the next FI moves into this index.
                                                            ' blnRmv keeps the index from advancing, and Exit
                                                            ' For stops checking the removed FI.
                                                            FM.ParticipantList(0).FIList.RemoveAt(indx)
                                                            blnRmv = True
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        If Not blnRmv Then
                                            indx += 1
                                        End If
                                    Else
                                        indx += 1
                                    End If
                                End While

                                If Not String.IsNullOrEmpty(nr_Fi) Then
                                    SrvLstErrorMessages.Add(String.Format(srv_msg2, nr_Fi))
                                End If
                                'DE9551-12/17/2012-End

                                indx = 0
                                ' The EBT check stops at the first new issuance whose package was
                                ' deleted or changed elsewhere. It is also skipped entirely for
                                ' later members once blnDelRx is set.
                                While Not blnDelRx AndAlso indx < FM.ParticipantList(0).ParticipantEBTIssuanceList.Count
                                    Dim ebt As BusinessObjects.ParticipantEBTIssuance = FM.ParticipantList(0).ParticipantEBTIssuanceList(indx)
                                    If ebt.isNew Then
                                        Dim ebtRX_ID As Guid = ebt.PRx_ID
                                        Dim foundIt As Boolean = False
                                        Dim prtRxRw As Datasets.BenefitFamilyDataset.ParticipantRXRow = Nothing
                                        For Each prtRxRw1 As Datasets.BenefitFamilyDataset.ParticipantRXRow In dicPrt(FM.ParticipantList(0).ID)
                                            If prtRxRw1.ID.Equals(ebtRX_ID) Then
                                                prtRxRw = prtRxRw1
                                                foundIt = True
                                                Exit For
                                            End If
                                        Next

                                        If Not foundIt Then
                                            Dim wasItSaved As Boolean = False
                                            For Each prtObj As BusinessObjects.ParticipantRX In FM.ParticipantList(0).ParticipantRXList
                                                If prtObj.ID.Equals(ebtRX_ID) And prtObj.isNew Then
                                                    wasItSaved = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not wasItSaved Then
                                                blnDelRx = True
                                                ' Setting indx to Count together with the increment
                                                ' at the end of the loop ends the loop after the
                                                ' current item.
                                                indx = FM.ParticipantList(0).ParticipantEBTIssuanceList.Count
                                            End If
                                        Else
                                            ' Unlike the FI check, this compares the client's
                                            ' current SRx IDs with the stored row and does not use
                                            ' the Original values.
                                            Dim prt As BusinessObjects.ParticipantRX = FM.ParticipantList(0).ParticipantRXList.FirstOrDefault(Function(c) c.ID.Equals(ebtRX_ID))

                                            If prt IsNot Nothing Then
                                                Dim SRx1_ID As Guid = Guid.Empty
                                                If Not prtRxRw.IsSRx1_IDNull Then
                                                    SRx1_ID = prtRxRw.SRx1_ID
                                                End If

                                                Dim SRX2_ID As Guid = Guid.Empty
                                                If Not prtRxRw.IsSRX2_IDNull Then
                                                    SRX2_ID = prtRxRw.SRX2_ID
                                                End If

                                                Dim isUnchanged As Boolean = prt.SRx_ID.Equals(prtRxRw.SRx_ID) AndAlso prt.SRx1_ID.Equals(SRx1_ID) AndAlso prt.SRX2_ID.Equals(SRX2_ID)
                                                Dim dateswitched As Boolean = prt.ModifyDt <> prtRxRw.ModifyDt
                                                ' The rejection rule matches the FI check: the IDs
                                                ' differ, ModifyDt is equal and ModifyStfpID
                                                ' differs. For example, equal ModifyDt with another
                                                ' staff member's ModifyStfpID rejects the issuance
                                                ' and removes the package from the client's list.
                                                If Not (isUnchanged Or (dateswitched Or (prt.ModifyStfpID.Equals(prtRxRw.ModifyStfpID) AndAlso prt.ModifyDt = prtRxRw.ModifyDt))) Then

                                                    blnDelRx = True
                                                    indx = FM.ParticipantList(0).ParticipantEBTIssuanceList.Count
                                                    FM.ParticipantList(0).ParticipantRXList.Remove(prt)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' The increment runs after every item, including the one that
                                    ' set the exit index, so the loop condition fails on the next
                                    ' test.
                                    indx += 1
                                End While
                            End If
                        Next

                        Dim delRxErr As String = "Cannot save food benefits because one or more of their associated food packages have been deleted. Please refresh your data and try to issue benefits again."
                        ' When any issuance was flagged, every new EBT issuance of every member is
                        ' removed, not only those of the affected package. blnSave is unchanged,
                        ' so the rest of the family is still saved.
                        If blnDelRx Then
                            For Each FM_delRx As BusinessObjects.FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
                                If FM_delRx.ParticipantList.Count > 0 Then
                                    Dim prtInc As Integer = 0
                                    While prtInc < FM_delRx.ParticipantList(0).ParticipantEBTIssuanceList.Count
                                        If FM_delRx.ParticipantList(0).ParticipantEBTIssuanceList(prtInc).isNew Then
                                            FM_delRx.ParticipantList(0).ParticipantEBTIssuanceList.RemoveAt(prtInc)
                                        Else
                                            prtInc += 1
                                        End If
                                    End While
                                End If
                            Next
                            SrvLstErrorMessages.Add(delRxErr)
                        End If

                        ' The query pairs each participant with its new farmers market check books
                        ' that have both a first and a last check number.
                        Dim ppts = From member In entity.BenefitFamilyList(0).FamilyMemberList
                                    From participant In member.ParticipantList
                                    From fmcb In participant.FMCheckBookList
                                    Where fmcb.isNew AndAlso fmcb.FirstCheckNr.HasValue AndAlso fmcb.LastCheckNr.HasValue
                                    Select participant, fmcb
                        ' ToList materializes the pairs before the loop clears FMCheckBookList.
                        ' Enumerating the query lazily while clearing a source list would throw
                        ' because the collection was modified.
                        For Each fmcbppt In ppts.ToList()
                            Dim dataUtility As New ClinicServicesDataUtility
                            ' When CheckForFMCoupons reports that the range is taken, all of that
                            ' participant's check books are cleared, not only the new one, and
                            ' FMEligibleIn is set. Each conflicting range adds its own message.
                            If dataUtility.CheckForFMCoupons(fmcbppt.participant.ID, fmcbppt.fmcb.FirstCheckNr.Value, fmcbppt.fmcb.LastCheckNr.Value, fmcbppt.fmcb.FMGS_ID) Then
                                fmcbppt.participant.FMCheckBookList.Clear()
                                fmcbppt.participant.FMEligibleIn = True
                                'on concurrency condition clear the newly added coupons and return it to service layer. if auto save does not save the record with coupons still the page load will read the new coupons from database.
                                SrvLstErrorMessages.Add(String.Format("One or more FM coupons in the range of {0} and {1} have been assigned to other partcipants.", fmcbppt.fmcb.FirstCheckNr.Value.ToString(), fmcbppt.fmcb.LastCheckNr.Value.ToString()))
                            End If

                        Next
                    End If

                    'save batch
                    If blnSave AndAlso Not saved Then
                        ' Constraints are turned off while the convertor loads rows in any order.
                        ' Turning them back on checks the whole dataset, and a violation throws
                        ' ConstraintException, which is rethrown without a retry.
                        ds.EnforceConstraints = False
                        dsConvtr.LoadCollectionIntoDataset(ds, entity)
                        ds.EnforceConstraints = True
                        Try
                            ' saved is set only after the save returns, so a later retried failure
                            ' in this attempt does not repeat a committed save.
                            Call ds.SaveBenefitFamilyDataset(isEBTState, isMergeUtility, isFarmersMarketState)
                            saved = True
                        Catch ex As SqlException
                            ' A violation of this participant index becomes a user message instead
                            ' of an exception. saved stays False and the attempt ends normally, so
                            ' the save is not retried.
                            If ex.Message.Contains("idx_Participant_FMem_ID") Then
                                SrvLstErrorMessages.Add("Another user has already saved a duplicate Participant record while you were working. Please refresh your data and re-enter your changes.")
                            Else
                                Throw
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                    End If

                    ' The dataset is cleared whether or not a save happened, so the reload below
                    ' starts from empty tables.
                    ds.Clear()

                    If loadFamilyBack Then
                        ' The reload prefers BenefitFamilyList(0) and falls back to FamilyId. A
                        ' deleted family with no FamilyId set returns Nothing.
                        If entity.BenefitFamilyList.Count = 1 Then
                            ds.FillBenefitFamilyDataset(entity.BenefitFamilyList(0).ID, isEBTState, isMergeUtility, isFarmersMarketState)
                            entity = dsConvtr.LoadDatasetIntoCollection(ds)
                        ElseIf Not entity.FamilyId.Equals(Nothing) AndAlso Not entity.FamilyId.Equals(Guid.Empty) Then
                            ds.FillBenefitFamilyDataset(entity.FamilyId, isEBTState, isMergeUtility, isFarmersMarketState)
                            entity = dsConvtr.LoadDatasetIntoCollection(ds)
                        Else
                            entity = Nothing
                        End If

                        ' Messages are attached only when at least one was collected and an entity
                        ' was reloaded.
                        If entity IsNot Nothing AndAlso SrvLstErrorMessages IsNot Nothing AndAlso SrvLstErrorMessages.Count > 0 Then
                            entity.ServiceMessages = SrvLstErrorMessages
                        End If
                    End If

                    ' A finished attempt sets cnter to 3 to leave the loop.
                    cnter = 3

                Catch ex As DBConcurrencyException
                    ' This uses the same counting and logging as the pre-save loop. The next
                    ' attempt refills ds and reruns every check against the trimmed entity.
                    cnter += 1

                    If cnter >= 3 Then
                        Throw
                    Else
                        Dim elservice As New ErrorLoggingService
                        If ErrorId = 0 Then
                            ErrorId = elservice.SaveErrorLog(ex, sessionId, "WCF Services - SaveBenefitFamily")
                        Else
                            ErrorId = elservice.SaveErrorLog(ErrorId, ex, sessionId, "WCF Services - SaveBenefitFamily")
                        End If

                        'Give some time between retry attempts
                        System.Threading.Thread.Sleep(1200)

                        'First time though empty the dataset and try to re-save it
                        ds.Clear()
                    End If
                Catch ex As SqlException
                    ' The same SQL error numbers are retried here as in the pre-save loop. A
                    ' timeout is logged before its retry, and any other number is rethrown at
                    ' once.
                    Select Case ex.Number
                        Case -2, 3, 6, 7, 9, 1205
                            ' -2=Timout, 3, 6, 7, 9=Log Full. 1205=Deadlock
                            cnter += 1

                            If cnter >= 3 Then
                                Throw
                            Else
                                If ex.Number = -2 Then
                                    Dim elservice As New ErrorLoggingService
                                    If ErrorId = 0 Then
                                        ErrorId = elservice.SaveErrorLog(ex, sessionId, "WCF Services - SaveBenefitFamily")
                                    Else
                                        ErrorId = elservice.SaveErrorLog(ErrorId, ex, sessionId, "WCF Services - SaveBenefitFamily")
                                    End If
                                End If

                                'Give some time between retry attempts
                                System.Threading.Thread.Sleep(1200)

                                'First time though empty the dataset and try to re-save it
                                ds.Clear()
                            End If
                        Case Else
                            cnter = 3
                            Throw
                    End Select
                Catch ex As Exception
                    'Throw all other errors so they can be handled at a higher level
                    cnter = 3
                    Throw
                End Try
            End While

            ' ds is a ByVal reference, so setting it to Nothing affects only this method. The
            ' caller's dataset object is left cleared.
            ds.Clear()
            ds = Nothing
            dsConvtr = Nothing

            Return entity
        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace.
            Throw
        End Try

    End Function
#End Region

#End Region

#End Region

End Class
