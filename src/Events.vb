''' <summary>
''' Holds RF_Event objects in a VB Collection. Add copies its arguments into a new RF_Event and
''' stores it, under a key when one is given. Items can be read by 1-based position or by EventID
''' text. The class can be enumerated with For Each through GetEnumerator, and it also acts as its
''' own enumerator: MoveNext creates the inner enumerator on first use, and Reset discards it.
''' </summary>
Public Class Events
    Implements System.Collections.IEnumerable
    Implements System.Collections.IEnumerator

    Private mCol As Collection
    Private mEnum As System.Collections.IEnumerator

    Function GetEnumerator() As System.Collections.IEnumerator Implements _
               System.Collections.IEnumerable.GetEnumerator

        GetEnumerator = mCol.GetEnumerator

    End Function

    ''' <summary>
    ''' Only valid once MoveNext has created mEnum; before that, or right after Reset, this
    ''' dereferences Nothing.
    ''' </summary>
    ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return mEnum.Current
        End Get
    End Property

    Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' Gets a fresh enumerator when none exists, so the first MoveNext after Reset starts again
        ' at the first item.
        If mEnum Is Nothing Then mEnum = Me.GetEnumerator
        Return mEnum.MoveNext
    End Function

    Sub Reset() Implements System.Collections.IEnumerator.Reset
        mEnum = Nothing
    End Sub

    ''' <summary>
    ''' All arguments are ByRef but are only read. A non-empty sKey that is already in use makes
    ''' Collection.Add throw, and the event is not stored.
    ''' </summary>
    Public Function Add(ByRef EventID As Short, ByRef ApplicationID As Short, ByRef ProcessID As Short, ByRef EventSeq As Short, ByRef EventDesc As String, ByRef EventType As Short, ByRef IconFile As String, ByRef NextEventID As Short, ByRef AltEventID As Short, ByRef EventRule As String, ByRef Update1 As String, ByRef Update2 As String, ByRef Update3 As String, Optional ByRef sKey As String = "") As RF_Event

        'create a new object

        Dim objNewMember As RF_Event
        objNewMember = New RF_Event


        'set the properties passed into the method
        objNewMember.EventID = EventID
        objNewMember.ApplicationID = ApplicationID
        objNewMember.ProcessID = ProcessID
        objNewMember.EventSeq = EventSeq
        objNewMember.EventDesc = EventDesc
        objNewMember.EventType = EventType
        objNewMember.IconFile = IconFile
        objNewMember.NextEventID = NextEventID
        objNewMember.AltEventID = AltEventID
        objNewMember.EventRule = EventRule
        objNewMember.Update1 = Update1
        objNewMember.Update2 = Update2
        objNewMember.Update3 = Update3

        ' When the key is omitted or empty, the event is stored without a key and can only be
        ' reached by position or by enumeration.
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

    Default Public ReadOnly Property Item(ByVal index As Integer) As RF_Event
        Get
            ' Collection positions start at 1, so Item(1) is the first event added.
            Return mCol.Item(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As RF_Event
        Get
            ' Ignores the Collection keys. It scans in insertion order and compares each EventID's
            ' text with key, so "12" finds EventID 12. It returns the first match, or Nothing when
            ' none matches.
            For Each EV As RF_Event In mCol
                If EV.EventID.ToString = key Then
                    Return EV
                End If
            Next
            Return Nothing
        End Get
    End Property


    Public Sub New()
        mCol = New Collection


    End Sub

End Class
