Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.Datasets

Namespace Global.TALMEBEX.Services.ClinicServices.BusinessObjects

    ''' <summary>
    ''' A benefit family with its members (and, for EBT states, its income families and cards).
    ''' </summary>
    Public Class LightBenefitFamilyDatasetEntity
        Inherits BaseDatasetEntity

        ''' <summary>
        ''' Holds the families as BenefitFamilyConvertor.LoadFamilies builds them; the setter stores
        ''' whatever list it is given.
        ''' </summary>
        Private _BenefitFamilyList As ServiceList(Of BenefitFamily)

        Public Property BenefitFamilyList As ServiceList(Of BenefitFamily)
            Get
                ' Reads go through Ensure rather than returning the field directly, while the
                ' setter stores its value unchanged, including Nothing.
                Return Ensure(_BenefitFamilyList)
            End Get
            Set(ByVal value As ServiceList(Of BenefitFamily))
                _BenefitFamilyList = value
            End Set
        End Property
    End Class

    Public Class LightBenefitFamilyConvertor

        Public Function LoadDatasetIntoCollection(ByVal ds As LightBenefitFamilyDataset) As LightBenefitFamilyDatasetEntity
            ' The whole list comes from BenefitFamilyConvertor.LoadFamilies. This convertor adds
            ' nothing of its own and has no method that writes the list back into a dataset.
            Return New LightBenefitFamilyDatasetEntity With {.BenefitFamilyList = BenefitFamilyConvertor.LoadFamilies(ds)}
        End Function

    End Class

End Namespace
