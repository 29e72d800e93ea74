''' <summary>
''' Holds RF_Field objects, each wrapping one field name, in a VB Collection. Add stores them, under
''' a key when one is given. Like Events, it is enumerable through GetEnumerator and is also its own
''' enumerator: MoveNext creates the inner enumerator on first use and Reset discards it.
''' </summary>
Public Class Fields
    Implements System.Collections.IEnumerable
    Implements System.Collections.IEnumerator

    Private mCol As Collection
    Private mEnum As System.Collections.IEnumerator

    Function GetEnumerator() As System.Collections.IEnumerator Implements _
       System.Collections.IEnumerable.GetEnumerator

        GetEnumerator = mCol.GetEnumerator

    End Function

    ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            ' Valid only after MoveNext has run; before that, or after Reset, mEnum is Nothing.
            Return mEnum.Current
        End Get
    End Property

    Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        If mEnum Is Nothing Then mEnum = Me.GetEnumerator
        Return mEnum.MoveNext
    End Function

    Sub Reset() Implements System.Collections.IEnumerator.Reset
        mEnum = Nothing
    End Sub

    Public Function Add(ByVal Field As String, _
Optional ByVal sKey As String = "") As RF_Field

        'create a new object

        Dim objNewMember As RF_Field
        objNewMember = New RF_Field


        'set the properties passed into the method
        objNewMember.Field = Field


        ' An empty key stores the field unkeyed. A key that is already used makes Collection.Add
        ' throw, and the field is not stored.
        If String.IsNullOrEmpty(sKey) Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If


        'return the object created
        Add = objNewMember
        'set the object to nothing
        objNewMember = Nothing


    End Function

    Public Sub New()
        mCol = New Collection

    End Sub


End Class
