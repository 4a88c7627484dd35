Imports TALMEBEX.Services.Base

Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    ''' <summary>
    ''' A whole benefit family: its members, participants, packages and their issuances, and the
    ''' state FIs and Rxs that packages point at. Every table has its columns after any fill;
    ''' the tables a flag leaves out stay empty.
    ''' </summary>
    Public Class BenefitFamilyDataset
        Inherits ClinicDataSet

        Private Const FromMembers As String = " JOIN FamilyMember m ON m.ID = p.FMem_ID WHERE m.BFam_ID = @ID"
        ''' <summary>
        ''' For tables aliased t that point at a participant through Part_ID. It joins the
        ''' participant, then reuses the member tail.
        ''' </summary>
        Private Const FromParticipants As String = " JOIN Participant p ON p.ID = t.Part_ID" & FromMembers
        ''' <summary>
        ''' For tables aliased t that point at a package through PRX_ID. It goes package, then
        ''' participant, then family member, so only packages of this family's participants come
        ''' back.
        ''' </summary>
        Private Const FromPackages As String = " JOIN ParticipantRX r ON r.ID = t.PRX_ID JOIN Participant p ON p.ID = r.Part_ID" & FromMembers
        Private Const NoRows As String = " AND 1 = 0"

#Region "Tables"
        ''' <summary>
        ''' Each typed property returns the table of that name through the base class. The name
        ''' given here is the TableName that Fill later hands to FillTable, so the two must stay the
        ''' same.
        ''' </summary>
        Public ReadOnly Property BenefitFamily As ClinicDataTable(Of BenefitFamilyRow)
            Get
                Return Table(Of BenefitFamilyRow)("BenefitFamily")
            End Get
        End Property

        Public ReadOnly Property FamilyMember As ClinicDataTable(Of FamilyMemberRow)
            Get
                Return Table(Of FamilyMemberRow)("FamilyMember")
            End Get
        End Property

        Public ReadOnly Property Participant As ClinicDataTable(Of ParticipantRow)
            Get
                Return Table(Of ParticipantRow)("Participant")
            End Get
        End Property

        Public ReadOnly Property ParticipantRX As ClinicDataTable(Of ParticipantRXRow)
            Get
                Return Table(Of ParticipantRXRow)("ParticipantRX")
            End Get
        End Property

        Public ReadOnly Property FI As ClinicDataTable(Of FIRow)
            Get
                Return Table(Of FIRow)("FI")
            End Get
        End Property

        Public ReadOnly Property ParticipantEBTIssuance As ClinicDataTable(Of ParticipantEBTIssuanceRow)
            Get
                Return Table(Of ParticipantEBTIssuanceRow)("ParticipantEBTIssuance")
            End Get
        End Property

        Public ReadOnly Property MedicalDocumentation As ClinicDataTable(Of MedicalDocumentationRow)
            Get
                Return Table(Of MedicalDocumentationRow)("MedicalDocumentation")
            End Get
        End Property

        Public ReadOnly Property ParticipantRxProdContainer As ClinicDataTable(Of ParticipantRxProdContainerRow)
            Get
                Return Table(Of ParticipantRxProdContainerRow)("ParticipantRxProdContainer")
            End Get
        End Property

        Public ReadOnly Property EBTCard As ClinicDataTable(Of EBTCardRow)
            Get
                Return Table(Of EBTCardRow)("EBTCard")
            End Get
        End Property

        ''' <summary>
        ''' The untyped tables below have no row classes. They come into being through Plain the
        ''' first time their property is read.
        ''' </summary>
        Public ReadOnly Property IncomeFamily As DataTable
            Get
                Return Plain("IncomeFamily")
            End Get
        End Property

        Public ReadOnly Property FMCheckBook As DataTable
            Get
                Return Plain("FMCheckBook")
            End Get
        End Property

        Public ReadOnly Property CertificationSnapshot As DataTable
            Get
                Return Plain("CertificationSnapshot")
            End Get
        End Property

        Public ReadOnly Property StateFI As DataTable
            Get
                Return Plain("StateFI")
            End Get
        End Property

        Public ReadOnly Property SFIContents As DataTable
            Get
                Return Plain("SFIContents")
            End Get
        End Property

        Public ReadOnly Property StateRx As DataTable
            Get
                Return Plain("StateRx")
            End Get
        End Property

        Public ReadOnly Property SRxContents As DataTable
            Get
                Return Plain("SRxContents")
            End Get
        End Property

        ''' <summary>
        ''' The untyped table of that name; one that no fill reached gets its columns from an
        ''' empty read.
        ''' </summary>
        Private Function Plain(ByVal name As String) As DataTable
            ' Creates the table on first use with a read that can match nothing, so only the
            ' columns arrive. Because Fill takes the table through these properties, IncomeFamily
            ' and FMCheckBook get this empty read first and their real fill right after. StateFI
            ' and its contents can be saved without any earlier fill.
            If Not Tables.Contains(name) Then FillTable(name, "SELECT * FROM " & name & " WHERE 1 = 0")
            Return Tables(name)
        End Function
#End Region

#Region "Fill and save"
        ''' <summary>
        ''' Reads no certification snapshots: the empty list is dropped whole by the filter in the
        ''' five-argument fill, so no snapshot id is bound.
        ''' </summary>
        Public Sub FillBenefitFamilyDataset(ByVal id As Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean)
            FillBenefitFamilyDataset(id, isEBTState, isMergeUtility, isFarmersMarketState, String.Empty)
        End Sub

        ''' <summary>
        ''' Looks up the family's ID by FFFamilyId first. The If operator swaps a Nothing result
        ''' from ConvertValue for Guid.Empty before the cast, so the cast never receives Nothing.
        ''' </summary>
        Public Sub FillBenefitFamilyDataset(ByVal FFFamilyId As Integer, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean)
            Dim id As Guid = CType(If(ConvertValue(Scalar("SELECT ID FROM BenefitFamily WHERE FFFamilyId = @FFFamilyId", "@FFFamilyId", FFFamilyId), GetType(Guid)), Guid.Empty), Guid)
            FillBenefitFamilyDataset(id, isEBTState, isMergeUtility, isFarmersMarketState, String.Empty)
        End Sub

        ''' <summary>
        ''' Fills the family of id. certids is the quoted, comma-joined list of the certification
        ''' snapshots to read ("'id1','id2'"); each id is bound as its own parameter.
        ''' </summary>
        Public Sub FillBenefitFamilyDataset(ByVal id As Guid, ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean, ByVal certids As String)
            ' ebt and paper are opposites, so the paper FI table and the EBT tables are never both
            ' read with rows. Example: isEBTState True gives ebt "" and paper " AND 1 = 0". FI
            ' then keeps only its columns, while ParticipantEBTIssuance, IncomeFamily and EBTCard
            ' get rows.
            Dim ebt As String = If(isEBTState, "", NoRows)
            Dim paper As String = If(isEBTState, NoRows, "")
            ' Parents are read before children, and the relations are added only after every table
            ' holds its rows.
            Fill(BenefitFamily, "SELECT * FROM BenefitFamily WHERE ID = @ID", id)
            Fill(FamilyMember, "SELECT * FROM FamilyMember WHERE BFam_ID = @ID", id)
            Fill(Participant, "SELECT p.* FROM Participant p" & FromMembers, id)
            Fill(ParticipantRX, "SELECT t.* FROM ParticipantRX t" & FromParticipants, id)
            ' Medical documentation and product containers are reached through their package's
            ' PRX_ID, not through a participant column of their own.
            Fill(MedicalDocumentation, "SELECT t.* FROM MedicalDocumentation t" & FromPackages, id)
            Fill(ParticipantRxProdContainer, "SELECT t.* FROM ParticipantRxProdContainer t" & FromPackages, id)
            ' Paper FIs only; the same flag picks FI instead of the EBT tables in
            ' SaveBenefitFamilyDataset.
            Fill(FI, "SELECT t.* FROM FI t" & FromParticipants & paper, id)
            Fill(ParticipantEBTIssuance, "SELECT t.* FROM ParticipantEBTIssuance t" & FromParticipants & ebt, id)
            ' Checkbooks come only for farmers-market states; otherwise FMCheckBook holds just its
            ' columns.
            Fill(FMCheckBook, "SELECT t.* FROM FMCheckBook t" & FromParticipants & If(isFarmersMarketState, "", NoRows), id)
            ' IncomeFamily hangs directly off the family, so it needs no member join. NoRows still
            ' works because it begins with AND after this query's own WHERE.
            Fill(IncomeFamily, "SELECT * FROM IncomeFamily WHERE BFam_ID = @ID" & ebt, id)
            ' EBT cards belong to the family only through their income family, hence the join on
            ' IncF_ID.
            Fill(EBTCard, "SELECT t.* FROM EBTCard t JOIN IncomeFamily i ON i.ID = t.IncF_ID WHERE i.BFam_ID = @ID" & ebt, id)

            Dim args As New List(Of Object)
            ' Turns the quoted list into Guids. Example: "'A', 'B'" splits into "'A'" and " 'B'",
            ' and trimming quotes and spaces leaves A and B; an empty string yields no ids. The
            ' query is lazy, so text that is not a Guid raises FormatException inside New Guid
            ' only when ParameterList enumerates it.
            Dim ids As IEnumerable(Of Object) = certids.Split(","c).Select(Function(c) c.Trim("'"c, " "c)).Where(Function(c) c.Length > 0).Select(Function(c) CObj(New Guid(c)))
            ' ParameterList supplies the text inside IN (...) and adds the matching values to
            ' args. FillTable is called by name here because Fill binds only a single @ID.
            FillTable("CertificationSnapshot", "SELECT * FROM CertificationSnapshot WHERE ID IN (" & ParameterList("C", ids, args) & ")", args.ToArray())

            ' These five links are the ones the row classes walk by the names "Parent_Child", such
            ' as "BenefitFamily_FamilyMember". Renaming a table here breaks the matching ChildRows
            ' lookup. Packages' documentation, containers, income and cards get no relation.
            Relate("BenefitFamily", "FamilyMember", "BFam_ID")
            Relate("FamilyMember", "Participant", "FMem_ID")
            Relate("Participant", "ParticipantRX", "Part_ID")
            Relate("Participant", "FI", "Part_ID")
            Relate("Participant", "ParticipantEBTIssuance", "Part_ID")
        End Sub

        Private Sub Fill(ByVal table As DataTable, ByVal sql As String, ByVal id As Guid)
            FillTable(table.TableName, sql, "@ID", id)
        End Sub

        ''' <summary>
        ''' Saves the family's tables that the flags fill, parents first. A row that changed in the
        ''' database since the fill raises DBConcurrencyException.
        ''' </summary>
        Public Sub SaveBenefitFamilyDataset(ByVal isEBTState As Boolean, ByVal isMergeUtility As Boolean, ByVal isFarmersMarketState As Boolean)
            ' The order mirrors the fill: parents before children, packages before the
            ' documentation and containers that point at them. CertificationSnapshot is saved
            ' whatever the flags are.
            Dim names As New List(Of String) From {"BenefitFamily", "FamilyMember", "Participant", "ParticipantRX", "MedicalDocumentation", "ParticipantRxProdContainer", "CertificationSnapshot"}
            ' Same choice as the fill: the EBT state saves issuances, income families and then the
            ' cards that reference them; any other state saves the paper FIs.
            names.AddRange(If(isEBTState, {"ParticipantEBTIssuance", "IncomeFamily", "EBTCard"}, {"FI"}))
            ' Checkbooks are saved only when the fill could have read them.
            If isFarmersMarketState Then names.Add("FMCheckBook")
            SaveTables(names.ToArray())
        End Sub

        Public Sub SaveStateRxDataset()
            ' Owners go before their contents. StateFI and SFIContents come before StateRx and
            ' SRxContents, whose lines point at a StateFI through SFI_ID. Tables never filled
            ' arrive from Plain with columns and no rows.
            DataAccess.Save(StateFI, SFIContents, StateRx, SRxContents)
        End Sub
#End Region

#Region "Rows"
        Public Class BenefitFamilyRow
            Inherits ClinicDataRow

            ''' <summary>
            ''' Rows are built by their table through a DataRowBuilder, so callers add rows through
            ''' the table rather than with New.
            ''' </summary>
            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Function GetFamilyMemberRows() As FamilyMemberRow()
                ' Returns only members linked by the relation that FillBenefitFamilyDataset adds.
                ' Before any fill there is no relation to follow.
                Return ChildRows(Of FamilyMemberRow)("BenefitFamily_FamilyMember")
            End Function
        End Class

        Public Class FamilyMemberRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ID As Guid
                Get
                    Return GetValue(Of Guid)("ID")
                End Get
            End Property

            Public Function GetParticipantRows() As ParticipantRow()
                ' Follows the FMem_ID link added after the fill.
                Return ChildRows(Of ParticipantRow)("FamilyMember_Participant")
            End Function
        End Class

        Public Class ParticipantRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ID As Guid
                Get
                    Return GetValue(Of Guid)("ID")
                End Get
            End Property

            ''' <summary>
            ''' FI rows are linked by Part_ID. In an EBT state the FI table is read empty, so this
            ''' returns no rows.
            ''' </summary>
            Public Function GetFIRows() As FIRow()
                Return ChildRows(Of FIRow)("Participant_FI")
            End Function

            ''' <summary>
            ''' The mirror of GetFIRows: empty unless the fill ran with isEBTState True.
            ''' </summary>
            Public Function GetParticipantEBTIssuanceRows() As ParticipantEBTIssuanceRow()
                Return ChildRows(Of ParticipantEBTIssuanceRow)("Participant_ParticipantEBTIssuance")
            End Function

            Public Function GetParticipantRXRows() As ParticipantRXRow()
                Return ChildRows(Of ParticipantRXRow)("Participant_ParticipantRX")
            End Function
        End Class

        Public Class ParticipantRXRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ID As Guid
                Get
                    Return GetValue(Of Guid)("ID")
                End Get
            End Property

            Public ReadOnly Property EffectiveBegDt As DateTime
                Get
                    Return GetValue(Of DateTime)("EffectiveBegDt")
                End Get
            End Property

            ''' <summary>
            ''' DuplicateIn is the only column property here that can be written; the other changes
            ''' exposed are the two Set...Null methods below.
            ''' </summary>
            Public Property DuplicateIn As Boolean
                Get
                    Return GetValue(Of Boolean)("DuplicateIn")
                End Get
                Set(ByVal value As Boolean)
                    SetValue("DuplicateIn", value)
                End Set
            End Property

            ''' <summary>
            ''' SRx_ID has no null check, while the second and third state Rx links do.
            ''' </summary>
            Public ReadOnly Property SRx_ID As Guid
                Get
                    Return GetValue(Of Guid)("SRx_ID")
                End Get
            End Property

            ''' <summary>
            ''' Check IsSRx1_IDNull before reading, since this column can hold null.
            ''' </summary>
            Public ReadOnly Property SRx1_ID As Guid
                Get
                    Return GetValue(Of Guid)("SRx1_ID")
                End Get
            End Property

            Public Function IsSRx1_IDNull() As Boolean
                Return IsNull("SRx1_ID")
            End Function

            ''' <summary>
            ''' The column name is spelled "SRX2_ID" with a capital X, unlike SRx1_ID. The string
            ''' must match it as written.
            ''' </summary>
            Public ReadOnly Property SRX2_ID As Guid
                Get
                    Return GetValue(Of Guid)("SRX2_ID")
                End Get
            End Property

            Public Function IsSRX2_IDNull() As Boolean
                Return IsNull("SRX2_ID")
            End Function

            Public ReadOnly Property ModifyDt As DateTime
                Get
                    Return GetValue(Of DateTime)("ModifyDt")
                End Get
            End Property

            Public ReadOnly Property ModifyStfpID As Guid
                Get
                    Return GetValue(Of Guid)("ModifyStfpID")
                End Get
            End Property
        End Class

        Public Class FIRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' An FI may have no package; check IsPRX_IDNull before reading PRX_ID.
            ''' </summary>
            Public ReadOnly Property PRX_ID As Guid
                Get
                    Return GetValue(Of Guid)("PRX_ID")
                End Get
            End Property

            Public Function IsPRX_IDNull() As Boolean
                Return IsNull("PRX_ID")
            End Function

            Public ReadOnly Property FI_Nr As String
                Get
                    Return GetValue(Of String)("FI_Nr")
                End Get
            End Property

            Public ReadOnly Property VoidReasonCd As String
                Get
                    Return GetValue(Of String)("VoidReasonCd")
                End Get
            End Property

            Public Function IsVoidReasonCdNull() As Boolean
                Return IsNull("VoidReasonCd")
            End Function

            ''' <summary>
            ''' FI dates are DateTimeOffset, while the ParticipantRX dates are DateTime.
            ''' </summary>
            Public ReadOnly Property FirstUseDt As DateTimeOffset
                Get
                    Return GetValue(Of DateTimeOffset)("FirstUseDt")
                End Get
            End Property

            ''' <summary>
            ''' FISeqNr is a Byte, so it ranges from 0 to 255.
            ''' </summary>
            Public ReadOnly Property FISeqNr As Byte
                Get
                    Return GetValue(Of Byte)("FISeqNr")
                End Get
            End Property

            Public ReadOnly Property InsertStfpID As Guid
                Get
                    Return GetValue(Of Guid)("InsertStfpID")
                End Get
            End Property

            Public ReadOnly Property CreateDt As DateTimeOffset
                Get
                    Return GetValue(Of DateTimeOffset)("CreateDt")
                End Get
            End Property
        End Class

        Public Class ParticipantEBTIssuanceRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ID As Guid
                Get
                    Return GetValue(Of Guid)("ID")
                End Get
            End Property

            ''' <summary>
            ''' Spelled PRx_ID here but PRX_ID on FIRow; each string follows its own table's column.
            ''' </summary>
            Public ReadOnly Property PRx_ID As Guid
                Get
                    Return GetValue(Of Guid)("PRx_ID")
                End Get
            End Property
        End Class

        Public Class MedicalDocumentationRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ID As Guid
                Get
                    Return GetValue(Of Guid)("ID")
                End Get
            End Property
        End Class

        Public Class ParticipantRxProdContainerRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' Links a container to medical documentation. It can be null, so read it only after
            ''' IsMedDoc_IDNull returns False.
            ''' </summary>
            Public ReadOnly Property MedDoc_ID As Guid
                Get
                    Return GetValue(Of Guid)("MedDoc_ID")
                End Get
            End Property

            Public Function IsMedDoc_IDNull() As Boolean
                Return IsNull("MedDoc_ID")
            End Function

            Public Sub SetMedDoc_IDNull()
                ' Pairs with IsMedDoc_IDNull by passing Nothing to SetValue for this column.
                SetValue("MedDoc_ID", Nothing)
            End Sub
        End Class

        Public Class EBTCardRow
            Inherits ClinicDataRow

            Protected Friend Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' The link that the EBTCard fill joins on to reach the family's income families.
            ''' </summary>
            Public ReadOnly Property IncF_ID As Guid
                Get
                    Return GetValue(Of Guid)("IncF_ID")
                End Get
            End Property

            Public Function IsIncF_IDNull() As Boolean
                Return IsNull("IncF_ID")
            End Function

            Public Sub SetIncF_IDNull()
                ' Pairs with IsIncF_IDNull. A card whose IncF_ID is null no longer meets the
                ' IncomeFamily join, so a later fill does not read it.
                SetValue("IncF_ID", Nothing)
            End Sub
        End Class
#End Region

    End Class

End Namespace
