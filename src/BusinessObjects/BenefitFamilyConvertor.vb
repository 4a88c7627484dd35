Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets

Namespace Global.TALMEBEX.Services.ClinicServices.BusinessObjects

    ''' <summary>
    ''' Copies a benefit family between BenefitFamilyDataset and BenefitFamilyDatasetEntity. A
    ''' package's empty SRx1_ID or SRX2_ID is NULL in the database and Guid.Empty on the wire.
    ''' </summary>
    Public Class BenefitFamilyConvertor

        ''' <summary>
        ''' The tree is built top-down: each child list is found by scanning its whole table for
        ''' rows whose foreign key column equals the parent's ID, so the work grows with the rows
        ''' times the parents.
        ''' </summary>
        Public Function LoadDatasetIntoCollection(ByVal ds As BenefitFamilyDataset) As BenefitFamilyDatasetEntity
            Dim entity As New BenefitFamilyDatasetEntity
            entity.BenefitFamilyList = LoadFamilies(ds)
            ' SelectMany flattens the members of every family, so participants are loaded for all
            ' of them in one loop.
            For Each member As FamilyMember In entity.BenefitFamilyList.SelectMany(Function(f) f.FamilyMemberList)
                member.ParticipantList = LoadList(Of Participant)(ds.Participant, "FMem_ID", member.ID)
                For Each part As Participant In member.ParticipantList
                    part.ParticipantRXList = LoadList(Of ParticipantRX)(ds.ParticipantRX, "Part_ID", part.ID)
                    For Each rx As ParticipantRX In part.ParticipantRXList
                        ' The replacement happens before the Original ids are copied, so those
                        ' copies also hold Guid.Empty and never Nothing.
                        rx.SRx1_ID = If(rx.SRx1_ID, Guid.Empty)
                        rx.SRX2_ID = If(rx.SRX2_ID, Guid.Empty)
                        ' The Original ids start equal to the current ones; the converter does not
                        ' read them back when saving.
                        rx.OriginalSRx_ID = rx.SRx_ID
                        rx.OriginalSRx1_ID = rx.SRx1_ID
                        rx.OriginalSRX2_ID = rx.SRX2_ID
                        rx.MedicalDocumentationList = LoadList(Of MedicalDocumentation)(ds.MedicalDocumentation, "PRX_ID", rx.ID)
                        rx.ParticipantRxProdContainerList = LoadList(Of ParticipantRxProdContainer)(ds.ParticipantRxProdContainer, "PRX_ID", rx.ID)
                    Next
                    part.FIList = LoadList(Of FI)(ds.FI, "Part_ID", part.ID)
                    part.ParticipantEBTIssuanceList = LoadList(Of ParticipantEBTIssuance)(ds.ParticipantEBTIssuance, "Part_ID", part.ID)
                    part.FMCheckBookList = LoadList(Of FMCheckBook)(ds.FMCheckBook, "Part_ID", part.ID)
                Next
            Next
            ' The certification snapshots are not filtered by family: every row in that table is
            ' returned.
            entity.CertificationSnapshotList = LoadList(Of CertificationSnapshot)(ds.CertificationSnapshot)
            ' FamilyId stays Guid.Empty when the dataset holds no family.
            If entity.BenefitFamilyList.Count > 0 Then entity.FamilyId = entity.BenefitFamilyList(0).ID
            Return entity
        End Function

        ''' <summary>
        ''' The families of ds with their members, income families and EBT cards.
        ''' </summary>
        Friend Shared Function LoadFamilies(ByVal ds As DataSet) As ServiceList(Of BenefitFamily)
            ' Tables are looked up by name on a plain DataSet, so any DataSet with these table
            ' names works; a missing table makes that list empty through LoadList.
            Dim families As ServiceList(Of BenefitFamily) = LoadList(Of BenefitFamily)(ds.Tables("BenefitFamily"))
            For Each family As BenefitFamily In families
                family.FamilyMemberList = LoadList(Of FamilyMember)(ds.Tables("FamilyMember"), "BFam_ID", family.ID)
                family.IncomeFamilyList = LoadList(Of IncomeFamily)(ds.Tables("IncomeFamily"), "BFam_ID", family.ID)
                For Each income As IncomeFamily In family.IncomeFamilyList
                    income.EBTCardList = LoadList(Of EBTCard)(ds.Tables("EBTCard"), "IncF_ID", income.ID)
                Next
            Next
            Return families
        End Function

        ''' <summary>
        ''' New objects become rows, changed ones update their row, deleted ones delete theirs. The
        ''' state FIs and Rxs and their contents all become new rows. A new FI without CreateDt is
        ''' created now.
        ''' </summary>
        Public Sub LoadCollectionIntoDataset(ByVal ds As BenefitFamilyDataset, ByVal entity As BenefitFamilyDatasetEntity)
            ' Rows are only staged in ds here, and nothing reaches the database until the dataset
            ' saves its tables. Deleting a family marks only its own row; its members, income
            ' families and packages are left in the table.
            SaveList(ds.BenefitFamily, entity.BenefitFamilyList, entity.BenefitFamilyDeletedList)
            For Each family As BenefitFamily In entity.BenefitFamilyList
                ' Family members, EBT cards, product containers and checkbooks are passed no
                ' deleted list, so they can only be added or changed.
                SaveList(ds.FamilyMember, family.FamilyMemberList)
                SaveList(ds.IncomeFamily, family.IncomeFamilyList, family.IncomeFamilyDeletedList)
                For Each income As IncomeFamily In family.IncomeFamilyList
                    SaveList(ds.EBTCard, income.EBTCardList)
                Next
                For Each member As FamilyMember In family.FamilyMemberList
                    SaveList(ds.Participant, member.ParticipantList)
                    For Each part As Participant In member.ParticipantList
                        SaveList(ds.ParticipantRX, part.ParticipantRXList, part.ParticipantRXDeletedList)
                        For Each rx As ParticipantRX In part.ParticipantRXList
                            SaveList(ds.MedicalDocumentation, rx.MedicalDocumentationList, rx.MedicalDocumentationDeletedList)
                            SaveList(ds.ParticipantRxProdContainer, rx.ParticipantRxProdContainerList)
                        Next
                        ' The date is stamped before SaveList so that ToRow copies it into the new
                        ' FI row; FIs that already exist keep their stored dates.
                        For Each newFI As FI In part.FIList.Where(Function(f) f.isNew AndAlso Not f.CreateDt.HasValue)
                            newFI.CreateDt = DateTimeOffset.Now
                        Next
                        SaveList(ds.FI, part.FIList, part.FIDeletedList)
                        SaveList(ds.ParticipantEBTIssuance, part.ParticipantEBTIssuanceList, part.ParticipantEBTIssuanceDeletedList)
                        SaveList(ds.FMCheckBook, part.FMCheckBookList)
                    Next
                Next
            Next
            ' This runs after every SaveList so that it sees both new and updated rows. Example: a
            ' package sent with SRx1_ID = Guid.Empty reaches the row as Guid.Empty through ToRow
            ' and is turned into NULL here.
            EmptyAsNull(ds.ParticipantRX, "SRx1_ID", "SRX2_ID")
            EmptyAsNull(ds.ParticipantRxProdContainer, "MedDoc_ID")
            ' Snapshots are saved without a deleted list, and the list is flat rather than grouped
            ' under a member.
            SaveList(ds.CertificationSnapshot, entity.CertificationSnapshotList)

            ' State FIs and Rxs do not go through SaveList: whatever their isNew flag, every item
            ' in these lists becomes an Added row on each call.
            For Each sfi As StateFI In entity.StateFIList
                AddRow(ds.StateFI, sfi)
                For Each content As SFIContents In sfi.SFIContentsList
                    AddRow(ds.SFIContents, content)
                Next
            Next
            For Each srx As StateRx In entity.StateRxList
                AddRow(ds.StateRx, srx)
                For Each content As SRxContents In srx.SRxContentsList
                    AddRow(ds.SRxContents, content)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Only non-deleted rows are checked, and only a boxed Guid.Empty matches; DBNull and other
        ''' Guids are left as they are.
        ''' </summary>
        Private Shared Sub EmptyAsNull(ByVal table As DataTable, ByVal ParamArray columns() As String)
            For Each row As DataRow In RowsWhere(table)
                For Each column As String In columns
                    If Guid.Empty.Equals(row(column)) Then row(column) = DBNull.Value
                Next
            Next
        End Sub

        ''' <summary>
        ''' NewRow starts the row with the column defaults, ToRow overwrites the matching columns,
        ''' and Rows.Add marks the row Added.
        ''' </summary>
        Private Shared Sub AddRow(ByVal table As DataTable, ByVal item As Object)
            Dim row As DataRow = table.NewRow()
            ToRow(item, row)
            table.Rows.Add(row)
        End Sub

    End Class

End Namespace
