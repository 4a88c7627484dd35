Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets

Namespace Global.TALMEBEX.Services.ClinicServices.BusinessObjects

    ''' <summary>
    ''' A family member that a search found, with its family, clinic and local agency.
    ''' </summary>
    Public Class MemberSearchRow
        ''' <summary>
        ''' These key and display columns are shared by the BFPC and waiting-list rows, which
        ''' inherit this class and add their own columns.
        ''' </summary>
        Public Property BFam_ID As Guid
        Public Property FFFamilyId As Integer?
        Public Property FMem_ID As Guid
        Public Property FFMemberId As Integer?
        ''' <summary>
        ''' OldMemberId is text, unlike the integer FFMemberId, and SimpleSearch also takes the old
        ''' member id as a string.
        ''' </summary>
        Public Property OldMemberId As String
        Public Property FirstName As String
        Public Property LastName As String
        ''' <summary>
        ''' BirthDt is a nullable date here, while the advanced searches take the birth date as a
        ''' string.
        ''' </summary>
        Public Property BirthDt As DateTime?
        Public Property Sex As String
        Public Property MailingZip As String
        Public Property HomePhoneAreaCd As String
        Public Property HomePhoneNr As String
        Public Property FFClinicId As Integer?
        Public Property FFLocalAgencyId As Integer?
    End Class

    ''' <summary>
    ''' A participant that a peer counsellor search found, with the family's counsellor.
    ''' </summary>
    Public Class BFPCSearchRow
        Inherits MemberSearchRow

        ''' <summary>
        ''' Columns added on top of the member columns for peer counsellor searches. Both the
        ''' caseload entity and the assignment entity use this row type.
        ''' </summary>
        Public Property CategoryCd As String
        Public Property WICStatusCd As String
        Public Property BFPCFirstName As String
        Public Property BFPCLastName As String
        Public Property BFPCAssignDt As DateTime?
    End Class

    ''' <summary>
    ''' A waiting-list entry; its clinic and local agency are those of the entry.
    ''' </summary>
    Public Class WaitingListSearchRow
        Inherits MemberSearchRow

        ''' <summary>
        ''' Part_ID identifies the waiting-list entry itself, apart from the FMem_ID inherited from
        ''' the base row. WaitingListUpdateParticipant uses the same key name.
        ''' </summary>
        Public Property Part_ID As Guid
        Public Property CategoryCd As String
        Public Property PriorityNr As Integer?
        Public Property EffectiveDt As DateTime?
    End Class

    ''' <summary>
    ''' Does not derive from MemberSearchRow, so it has no member or name columns. ID is its own
    ''' key, separate from BFam_ID.
    ''' </summary>
    Public Class InvestigatorFamilySearchRow
        Public Property ID As Guid
        Public Property BFam_ID As Guid
        Public Property FFFamilyId As Integer?
        Public Property InvestigatorTypeCd As String
        Public Property InvestigatorNm As String
        Public Property FFClinicId As Integer?
        Public Property FFLocalAgencyId As Integer?
    End Class

    ''' <summary>
    ''' The rows a search found.
    ''' </summary>
    Public Class SearchDatasetEntity(Of TRow)
        Inherits BaseDatasetEntity

        ''' <summary>
        ''' TRow is unconstrained here. The New constraint is added by SearchConvertor, which builds
        ''' the rows.
        ''' </summary>
        Private _ResultList As ServiceList(Of TRow)

        Public Property ResultList As ServiceList(Of TRow)
            Get
                ' Goes through Ensure like the other dataset entities, and the setter stores the
                ' list as given.
                Return Ensure(_ResultList)
            End Get
            Set(ByVal value As ServiceList(Of TRow))
                _ResultList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The five MemberSearchRow entities below differ only in name. Separate types let each search
    ''' return its own type.
    ''' </summary>
    Public Class FamilySearchDatasetEntity
        Inherits SearchDatasetEntity(Of MemberSearchRow)
    End Class

    Public Class FamilySearchNonSimpleDatasetEntity
        Inherits SearchDatasetEntity(Of MemberSearchRow)
    End Class

    Public Class RetParticipantSimpleSearchDatasetEntity
        Inherits SearchDatasetEntity(Of MemberSearchRow)
    End Class

    Public Class RetParticipantAdvSearchDatasetEntity
        Inherits SearchDatasetEntity(Of MemberSearchRow)
    End Class

    Public Class DualParticipantSearchDatasetEntity
        Inherits SearchDatasetEntity(Of MemberSearchRow)
    End Class

    Public Class BFPCCaseloadSearchDatasetEntity
        Inherits SearchDatasetEntity(Of BFPCSearchRow)

        ''' <summary>
        ''' SearchConvertor fills only ResultList, so a load leaves TotalCount at 0 and it must be
        ''' set separately.
        ''' </summary>
        Public Property TotalCount As Integer
    End Class

    Public Class BFPCAssignmentSearchDatasetEntity
        Inherits SearchDatasetEntity(Of BFPCSearchRow)

        ''' <summary>
        ''' Same as the caseload entity: a load leaves TotalCount at 0.
        ''' </summary>
        Public Property TotalCount As Integer
    End Class

    Public Class WaitingListSearchDatasetEntity
        Inherits SearchDatasetEntity(Of WaitingListSearchRow)
    End Class

    Public Class InvestigatorFamilySearchDatasetEntity
        Inherits SearchDatasetEntity(Of InvestigatorFamilySearchRow)
    End Class

    ''' <summary>
    ''' Reads a search dataset's result rows into its entity.
    ''' </summary>
    Public Class SearchConvertor(Of TRow As New, TEntity As {SearchDatasetEntity(Of TRow), New})
        ''' <summary>
        ''' Takes a plain DataSet, so any dataset works if it has a table named by
        ''' SearchDataset.ResultTable. The service passes its typed search datasets here.
        ''' </summary>
        Public Function LoadDatasetIntoCollection(ByVal ds As DataSet) As TEntity
            ' The New constraint on TEntity is what allows this construction without knowing the
            ' concrete entity type.
            Dim entity As New TEntity()
            ' Only the result table is read. Other tables in the dataset are ignored, and
            ' TotalCount is not touched.
            entity.ResultList = RowMapper.LoadList(Of TRow)(ds.Tables(SearchDataset.ResultTable))
            Return entity
        End Function
    End Class

    ''' <summary>
    ''' Each convertor below only fixes the two type parameters and adds no members. The service
    ''' methods create a new one per call.
    ''' </summary>
    Public Class FamilySearchConvertor
        Inherits SearchConvertor(Of MemberSearchRow, FamilySearchDatasetEntity)
    End Class

    Public Class FamilySearchNonSimpleConvertor
        Inherits SearchConvertor(Of MemberSearchRow, FamilySearchNonSimpleDatasetEntity)
    End Class

    Public Class RetParticipantSimpleSearchConvertor
        Inherits SearchConvertor(Of MemberSearchRow, RetParticipantSimpleSearchDatasetEntity)
    End Class

    Public Class RetParticipantAdvancedSearchConvertor
        Inherits SearchConvertor(Of MemberSearchRow, RetParticipantAdvSearchDatasetEntity)
    End Class

    Public Class DualParticipantSearchConvertor
        Inherits SearchConvertor(Of MemberSearchRow, DualParticipantSearchDatasetEntity)
    End Class

    Public Class BFPCCaseloadSearchConvertor
        Inherits SearchConvertor(Of BFPCSearchRow, BFPCCaseloadSearchDatasetEntity)
    End Class

    Public Class BFPCAssignmentSearchConvertor
        Inherits SearchConvertor(Of BFPCSearchRow, BFPCAssignmentSearchDatasetEntity)
    End Class

    Public Class WaitingListSearchDatasetConvertor
        Inherits SearchConvertor(Of WaitingListSearchRow, WaitingListSearchDatasetEntity)
    End Class

    Public Class InvestigatorFamilySearchConvertor
        Inherits SearchConvertor(Of InvestigatorFamilySearchRow, InvestigatorFamilySearchDatasetEntity)
    End Class

End Namespace
