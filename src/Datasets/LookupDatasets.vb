Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    Public Class FamilyRosterDataset
        Inherits ClinicDataSet

        Public Sub FillFamilyRosterDataset(ByVal clinicId As Guid)
            FillTable("FamilyRoster", "SELECT * FROM FamilyRoster WHERE Cln_ID = @Cln_ID", "@Cln_ID", clinicId)
        End Sub

        Public Sub SaveFamilyRosterDataset()
            SaveTables("FamilyRoster")
        End Sub
    End Class

    Public Class MemberRosterDataset
        Inherits ClinicDataSet

        Public Sub FillMemberRosterDataset(ByVal clinicId As Guid)
            FillTable("MemberRoster", "SELECT * FROM MemberRoster WHERE Cln_ID = @Cln_ID", "@Cln_ID", clinicId)
        End Sub

        Public Sub SaveMemberRosterDataset()
            SaveTables("MemberRoster")
        End Sub
    End Class

    Public Class CertificationSnapshotDataSet
        Inherits ClinicDataSet

        Public Sub FillCertificationSnapshotDataSet(ByVal familyMemberId As Guid)
            FillTable("CertificationSnapshot", "SELECT * FROM CertificationSnapshot WHERE FMem_ID = @FMem_ID", "@FMem_ID", familyMemberId)
        End Sub

        Public Sub SaveCertificationSnapshotDataSet()
            SaveTables("CertificationSnapshot")
        End Sub
    End Class

    Public Class StatewideListDataSet
        Inherits ClinicDataSet

        Public Sub FillStatewideListDataSet(ByVal FFMemberId As Integer)
            FillTable("StatewideList", "SELECT * FROM StatewideList WHERE FFMemberId = @FFMemberId", "@FFMemberId", FFMemberId)
        End Sub
    End Class

    ''' <summary>
    ''' EBT cards by number. Card numbers are bound as Int64 so that 19 digits stay exact. The
    ''' table exists before any fill, so that a save of no cards (nothing filled) finds it. A fill
    ''' keys the table on ID, so that DataSet.Merge matches the rows of cards that share a number.
    ''' </summary>
    Public Class EBTCardDataSet
        Inherits ClinicDataSet

        Public Sub New()
            Tables.Add("EBTCard")
        End Sub

        Public Sub FillEBTCardDataset(ByVal cardNumber As Decimal)
            FillTable("EBTCard", "SELECT * FROM EBTCard WHERE CardNr = @CardNr", "@CardNr", CLng(cardNumber))
            Tables("EBTCard").PrimaryKey = {Tables("EBTCard").Columns("ID")}
        End Sub

        Public Sub FillEBTCardDataset(ByVal cardNumber1 As Decimal, ByVal cardNumber2 As Decimal)
            FillTable("EBTCard", "SELECT * FROM EBTCard WHERE CardNr IN (@CardNr1, @CardNr2)", "@CardNr1", CLng(cardNumber1), "@CardNr2", CLng(cardNumber2))
            Tables("EBTCard").PrimaryKey = {Tables("EBTCard").Columns("ID")}
        End Sub

        Public Sub SaveEBTCardDataSet()
            SaveTables("EBTCard")
        End Sub
    End Class

    Public Class ManualFIDataSet
        Inherits ClinicDataSet

        ''' <summary>
        ''' The FIs whose numbers FINumbers lists, comma-separated (quoted or not).
        ''' </summary>
        Public Sub FillManualFIDataset(ByVal FINumbers As String)
            Dim args As New List(Of Object)
            Dim numbers As IEnumerable(Of Object) = FINumbers.Split(","c).Select(Function(n) CObj(n.Trim(" "c, "'"c)))
            FillTable("FI", "SELECT * FROM FI WHERE FI_Nr IN (" & ParameterList("FI_Nr", numbers, args) & ")", args.ToArray())
        End Sub
    End Class

    Public Class BenefitsAvailableDataSet
        Inherits ClinicDataSet

        ''' <summary>
        ''' The benefits that match every criterion given; a criterion that is Nothing or empty
        ''' is left out.
        ''' </summary>
        Public Sub FillBenefitsAvailableDataSet(ByVal LA_ID As Guid?, ByVal clinicID As Guid?, ByVal stfpID As Guid?, ByVal economicUnitNumber As String)
            Dim filter As New SearchFilter()
            filter.Add("LA_ID = @LA_ID", "@LA_ID", LA_ID)
            filter.Add("Cln_ID = @Cln_ID", "@Cln_ID", clinicID)
            filter.Add("StfpID = @StfpID", "@StfpID", stfpID)
            filter.Add("EconomicUnitNr = @EconomicUnitNr", "@EconomicUnitNr", economicUnitNumber)
            FillTable("BenefitsAvailable", "SELECT * FROM BenefitsAvailable" & filter.Where(), filter.Args.ToArray())
        End Sub
    End Class

    Public Class ScannedDocumentDataset
        Inherits ClinicDataSet

        Public Sub FillScannedDocument(ByVal id As Guid)
            FillTable("ScannedDocument", "SELECT * FROM ScannedDocument WHERE ID = @ID", "@ID", id)
        End Sub
    End Class

End Namespace
