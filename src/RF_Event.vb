''' <summary>
''' Holds one event record as plain settable properties with no validation or behaviour; identifiers
''' and type codes are Short values, while descriptions, icon file, rule and the three update fields
''' are free strings.
''' </summary>
Public Class RF_Event

    Public Property EventID As Short
    Public Property ApplicationID As Short
    Public Property ProcessID As Short
    Public Property EventSeq As Short
    Public Property EventDesc As String
    Public Property EventType As Short
    Public Property IconFile As String
    Public Property NextEventID As Short
    Public Property AltEventID As Short
    Public Property EventRule As String
    Public Property Update1 As String
    Public Property Update2 As String
    Public Property Update3 As String
End Class
