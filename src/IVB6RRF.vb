' Declares the dual COM interface through which COM clients, early-bound or late-bound through
' IDispatch, reach the mail, string encode and decode, daylight-saving, INI-reading, logging and
' settings routines. VB6RRF implements it and passes every member straight to Statics.RF, so
' behaviour lives there. Because the interface has a fixed Guid and is dual, member order and
' signatures form its vtable layout, and changing them breaks clients already built against it.
Imports System.Runtime.InteropServices

<ComVisible(True)> _
<Guid("96B67E13-93D4-4d37-852B-ABD9E397E0BA")> _
<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IVB6RRF
    ''' <summary>
    ''' Every parameter is optional with an empty-string default, so a COM caller can pass only what
    ''' it needs; ByRef lets the implementation write values back into the caller's variables.
    ''' </summary>
    Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "" _
          , Optional ByRef vsRecipient As String = "" _
          , Optional ByRef vsCC As String = "" _
          , Optional ByRef vsSubject As String = "" _
          , Optional ByRef vsSender As String = "" _
          , Optional ByRef vsAttachmentFile As String = "" _
          , Optional ByRef vsAttachmentString As String = "" _
          , Optional ByRef vsAttachmentFileName As String = "" _
          , Optional ByRef vsReplyTo As String = "") As Boolean
    ReadOnly Property IxletecActiveToDate() As Date
    Function ID_DecodeString(ByVal vsString As String _
          , Optional ByRef vlKey As Integer = 1234567890) As String
    Function ID_EncodeString(ByVal vsString As String _
          , Optional ByRef vlKey As Integer = 1234567890) As String
    Function ID_IsDST() As Boolean
    Function ID_PrivateProfileGetString(ByVal vsSection As String _
          , ByVal vsSetting As String _
          , ByVal vsFileName As String _
          , Optional ByRef viKeyLength As Short = 256) As String
    ''' <summary>
    ''' Typed as Object so a COM caller can pass a Variant; it is Nothing when omitted.
    ''' </summary>
    Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean
    Function ID_WriteLogEntry(ByVal vsMessage1 As String _
          , ByVal vsMessage2 As String _
          , ByVal vsSection As String) As Boolean
    Sub ID_LoadApplicationSettings()
    Function ID_LoadAppSettings(ByVal vsApplication As String _
          , Optional ByRef vsIdentifier As String = "" _
          , Optional ByRef vsAppLoginUserID As String = "" _
          , Optional ByRef vsAppLoginPassword As String = "") As Boolean
    Sub ID_LoadIxletecINISettings()
End Interface
