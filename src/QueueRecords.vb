''' <summary>
''' Collects QueueRecord objects in a Visual Basic Collection, created by Add with an optional
''' string key. It is both enumerable and its own enumerator. For Each calls GetEnumerator and gets
''' a fresh enumerator over the collection. Direct calls to MoveNext and Current share one stored
''' enumerator, which starts lazily and is cleared by Reset.
''' </summary>
Public Class QueueRecords
    Implements System.Collections.IEnumerator, System.Collections.IEnumerable
    Private mCol As Collection
    Private mEnum As System.Collections.IEnumerator

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        mEnum = Nothing
    End Sub

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' The stored enumerator starts on first use, so after Reset the next MoveNext begins again
        ' at the first record.
        If mEnum Is Nothing Then mEnum = GetEnumerator
        Return mEnum.MoveNext
    End Function

    ''' <summary>
    ''' Read this only after MoveNext has returned True.
    ''' </summary>
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return mEnum.Current
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Sub New()
        mCol = New Collection
    End Sub
    ''' <summary>
    ''' The ByRef arguments are only read; their values go into a new record, which is returned so
    ''' the caller can use it directly.
    ''' </summary>
    Public Function Add(ByRef EventID As Short, ByRef QueueType As String, ByRef RequestStatus As String,
                        ByRef RequestNumber As String, ByRef RequestType As String,
                        ByRef ExceptionCode As String, ByRef SupplierDateSent As Date?,
                        Optional ByRef sKey As String = "") As QueueRecord
        Dim objNewMember As QueueRecord
        objNewMember = New QueueRecord
        objNewMember.EventID = EventID
        objNewMember.QueueType = QueueType
        objNewMember.RequestStatus = RequestStatus
        objNewMember.RequestNumber = RequestNumber
        objNewMember.RequestType = RequestType
        objNewMember.ExceptionCode = ExceptionCode
        objNewMember.SupplierDateSent = SupplierDateSent
        ' An empty or Nothing key adds the record without a key. A key already in the collection
        ' makes Collection.Add throw an ArgumentException, so duplicate keys are rejected.
        If String.IsNullOrEmpty(sKey) Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        Add = objNewMember
    End Function
End Class
