''' <summary>
''' Wraps a single string in a settable Field property, without validation or other behaviour.
''' </summary>
Public Class RF_Field
    Public Property Field As String

End Class
