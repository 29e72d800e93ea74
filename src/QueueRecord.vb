''' <summary>
''' Holds one queue entry as plain fields: event id, queue and request data, an exception code and
''' an optional supplier sent date. QueueRecords.Add fills each field from its arguments and stores
''' the record in its collection. Each getter assigns to the property name, which in Visual Basic
''' sets the value returned.
''' </summary>
Public Class QueueRecord
    ''' <summary>
    ''' Stored as Integer, while QueueRecords.Add takes a Short that widens on assignment, so values
    ''' from that path stay within -32768 to 32767.
    ''' </summary>
    Private mvarEventID As Integer
    Private mvarQueueType As String
    Private mvarRequestStatus As String
    Private mvarRequestNumber As String
    Private mvarRequestType As String
    Private mvarExceptionCode As String
    ''' <summary>
    ''' This is nullable so a record with no sent date keeps Nothing, unlike a plain Date, which
    ''' would default to Date.MinValue and could not be told apart from a real value.
    ''' </summary>
    Private mvarSupplierDateSent As Nullable(Of Date)
    Public Property EventID() As Integer
        Get
            EventID = mvarEventID
        End Get
        Set(ByVal vNewValue As Integer)
            mvarEventID = vNewValue
        End Set
    End Property
    Public Property QueueType() As String
        Get
            QueueType = mvarQueueType
        End Get
        Set(ByVal vNewValue As String)
            mvarQueueType = vNewValue
        End Set
    End Property
    Public Property RequestStatus() As String
        Get
            RequestStatus = mvarRequestStatus
        End Get
        Set(ByVal vNewValue As String)
            mvarRequestStatus = vNewValue
        End Set
    End Property
    Public Property RequestNumber() As String
        Get
            RequestNumber = mvarRequestNumber
        End Get
        Set(ByVal vNewValue As String)
            mvarRequestNumber = vNewValue
        End Set
    End Property
    Public Property RequestType() As String
        Get
            RequestType = mvarRequestType
        End Get
        Set(ByVal vNewValue As String)
            mvarRequestType = vNewValue
        End Set
    End Property

    Public Property ExceptionCode() As String
        Get
            ExceptionCode = mvarExceptionCode
        End Get
        Set(ByVal vNewValue As String)
            mvarExceptionCode = vNewValue
        End Set
    End Property

    Public Property SupplierDateSent() As Nullable(Of Date)
        Get
            SupplierDateSent = mvarSupplierDateSent
        End Get
        Set(ByVal vNewValue As Nullable(Of Date))
            mvarSupplierDateSent = vNewValue
        End Set
    End Property
End Class
