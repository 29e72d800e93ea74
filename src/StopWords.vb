' GHA-141 05/21/09
Public Class StopWord
    Public Property StopWord() As String
        Get
            StopWord = mvarStopWord
        End Get
        Set(ByVal value As String)
            mvarStopWord = value
        End Set
    End Property

    Private mvarStopWord As String
End Class


''' <summary>
''' Holds StopWord items in a VB Collection. GetEnumerator gives each For Each loop its own
''' enumerator, while the class's MoveNext, Current and Reset walk one shared cursor kept in mEnum.
''' </summary>
Public Class StopWords
    Implements System.Collections.IEnumerable, System.Collections.IEnumerator

    Private mCol As Collection
    Private mEnum As System.Collections.IEnumerator

    ''' <summary>
    ''' Both arguments are ByRef but only read. A nonempty sKey must be unique in the collection or
    ''' Collection.Add raises an error, and an empty one adds the item unkeyed.
    ''' </summary>
    Public Function Add(ByRef StopWord As String _
          , Optional ByRef sKey As String = "") As StopWord
        Dim objNewMember As StopWord
        objNewMember = New StopWord

        objNewMember.StopWord = StopWord

        If sKey = vbNullString Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If

        Add = objNewMember

    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            ' Valid only after MoveNext has created mEnum and returned True.
            Current = mEnum.Current
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        If mEnum Is Nothing Then mEnum = GetEnumerator
        MoveNext = mEnum.MoveNext
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        mEnum = Nothing
    End Sub

    Sub New()
        mCol = New Collection
    End Sub

End Class
