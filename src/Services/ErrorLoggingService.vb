Imports TALMEBEX.Services.Base

Namespace Global.TALMEBEX.ErrorLoggingServices.Services

    ''' <summary>
    ''' Writes error log entries to the ErrorLog table. Each call returns the log id; a call handed
    ''' an id records its entry under that id, so the entries of one request share it.
    ''' </summary>
    Public Class ErrorLoggingService

        ''' <summary>
        ''' Writes a first entry: errorId 0 makes Save draw a fresh log id, and no entity bytes are
        ''' stored.
        ''' </summary>
        Public Function SaveErrorLog(ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            Return Save(0, Nothing, False, ex, sessionId, source)
        End Function

        ''' <summary>
        ''' Adds an entry under an id that an earlier call returned, so several entries of one
        ''' request read back under one ErrorId.
        ''' </summary>
        Public Function SaveErrorLog(ByVal errorId As Integer, ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            Return Save(errorId, Nothing, False, ex, sessionId, source)
        End Function

        Public Function SaveErrorLog(ByVal entity() As Byte, ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            Return Save(0, entity, False, ex, sessionId, source)
        End Function

        ''' <summary>
        ''' The disconnected flag goes to the Disconnected column as given, while the overloads
        ''' without it store False.
        ''' </summary>
        Public Function SaveErrorLog(ByVal entity() As Byte, ByVal disconnected As Boolean, ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            Return Save(0, entity, disconnected, ex, sessionId, source)
        End Function

        Public Function SaveErrorLog(ByVal entity() As Byte, ByVal disconnected As Boolean, ByVal errorId As Integer, ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            Return Save(errorId, entity, disconnected, ex, sessionId, source)
        End Function

        ''' <summary>
        ''' Every overload funnels here, and each call inserts exactly one ErrorLog row with a new
        ''' Guid as its row ID, while ErrorId may repeat across rows.
        ''' </summary>
        Private Function Save(ByVal errorId As Integer, ByVal entity() As Byte, ByVal disconnected As Boolean, ByVal ex As Exception, ByVal sessionId As Guid, ByVal source As String) As Integer
            ' On 0 the next id is the largest stored ErrorId plus one: with 7 as the maximum the
            ' entry gets 8, and on an empty table COALESCE turns the NULL maximum into 0, giving
            ' 1.
            If errorId = 0 Then errorId = CInt(DataAccess.Scalar("SELECT COALESCE(MAX(ErrorId), 0) + 1 FROM ErrorLog"))
            ' Message takes the exception's message, Detail its full ToString text with type and
            ' stack trace, and InsertDt the UTC time of the call.
            DataAccess.Execute("INSERT INTO ErrorLog (ID, ErrorId, SessionID, Source, Message, Detail, Entity, Disconnected, InsertDt) VALUES (@ID, @ErrorId, @SessionID, @Source, @Message, @Detail, @Entity, @Disconnected, @InsertDt)",
                "@ID", Guid.NewGuid(), "@ErrorId", errorId, "@SessionID", sessionId, "@Source", source, "@Message", ex.Message,
                "@Detail", ex.ToString(), "@Entity", entity, "@Disconnected", disconnected, "@InsertDt", DateTime.UtcNow)
            ' Callers pass the returned id back into the overloads that take errorId, to add
            ' further entries under it.
            Return errorId
        End Function
    End Class

End Namespace
