' Rewrites State Rx identifiers inside a family dataset, inserts single rows into the StateRx and
' SRxContents tables, and provides the class's dispose pattern. UpdateParticipantRX works only in
' memory on the entity, while AddStateRx and AddStateRxContents each write one row through their
' own short-lived connection. No transaction is attached to either insert command, so each row
' commits on its own. The only state shared between members here is the disposedValue flag used by
' Dispose.
Imports TALMEBEX.Services.Base.BusinessObjects
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports System.ServiceModel
Imports System.Security.Permissions
Imports TALMEBEX.Services.Base
Imports TALMEBEX.Services.ClinicServices.DataService
Imports TALMEBEX.Services.ClinicServices.Entities
Imports TALMEBEX.Services.ClinicServices.Entities.WIC
Imports System.Data.SqlClient
Imports TALMEBEX.Services.Base.Entities
Imports TALMEBEX.Services.ClinicServices.Entities.StateData

Partial Public Class ClinicServicesDataService
    Implements IClinicServicesDataService, IDisposable

#Region "Add WIC"

    ''' <summary>
    ''' Only the first benefit family in the list is searched, so the list must hold at least one
    ''' family. Matching records are changed in place on the entity the caller passed in.
    ''' </summary>
    Private Sub UpdateParticipantRX(ByVal entity As BenefitFamilyDatasetEntity, ByVal oldSRxId As Guid, ByVal newSRxId As Guid)
        For Each member As FamilyMember In entity.BenefitFamilyList(0).FamilyMemberList
            For Each participant As Participant In member.ParticipantList
                For Each record As ParticipantRX In participant.ParticipantRXList
                    ' Every matching record is rewritten, not just the first. For example, with
                    ' oldSRxId A and newSRxId B, three participant records holding A all end up
                    ' holding B. When nothing matches, the entity is left unchanged.
                    If record.SRx_ID.Equals(oldSRxId) Then
                        record.SRx_ID = newSRxId
                    End If
                Next
            Next
        Next
    End Sub


#End Region

#Region "Helper Methods"

#Region "Add State Record"

    ''' <summary>
    ''' Opens a new connection for each call and closes it before returning, so the insert commits
    ''' independently of any other write the caller makes.
    ''' </summary>
    Private Sub AddStateRx(ByVal stateRxEntity As StateRx, ByVal connectionString As String)
        Dim connection As SqlConnection = New SqlConnection(connectionString)
        Dim insertStatement As String = "INSERT INTO StateRx " & _
                "([ID],[InsertStfpID],[InsertDt])" & _
                "VALUES(@ID, @InsertStfpID, @InsertDt)"

        Dim insertCommand As SqlCommand = New SqlCommand(insertStatement, connection)
        Dim parm As SqlParameter = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxEntity.ID
        insertCommand.Parameters.Add(parm)
        parm = New SqlParameter("@InsertStfpID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxEntity.InsertStfpID
        insertCommand.Parameters.Add(parm)
        ' SqlDbType.DateTime only holds dates from 1753 onward, so an InsertDt left at the default
        ' DateTime value makes ExecuteNonQuery throw.
        parm = New SqlParameter("@InsertDt", SqlDbType.DateTime)
        parm.Value = stateRxEntity.InsertDt
        insertCommand.Parameters.Add(parm)

        ' The Finally block disposes the command and closes the connection even when Open or
        ' ExecuteNonQuery throws. The exception still reaches the caller.
        Try
            connection.Open()
            insertCommand.ExecuteNonQuery()
        Finally
            insertCommand.Dispose()
            connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one SRxContents row that carries an SRx_ID and an SFI_ID together with a sequence
    ''' number. It uses the same connection-per-call pattern as AddStateRx.
    ''' </summary>
    Private Sub AddStateRxContents(ByVal stateRxContents As SRxContents, ByVal connectionString As String)
        Dim connection As SqlConnection = New SqlConnection(connectionString)
        Dim insertStatement As String = "INSERT INTO SRxContents " & _
                "([ID],[SRx_ID],[SFI_ID],[FISeqNr],[InsertStfpID],[InsertDt])" & _
                "VALUES(@ID, @SRx_ID, @SFI_ID, @FISeqNr, @InsertStfpID, @InsertDt)"

        Dim insertCommand As SqlCommand = New SqlCommand(insertStatement, connection)
        Dim parm As SqlParameter = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxContents.ID
        insertCommand.Parameters.Add(parm)
        parm = New SqlParameter("@SRx_ID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxContents.SRx_ID
        insertCommand.Parameters.Add(parm)
        parm = New SqlParameter("@SFI_ID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxContents.SFI_ID
        insertCommand.Parameters.Add(parm)
        ' TinyInt holds 0 to 255, so a FISeqNr of 3 is stored as is, while 256 fails when the
        ' command executes.
        parm = New SqlParameter("@FISeqNr", SqlDbType.TinyInt)
        parm.Value = stateRxContents.FISeqNr
        insertCommand.Parameters.Add(parm)
        parm = New SqlParameter("@InsertStfpID", SqlDbType.UniqueIdentifier)
        parm.Value = stateRxContents.InsertStfpID
        insertCommand.Parameters.Add(parm)
        parm = New SqlParameter("@InsertDt", SqlDbType.DateTime)
        parm.Value = stateRxContents.InsertDt
        insertCommand.Parameters.Add(parm)

        Try
            connection.Open()
            insertCommand.ExecuteNonQuery()
        Finally
            insertCommand.Dispose()
            connection.Close()
        End Try
    End Sub

#End Region

#End Region

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch releases nothing, so a call only records that disposal happened.
        ' Repeated calls leave the flag True.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance once Dispose has
        ' run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
