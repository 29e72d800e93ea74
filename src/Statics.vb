Public Module Statics

    Private cIxletecRoot As String
    Private cRF As RequestFlow = Nothing

    Public Property IxletecRoot() As String
        Get
            Return cIxletecRoot
        End Get
        Set(ByVal value As String)
            cIxletecRoot = value
        End Set
    End Property

    ''' <summary>
    ''' Built lazily on first read from the current IxletecRoot, then IxletecRoot takes the
    ''' engine's value. Setting IxletecRoot afterwards does not rebuild the engine.
    ''' </summary>
    Public ReadOnly Property RF() As RequestFlow
        Get
            If cRF Is Nothing Then
                cRF = New RequestFlow(cIxletecRoot)
                cIxletecRoot = cRF.IxletecRoot
            End If

            Return cRF
        End Get
    End Property

End Module
