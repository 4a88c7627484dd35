Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets

Namespace Global.TALMEBEX.Services.ClinicServices.BusinessObjects

#Region "Entities"

    ''' <summary>
    ''' Pairs the current roster rows with a second list of deleted rows. Both lists go to SaveList
    ''' together when the entity is written back into a dataset.
    ''' </summary>
    Public Class FamilyRosterDatasetEntity
        Inherits BaseDatasetEntity

        Private _FamilyRosterList As ServiceList(Of FamilyRoster)
        ''' <summary>
        ''' Only a caller fills this before a save. LoadDatasetIntoCollection never assigns it, so a
        ''' freshly loaded entity has nothing stored here.
        ''' </summary>
        Private _FamilyRosterDeletedList As ServiceList(Of FamilyRoster)

        Public Property FamilyRosterList As ServiceList(Of FamilyRoster)
            Get
                ' Both getters pass the stored field through Ensure instead of returning it
                ' directly, while each setter stores its value unchanged.
                Return Ensure(_FamilyRosterList)
            End Get
            Set(ByVal value As ServiceList(Of FamilyRoster))
                _FamilyRosterList = value
            End Set
        End Property

        Public Property FamilyRosterDeletedList As ServiceList(Of FamilyRoster)
            Get
                Return Ensure(_FamilyRosterDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of FamilyRoster))
                _FamilyRosterDeletedList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same layout as the family roster entity, keyed by member instead of family, and saved the
    ''' same way with a separate deleted list.
    ''' </summary>
    Public Class MemberRosterDatasetEntity
        Inherits BaseDatasetEntity

        Private _MemberRosterList As ServiceList(Of MemberRoster)
        ''' <summary>
        ''' As with the family roster, only the caller sets this list, and loading leaves it
        ''' unassigned.
        ''' </summary>
        Private _MemberRosterDeletedList As ServiceList(Of MemberRoster)

        Public Property MemberRosterList As ServiceList(Of MemberRoster)
            Get
                Return Ensure(_MemberRosterList)
            End Get
            Set(ByVal value As ServiceList(Of MemberRoster))
                _MemberRosterList = value
            End Set
        End Property

        Public Property MemberRosterDeletedList As ServiceList(Of MemberRoster)
            Get
                Return Ensure(_MemberRosterDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of MemberRoster))
                _MemberRosterDeletedList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries a single list and no deleted list, so its convertor passes SaveList only this one
    ''' list.
    ''' </summary>
    Public Class CertificationSnapshotDataSetEntity
        Inherits BaseDatasetEntity

        Private _CertificationSnapshotList As ServiceList(Of CertificationSnapshot)

        Public Property CertificationSnapshotList As ServiceList(Of CertificationSnapshot)
            Get
                Return Ensure(_CertificationSnapshotList)
            End Get
            Set(ByVal value As ServiceList(Of CertificationSnapshot))
                _CertificationSnapshotList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' StatewideListConvertor only loads this entity and has no save method.
    ''' </summary>
    Public Class StatewideListDataSetEntity
        Inherits BaseDatasetEntity

        Private _StatewideListList As ServiceList(Of StatewideList)

        Public Property StatewideListList As ServiceList(Of StatewideList)
            Get
                Return Ensure(_StatewideListList)
            End Get
            Set(ByVal value As ServiceList(Of StatewideList))
                _StatewideListList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One of the two single-list entities whose convertor also writes back to a dataset.
    ''' SaveEBTCard fills a dataset per card number and then applies this list over it.
    ''' </summary>
    Public Class EBTCardDataSetEntity
        Inherits BaseDatasetEntity

        Private _EBTCardList As ServiceList(Of EBTCard)

        Public Property EBTCardList As ServiceList(Of EBTCard)
            Get
                Return Ensure(_EBTCardList)
            End Get
            Set(ByVal value As ServiceList(Of EBTCard))
                _EBTCardList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Its convertor only loads. SaveManualFI updates each FI through a data utility call instead
    ''' of writing this list back into a dataset.
    ''' </summary>
    Public Class ManualFIDataSetEntity
        Inherits BaseDatasetEntity

        Private _FIList As ServiceList(Of FI)

        Public Property FIList As ServiceList(Of FI)
            Get
                Return Ensure(_FIList)
            End Get
            Set(ByVal value As ServiceList(Of FI))
                _FIList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Loaded only; no convertor method writes this entity back.
    ''' </summary>
    Public Class BenefitsAvailableDataSetEntity
        Inherits BaseDatasetEntity

        Private _BenefitsAvailableList As ServiceList(Of BenefitsAvailable)

        Public Property BenefitsAvailableList As ServiceList(Of BenefitsAvailable)
            Get
                Return Ensure(_BenefitsAvailableList)
            End Get
            Set(ByVal value As ServiceList(Of BenefitsAvailable))
                _BenefitsAvailableList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Loaded only, like the other lookups whose convertors have no save method.
    ''' </summary>
    Public Class ScannedDocumentDatasetEntity
        Inherits BaseDatasetEntity

        Private _ScannedDocumentList As ServiceList(Of ScannedDocument)

        Public Property ScannedDocumentList As ServiceList(Of ScannedDocument)
            Get
                Return Ensure(_ScannedDocumentList)
            End Get
            Set(ByVal value As ServiceList(Of ScannedDocument))
                _ScannedDocumentList = value
            End Set
        End Property
    End Class

#End Region

#Region "Business objects"

    ''' <summary>
    ''' A family on a clinic's roster.
    ''' </summary>
    Public Class FamilyRoster
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Links one clinic to one benefit family by Guid keys. Both keys are non-nullable, so an
        ''' unset key holds Guid.Empty rather than Nothing.
        ''' </summary>
        Public Property Cln_ID As Guid
        Public Property BFam_ID As Guid
    End Class

    ''' <summary>
    ''' A family member on a clinic's roster.
    ''' </summary>
    Public Class MemberRoster
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Same link shape as FamilyRoster, between a clinic and a family member.
        ''' </summary>
        Public Property Cln_ID As Guid
        Public Property FMem_ID As Guid
    End Class

    ''' <summary>
    ''' One certification of a member anywhere in the state.
    ''' </summary>
    Public Class StatewideList
        Inherits BaseBusinessObject

        ''' <summary>
        ''' All six columns are nullable, so any id or date may be absent on a row, and CategoryCd
        ''' is free text that is not checked here.
        ''' </summary>
        Public Property FFMemberId As Integer?
        Public Property FFLocalAgencyId As Integer?
        Public Property FFClinicId As Integer?
        Public Property CategoryCd As String
        Public Property CertStartDt As DateTime?
        Public Property CertEndDt As DateTime?
    End Class

    Public Class BenefitsAvailable
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Unlike the roster links, every key here is a nullable Guid, so a row can leave its local
        ''' agency, clinic or StfpID unset.
        ''' </summary>
        Public Property LA_ID As Guid?
        Public Property Cln_ID As Guid?
        Public Property StfpID As Guid?
        ''' <summary>
        ''' EconomicUnitNr is kept as text here, even though SimpleSearch takes the economic unit
        ''' number as a Long.
        ''' </summary>
        Public Property EconomicUnitNr As String
        Public Property BenefitMonthDt As DateTime?
        Public Property FoodDescTx As String
        Public Property ItemQt As Integer?
    End Class

    Public Class ScannedDocument
        Inherits BaseBusinessObject

        Public Property BFam_ID As Guid?
        Public Property DocumentNm As String
        Public Property DocumentTypeCd As String
        ''' <summary>
        ''' The image travels as a raw byte array on each row, so loading a list of documents loads
        ''' every image with it.
        ''' </summary>
        Public Property DocumentImage As Byte()
        Public Property ScanDt As DateTime?
    End Class

    ''' <summary>
    ''' What to do with a participant's waiting-list entry.
    ''' </summary>
    Public Class WaitingListUpdateParticipant
        ''' <summary>
        ''' Not a BaseBusinessObject and has no convertor. It only carries a participant key and an
        ''' Action string whose values are not checked here.
        ''' </summary>
        Public Property Part_ID As Guid
        Public Property Action As String
    End Class

    ''' <summary>
    ''' A peer counsellor for a family.
    ''' </summary>
    Public Class BFPCAssignment
        ''' <summary>
        ''' A plain pair of keys, also outside BaseBusinessObject, tying a family to a peer
        ''' counsellor.
        ''' </summary>
        Public Property BFam_ID As Guid
        Public Property BFPC_ID As Guid
    End Class

#End Region

#Region "Convertors"

    Public Class FamilyRosterConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As FamilyRosterDataset) As FamilyRosterDatasetEntity
            ' The table is looked up by its literal name, which must match the typed dataset's
            ' table, because DataTableCollection returns Nothing for an unknown name. Only the
            ' current list is filled.
            Return New FamilyRosterDatasetEntity With {.FamilyRosterList = LoadList(Of FamilyRoster)(ds.Tables("FamilyRoster"))}
        End Function

        Public Sub LoadCollectionIntoDataset(ByVal ds As FamilyRosterDataset, ByVal entity As FamilyRosterDatasetEntity)
            ' The deleted list goes in as a third argument, so SaveList receives the current rows
            ' and the deleted rows in one call.
            SaveList(ds.Tables("FamilyRoster"), entity.FamilyRosterList, entity.FamilyRosterDeletedList)
        End Sub
    End Class

    Public Class MemberRosterConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As MemberRosterDataset) As MemberRosterDatasetEntity
            ' Mirrors the family roster load: one table, current list only.
            Return New MemberRosterDatasetEntity With {.MemberRosterList = LoadList(Of MemberRoster)(ds.Tables("MemberRoster"))}
        End Function

        Public Sub LoadCollectionIntoDataset(ByVal ds As MemberRosterDataset, ByVal entity As MemberRosterDatasetEntity)
            ' Mirrors the family roster save, including the deleted list.
            SaveList(ds.Tables("MemberRoster"), entity.MemberRosterList, entity.MemberRosterDeletedList)
        End Sub
    End Class

    Public Class CertificationSnapshotConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As CertificationSnapshotDataSet) As CertificationSnapshotDataSetEntity
            Return New CertificationSnapshotDataSetEntity With {.CertificationSnapshotList = LoadList(Of CertificationSnapshot)(ds.Tables("CertificationSnapshot"))}
        End Function

        Public Sub LoadCollectionIntoDataset(ByVal ds As CertificationSnapshotDataSet, ByVal entity As CertificationSnapshotDataSetEntity)
            ' Unlike the roster convertors, SaveList receives only the one list here.
            SaveList(ds.Tables("CertificationSnapshot"), entity.CertificationSnapshotList)
        End Sub
    End Class

    Public Class StatewideListConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As StatewideListDataSet) As StatewideListDataSetEntity
            Return New StatewideListDataSetEntity With {.StatewideListList = LoadList(Of StatewideList)(ds.Tables("StatewideList"))}
        End Function
    End Class

    Public Class EBTCardConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As EBTCardDataSet) As EBTCardDataSetEntity
            ' SaveEBTCard calls this after reloading from the database, so the entity it returns
            ' reflects the saved rows.
            Return New EBTCardDataSetEntity With {.EBTCardList = LoadList(Of EBTCard)(ds.Tables("EBTCard"))}
        End Function

        Public Sub LoadCollectionIntoDataset(ByVal ds As EBTCardDataSet, ByVal entity As EBTCardDataSetEntity)
            ' SaveEBTCard calls this only while its saved flag is unset, so a retry after a
            ' committed save skips it.
            SaveList(ds.Tables("EBTCard"), entity.EBTCardList)
        End Sub
    End Class

    Public Class ManualFIConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As ManualFIDataSet) As ManualFIDataSetEntity
            ' The table is named FI, not ManualFI, while the entity and dataset carry the ManualFI
            ' name.
            Return New ManualFIDataSetEntity With {.FIList = LoadList(Of FI)(ds.Tables("FI"))}
        End Function
    End Class

    Public Class BenefitsAvailableConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As BenefitsAvailableDataSet) As BenefitsAvailableDataSetEntity
            Return New BenefitsAvailableDataSetEntity With {.BenefitsAvailableList = LoadList(Of BenefitsAvailable)(ds.Tables("BenefitsAvailable"))}
        End Function
    End Class

    Public Class ScannedDocumentConvertor
        Public Function LoadDatasetIntoCollection(ByVal ds As ScannedDocumentDataset) As ScannedDocumentDatasetEntity
            Return New ScannedDocumentDatasetEntity With {.ScannedDocumentList = LoadList(Of ScannedDocument)(ds.Tables("ScannedDocument"))}
        End Function
    End Class

#End Region

End Namespace
