Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None, COM clients see only IVB6RRF, so a member reaches COM only once it
''' is declared there. Late-bound callers create this class by its ProgId, and changing the ProgId
''' or the Guid breaks them.
''' </summary>
<ComVisible(True)> _
<Guid("84B490F2-61EB-4724-91CD-4229DE52482E")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("IxletecIntl.VB6RRF")> _
Public Class VB6RRF
    Implements IVB6RRF
    ''' <summary>
    ''' Each member forwards to Statics.RF unchanged and adds no logic. The ByRef arguments are
    ''' passed straight through, so whether a caller's variable changes depends on how Statics.RF
    ''' declares them.
    ''' </summary>
    Public Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "" _
          , Optional ByRef vsRecipient As String = "" _
          , Optional ByRef vsCC As String = "" _
          , Optional ByRef vsSubject As String = "" _
          , Optional ByRef vsSender As String = "" _
          , Optional ByRef vsAttachmentFile As String = "" _
          , Optional ByRef vsAttachmentString As String = "" _
          , Optional ByRef vsAttachmentFileName As String = "" _
          , Optional ByRef vsReplyTo As String = "") As Boolean _
          Implements IVB6RRF.ID_SendMailNotification
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_SendMailNotification = Statics.RF.ID_SendMailNotification(vsNotifyMessage _
              , vsRecipient _
              , vsCC _
              , vsSubject _
              , vsSender _
              , vsAttachmentFile _
              , vsAttachmentString _
              , vsAttachmentFileName _
              , vsReplyTo)
    End Function
    ''' <summary>
    ''' A .NET caller that uses the class type gets this default, while a COM caller gets the
    ''' interface default. Keep the two equal so both paths use the same key.
    ''' </summary>
    Public Function ID_DecodeString(ByVal vsString As String _
          , Optional ByRef vlKey As Integer = 1234567890) As String Implements IVB6RRF.ID_DecodeString
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_DecodeString = Statics.RF.ID_DecodeString(vsString _
              , vlKey)
    End Function
    Public Function ID_EncodeString(ByVal vsString As String _
          , Optional ByRef vlKey As Integer = 1234567890) As String Implements IVB6RRF.ID_EncodeString
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_EncodeString = Statics.RF.ID_EncodeString(vsString _
              , vlKey)
    End Function
    Public Function ID_IsDST() As Boolean Implements IVB6RRF.ID_IsDST
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_IsDST = Statics.RF.ID_IsDST()
    End Function
    ''' <summary>
    ''' viKeyLength is forwarded unchanged. Statics.RF decides how it is used.
    ''' </summary>
    Public Function ID_PrivateProfileGetString(ByVal vsSection As String _
          , ByVal vsSetting As String _
          , ByVal vsFileName As String _
          , Optional ByRef viKeyLength As Short = 256) As String Implements IVB6RRF.ID_PrivateProfileGetString
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_PrivateProfileGetString = Statics.RF.ID_PrivateProfileGetString(vsSection _
              , vsSetting _
              , vsFileName _
              , viKeyLength)
    End Function
    ''' <summary>
    ''' vvWaitTime arrives as Nothing when the COM caller leaves it out, and is passed on as is.
    ''' </summary>
    Public Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean Implements IVB6RRF.ID_TerminateApp
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_TerminateApp = Statics.RF.ID_TerminateApp(vvWaitTime)
    End Function
    Public Function ID_WriteLogEntry(ByVal vsMessage1 As String _
          , ByVal vsMessage2 As String _
          , ByVal vsSection As String) As Boolean Implements IVB6RRF.ID_WriteLogEntry
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_WriteLogEntry = Statics.RF.ID_WriteLogEntry(vsMessage1 _
              , vsMessage2 _
              , vsSection)
    End Function
    Public Sub ID_LoadApplicationSettings() Implements IVB6RRF.ID_LoadApplicationSettings
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        Statics.RF.ID_LoadApplicationSettings()
    End Sub
    Public Function ID_LoadAppSettings(ByVal vsApplication As String _
          , Optional ByRef vsIdentifier As String = "" _
          , Optional ByRef vsAppLoginUserID As String = "" _
          , Optional ByRef vsAppLoginPassword As String = "") As Boolean Implements IVB6RRF.ID_LoadAppSettings
        ' 02/21/05 new entry point for VB6 apps that call LanviLix.dll
        ID_LoadAppSettings = Statics.RF.ID_LoadAppSettings(vsApplication _
              , vsIdentifier _
              , vsAppLoginUserID _
              , vsAppLoginPassword)
    End Function
    Public Sub ID_LoadIxletecINISettings() Implements IVB6RRF.ID_LoadIxletecINISettings
        Statics.RF.ID_LoadIxletecINISettings()
    End Sub

    ''' <summary>
    ''' Read-only to COM. Every Get reads Statics.RF again, and nothing is cached here.
    ''' </summary>
    Public ReadOnly Property IxletecActiveToDate() As Date Implements IVB6RRF.IxletecActiveToDate
        Get
            Return Statics.RF.IxletecActiveToDate
        End Get
    End Property
End Class
