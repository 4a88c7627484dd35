Namespace Global.TALMEBEX.Services.ClinicServices.Datasets

    ''' <summary>
    ''' A benefit family with its members only, and for EBT states its income families and cards.
    ''' </summary>
    Public Class LightBenefitFamilyDataset
        Inherits ClinicDataSet

        Public Sub FillLightBenefitFamily(ByVal id As Guid, ByVal isEBTState As Boolean)
            FillTable("BenefitFamily", "SELECT * FROM BenefitFamily WHERE ID = @ID", "@ID", id)
            FillTable("FamilyMember", "SELECT * FROM FamilyMember WHERE BFam_ID = @ID", "@ID", id)
            If isEBTState Then
                FillTable("IncomeFamily", "SELECT * FROM IncomeFamily WHERE BFam_ID = @ID", "@ID", id)
                FillTable("EBTCard", "SELECT t.* FROM EBTCard t JOIN IncomeFamily i ON i.ID = t.IncF_ID WHERE i.BFam_ID = @ID", "@ID", id)
            End If
        End Sub

    End Class

End Namespace
