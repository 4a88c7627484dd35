Imports TALMEBEX.Services.Base.BusinessObjects

Namespace Global.TALMEBEX.Services.ClinicServices.BusinessObjects

    ''' <summary>
    ''' A benefit family as it crosses the wire, with the state FIs and Rxs its packages point at.
    ''' </summary>
    Public Class BenefitFamilyDatasetEntity
        Inherits BaseDatasetEntity

        ''' <summary>
        ''' The backing fields stay Nothing until a getter runs Ensure; setting a list to Nothing
        ''' makes the next read return a fresh empty list.
        ''' </summary>
        Private _BenefitFamilyList As ServiceList(Of BenefitFamily)
        Private _BenefitFamilyDeletedList As ServiceList(Of BenefitFamily)
        Private _CertificationSnapshotList As ServiceList(Of CertificationSnapshot)
        Private _StateFIList As ServiceList(Of StateFI)
        Private _StateRxList As ServiceList(Of StateRx)

        ''' <summary>
        ''' The converter sets this to the first family's ID after loading; it stays Guid.Empty when
        ''' there is no family.
        ''' </summary>
        Public Property FamilyId As Guid

        ''' <summary>
        ''' The root of the tree: the converter walks it for both loading and saving, and every
        ''' child list hangs below it.
        ''' </summary>
        Public Property BenefitFamilyList As ServiceList(Of BenefitFamily)
            Get
                Return Ensure(_BenefitFamilyList)
            End Get
            Set(ByVal value As ServiceList(Of BenefitFamily))
                _BenefitFamilyList = value
            End Set
        End Property

        ''' <summary>
        ''' Only each item's ID is used: the row with that ID in the BenefitFamily table is deleted,
        ''' and an ID with no row is ignored.
        ''' </summary>
        Public Property BenefitFamilyDeletedList As ServiceList(Of BenefitFamily)
            Get
                Return Ensure(_BenefitFamilyDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of BenefitFamily))
                _BenefitFamilyDeletedList = value
            End Set
        End Property

        ''' <summary>
        ''' Loaded with every row of its table and saved with inserts and updates only.
        ''' </summary>
        Public Property CertificationSnapshotList As ServiceList(Of CertificationSnapshot)
            Get
                Return Ensure(_CertificationSnapshotList)
            End Get
            Set(ByVal value As ServiceList(Of CertificationSnapshot))
                _CertificationSnapshotList = value
            End Set
        End Property

        ''' <summary>
        ''' Each item here, and each item in its contents list, is inserted as a new row whenever
        ''' the entity is saved.
        ''' </summary>
        Public Property StateFIList As ServiceList(Of StateFI)
            Get
                Return Ensure(_StateFIList)
            End Get
            Set(ByVal value As ServiceList(Of StateFI))
                _StateFIList = value
            End Set
        End Property

        Public Property StateRxList As ServiceList(Of StateRx)
            Get
                Return Ensure(_StateRxList)
            End Get
            Set(ByVal value As ServiceList(Of StateRx))
                _StateRxList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' RowMapper copies each property to and from the column of the same name; nullable properties
    ''' map Nothing to DBNull and back, and the list properties have no column, so they are skipped
    ''' both ways.
    ''' </summary>
    Public Class BenefitFamily
        Inherits BaseBusinessObject

        Private _FamilyMemberList As ServiceList(Of FamilyMember)
        Private _IncomeFamilyList As ServiceList(Of IncomeFamily)
        Private _IncomeFamilyDeletedList As ServiceList(Of IncomeFamily)

        ''' <summary>
        ''' A numeric column of another type goes through Convert.ChangeType, which throws
        ''' OverflowException when the value does not fit an Integer.
        ''' </summary>
        Public Property FFFamilyId As Integer?
        Public Property Cln_ID As Guid?
        Public Property EconomicUnitNr As Long?
        ''' <summary>
        ''' The strings read NULL as Nothing, and Nothing is written back as NULL.
        ''' </summary>
        Public Property MailingZip As String
        Public Property HomePhoneAreaCd As String
        Public Property HomePhoneNr As String
        Public Property BFPC_ID As Guid?
        Public Property BFPCAssignDt As DateTime?
        Public Property BFPCAssignStfpID As Guid?
        ''' <summary>
        ''' If the column is a DateTimeOffset, ConvertValue fills this with its local clock time.
        ''' </summary>
        Public Property ModifyDt As DateTime?
        Public Property ModifyStfpID As Guid?

        ''' <summary>
        ''' Holds the rows of FamilyMember whose BFam_ID equals this family's ID; there is no
        ''' deleted list, so members are only added or updated.
        ''' </summary>
        Public Property FamilyMemberList As ServiceList(Of FamilyMember)
            Get
                Return Ensure(_FamilyMemberList)
            End Get
            Set(ByVal value As ServiceList(Of FamilyMember))
                _FamilyMemberList = value
            End Set
        End Property

        Public Property IncomeFamilyList As ServiceList(Of IncomeFamily)
            Get
                Return Ensure(_IncomeFamilyList)
            End Get
            Set(ByVal value As ServiceList(Of IncomeFamily))
                _IncomeFamilyList = value
            End Set
        End Property

        ''' <summary>
        ''' Items here are matched by ID, and the IncomeFamily rows with those IDs are deleted.
        ''' </summary>
        Public Property IncomeFamilyDeletedList As ServiceList(Of IncomeFamily)
            Get
                Return Ensure(_IncomeFamilyDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of IncomeFamily))
                _IncomeFamilyDeletedList = value
            End Set
        End Property
    End Class

    Public Class FamilyMember
        Inherits BaseBusinessObject

        Private _ParticipantList As ServiceList(Of Participant)

        ''' <summary>
        ''' A non-nullable Guid: a NULL cell loads as Guid.Empty and is written back as Guid.Empty
        ''' rather than NULL.
        ''' </summary>
        Public Property BFam_ID As Guid
        Public Property FFMemberId As Integer?
        Public Property OldMemberId As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property BirthDt As DateTime?
        Public Property Sex As String
        Public Property ModifyDt As DateTime?

        Public Property ParticipantList As ServiceList(Of Participant)
            Get
                Return Ensure(_ParticipantList)
            End Get
            Set(ByVal value As ServiceList(Of Participant))
                _ParticipantList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A participant owns the packages, FIs, EBT issuances and checkbooks whose Part_ID equals its
    ''' ID.
    ''' </summary>
    Public Class Participant
        Inherits BaseBusinessObject

        Private _FIList As ServiceList(Of FI)
        Private _FIDeletedList As ServiceList(Of FI)
        Private _ParticipantRXList As ServiceList(Of ParticipantRX)
        Private _ParticipantRXDeletedList As ServiceList(Of ParticipantRX)
        Private _ParticipantEBTIssuanceList As ServiceList(Of ParticipantEBTIssuance)
        Private _ParticipantEBTIssuanceDeletedList As ServiceList(Of ParticipantEBTIssuance)
        Private _FMCheckBookList As ServiceList(Of FMCheckBook)

        Public Property FMem_ID As Guid
        Public Property CategoryCd As String
        Public Property WICStatusCd As String
        ''' <summary>
        ''' A NULL cell loads as False, so no value and false can no longer be told apart once
        ''' loaded.
        ''' </summary>
        Public Property FMEligibleIn As Boolean
        Public Property ModifyDt As DateTime?

        ''' <summary>
        ''' On saving, each new FI here without a CreateDt gets the current time before its row is
        ''' written.
        ''' </summary>
        Public Property FIList As ServiceList(Of FI)
            Get
                Return Ensure(_FIList)
            End Get
            Set(ByVal value As ServiceList(Of FI))
                _FIList = value
            End Set
        End Property

        Public Property FIDeletedList As ServiceList(Of FI)
            Get
                Return Ensure(_FIDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of FI))
                _FIDeletedList = value
            End Set
        End Property

        Public Property ParticipantRXList As ServiceList(Of ParticipantRX)
            Get
                Return Ensure(_ParticipantRXList)
            End Get
            Set(ByVal value As ServiceList(Of ParticipantRX))
                _ParticipantRXList = value
            End Set
        End Property

        Public Property ParticipantRXDeletedList As ServiceList(Of ParticipantRX)
            Get
                Return Ensure(_ParticipantRXDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of ParticipantRX))
                _ParticipantRXDeletedList = value
            End Set
        End Property

        Public Property ParticipantEBTIssuanceList As ServiceList(Of ParticipantEBTIssuance)
            Get
                Return Ensure(_ParticipantEBTIssuanceList)
            End Get
            Set(ByVal value As ServiceList(Of ParticipantEBTIssuance))
                _ParticipantEBTIssuanceList = value
            End Set
        End Property

        Public Property ParticipantEBTIssuanceDeletedList As ServiceList(Of ParticipantEBTIssuance)
            Get
                Return Ensure(_ParticipantEBTIssuanceDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of ParticipantEBTIssuance))
                _ParticipantEBTIssuanceDeletedList = value
            End Set
        End Property

        ''' <summary>
        ''' Has no deleted list, so checkbooks are only inserted or updated.
        ''' </summary>
        Public Property FMCheckBookList As ServiceList(Of FMCheckBook)
            Get
                Return Ensure(_FMCheckBookList)
            End Get
            Set(ByVal value As ServiceList(Of FMCheckBook))
                _FMCheckBookList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A food package. The Original SRx ids hold what the user loaded.
    ''' </summary>
    Public Class ParticipantRX
        Inherits BaseBusinessObject

        Private _MedicalDocumentationList As ServiceList(Of MedicalDocumentation)
        Private _MedicalDocumentationDeletedList As ServiceList(Of MedicalDocumentation)
        Private _ParticipantRxProdContainerList As ServiceList(Of ParticipantRxProdContainer)

        Public Property Part_ID As Guid
        Public Property SRx_ID As Guid
        ''' <summary>
        ''' Nullable in type, but after loading a missing package id is Guid.Empty; when saving,
        ''' Guid.Empty in these two columns becomes NULL again.
        ''' </summary>
        Public Property SRx1_ID As Guid?
        Public Property SRX2_ID As Guid?
        ''' <summary>
        ''' Filled on load from the current ids; ToRow writes them only if the table has columns of
        ''' these names.
        ''' </summary>
        Public Property OriginalSRx_ID As Guid?
        Public Property OriginalSRx1_ID As Guid?
        Public Property OriginalSRX2_ID As Guid?
        ''' <summary>
        ''' Non-nullable dates load a NULL cell as DateTime.MinValue, and that value is written back
        ''' as itself, not as NULL.
        ''' </summary>
        Public Property EffectiveBegDt As DateTime
        Public Property ModifyDt As DateTime
        Public Property ModifyStfpID As Guid
        Public Property EditableIn As Boolean
        Public Property DuplicateIn As Boolean

        ''' <summary>
        ''' Items are matched to MedicalDocumentation rows through PRX_ID equal to this package's
        ''' ID, and the deleted list removes rows by ID.
        ''' </summary>
        Public Property MedicalDocumentationList As ServiceList(Of MedicalDocumentation)
            Get
                Return Ensure(_MedicalDocumentationList)
            End Get
            Set(ByVal value As ServiceList(Of MedicalDocumentation))
                _MedicalDocumentationList = value
            End Set
        End Property

        Public Property MedicalDocumentationDeletedList As ServiceList(Of MedicalDocumentation)
            Get
                Return Ensure(_MedicalDocumentationDeletedList)
            End Get
            Set(ByVal value As ServiceList(Of MedicalDocumentation))
                _MedicalDocumentationDeletedList = value
            End Set
        End Property

        Public Property ParticipantRxProdContainerList As ServiceList(Of ParticipantRxProdContainer)
            Get
                Return Ensure(_ParticipantRxProdContainerList)
            End Get
            Set(ByVal value As ServiceList(Of ParticipantRxProdContainer))
                _ParticipantRxProdContainerList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A food instrument. Paper FIs are the non-EBT states' issuance.
    ''' </summary>
    Public Class FI
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Part_ID is nullable while SFI_ID and Cln_ID are not, so a NULL in the latter two loads
        ''' as Guid.Empty.
        ''' </summary>
        Public Property Part_ID As Guid?
        Public Property PRX_ID As Guid?
        Public Property SFI_ID As Guid
        Public Property Cln_ID As Guid
        Public Property FI_Nr As String
        Public Property OriginalFINr As String
        ''' <summary>
        ''' A DateTime column becomes a DateTimeOffset with the local offset for Local and
        ''' Unspecified kinds, and text is parsed with invariant culture.
        ''' </summary>
        Public Property FirstUseDt As DateTimeOffset?
        Public Property LastUseDt As DateTimeOffset?
        ''' <summary>
        ''' A wider integer column is narrowed by ChangeType, so a value above 255 throws
        ''' OverflowException.
        ''' </summary>
        Public Property FISeqNr As Byte
        Public Property VoidReasonCd As String
        Public Property InsertStfpID As Guid
        ''' <summary>
        ''' Filled with DateTimeOffset.Now by the converter when a new FI is saved without it;
        ''' existing FIs keep what they carry.
        ''' </summary>
        Public Property CreateDt As DateTimeOffset?
    End Class

    Public Class ParticipantEBTIssuance
        Inherits BaseBusinessObject

        Public Property Part_ID As Guid
        ''' <summary>
        ''' Non-nullable, so a NULL package id loads as Guid.Empty and is saved as Guid.Empty.
        ''' </summary>
        Public Property PRx_ID As Guid
        Public Property SFI_ID As Guid
        Public Property IssuanceDt As DateTime?
    End Class

    Public Class MedicalDocumentation
        Inherits BaseBusinessObject

        Public Property PRX_ID As Guid
        Public Property DocumentDt As DateTime?
        Public Property DescriptionTx As String
    End Class

    Public Class ParticipantRxProdContainer
        Inherits BaseBusinessObject

        Public Property PRX_ID As Guid
        Public Property PCon_ID As Guid?
        ''' <summary>
        ''' An empty MedDoc_ID is turned into NULL before saving, but an empty PCon_ID is written as
        ''' Guid.Empty.
        ''' </summary>
        Public Property MedDoc_ID As Guid?
        Public Property ItemQt As Integer?
    End Class

    Public Class IncomeFamily
        Inherits BaseBusinessObject

        Private _EBTCardList As ServiceList(Of EBTCard)

        Public Property BFam_ID As Guid

        ''' <summary>
        ''' Loaded from the EBTCard rows whose IncF_ID equals this income family's ID; there is no
        ''' deleted list.
        ''' </summary>
        Public Property EBTCardList As ServiceList(Of EBTCard)
            Get
                Return Ensure(_EBTCardList)
            End Get
            Set(ByVal value As ServiceList(Of EBTCard))
                _EBTCardList = value
            End Set
        End Property
    End Class

    Public Class EBTCard
        Inherits BaseBusinessObject

        Public Property IncF_ID As Guid?
        ''' <summary>
        ''' Non-nullable: a NULL card number loads as 0, and integer columns convert through
        ''' ChangeType.
        ''' </summary>
        Public Property CardNr As Decimal
        Public Property StatusCd As String
        Public Property IssueDt As DateTime?
    End Class

    Public Class CertificationSnapshot
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Nullable, and never used by the converter to group snapshots under members.
        ''' </summary>
        Public Property FMem_ID As Guid?
        Public Property CertStartDt As DateTime?
        Public Property CertEndDt As DateTime?
        Public Property SnapshotTx As String
        Public Property LockedIn As Boolean
    End Class

    Public Class FMCheckBook
        Inherits BaseBusinessObject

        Public Property Part_ID As Guid
        Public Property FMGS_ID As Guid
        ''' <summary>
        ''' Nullable check numbers round-trip NULL as Nothing; a NULL FMGS_ID loads as Guid.Empty.
        ''' </summary>
        Public Property FirstCheckNr As Integer?
        Public Property LastCheckNr As Integer?
        Public Property IssueDt As DateTime?
    End Class

    Public Class StateFI
        Inherits BaseBusinessObject

        Private _SFIContentsList As ServiceList(Of SFIContents)

        ''' <summary>
        ''' Nullable here, while StateRx has a non-nullable InsertStfpID and InsertDt that write
        ''' Guid.Empty and DateTime.MinValue when unset.
        ''' </summary>
        Public Property InsertStfpID As Guid?
        Public Property InsertDt As DateTime?

        ''' <summary>
        ''' Each item becomes a new SFIContents row; its SFI_ID is copied as sent and is not taken
        ''' from the parent StateFI's ID.
        ''' </summary>
        Public Property SFIContentsList As ServiceList(Of SFIContents)
            Get
                Return Ensure(_SFIContentsList)
            End Get
            Set(ByVal value As ServiceList(Of SFIContents))
                _SFIContentsList = value
            End Set
        End Property
    End Class

    Public Class SFIContents
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Non-nullable, so whatever the client sends, including Guid.Empty, is written unchanged.
        ''' </summary>
        Public Property SFI_ID As Guid
        Public Property PCon_ID As Guid
        Public Property ItemQt As Integer
    End Class

    Public Class StateRx
        Inherits BaseBusinessObject

        Private _SRxContentsList As ServiceList(Of SRxContents)

        Public Property InsertStfpID As Guid
        Public Property InsertDt As DateTime

        ''' <summary>
        ''' Each item becomes a new SRxContents row; its SRx_ID is copied as sent and is not taken
        ''' from the parent StateRx's ID.
        ''' </summary>
        Public Property SRxContentsList As ServiceList(Of SRxContents)
            Get
                Return Ensure(_SRxContentsList)
            End Get
            Set(ByVal value As ServiceList(Of SRxContents))
                _SRxContentsList = value
            End Set
        End Property
    End Class

    Public Class SRxContents
        Inherits BaseBusinessObject

        Public Property SRx_ID As Guid
        Public Property SFI_ID As Guid
        ''' <summary>
        ''' Byte, like FI.FISeqNr; a wider column value above 255 fails to convert on load.
        ''' </summary>
        Public Property FISeqNr As Byte
        Public Property InsertStfpID As Guid
        Public Property InsertDt As DateTime
    End Class

End Namespace
