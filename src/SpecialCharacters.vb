' RI-56 06/30/09
' GHA-141 07/17/09
Public Class SpecialCharacter
    Public Property SpecialCharacter() As String
        Get
            SpecialCharacter = mvarSpecialCharacter
        End Get
        Set(ByVal value As String)
            mvarSpecialCharacter = value
        End Set
    End Property

    Private mvarSpecialCharacter As String
End Class


''' <summary>
''' Wraps a VB Collection of SpecialCharacter items. For Each receives a fresh enumerator from
''' GetEnumerator, while direct MoveNext and Current calls share the single cursor held in mEnum.
''' </summary>
Public Class SpecialCharacters
    Implements System.Collections.IEnumerable, System.Collections.IEnumerator

    Private mCol As Collection
    Private mEnum As System.Collections.IEnumerator

    Public Function Add(ByVal SpecialCharacter As String _
          , Optional ByVal sKey As String = "") As SpecialCharacter
        Dim objNewMember As SpecialCharacter
        objNewMember = New SpecialCharacter

        objNewMember.SpecialCharacter = SpecialCharacter

        ' An empty key adds the item without a key, so it can only be reached by position. A key
        ' already present makes Collection.Add raise an error.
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
            Current = mEnum.Current
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' Built lazily on the first MoveNext and again after Reset, which clears it so the next
        ' pass starts at the first item.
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
