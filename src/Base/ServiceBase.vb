Imports System.Reflection

Namespace Global.TALMEBEX.Services.Base.BusinessObjects

    ''' <summary>
    ''' The fault detail of every operation: the error log id and the text of the failure. The
    ''' inner exception travels as text so that the detail serialises.
    ''' </summary>
    Public Class TALMEBEXServiceException
        Public Property ErrorId As Integer
        Public Property Message As String
        Public Property StackTrace As String
        Public Property Source As String
        Public Property InnerException As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal errorId As Integer, ByVal message As String, ByVal stackTrace As String, ByVal source As String, ByVal innerException As Exception)
            Me.ErrorId = errorId
            Me.Message = message
            Me.StackTrace = stackTrace
            Me.Source = source
            If innerException IsNot Nothing Then Me.InnerException = innerException.ToString()
        End Sub
    End Class

    Public Class ServiceList(Of T)
        Inherits List(Of T)

        ''' <summary>
        ''' The first item whose properties named by the keys equal the values, else Nothing.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal constraints As Hashtable) As T
            Return Me.FirstOrDefault(Function(item) Matches(item, constraints))
        End Function

        ''' <summary>
        ''' Adds every item whose properties named by the keys equal the values to found.
        ''' </summary>
        Public Sub FindInTheList(ByVal constraints As Hashtable, ByVal found As ServiceList(Of T))
            found.AddRange(Me.Where(Function(item) Matches(item, constraints)))
        End Sub

        Private Shared Function Matches(ByVal item As T, ByVal constraints As Hashtable) As Boolean
            For Each key As String In constraints.Keys
                If Not Object.Equals(GetType(T).GetProperty(key).GetValue(item, Nothing), constraints(key)) Then Return False
            Next
            Return True
        End Function
    End Class

    Friend Module ServiceLists
        ''' <summary>
        ''' The list in field, created on first read, so that a list is never Nothing.
        ''' </summary>
        Friend Function Ensure(Of TList As New)(ByRef field As TList) As TList
            If field Is Nothing Then field = New TList()
            Return field
        End Function
    End Module

    ''' <summary>
    ''' What every dataset entity carries over the wire. Lists are created on first read, so a
    ''' message that leaves one out still yields an empty list.
    ''' </summary>
    Public Class BaseDatasetEntity
        Private _ServiceMessages As ServiceList(Of String)

        Public Property SessionID As Guid
        Public Property Disconnected As Boolean
        Public Property Version As String

        Public Property ServiceMessages As ServiceList(Of String)
            Get
                Return Ensure(_ServiceMessages)
            End Get
            Set(ByVal value As ServiceList(Of String))
                _ServiceMessages = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' What every business object has: its id and whether the client made it new or changed it.
    ''' </summary>
    Public Class BaseBusinessObject
        Public Property ID As Guid
        Public Property isNew As Boolean
        Public Property isChanged As Boolean
    End Class

End Namespace
