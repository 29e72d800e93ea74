' RI-25 01/24/09 new file
Public Class ValidAddress

    Public Property Method() As String
        Get
            Method = mvarMethod
        End Get
        Set(ByVal value As String)
            mvarMethod = value
        End Set
    End Property

    Public Property MethodAddr() As String
        Get
            MethodAddr = mvarMethodAddr
        End Get
        Set(ByVal value As String)
            mvarMethodAddr = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields for Method and MethodAddr. Both stay Nothing until set, and the setters store
    ''' values without checking them.
    ''' </summary>
    Private mvarMethod As String
    Private mvarMethodAddr As String
End Class
