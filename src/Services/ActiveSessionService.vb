Imports TALMEBEX.Services.Base

Namespace Global.TALMEBEX.ActiveSessionService.Services

    ''' <summary>
    ''' Answers whether a session id stands in the ActiveSession table.
    ''' </summary>
    Public Class ActiveSessionService
        Implements IDisposable

        Public Function IsSessionExist(ByVal sessionId As Guid) As Boolean
            Return CInt(DataAccess.Scalar("SELECT COUNT(*) FROM ActiveSession WHERE ID = @ID", "@ID", sessionId)) > 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
