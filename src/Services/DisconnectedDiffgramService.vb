Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.Disconnected.BusinessObjects

Namespace Global.TALMEBEX.Services.Disconnected.BusinessObjects

    ''' <summary>
    ''' Carries the diffgram rows a disconnected client sends; SaveDiffgrams below reads
    ''' LaptopDiffgramList and writes only its new items.
    ''' </summary>
    Public Class DisconnectedDiffgramDatasetEntity
        Inherits BaseDatasetEntity

        Private _LaptopDiffgramList As ServiceList(Of LaptopDiffgram)

        Public Property LaptopDiffgramList As ServiceList(Of LaptopDiffgram)
            Get
                ' The getter passes the backing field through the inherited Ensure before
                ' returning it, while the setter stores the value as given.
                Return Ensure(_LaptopDiffgramList)
            End Get
            Set(ByVal value As ServiceList(Of LaptopDiffgram))
                _LaptopDiffgramList = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One entity that a disconnected client sent, compressed, as the LaptopDiffgram table holds it.
    ''' </summary>
    Public Class LaptopDiffgram
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Each property maps to the LaptopDiffgram column of the same name in the INSERT of
        ''' SaveDiffgrams, and Diffgram holds the compressed bytes.
        ''' </summary>
        Public Property DatasetNm As String
        Public Property DatasetVersion As String
        Public Property Diffgram As Byte()
        Public Property InsertDt As DateTime
        Public Property UpdateDt As DateTime
    End Class

End Namespace

Namespace Global.TALMEBEX.Disconnected.Services

    ''' <summary>
    ''' Stores the diffgrams that disconnected clients send.
    ''' </summary>
    Public Class DisconnectedDiffgramService
        Implements IDisposable

        Public Sub SaveDiffgrams(ByVal entity As DisconnectedDiffgramDatasetEntity)
            ' Only items flagged isNew are written, and changed or unchanged items are skipped, so
            ' this method never rewrites an entry already stored.
            For Each diffgram As LaptopDiffgram In entity.LaptopDiffgramList.Where(Function(d) d.isNew)
                ' Each row keeps the item's own ID and dates as sent, and nothing here fills
                ' InsertDt or UpdateDt.
                DataAccess.Execute("INSERT INTO LaptopDiffgram (ID, DatasetNm, DatasetVersion, Diffgram, InsertDt, UpdateDt) VALUES (@ID, @DatasetNm, @DatasetVersion, @Diffgram, @InsertDt, @UpdateDt)",
                    "@ID", diffgram.ID, "@DatasetNm", diffgram.DatasetNm, "@DatasetVersion", diffgram.DatasetVersion,
                    "@Diffgram", diffgram.Diffgram, "@InsertDt", diffgram.InsertDt, "@UpdateDt", diffgram.UpdateDt)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
