Imports System.Data
Imports System.Data.Common
Imports LanviLix.DB
Imports LanviLix.RequestFlow

''' <summary>
''' Holds one application's database connection, settings, feature flags and request queue, and
''' exposes them to COM through the class, interface and events identifiers. Construction reads the
''' bootstrap INI, opens the shared connection, then loads every event and the view's field names
''' before deciding which features are active. ID_LoadAppSettings must follow: it binds an
''' application and identifier, reads that section's settings and checks the ID_APPLICATION row and
''' login user through ID_TerminateApp. ID_SearchQueue then fills QueueRecords and copies the first
''' entry into the request properties, and the RequestNumber setter is locked while a queue is
''' loaded. The other methods are shared helpers for INI reads, logging, error text, typed reader
''' access, SQL literal formatting, audit inserts, mail notification and serial-number and
''' activation-key handling.
''' </summary>
<Microsoft.VisualBasic.ComClass("39cf25fc-ffd6-4b6e-b2de-7f6f463bc5c5", "f3c09d0f-840a-4326-9293-9ebd43597f6d", "48f02338-7116-4d5d-96fc-fc21d9831a19")>
Public Class RequestFlow

#Region " ClassId, InterfaceId, and EventsId for this ComClass "
    ''' <summary>
    ''' Must stay equal to the first identifier in the ComClass attribute above, just as InterfaceId
    ''' must equal the second and EventsId the third.
    ''' </summary>
    Public Const ClassId As String = "39cf25fc-ffd6-4b6e-b2de-7f6f463bc5c5"
    Public Const InterfaceId As String = "f3c09d0f-840a-4326-9293-9ebd43597f6d"
    Public Const EventsId As String = "48f02338-7116-4d5d-96fc-fc21d9831a19"
#End Region

    ''' <summary>
    ''' Brand codes; DB_ACCESS is compared with the numeric DatabaseBrand setting when
    ''' ID_LoadIxletecINISettings decides whether DatabasePath gets a trailing period.
    ''' </summary>
    Public Const DB_SQL_SERVER As Int16 = 1
    Public Const DB_ORACLE As Int16 = 2
    Public Const DB_SQLBASE As Int16 = 3
    Public Const DB_ACCESS As Int16 = 4
    Public Const DB_ORACLEB As Int16 = 5

    ''' <summary>
    ''' Duplicate-key error numbers per database brand or driver; DUP_ADO is declared Int32 because
    ''' its hexadecimal value does not fit in Int16.
    ''' </summary>
    Public Const DUP_SQL_SERVER As Int16 = 22601
    Public Const DUP_ORACLE As Int16 = 20001
    Public Const DUP_SQLBASE As Int16 = 805
    Public Const DUP_ACCESS As Int16 = 3022
    Public Const DUP_ODBC As Int16 = 20030
    Public Const DUP_ADO As Int32 = &H80040E14

    'Serial Number Portions

    '5th Digit of Serial Number = Product Code
    Public Const P_CODE_EX As Int16 = 0
    ''' <summary>
    ''' Product codes are compared with the fifth character of SerialNumber; in this class only
    ''' P_CODE_ILL is tested, and it switches construction to activation-key checking.
    ''' </summary>
    Public Const P_CODE_RE As Int16 = 1
    Public Const P_CODE_DEMO As Int16 = 5 'Used for Installation of the Client App before a License has been provided.
    Public Const P_CODE_PLUS As Int16 = 7
    Public Const P_CODE_ILL As Int16 = 8 'Used for ILL/Express customers.  There is a period of use until the Activation Key is entered.

    '7th thru 10th Digit of Serial Number = Customer ID
    Public Const CUST_EXPRESS As Int16 = 1000
    Public Const CUST_UofA As Int16 = 1001
    Public Const CUST_LORVIRA As Int16 = 1002
    Public Const CUST_ALSADEX As Int16 = 1003
    Public Const CUST_LHL As Int16 = 1004
    Public Const CUST_UofM As Int16 = 1005
    Public Const CUST_ACU As Int16 = 1006
    Public Const CUST_ALU As Int16 = 1007
    Public Const CUST_AEAU As Int16 = 1008
    Public Const CUST_NBFU As Int16 = 1009
    Public Const CUST_NFSM As Int16 = 1010
    Public Const CUST_NSHD As Int16 = 1011
    Public Const CUST_NSWU As Int16 = 1012
    Public Const CUST_NBSAM As Int16 = 1013
    Public Const CUST_PCU As Int16 = 1014
    Public Const CUST_TELLEREN As Int16 = 1015
    Public Const CUST_HF As Int16 = 1016
    Public Const CUST_AL As Int16 = 1017
    Public Const CUST_NORVALIO As Int16 = 1018
    Public Const CUST_NBMOU As Int16 = 1019
    Public Const CUST_NBSU As Int16 = 1020
    Public Const CUST_NFSMM As Int16 = 1021
    Public Const CUST_NSHDM As Int16 = 1022
    Public Const CUST_NFSCF As Int16 = 1023
    Public Const CUST_NFCBM As Int16 = 1024
    Public Const CUST_OOG As Int16 = 1025
    Public Const CUST_OOM As Int16 = 1026
    Public Const CUST_ACUM As Int16 = 1027
    Public Const CUST_ACUL As Int16 = 1028
    Public Const CUST_MWNJM As Int16 = 1029
    Public Const CUST_ALR As Int16 = 1030
    Public Const CUST_NAL As Int16 = 1031
    Public Const CUST_MWL As Int16 = 1032
    Public Const CUST_MWSBM As Int16 = 1033
    Public Const CUST_NBESLM As Int16 = 1034
    Public Const CUST_NBSCU As Int16 = 1035
    Public Const CUST_NSAS As Int16 = 1036
    Public Const CUST_UVA As Int16 = 1037
    Public Const CUST_ANL As Int16 = 1038
    Public Const CUST_ARC As Int16 = 1101
    Public Const CUST_ECRC As Int16 = 1102
    Public Const CUST_IxletecILL As Int16 = 7777

    '11th thru 14th Digit of Serial Number = LEAD UnLock Code
    Public Const LEAD_Standard As Int16 = 1024
    ''' <summary>
    ''' The LeadUnlockCode setting must equal one of LEAD_Document through LEAD_DocPDF; any other
    ''' value, including a missing setting, is replaced by LEAD_Standard.
    ''' </summary>
    Public Const LEAD_Document As Int16 = 1650
    Public Const LEAD_OCR As Int16 = 2791
    Public Const LEAD_PDF As Int16 = 3542
    Public Const LEAD_DocOCR As Int16 = 4288
    Public Const LEAD_DocPDF As Int16 = 5877

    'Errors raised by RequestFlow start at 1000
    Public Const ERROR_NoError As Int16 = 0
    ''' <summary>
    ''' Raised as vbObjectError plus the code; ID_IxletecErrorMessage maps each code to its text,
    ''' and New subtracts vbObjectError again before looking a caught number up.
    ''' </summary>
    Public Const ERROR_IxletecINIAccessError As Int16 = 1000
    Public Const ERROR_MandatorySettingMissing As Int16 = 1001
    Public Const ERROR_RequestFlowNotConfigured As Int16 = 1002
    Public Const ERROR_RequestFlowViewNotConfigured As Int16 = 1003
    Public Const ERROR_RequestFlowFieldMissing As Int16 = 1004
    Public Const ERROR_RequestFlowNotActive As Int16 = 1005
    Public Const ERROR_RequestFlowInvalidRequest As Int16 = 1006
    Public Const ERROR_InvalidDatabaseBrand As Int16 = 1007
    Public Const ERROR_ODBCConnectError As Int16 = 1008
    Public Const ERROR_TransactionFailed As Int16 = 1009
    Public Const ERROR_MandatoryParameterMissing As Int16 = 1010
    Public Const ERROR_ApplicationNotConfigured As Int16 = 1011
    Public Const ERROR_ApplicationInvalidUserID As Int16 = 1012
    Public Const ERROR_UCalcParsingError As Int16 = 1013
    Public Const ERROR_RequestIncomplete As Int16 = 1014
    Public Const ERROR_InvalidProperty As Int16 = 1015
    Public Const ERROR_RequestNumberReadOnly As Int16 = 1016
    Public Const ERROR_ProductActivationFailed As Int16 = 1017
    ''' <summary>
    ''' Has no case in ID_IxletecErrorMessage, so its text is "Unknown Error", the same as for any
    ''' unmapped number.
    ''' </summary>
    Public Const ERROR_UNKNOWN As Int16 = 9999

#Region " API Declarations "
    'API to get setting value when only the key name is known and the section name is unknown
    Private Declare Function API_GetPrivateProfileStringByKeyName Lib "kernel32.dll" Alias "GetPrivateProfileStringA" _
                (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
                ByVal lpReturnedString As Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    'API to retrieve the key names and values for the specified section in an INI file
    Private Declare Function API_GetPrivateProfileSection Lib "kernel32.dll" Alias "GetPrivateProfileSection" _
                (ByVal lpAppName As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, ByVal lpFileName As String) As Int16


    ''' <summary>
    ''' Largest buffer used for INI reads: the size of the unmanaged block in
    ''' ID_PrivateProfileGetSection and the upper bound on the length accepted by
    ''' ID_PrivateProfileGetString.
    ''' </summary>
    Private Const MaxIniBuffer As Integer = 32767
#End Region

#Region " Class level variables (Private) "
    ''' <summary>
    ''' Opened by ID_LoadIxletecINISettings and used by every query here; ID_TerminateApp and
    ''' ID_SearchQueue reopen it when they find it closed and leave it open afterwards.
    ''' </summary>
    Private mvarDatabaseConnection As System.Data.Common.DbConnection

    ''' <summary>
    ''' Set by ID_TerminateApp from the matching ID_APPLICATION row, or to 0 when only the System
    ''' row exists; ID_SearchQueue filters IDV_REQUESTFLOW by this number.
    ''' </summary>
    Private mvarApplicationID As Int16
    Private mvarStatusLocation As String 'Set to the entering/leaving location of the current Application
    ''' <summary>
    ''' True when SOLO_APP is Y in either case, and also whenever the application's own row is
    ''' missing and the System row is used instead.
    ''' </summary>
    Private mvarSoloApp As Boolean
    Private mvarApplication As String
    Private mvarIdentifier As String
    ''' <summary>
    ''' The application name alone, or "Application - Identifier" when an identifier is set; it
    ''' names the INI section for per-application settings and the log file.
    ''' </summary>
    Private mvarSection As String
    ''' <summary>
    ''' Ends with a backslash once ID_LoadIxletecINISettings has run, even when the setting is
    ''' missing, in which case it is just a backslash.
    ''' </summary>
    Private mvarIxletecRoot As String
    ''' <summary>
    ''' Directory where the bootstrap INI is looked for; it can differ from IxletecRoot, which
    ''' CompleteIxletecIniPath and the log use afterwards.
    ''' </summary>
    Private mvarIxletecRootSuggestion As String
    ''' <summary>
    ''' Minutes subtracted from UTC in ID_DateToInsUpdFormat; it already includes the daylight
    ''' adjustment if DST was in effect when settings were loaded.
    ''' </summary>
    Private mvarSystemTimeZoneBias As Int16
    Private mvarAdjustByTimeZone As Boolean
    Private mvarODBCDataSource As String
    Private mvarDatabaseServer As String
    Private mvarSqlDatabaseID As String
    Private mvarSqlUserID As String
    Private mvarSqlUserPassword As String
    ''' <summary>
    ''' Read with Val, so a missing or non-numeric SqlDuplicateErrorNo setting leaves 0 here.
    ''' </summary>
    Private mvarSqlDuplicateErrorNo As Int16
    Private mvarContactName As String
    Private mvarInstitutionName As String
    Private mvarSerialNumber As String
    Private mvarDefaultSupplier As String
    ''' <summary>
    ''' Taken from the fifth character of SerialNumber by an implicit conversion to Int16.
    ''' </summary>
    Private mvarProductCode As Int16
    Private mvarLeadUnlockCode As Int16
    Private mvarLeadUnlockDoc As String
    Private mvarLeadUnlockOCR As String
    Private mvarLeadUnlockPDF As String
    Private mvarCustomerID As Int16
    Private mvarClientFileActive As Boolean
    Private mvarAutoGenerateClient As Boolean
    Private mvarClientEqualsSupplier As Boolean
    Private mvarPhoneFaxEditActive As Boolean
    Private mvarLibraryRegistration As String
    Private mvarPatronRegistration As String
    Private mvarSupplierRegistration As String
    Private mvarQuotaTracking As Boolean
    Private mvarAppLoginUserID As String
    Private mvarAppLoginPassword As String
    Private mvarAppDisplayArea As Int16
    Private mvarUpdateStatus1 As String
    Private mvarUpdateStatus2 As String
    Private mvarUpdateStatus3 As String
    Private mvarWhereClause As String
    Private mvarOrderByClause As String
    ''' <summary>
    ''' Cap on the rows ID_SearchQueue loads; ID_LoadApplicationSettings keeps it between 1 and
    ''' 30000, defaulting to 5000.
    ''' </summary>
    Private mvarMaxResult As Int16
    ''' <summary>
    ''' -1 when no WaitTime is configured, otherwise at most 60; ID_TerminateApp treats 0 and -1 as
    ''' special values.
    ''' </summary>
    Private mvarWaitTime As Int16
    Private mvarEmailRecipient As String
    Private mvarTempDirectory As String
    ''' <summary>
    ''' Only assigned in ID_LoadApplicationSettings, so it stays False until application settings
    ''' are read; most diagnostic log calls depend on it.
    ''' </summary>
    Private mvarDebugMode As Boolean
    Private mvarAppLoginGroup As String
    Private mvarAppLoginLibraryID As Integer
    Private mvarAppLoginAccessAllRequests As Boolean
    Private mvarAppLoginBorrowLendFlag As String
    Private mvarAppLoginCurrentForm As String
    Private mvarAppLoginCurrentFormAdd As Boolean
    Private mvarAppLoginCurrentFormUpdate As Boolean
    Private mvarAppLoginCurrentFormDelete As Boolean
    Private mvarAppLoginParentForm As String
    Private mvarLibraryID As Integer
    Private mvarPatronID As String
    Private mvarUpdateStatus As String
    Private mvarOSisNT As Boolean
    Private mvarQueueRecords As QueueRecords
    ''' <summary>
    ''' True whenever no queue entry is current; New starts it True and ID_SearchQueue resets it
    ''' before each search.
    ''' </summary>
    Private mvarQueueEOF As Boolean
    ''' <summary>
    ''' One-based position of the current entry, 0 when the queue is empty.
    ''' </summary>
    Private mvarQueueRecord As Integer
    ''' <summary>
    ''' A non-zero count makes the RequestNumber setter raise instead of assigning.
    ''' </summary>
    Private mvarQueueCount As Integer
    Private mvarEventID As Int16
    Private mvarQueueType As String
    Private mvarRequestNumber As String
    Private mvarRequestType As String
    Private mvarRequestStatus As String
    Private mvarExceptionCode As String
    Private mvarCheckedOut As Boolean
    Private mvarEventDesc As String
    Private mvarNextEventDesc As String
    ''' <summary>
    ''' Set by the methods that report failure through a False result rather than by raising, such
    ''' as ID_LoadAppSettings, ID_SendMailNotification, activation-key parsing and the licence step
    ''' of New.
    ''' </summary>
    Private mvarLastErrorMessage As String
    Private mvarEvents As Events
    Private mvarFields As Fields
    ''' <summary>
    ''' Gate read by ID_LoadAppSettings; for P_CODE_ILL serials New sets it only after the
    ''' activation key passes and is within its grace period.
    ''' </summary>
    Private mvarIxletecActive As Boolean
    Private mvarIxletecSearchActive As Boolean
    Private mvarIxletecScanningActive As Boolean
    Private mvarIxletecAccessActive As Boolean
    Private mvarIxletecISOILLActive As Boolean
    Private mvarIxletecNCIPActive As Boolean
    Private mvarIxletecOCLCActive As Boolean
    Private mvarIxletecDoclineActive As Boolean
    Private mvarIxletecActiveToDate As Date
    ''' <summary>
    ''' Whole days from today to IxletecActiveToDate; it turns negative once the date has passed.
    ''' </summary>
    Private mvarIxletecActiveDays As Int16
    Private mvarValidAddress As ValidAddress
    Private mvarSpecialCharacters As SpecialCharacters
    Private mvarStopWords As StopWords
    ''' <summary>
    ''' Created in New before any settings are read, because ID_LoadIxletecINISettings writes the
    ''' connection settings into it.
    ''' </summary>
    Private mvarDB As DB
#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the instance created in New, so it is never Nothing on a constructed object.
    ''' </summary>
    Public ReadOnly Property DB As DB
        Get
            DB = mvarDB
        End Get
    End Property

    '''<summary>
    ''' Open Database Connection.
    ''' Created for use in tandem with the Property DB 
    ''' To avoid Statement error.
    ''' DBMgr.DB.CreateCommand("").Connection = DatabaseConnection 
    ''' </summary>
    Public ReadOnly Property DatabaseConnection As DbConnection
        Get
            DatabaseConnection = mvarDatabaseConnection
        End Get
    End Property

    Public ReadOnly Property ApplicationID As Int16
        Get
            ApplicationID = mvarApplicationID
        End Get
    End Property

    Public Property StatusLocation As String
        Get
            StatusLocation = mvarStatusLocation
        End Get
        Set(ByVal Value As String)
            mvarStatusLocation = Value
        End Set
    End Property

    Public ReadOnly Property SoloApp() As Boolean
        Get
            SoloApp = mvarSoloApp
        End Get
    End Property

    ''' <summary>
    ''' Setting either Application or Identifier rebuilds Section from both, so the order of the two
    ''' assignments does not matter; Batch and Night give "Batch - Night", and an empty identifier
    ''' gives just "Batch".
    ''' </summary>
    Public Property Application() As String
        Get
            Application = mvarApplication
        End Get
        Set(ByVal Value As String)
            mvarApplication = Trim(Value)
            If mvarIdentifier = "" Then
                mvarSection = mvarApplication
            Else
                mvarSection = mvarApplication & " - " & mvarIdentifier
            End If
        End Set
    End Property

    ''' <summary>
    ''' Trimmed like Application, so an identifier of only spaces counts as empty and leaves Section
    ''' equal to the application name.
    ''' </summary>
    Public Property Identifier() As String
        Get
            Identifier = mvarIdentifier
        End Get
        Set(ByVal Value As String)
            mvarIdentifier = Trim(Value)
            If mvarIdentifier = "" Then
                mvarSection = mvarApplication
            Else
                mvarSection = mvarApplication & " - " & mvarIdentifier
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only; it changes only through Application, Identifier or ID_LoadAppSettings, which all
    ''' rebuild it the same way.
    ''' </summary>
    Public ReadOnly Property Section() As String
        Get
            Section = mvarSection
        End Get
    End Property

    ''' <summary>
    ''' Built from IxletecRoot, not from the suggested start directory, so after loading it can
    ''' point at a different INI file from the one construction read.
    ''' </summary>
    Public ReadOnly Property CompleteIxletecIniPath As String
        Get
            CompleteIxletecIniPath = IO.Path.Combine(IxletecRoot, "Ixletec.INI")
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the value as given and does not add the trailing backslash the loader
    ''' adds; Path.Combine copes either way.
    ''' </summary>
    Public Property IxletecRoot() As String
        Get
            IxletecRoot = mvarIxletecRoot
        End Get
        Set(ByVal Value As String)
            mvarIxletecRoot = Value
        End Set
    End Property

    Public ReadOnly Property SystemTimeZoneBias() As Int16
        Get
            SystemTimeZoneBias = mvarSystemTimeZoneBias
        End Get
    End Property
    Public ReadOnly Property AdjustByTimeZone() As Boolean
        Get
            AdjustByTimeZone = mvarAdjustByTimeZone
        End Get
    End Property
    Public ReadOnly Property OdbcDataSource() As String
        Get
            OdbcDataSource = mvarODBCDataSource
        End Get
    End Property
    Public ReadOnly Property DatabaseServer() As String
        Get
            DatabaseServer = mvarDatabaseServer
        End Get
    End Property
    Public ReadOnly Property SqlDatabaseID() As String
        Get
            SqlDatabaseID = mvarSqlDatabaseID
        End Get
    End Property
    Public ReadOnly Property SqlUserID() As String
        Get
            SqlUserID = mvarSqlUserID
        End Get
    End Property
    Public ReadOnly Property SqlUserPassword() As String
        Get
            SqlUserPassword = mvarSqlUserPassword
        End Get
    End Property
    Public ReadOnly Property SqlDuplicateErrorNo() As Int16
        Get
            SqlDuplicateErrorNo = mvarSqlDuplicateErrorNo
        End Get
    End Property
    Public ReadOnly Property ContactName() As String
        Get
            ContactName = mvarContactName
        End Get
    End Property
    Public ReadOnly Property InstitutionName() As String
        Get
            InstitutionName = mvarInstitutionName
        End Get
    End Property
    Public ReadOnly Property SerialNumber() As String
        Get
            SerialNumber = mvarSerialNumber
        End Get
    End Property

    Public Property DefaultSupplier() As String
        Get
            DefaultSupplier = mvarDefaultSupplier
        End Get
        Set(ByVal Value As String)
            mvarDefaultSupplier = Value
        End Set
    End Property

    ''' <summary>
    ''' Returned as text although stored as Int16; P_CODE_ comparisons inside the class use the
    ''' stored number.
    ''' </summary>
    Public ReadOnly Property ProductCode() As String
        Get
            ProductCode = CStr(mvarProductCode)
        End Get
    End Property
    Public ReadOnly Property LeadUnlockCode() As String
        Get
            LeadUnlockCode = CStr(mvarLeadUnlockCode)
        End Get
    End Property
    Public ReadOnly Property LeadUnlockDoc() As String
        Get
            LeadUnlockDoc = mvarLeadUnlockDoc
        End Get
    End Property
    Public ReadOnly Property LeadUnlockOCR() As String
        Get
            LeadUnlockOCR = mvarLeadUnlockOCR
        End Get
    End Property
    Public ReadOnly Property LeadUnlockPDF() As String
        Get
            LeadUnlockPDF = mvarLeadUnlockPDF
        End Get
    End Property
    Public Property CustomerID() As Int16
        Get
            CustomerID = mvarCustomerID
        End Get
        Set(ByVal Value As Int16)
            mvarCustomerID = Value
        End Set
    End Property
    Public ReadOnly Property ClientFileActive() As Boolean
        Get
            ClientFileActive = mvarClientFileActive
        End Get
    End Property
    Public ReadOnly Property AutoGenerateClient() As Boolean
        Get
            AutoGenerateClient = mvarAutoGenerateClient
        End Get
    End Property
    Public ReadOnly Property ClientEqualsSupplier() As Boolean
        Get
            ClientEqualsSupplier = mvarClientEqualsSupplier
        End Get
    End Property
    Public ReadOnly Property PhoneFaxEditActive() As Boolean
        Get
            PhoneFaxEditActive = mvarPhoneFaxEditActive
        End Get
    End Property
    Public ReadOnly Property LibraryRegistration() As String
        Get
            LibraryRegistration = mvarLibraryRegistration
        End Get
    End Property
    Public ReadOnly Property PatronRegistration() As String
        Get
            PatronRegistration = mvarPatronRegistration
        End Get
    End Property
    Public ReadOnly Property SupplierRegistration() As String
        Get
            SupplierRegistration = mvarSupplierRegistration
        End Get
    End Property
    Public ReadOnly Property QuotaTracking() As Boolean
        Get
            QuotaTracking = mvarQuotaTracking
        End Get
    End Property
    ''' <summary>
    ''' ID_LoadApplicationSettings reads the user and password from the INI only while this is
    ''' empty, so assigning it first overrides both INI values.
    ''' </summary>
    Public Property AppLoginUserID() As String
        Get
            AppLoginUserID = mvarAppLoginUserID
        End Get
        Set(ByVal Value As String)
            mvarAppLoginUserID = Value
        End Set
    End Property
    Public Property AppLoginPassword() As String
        Get
            AppLoginPassword = mvarAppLoginPassword
        End Get
        Set(ByVal Value As String)
            mvarAppLoginPassword = Value
        End Set
    End Property
    Public ReadOnly Property AppDisplayArea() As Int16
        Get
            AppDisplayArea = mvarAppDisplayArea
        End Get
    End Property
    Public ReadOnly Property UpdateStatus1() As String
        Get
            UpdateStatus1 = mvarUpdateStatus1
        End Get
    End Property
    Public ReadOnly Property UpdateStatus2() As String
        Get
            UpdateStatus2 = mvarUpdateStatus2
        End Get
    End Property
    Public ReadOnly Property UpdateStatus3() As String
        Get
            UpdateStatus3 = mvarUpdateStatus3
        End Get
    End Property
    Public Property WhereClause() As String
        Get
            WhereClause = mvarWhereClause
        End Get
        Set(ByVal Value As String)
            mvarWhereClause = Value
        End Set
    End Property
    Public Property OrderByClause() As String
        Get
            OrderByClause = mvarOrderByClause
        End Get
        Set(ByVal Value As String)
            mvarOrderByClause = Value
        End Set
    End Property
    Public ReadOnly Property MaxResult() As Int16
        Get
            MaxResult = mvarMaxResult
        End Get
    End Property
    Public ReadOnly Property WaitTime() As Int16
        Get
            WaitTime = mvarWaitTime
        End Get
    End Property

    Public ReadOnly Property EmailRecipient() As String
        Get
            EmailRecipient = mvarEmailRecipient
        End Get
    End Property

    Public ReadOnly Property TempDirectory() As String
        Get
            TempDirectory = mvarTempDirectory
        End Get
    End Property

    Public ReadOnly Property DebugMode As Boolean
        Get
            DebugMode = mvarDebugMode
        End Get
    End Property

    Public ReadOnly Property AppLoginGroup() As String
        Get
            AppLoginGroup = mvarAppLoginGroup
        End Get
    End Property
    Public ReadOnly Property AppLoginLibraryID() As Integer
        Get
            AppLoginLibraryID = mvarAppLoginLibraryID
        End Get
    End Property
    Public ReadOnly Property AppLoginAccessAllRequests() As Boolean
        Get
            AppLoginAccessAllRequests = mvarAppLoginAccessAllRequests
        End Get
    End Property
    Public ReadOnly Property AppLoginBorrowLendFlag() As String
        Get
            AppLoginBorrowLendFlag = mvarAppLoginBorrowLendFlag
        End Get
    End Property
    Public Property AppLoginCurrentForm() As String
        Get
            AppLoginCurrentForm = mvarAppLoginCurrentForm
        End Get
        Set(ByVal Value As String)
            mvarAppLoginCurrentForm = Value
        End Set
    End Property
    Public ReadOnly Property AppLoginCurrentFormAdd() As Boolean
        Get
            AppLoginCurrentFormAdd = mvarAppLoginCurrentFormAdd
        End Get
    End Property
    Public ReadOnly Property AppLoginCurrentFormUpdate() As Boolean
        Get
            AppLoginCurrentFormUpdate = mvarAppLoginCurrentFormUpdate
        End Get
    End Property
    Public ReadOnly Property AppLoginCurrentFormDelete() As Boolean
        Get
            AppLoginCurrentFormDelete = mvarAppLoginCurrentFormDelete
        End Get
    End Property
    Public Property AppLoginParentForm() As String
        Get
            AppLoginParentForm = mvarAppLoginParentForm
        End Get
        Set(ByVal Value As String)
            mvarAppLoginParentForm = Value
        End Set
    End Property
    Public Property LibraryID() As Integer
        Get
            LibraryID = mvarLibraryID
        End Get
        Set(ByVal Value As Integer)
            mvarLibraryID = Value
        End Set
    End Property
    Public Property PatronID() As String
        Get
            PatronID = mvarPatronID
        End Get
        Set(ByVal Value As String)
            mvarPatronID = Value
        End Set
    End Property
    Public Property UpdateStatus() As String
        Get
            UpdateStatus = mvarUpdateStatus
        End Get
        Set(ByVal Value As String)
            mvarUpdateStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' True for NT-family platforms and for any platform other than Win32Windows.
    ''' </summary>
    Public ReadOnly Property OSisNT() As Boolean
        Get
            OSisNT = mvarOSisNT
        End Get
    End Property
    ''' <summary>
    ''' Creates an empty collection on first read if no search has run; each ID_SearchQueue call
    ''' replaces it with a new instance.
    ''' </summary>
    Public ReadOnly Property QueueRecords() As QueueRecords
        Get
            If mvarQueueRecords Is Nothing Then
                mvarQueueRecords = New QueueRecords
            End If
            QueueRecords = mvarQueueRecords
        End Get
    End Property
    Public ReadOnly Property QueueEOF() As Boolean
        Get
            QueueEOF = mvarQueueEOF
        End Get
    End Property
    ''' <summary>
    ''' Assigning a position only stores the number; the request properties keep the values
    ''' ID_SearchQueue copied from the first entry.
    ''' </summary>
    Public Property QueueRecord() As Integer
        Get
            QueueRecord = mvarQueueRecord
        End Get
        Set(ByVal Value As Integer)
            mvarQueueRecord = Value
        End Set
    End Property
    Public ReadOnly Property QueueCount() As Integer
        Get
            QueueCount = mvarQueueCount
        End Get
    End Property
    ''' <summary>
    ''' Widens the stored Int16 to Integer.
    ''' </summary>
    Public ReadOnly Property EventID() As Integer
        Get
            EventID = mvarEventID
        End Get
    End Property
    Public ReadOnly Property QueueType() As String
        Get
            QueueType = mvarQueueType
        End Get
    End Property
    ''' <summary>
    ''' Assignable only while QueueCount is 0; during a loaded queue the setter raises
    ''' ERROR_RequestNumberReadOnly and the value is unchanged.
    ''' </summary>
    Public Property RequestNumber() As String
        Get
            RequestNumber = mvarRequestNumber
        End Get
        Set(ByVal Value As String)
            If mvarQueueCount = 0 Then
                mvarRequestNumber = Value
            Else
                Err.Raise(vbObjectError + ERROR_RequestNumberReadOnly, "RequestFlow Class (Let RequestNumber)", ID_IxletecErrorMessage(ERROR_RequestNumberReadOnly))
            End If
        End Set
    End Property
    Public ReadOnly Property RequestType() As String
        Get
            RequestType = mvarRequestType
        End Get
    End Property
    Public ReadOnly Property RequestStatus() As String
        Get
            RequestStatus = mvarRequestStatus
        End Get
    End Property
    Public ReadOnly Property ExceptionCode() As String
        Get
            ExceptionCode = mvarExceptionCode
        End Get
    End Property
    Public ReadOnly Property CheckedOut() As Boolean
        Get
            CheckedOut = mvarCheckedOut
        End Get
    End Property
    Public ReadOnly Property EventDesc() As String
        Get
            EventDesc = mvarEventDesc
        End Get
    End Property
    Public ReadOnly Property NextEventDesc() As String
        Get
            NextEventDesc = mvarNextEventDesc
        End Get
    End Property
    Public ReadOnly Property LastErrorMessage() As String
        Get
            LastErrorMessage = mvarLastErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' New fills this from ID_EVENT; an empty Events is created here only when no load has stored
    ''' one.
    ''' </summary>
    Public ReadOnly Property Events() As Events
        Get
            If mvarEvents Is Nothing Then
                mvarEvents = New Events
            End If
            Events = mvarEvents
        End Get
    End Property
    Public ReadOnly Property Fields() As Fields
        Get
            If mvarFields Is Nothing Then
                mvarFields = New Fields
            End If
            Fields = mvarFields
        End Get
    End Property
    Public ReadOnly Property IxletecActive() As Boolean
        Get
            IxletecActive = mvarIxletecActive
        End Get
    End Property

    Public ReadOnly Property IxletecSearchActive() As Boolean
        Get
            IxletecSearchActive = mvarIxletecSearchActive
        End Get
    End Property

    Public ReadOnly Property IxletecScanningActive() As Boolean
        Get
            IxletecScanningActive = mvarIxletecScanningActive
        End Get
    End Property

    Public ReadOnly Property IxletecAccessActive() As Boolean
        Get
            IxletecAccessActive = mvarIxletecAccessActive
        End Get
    End Property

    Public ReadOnly Property IxletecISOILLActive() As Boolean
        Get
            IxletecISOILLActive = mvarIxletecISOILLActive
        End Get
    End Property

    Public ReadOnly Property IxletecNCIPActive() As Boolean
        Get
            IxletecNCIPActive = mvarIxletecNCIPActive
        End Get
    End Property

    Public ReadOnly Property IxletecDoclineActive() As Boolean
        Get
            IxletecDoclineActive = mvarIxletecDoclineActive
        End Get
    End Property

    Public ReadOnly Property IxletecOCLCActive() As Boolean
        Get
            IxletecOCLCActive = mvarIxletecOCLCActive
        End Get
    End Property

    Public ReadOnly Property IxletecActiveToDate() As Date
        Get
            IxletecActiveToDate = mvarIxletecActiveToDate
        End Get
    End Property
    Public ReadOnly Property IxletecActiveDays() As Int16
        Get
            IxletecActiveDays = mvarIxletecActiveDays
        End Get
    End Property
    Public ReadOnly Property ValidAddress() As ValidAddress
        Get
            If mvarValidAddress Is Nothing Then mvarValidAddress = New ValidAddress
            ValidAddress = mvarValidAddress

        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing is allowed: the next read then creates a fresh empty instance, and
    ''' StopWords behaves the same way.
    ''' </summary>
    Public Property SpecialCharacters() As SpecialCharacters
        Get
            If mvarSpecialCharacters Is Nothing Then
                mvarSpecialCharacters = New SpecialCharacters
            End If
            SpecialCharacters = mvarSpecialCharacters
        End Get
        Set(ByVal Value As SpecialCharacters)
            mvarSpecialCharacters = Value
        End Set
    End Property
    Public Property StopWords() As StopWords
        Get
            If mvarStopWords Is Nothing Then
                mvarStopWords = New StopWords
            End If
            StopWords = mvarStopWords
        End Get
        Set(ByVal Value As StopWords)
            mvarStopWords = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Shared by every instance; both audit methods build it when it is Nothing and clear it in
    ''' their Finally blocks, so each call runs a freshly built command.
    ''' </summary>
    Private Shared insAuditCmd As DbCommand = Nothing
    Public Sub CheckForExpiredRequests()

    End Sub

    ''' <summary>
    ''' Binds this object to an application and optional identifier, reads that section's settings
    ''' and validates the login; returns False without raising when the product is inactive or the
    ''' application's status is OUT. Errors raised inside ID_TerminateApp, such as an unknown user,
    ''' still propagate.
    ''' </summary>
    Public Function ID_LoadAppSettings(ByVal vsApplication As String, Optional ByRef vsIdentifier As String = "", Optional ByRef vsAppLoginUserID As String = "", Optional ByRef vsAppLoginPassword As String = "") As Boolean
        ID_LoadAppSettings = True

        mvarApplication = Trim(vsApplication)
        mvarIdentifier = Trim(vsIdentifier)
        If mvarIdentifier = "" Then 'Only collection by Application
            mvarSection = mvarApplication
        Else
            mvarSection = mvarApplication & " - " & mvarIdentifier
        End If

        ' A user ID passed in takes precedence over the INI; a blank password then defaults to the
        ' user ID, so passing clerk alone checks the pair clerk/clerk.
        If Trim(vsAppLoginUserID) <> "" Then 'Only Used for ID_Batch Application.
            mvarAppLoginUserID = Trim(vsAppLoginUserID)
            mvarAppLoginPassword = Trim(vsAppLoginPassword)
            If mvarAppLoginPassword = "" Then
                mvarAppLoginPassword = mvarAppLoginUserID
            End If
        End If

        ' Must run after the section is set, because it reads its keys from mvarSection and may
        ' fill the login pair from that section.
        ID_LoadApplicationSettings()

        ' IxletecActive was decided in New; when it is False the login check is skipped and
        ' mvarLastErrorMessage keeps whatever construction put there.
        If Not mvarIxletecActive Then
            ID_LoadAppSettings = False
        Else
            ' Passing -1 makes ID_TerminateApp validate the application row and user but return
            ' before the ONCE handling, so only a LOGIN_STATUS of OUT yields True here.
            If ID_TerminateApp(-1) Then 'The application has ended
                ID_LoadAppSettings = False
                mvarLastErrorMessage = "Attempting to run when system is inactive."
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads the per-application keys from the INI section named by mvarSection, clamping numeric
    ''' values to their allowed ranges; missing keys fall back to the defaults below instead of
    ''' failing.
    ''' </summary>
    Public Sub ID_LoadApplicationSettings()
        Dim lsIniPathAndFilename As String
        Dim oFileInfo As IO.FileInfo
        Dim lsValueString As String
        Dim lvWork2 As String = ""
        Dim lvProcedure As String = "ID_LoadApplicationSettings"

        lsIniPathAndFilename = CompleteIxletecIniPath
        oFileInfo = New IO.FileInfo(lsIniPathAndFilename)
        ' This INI is the one under IxletecRoot; its absence is logged and raised as
        ' ERROR_IxletecINIAccessError with the path checked in the message.
        If Not oFileInfo.Exists Then
            Dim lvErrorNumber As Int16
            lvErrorNumber = ERROR_IxletecINIAccessError
            ID_WriteLogEntry(lvProcedure, "", "L")
            Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "Looking in directory: " & lsIniPathAndFilename))
            Exit Sub
        End If

        ' Skipped when a user was already supplied, in which case neither INI value is read;
        ' otherwise user and password each default to SYSTEM independently.
        If mvarAppLoginUserID = "" Then
            mvarAppLoginUserID = ID_PrivateProfileGetString(mvarSection, "AppLoginUserID", lsIniPathAndFilename)
            If mvarAppLoginUserID = "" Then
                mvarAppLoginUserID = "SYSTEM"
            End If
            mvarAppLoginPassword = ID_PrivateProfileGetString(mvarSection, "AppLoginPassword", lsIniPathAndFilename)
            If mvarAppLoginPassword = "" Then
                mvarAppLoginPassword = "SYSTEM"
            End If
        End If

        ' Val stops at the first non-numeric character, so "3x" gives 3; any value other than 0 to
        ' 4 or 9 becomes 0.
        mvarAppDisplayArea = Val(ID_PrivateProfileGetString(mvarSection, "AppDisplayArea", lsIniPathAndFilename))
        Select Case mvarAppDisplayArea
            Case 0, 1, 2, 3, 4, 9
                'Okay
            Case Else
                mvarAppDisplayArea = 0
        End Select

        mvarUpdateStatus1 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus1", lsIniPathAndFilename)
        ' Keeps at most the first 20 characters and then trims, so a padded value can end up
        ' shorter than 20.
        mvarUpdateStatus1 = Trim(Left(mvarUpdateStatus1, 20))
        mvarUpdateStatus2 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus2", lsIniPathAndFilename)
        mvarUpdateStatus2 = Trim(Left(mvarUpdateStatus2, 20))
        mvarUpdateStatus3 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus3", lsIniPathAndFilename)
        mvarUpdateStatus3 = Trim(Left(mvarUpdateStatus3, 20))

        ' Used verbatim by ID_SearchQueue, the WHERE text inside an AND (...) group and the ORDER
        ' BY text after ORDER BY.
        mvarWhereClause = ID_PrivateProfileGetString(mvarSection, "WhereClause", lsIniPathAndFilename)
        mvarOrderByClause = ID_PrivateProfileGetString(mvarSection, "OrderByClause", lsIniPathAndFilename)
        ' Zero, negative or over 30000 falls back to 5000, and a missing key gives Val("") = 0 and
        ' so 5000 too; a number too large for Int16 fails on the assignment itself.
        mvarMaxResult = Val(ID_PrivateProfileGetString(mvarSection, "MaxResult", lsIniPathAndFilename))
        If mvarMaxResult < 1 Or mvarMaxResult > 30000 Then
            mvarMaxResult = 5000
        End If

        lsValueString = ID_PrivateProfileGetString(mvarSection, "WaitTime", lsIniPathAndFilename)
        ' Empty means no wait time (-1); otherwise 90 becomes 60 and -5 becomes -1, while 0 is
        ' kept and makes ID_TerminateApp return at once.
        If lsValueString = "" Then
            mvarWaitTime = -1 'No Wait TIme specified.
        Else
            mvarWaitTime = Val(lsValueString)

            If mvarWaitTime > 60 Then
                mvarWaitTime = 60 'Max wait time is 60 seconds.
            ElseIf mvarWaitTime < -1 Then
                mvarWaitTime = -1
            End If
        End If

        mvarEmailRecipient = ID_PrivateProfileGetString(mvarSection, "EmailRecipient", lsIniPathAndFilename)
        mvarTempDirectory = ID_PrivateProfileGetString(mvarSection, "TempDirectory", lsIniPathAndFilename)
        ' Defaults to a temp folder under IxletecRoot; both branches leave a trailing backslash.
        If mvarTempDirectory = "" Then
            mvarTempDirectory = IO.Path.Combine(mvarIxletecRoot, "temp") & "\"
        Else
            If Right(mvarTempDirectory, 1) <> "\" Then
                mvarTempDirectory = mvarTempDirectory & "\"
            End If
        End If

        ' Only an exact uppercase Y turns debug logging on; y, Yes or any other text leaves it
        ' off.
        lsValueString = ID_PrivateProfileGetString(mvarSection, "DebugMode", lsIniPathAndFilename)
        mvarDebugMode = False
        If lsValueString = "Y" Then
            mvarDebugMode = True
        End If

    End Sub

    ''' <summary>
    ''' Returns defaultVal when the key is missing, empty or not a whole number, logging only the
    ''' unparsable case: "abc" is logged and gives defaultVal, while "12" gives 12.
    ''' </summary>
    Public Function ID_PrivateProfileGetInt(vsSection As String, vsSetting As String, vsFileName As String, Optional defaultVal As Integer = 0) As Integer
        Dim lvProcedure As String = "ID_PrivateProfileGetInt"
        Dim lvReturn As Integer
        Dim lvFullFilePath As String

        lvFullFilePath = IO.Path.GetFullPath(vsFileName)
        ' From here lvFullFilePath holds the raw setting text, not a path.
        lvFullFilePath = ID_PrivateProfileGetString(vsSection, vsSetting, vsFileName)
        ' If the "value" is the empty string ("") or otherwise
        ' cannot be parsed into an Integer, return the default value for this setting 
        If String.IsNullOrEmpty(lvFullFilePath) Then
            Return defaultVal
        End If
        If Not Integer.TryParse(lvFullFilePath, lvReturn) Then
            ID_WriteLogEntry(lvProcedure, String.Format("[{0}]: {1}={2} could not be parsed to an Integer", vsSection, vsSetting, lvFullFilePath), "L")
            Return defaultVal
        End If
        Return lvReturn
    End Function

    ''' <summary>
    ''' Reads one INI value through the ANSI profile API and returns it trimmed, or an empty string
    ''' when the key is missing or after logging a runtime error. viKeyLength is ByRef, so an
    ''' out-of-range length reset to 256 is also written back to the caller's variable.
    ''' </summary>
    Public Function ID_PrivateProfileGetString(ByVal vsSection As String, ByVal vsSetting As String, ByVal vsFileName As String, Optional ByRef viKeyLength As Int16 = 256) As String
        On Error GoTo ID_PrivateProfileGetStringErr
        Dim lvProcedure As String = "ID_PrivateProfileGetString"
        Dim lvReturnString As New Text.StringBuilder(1024)
        Dim lvReturnCount As Integer

        ID_PrivateProfileGetString = ""
        ' Lengths below 3 fall back to 256; the API is given one less than the length, so the
        ' default allows 255 characters.
        If viKeyLength < 3 Or viKeyLength > MaxIniBuffer Then
            viKeyLength = 256
        End If

        ' The empty default makes a missing key look the same as an empty one; the returned
        ' character count is not used.
        lvReturnCount = API_GetPrivateProfileStringByKeyName(vsSection, vsSetting, _
                "", lvReturnString, viKeyLength - 1, vsFileName)

        ID_PrivateProfileGetString = Trim(lvReturnString.ToString)
        Exit Function

' Reached only on a runtime error; the result is still the empty string assigned at the start.
ID_PrivateProfileGetStringErr:
        ID_WriteLogEntry(lvProcedure, "Error: " & Err.Number & " - " & Err.Description, "L")
    End Function

    ''' <summary>
    ''' Returns every key=value pair of one INI section as a NameValueCollection, or Nothing when
    ''' the file is missing, the section is absent or empty, or an error occurs.
    ''' </summary>
    Public Function ID_PrivateProfileGetSection(ByVal vsFileName As String, ByVal vsSection As String) As Collections.Specialized.NameValueCollection
        On Error GoTo ID_PrivateProfileGetSectionErr
        Dim lvBuffer As New Text.StringBuilder(MaxIniBuffer)
        Dim lvProcedure As String, lvValue As String, lvKey As String
        Dim lvReturnSize As Integer, lvPtr As IntPtr, lvIdx As Integer
        Dim lvPairs As Collections.Specialized.NameValueCollection
        Dim lvPair As String

        lvPairs = New Collections.Specialized.NameValueCollection
        lvProcedure = "ID_PrivateProfileGetString"

        If Not System.IO.File.Exists(vsFileName) Then Return Nothing

        ' Unmanaged block of MaxIniBuffer bytes; the normal path releases it with FreeHGlobal
        ' after parsing.
        lvPtr = Runtime.InteropServices.Marshal.AllocHGlobal(MaxIniBuffer)
        lvReturnSize = API_GetPrivateProfileSection(vsSection, lvPtr, MaxIniBuffer, vsFileName)

        ' The API fills the block with null-separated pairs and returns how many characters it
        ' copied.
        If lvReturnSize > 0 Then ' Success
            For lvIdx = 0 To lvReturnSize - 1
                ' Each byte is widened straight to a char, so only single-byte text comes through
                ' unchanged.
                lvBuffer.Append(Convert.ToChar(Runtime.InteropServices.Marshal.ReadByte(lvPtr, lvIdx)))
            Next
            ' Drops the null that ends the last pair, so it is not left attached to the final
            ' value after the split.
            lvBuffer.Remove(lvBuffer.Length - 1, 1) ' Remove trailing null from returned value

            'Split the name-value pairs using the null char and store them in a list
            For Each lvPair In lvBuffer.ToString.Split(Convert.ToChar(0))

                ' Splits at the first equals sign only: "Key=a=b" gives key Key and value a=b, and
                ' entries without an equals sign are skipped.
                lvIdx = lvPair.IndexOf("=") ' Find the first equal sign in the name-value pair
                If lvIdx > -1 Then
                    lvKey = lvPair.Substring(0, lvIdx)
                    lvValue = lvPair.Substring(lvIdx + 1)
                    ' A repeated key adds a second value under the same name, which
                    ' NameValueCollection then returns comma-joined.
                    lvPairs.Add(lvKey, lvValue) ' Add to the dictionary
                End If
            Next
        Else
            ' An absent or empty section gives the caller Nothing, not an empty collection.
            lvPairs = Nothing
        End If

        Runtime.InteropServices.Marshal.FreeHGlobal(lvPtr)

        Return lvPairs

ID_PrivateProfileGetSectionErr:
        ID_WriteLogEntry(lvProcedure, "Error: " & Err.Number & " - " & Err.Description, "L")
        Return Nothing

    End Function

    ''' <summary>
    ''' Looks up this application's ID_APPLICATION row, or the System row when it has none, then
    ''' validates the login user and password and decides whether the application must stop. Besides
    ''' the result it sets mvarApplicationID and mvarSoloApp and may rewrite a ONCE status in the
    ''' table. Query failures and configuration or user problems are raised, not returned.
    ''' </summary>
    Public Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean
        'Returns False if Application is allowed to run. (No Kill file exists in IxletecRoot Directory)
        'Returns True if Application is NOT allowed to run. (A Kill file exists in the IxletecRoot Directory)

        Dim lvProcedure As String = "ID_TerminateApp"
        Dim lvLoginStatus As String
        Dim lvSQLOperator As String
        Dim lvSoloApp As String
        Dim rsCommand As DbCommand
        Dim rsDataReader As DbDataReader
        Dim lvSafeStatement As String

        Dim lvErrorNumber As Integer = 0
        Dim lvStatementName As String

        ' Starts True, so every early Exit Function below reports that the application must stop
        ' unless the result was set first.
        ID_TerminateApp = True

        ' A missing or non-Int32 argument takes mvarWaitTime, so even a Short 5 is replaced;
        ' vvWaitTime is ByRef, so the caller's variable receives that value.
        If IsNothing(vvWaitTime) Or Not TypeOf (vvWaitTime) Is Int32 Then
            vvWaitTime = mvarWaitTime
        End If

        ' A wait time of 0 returns True without touching the database, so ApplicationID and
        ' SoloApp keep their previous values.
        If CInt(vvWaitTime) = 0 Then
            'Do not look for a kill file. This is called from the calling app to check for the kill file.
            Exit Function
        End If
        If mvarDatabaseConnection.State = ConnectionState.Closed Then
            mvarDatabaseConnection.Open()
        End If
        lvLoginStatus = ""

        ' An empty identifier must match a NULL column, which = '' would not do; otherwise the
        ' identifier is embedded with each single quote doubled.
        If mvarIdentifier = "" Then
            lvSQLOperator = " IS NULL"
        Else
            lvSQLOperator = " = '" & Replace(mvarIdentifier, "'", "''") & "'"
        End If

        rsCommand = mvarDB.CreateCommand(CommandType.Text, "")
        With rsCommand
            ' mvarDB.DBPath is the prefix prepared in ID_LoadIxletecINISettings, ending in a
            ' period for brands other than Access.
            .CommandText = "SELECT  APPLICATION_ID, LOGIN_STATUS, SOLO_APP " &
                  "FROM    " & mvarDB.DBPath & "ID_APPLICATION " &
                  "WHERE   APPLICATION = '" & Replace(mvarApplication, "'", "''") & "' " &
                  "AND     IDENTIFIER " & lvSQLOperator

            Try
                rsDataReader = rsCommand.ExecuteReader()
            Catch ex As Exception
                ' Any failure running the query is raised with number -1 and the full statement in
                ' the description, and logged first in debug mode.
                lvStatementName = "Error in TerminateApp Section 3: " & ex.Message
                lvErrorNumber = -1
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = ex.Message
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText, "L")
                Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText)
                Exit Function
            End Try

            If rsDataReader.Read Then
                ' GetInt32 and GetString need a non-null value of that type, so a NULL
                ' APPLICATION_ID or LOGIN_STATUS throws here instead of reading as empty.
                mvarApplicationID = rsDataReader.GetInt32(rsDataReader.GetOrdinal("APPLICATION_ID"))
                lvLoginStatus = rsDataReader.GetString(rsDataReader.GetOrdinal("LOGIN_STATUS"))
                ' A NULL SOLO_APP comes back from ID2_AssignField as an empty string or 0, both of
                ' which count as not solo.
                lvSoloApp = ID2_AssignField(rsDataReader, "SOLO_APP", False)

            Else
                ' No row for this application and identifier: fall back to the System row, with
                ' ApplicationID 0 and SoloApp forced to Y.
                mvarApplicationID = 0
                lvSoloApp = "Y"
                rsDataReader.Close()
                ' Resetting the operator also changes the WHERE clause of the later ONCE update,
                ' which then targets this application's name with a NULL identifier.
                lvSQLOperator = " IS NULL"
                rsCommand.CommandText = "SELECT  APPLICATION_ID, LOGIN_STATUS, SOLO_APP " &
                        "FROM    " & mvarDB.DBPath & "ID_APPLICATION " &
                        "WHERE   APPLICATION = 'System' " &
                        "AND     IDENTIFIER " & lvSQLOperator
                lvStatementName = "***** SQL error on ID_APPLICATION (Select for System Setting) *****"
                lvErrorNumber = 0
                Try
                    rsDataReader = rsCommand.ExecuteReader()
                Catch ex As Exception
                    lvErrorNumber = -1
                    lvProcedure = lvProcedure & " - " & lvStatementName
                    lvStatementName = ex.Message
                    If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText, "L")
                    Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText)
                    Exit Function
                End Try

                ' Only LOGIN_STATUS is taken from the System row; its APPLICATION_ID and SOLO_APP
                ' are not read.
                If rsDataReader.Read Then
                    lvLoginStatus = rsDataReader.GetString(rsDataReader.GetOrdinal("LOGIN_STATUS"))
                Else
                    'Application Not Configured
                    rsDataReader.Close()
                    ' no need to close a connection since we've not opened one explicitly and the connection is owned by the class-level variable
                    lvErrorNumber = ERROR_ApplicationNotConfigured
                    If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, vbNewLine & _
                            "Database Statement: " & rsCommand.CommandText), "L")
                    ' Neither the application row nor the System row exists, so
                    ' ERROR_ApplicationNotConfigured is raised with the statement appended.
                    Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, vbNewLine & _
                            "Database Statement: " & rsCommand.CommandText))
                    Exit Function
                End If
            End If

            Try
                rsDataReader.Close()
            Catch ex As Exception
                lvStatementName = ex.Message
                lvErrorNumber = -1
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = ex.Message
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName, "L")
                Err.Raise(lvErrorNumber, lvProcedure, lvStatementName)
                Exit Function
            End Try

            ' UCase makes y and Y equivalent.
            If UCase(lvSoloApp) = "Y" Then
                mvarSoloApp = True
            Else
                mvarSoloApp = False
            End If

            ' OUT stops the application before any user check takes place.
            If lvLoginStatus = "OUT" Then
                ID_TerminateApp = True 'Kill it
                Exit Function
            End If

            ' ID_LoadApplicationSettings fills an empty user with SYSTEM, so this fires when
            ' ID_TerminateApp runs before application settings are loaded or after AppLoginUserID
            ' has been cleared.
            If mvarAppLoginUserID = "" Then
                lvErrorNumber = ERROR_ApplicationInvalidUserID
                If mvarDebugMode Then
                    ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "User ID: The User ID is missing."), "L")
                End If
                Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "The User ID is missing."))
                Exit Function
            End If

            ' User and password are embedded as literals with each single quote doubled.
            .CommandText = "SELECT   ACCESS_USER, ACCESS_PASS " &
                          "FROM " & mvarDB.DBPath & "ID_ACCESS_USER " &
                          "WHERE    ACCESS_USER = '" & Replace(mvarAppLoginUserID, "'", "''") & "' " &
                          "AND      ACCESS_PASS = '" & Replace(mvarAppLoginPassword, "'", "''") & "' "
            lvStatementName = "***** SQL error on ID_ACCESS_USER (Select) *****"
            lvErrorNumber = 0
            Try
                rsDataReader = rsCommand.ExecuteReader()
            Catch ex As Exception
                lvErrorNumber = -1
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = ex.Message
                ' The logged and raised statement has the password literal replaced by four
                ' asterisks.
                lvSafeStatement = Replace(rsCommand.CommandText, "ACCESS_PASS = '" & Replace(mvarAppLoginPassword, "'", "''") & "'", "ACCESS_PASS = '****'")
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & lvSafeStatement, "L")
                Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & lvSafeStatement)
                Exit Function
            End Try
            ' No matching row: the error is raised as ERROR_ApplicationInvalidUserID with the user
            ' name in the message.
            If Not rsDataReader.Read() Then
                rsDataReader.Close()
                ' no need to close a connection since we've not opened one explicitly and the connection is owned by the class-level variable

                lvErrorNumber = ERROR_ApplicationInvalidUserID
                If mvarDebugMode Then
                    ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "User ID: " & mvarAppLoginUserID), "L")
                End If
                If mvarAppLoginUserID = "" Then
                    Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "The User ID is missing."))
                    Exit Function
                End If
                Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "User ID: " & mvarAppLoginUserID))
                Exit Function
            End If
            lvErrorNumber = ERROR_ApplicationInvalidUserID
            ' Each returned row is compared again in code after ID2_AssignField trims it, using VB
            ' string equality, which under the default binary comparison is case-sensitive; a row
            ' the database matched under a case-insensitive collation can still be rejected.
            Do
                If mvarAppLoginUserID = ID2_AssignField(rsDataReader, "ACCESS_USER", False) _
                        And mvarAppLoginPassword = ID2_AssignField(rsDataReader, "ACCESS_PASS", False) Then
                    lvErrorNumber = 0 'Good job, UserID Found
                    Exit Do
                End If
                If Not rsDataReader.Read Then Exit Do
            Loop

            If lvErrorNumber <> 0 Then
                rsDataReader.Close()
                If mvarDebugMode Then
                    ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "User ID: " & mvarAppLoginUserID), "L")
                End If
                Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "User ID: " & mvarAppLoginUserID))
                Exit Function
            End If

            rsDataReader.Close()
            ' no need to close a connection since we've not opened one explicitly and the connection is owned by the class-level variable

            If CInt(vvWaitTime) = -1 Then
                ' With -1 the check ends here as allowed; the ONCE handling below runs only for
                ' other non-zero wait times.
                ID_TerminateApp = False 'The calling application does not need to check for a kill file.
                Exit Function
            End If

            ' A status such as ONCEOUT is rewritten to its characters 5 to 7, here OUT, and the
            ' function returns True, so the current run is told to stop while the table keeps the
            ' remainder.
            If Left(lvLoginStatus, 4) = "ONCE" Then 'Check for an instruction to run just one time
                lvLoginStatus = Mid(lvLoginStatus, 5, 3)
                rsCommand.CommandText = "UPDATE  " & mvarDB.DBPath & "ID_APPLICATION " &
                       "SET     LOGIN_STATUS = '" & Replace(lvLoginStatus, "'", "''") & "' " &
                       "WHERE   APPLICATION = '" & Replace(mvarApplication, "'", "''") & "' " &
                       "AND     IDENTIFIER " & lvSQLOperator
                lvStatementName = "***** SQL error on ID_APPLICATION (Update) *****"
                lvErrorNumber = 0
                ' Runs on the shared connection with no handler of its own, so any error
                ' propagates straight to the caller.
                rsCommand.ExecuteNonQuery()

                Exit Function

            End If

            ID_TerminateApp = False 'It's okay to run the Application


        End With

    End Function

    ''' <summary>
    ''' Appends one or two lines to Logs\&lt;Section&gt;.log under IxletecRoot and returns True; any
    ''' I/O error other than a missing directory propagates.
    ''' </summary>
    Function ID_WriteLogEntry(ByVal vsMessage1 As String, ByVal vsMessage2 As String, ByVal vsSection As String) As Boolean
        'Section: L=Long Line, S=Short Line, Y=Long line with System Number and Version.
        Dim lvProcedure As String = "ID_WriteLogEntry"
        Dim lvDebug As String
        Dim lvLogFile As System.IO.StreamWriter
        Dim lvMaxSize As Integer
        Dim lvLogDir As String
        Dim lvLogFileName As String
        Dim lvLogOldName As String
        Dim lvError As Exception
        Dim lvWorkString As String
        Dim lvWorking As Version

        ID_WriteLogEntry = False

        ' Before a section is known, entries go to Testing.log.
        If mvarSection = "" Then
            lvWorkString = "Testing"
        Else
            lvWorkString = mvarSection
        End If

        ' Debug mode marks each line with D and raises the rotation threshold from 100000 to
        ' 1000000 bytes.
        If mvarDebugMode Then
            lvDebug = "D"
            lvMaxSize = 1000000
        Else
            lvDebug = ""
            lvMaxSize = 100000
        End If

        lvLogDir = IO.Path.Combine(mvarIxletecRoot, "Logs")
        lvLogFileName = IO.Path.Combine(lvLogDir, lvWorkString & ".log")
        lvLogOldName = IO.Path.Combine(lvLogDir, lvWorkString & ".old")

        Try
            ' Opens in append mode; a missing Logs directory is created once and the open retried.
            lvLogFile = New System.IO.StreamWriter(lvLogFileName, True)
        Catch lvError
            If TypeOf lvError Is System.IO.DirectoryNotFoundException Then
                System.IO.Directory.CreateDirectory(lvLogDir)
                ' Open again
                lvLogFile = New System.IO.StreamWriter(lvLogFileName, True)
            Else
                Throw lvError
            End If
        End Try

        ' L and C write a timestamped line on a 12-hour clock with AM/PM, S writes an indented
        ' line, and any other code writes nothing for message 1.
        If vsSection = "L" Or vsSection = "C" Then
            lvLogFile.WriteLine(Now().ToString("yyyy-MM-dd hh:mm:ss tt") & "  *" & lvDebug & " " & vsMessage1)
        ElseIf vsSection = "S" Then
            lvLogFile.WriteLine(Space(25) & "*" & lvDebug & " " & vsMessage1)
        End If
        If vsMessage2 <> "" Then
            ' Message 2 is always written indented by 25 spaces, whatever the section code.
            lvLogFile.WriteLine(Space(25) & "*" & lvDebug & " " & vsMessage2)
        End If
        If vsSection = "C" Then
            lvWorking = My.Application.Info.Version
            ' Major.Minor.Revision, leaving out the Build part; the asterisks pad the line, so
            ' "2.1.0" gets 60 of them.
            lvWorkString = lvWorking.Major & "." & lvWorking.Minor & "." & lvWorking.Revision
            lvLogFile.WriteLine("**** Version: " & lvWorkString & " " & New String("*"c, 65 - Len(lvWorkString)))
        End If
        lvLogFile.Close()
        lvLogFile.Dispose()
        ' Rotation happens only on C entries: a log over the size limit replaces any previous .old
        ' file, and the next write starts a new .log.
        If vsSection = "C" And FileLen(lvLogFileName) > lvMaxSize Then
            If IO.File.Exists(lvLogOldName) Then
                IO.File.Delete(lvLogOldName)
            End If
            IO.File.Move(lvLogFileName, lvLogOldName)
        End If
        ID_WriteLogEntry = True
    End Function

    ''' <summary>
    ''' Maps an ERROR_ code to its user-facing text and appends the extra detail after two spaces;
    ''' any unmapped number gives "Unknown Error", which New uses to tell these codes apart from
    ''' driver errors.
    ''' </summary>
    Public Function ID_IxletecErrorMessage(ByVal vlErrorNumber As Integer, Optional ByRef vsAdditionalInfo As String = "") As String
        Dim lsWorkMessage As String

        Select Case vlErrorNumber

            Case ERROR_IxletecINIAccessError
                ' The message names the application startup folder, while callers pass the path
                ' actually checked as the extra detail.
                lsWorkMessage = "Error accessing the 'IXLETEC.INI' file in '" & Global.System.Windows.Forms.Application.StartupPath & "'."

            Case ERROR_MandatorySettingMissing
                lsWorkMessage = "Mandatory Setting Missing. Contact Support."

            Case ERROR_RequestFlowNotConfigured
                lsWorkMessage = "Ixletec RequestFlow is NOT Configured. Contact Support."

            Case ERROR_RequestFlowViewNotConfigured
                lsWorkMessage = "Ixletec RequestFlow view is NOT Configured. Contact Support."

            Case ERROR_RequestFlowFieldMissing
                lsWorkMessage = "Field is missing from the view IDV_RequestFlow."

            Case ERROR_RequestFlowNotActive
                lsWorkMessage = "Ixletec RequestFlow is NOT Active. Application Terminated."

            Case ERROR_RequestFlowInvalidRequest
                lsWorkMessage = "Request Number is missing or not valid in the Current RequestFlow. Contact Support."

            Case ERROR_InvalidDatabaseBrand
                lsWorkMessage = "Invalid Database Brand specified in Ixletec.ini. Contact Support."

            Case ERROR_ODBCConnectError
                lsWorkMessage = "ODBC access error occured while trying to connect. Contact Support."

            Case ERROR_TransactionFailed
                lsWorkMessage = "Transaction Failed."

            Case ERROR_MandatoryParameterMissing
                lsWorkMessage = "Mandatory Parameter Missing."

            Case ERROR_ApplicationNotConfigured
                lsWorkMessage = "This Application is NOT Configured in ID_Application. Contact Support."

            Case ERROR_ApplicationInvalidUserID
                lsWorkMessage = "Invalid Application UserID or Password."

            Case ERROR_UCalcParsingError
                lsWorkMessage = "UCalc parsing error. Contact Support."

            Case ERROR_RequestIncomplete
                lsWorkMessage = "A portion of the request is missing. Contact Support."

            Case ERROR_InvalidProperty
                lsWorkMessage = "Invalid use of property."

            Case ERROR_RequestNumberReadOnly
                lsWorkMessage = "The Request Number is Read only while processing an active Queue."

            Case ERROR_ProductActivationFailed
                lsWorkMessage = "The Activation Key is invalid or has expired."

            Case Else
                lsWorkMessage = "Unknown Error"

        End Select
        If vsAdditionalInfo <> "" Then 'append additional information sent by the calling procedure
            lsWorkMessage = lsWorkMessage & "  " & vsAdditionalInfo
        End If
        ID_IxletecErrorMessage = lsWorkMessage

    End Function

    ''' <summary>
    ''' Reads a column by name as a loosely typed value: listed character types come back trimmed,
    ''' NULL character columns as an empty string or as "NULL" when vbReturnAsField is set, and
    ''' other NULLs as Int32 0. With vbReturnAsField, listed date types come back as yyyyMMddHHmmss
    ''' text.
    ''' </summary>
    Public Function ID2_AssignField(ByVal reader As DbDataReader, ByVal fieldname As String, Optional ByRef vbReturnAsField As Boolean = False) As Object
        Dim FieldIndex As Integer
        Dim FieldType As String
        Dim lvWorkString As String = ""
        Dim lvInteger As Int32 = 0
        ' lvEntryType starts as a boxed 0, which is what NULLs of non-character types return.
        Dim lvEntryType As Object = lvInteger, lvValue As Object
        Dim lvDate As Date

        Try

            FieldIndex = reader.GetOrdinal(fieldname)
            ' Matching is on the provider's type name, so both OLE DB style names and plain
            ' varchar and char are listed; unlisted character types such as nvarchar come back
            ' untrimmed as their raw value.
            FieldType = reader.GetDataTypeName(FieldIndex)

            If reader.IsDBNull(FieldIndex) Then
                If FieldType = "DBTYPE_VARCHAR" Or FieldType = "DBTYPE_CHAR" _
                        Or FieldType = "DBTYPE_LONGVARCHAR" _
                        Or FieldType = "varchar" _
                        Or FieldType = "char" _
                        Then
                    lvEntryType = ""

                    If vbReturnAsField Then
                        lvEntryType = "NULL"
                    End If
                End If
            Else

                If FieldType = "DBTYPE_VARCHAR" Or FieldType = "DBTYPE_CHAR" _
                        Or FieldType = "DBTYPE_LONGVARCHAR" _
                        Or FieldType = "varchar" _
                        Or FieldType = "char" Then
                    lvWorkString = CType(reader.GetValue(FieldIndex), String)
                    lvWorkString = lvWorkString.Trim
                    lvEntryType = lvWorkString
                Else
                    lvEntryType = reader.GetValue(FieldIndex)
                End If

                ' Only with vbReturnAsField; a time of 14:05:09 gives text ending in 140509, and
                ' the fixed width keeps such values in order when compared as strings.
                If vbReturnAsField And _
                       (FieldType = "DBTYPE_DBTIMESTAMP" Or FieldType = "DBTYPE_DATE" _
                        Or FieldType = "DBTYPE_TIME" Or FieldType = "DTYPE_DATETIME" _
                        Or FieldType = "datetime") Then
                    lvDate = CType(reader.GetValue(FieldIndex), Date)
                    lvEntryType = lvDate.ToString("yyyyMMddHHmmss")

                End If

            End If

            lvValue = lvEntryType

        Catch ex As Exception
            ' Any failure, including an unknown column name or a reader with no current row,
            ' returns 0 instead of raising.
            Return lvInteger

        End Try
        Return lvValue
    End Function

    ''' <summary>
    ''' Returns listed date types as yyyy-MM-dd HH:mm:ss and listed character types trimmed; NULL
    ''' and every other type give an empty string. Unlike ID2_AssignField, an unknown column name
    ''' throws.
    ''' </summary>
    Public Function ID2_GetString(ByVal reader As DbDataReader, ByVal fieldname As String) As String
        Dim FieldType As String
        Dim FieldIndex As Integer
        Dim lvTime As Date
        Dim lvString As String

        FieldIndex = reader.GetOrdinal(fieldname)
        FieldType = reader.GetDataTypeName(FieldIndex)

        If Not reader.IsDBNull(FieldIndex) Then
            If FieldType = "DBTYPE_DBTIMESTAMP" _
                    Or FieldType = "DBTYPE_DATE" _
                    Or FieldType = "DBTYPE_TIME" _
                    Or FieldType = "DTYPE_DATETIME" _
                    Or FieldType = "datetime" _
                    Or FieldType = "nDBTYPE_DBTIMESTAMP" _
                    Or FieldType = "nDBTYPE_DATE" _
                    Or FieldType = "nDBTYPE_TIME" _
                    Or FieldType = "nDTYPE_DATETIME" _
                    Then
                lvTime = CType(reader.GetValue(FieldIndex), Date)
                Return lvTime.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf FieldType = "DBTYPE_CHAR" _
                    Or FieldType = "DBTYPE_WCHAR" _
                    Or FieldType = "varchar" _
                    Or FieldType = "char" _
                    Or FieldType = "nDBTYPE_CHAR" _
                    Or FieldType = "nDBTYPE_WCHAR" _
                    Or FieldType = "nvarchar" _
                    Or FieldType = "nchar" _
                    Then
                lvString = CType(reader.GetValue(FieldIndex), String)
                Return lvString.Trim
            End If

        End If

        Return ""
    End Function

    ''' <summary>
    ''' Returns 0 for NULL and the value for a DBTYPE_I4 column; any other provider type name
    ''' throws, even when the data is an integer.
    ''' </summary>
    Public Function ID2_GetInteger(ByVal reader As DbDataReader, ByVal fieldname As String) As Integer
        Dim FieldType As String
        Dim FieldIndex As Integer
        FieldIndex = reader.GetOrdinal(fieldname)
        FieldType = reader.GetDataTypeName(FieldIndex)

        If Not reader.IsDBNull(FieldIndex) Then
            If (FieldType = "DBTYPE_I4") Then
                Return CType(reader.GetValue(FieldIndex), Int32)
            Else
                Throw New System.Exception("Unknown type in ID2_GetInteger")
            End If

        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing both for NULL and for type names not in the list, so callers cannot tell
    ''' those two cases apart.
    ''' </summary>
    Public Function ID2_GetDateTimeQ(ByVal reader As DbDataReader, ByVal fieldname As String) As Date?
        Dim FieldType As String
        Dim FieldIndex As Integer
        Dim lvTime As Date

        FieldIndex = reader.GetOrdinal(fieldname)
        FieldType = reader.GetDataTypeName(FieldIndex)

        If Not reader.IsDBNull(FieldIndex) Then
            If FieldType = "DBTYPE_DBTIMESTAMP" _
                    Or FieldType = "DBTYPE_DATE" _
                    Or FieldType = "DBTYPE_TIME" _
                    Or FieldType = "DTYPE_DATETIME" _
                    Or FieldType = "datetime" _
                    Or FieldType = "nDBTYPE_DBTIMESTAMP" _
                    Or FieldType = "nDBTYPE_DATE" _
                    Or FieldType = "nDBTYPE_TIME" _
                    Or FieldType = "nDTYPE_DATETIME" _
                    Or FieldType = "ndatetime" _
                    Then
                lvTime = CType(reader.GetValue(FieldIndex), Date)
                Return lvTime
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the conversion from the runtime type of the value already in returnField, writes the
    ''' result back through the ByRef argument and also returns it. An Integer gets 0 for NULL, a
    ''' Date throws on NULL, and a String gets an empty string for NULL, formatted date text or
    ''' trimmed character text. A returnField of Nothing or of any other type throws.
    ''' </summary>
    Public Function ID3_AssignField(ByVal reader As DbDataReader, ByVal fieldname As String, ByRef returnField As Object) As Object
        Dim FieldIndex As Integer = reader.GetOrdinal(fieldname)
        Dim FieldType As String = reader.GetDataTypeName(FieldIndex)
        Dim lvIsNull As Boolean = reader.IsDBNull(FieldIndex)
        Dim lvTime As Date
        Dim lvString As String

        If lvIsNull Then
            If TypeOf returnField Is Nullable(Of Date) Then returnField = Nothing
        End If

        If TypeOf returnField Is Integer Then
            If lvIsNull Then
                returnField = 0
            Else
                returnField = reader.GetValue(FieldIndex)
            End If
        ElseIf TypeOf returnField Is Date Then
            If lvIsNull Then Throw New System.Exception("Don't know how to deal with this")
            returnField = reader.GetValue(FieldIndex)
        ElseIf TypeOf returnField Is Nullable(Of Date) Then
            If lvIsNull Then
                returnField = Nothing
            Else
                returnField = reader.GetValue(FieldIndex)
            End If
        ElseIf TypeOf returnField Is String Then
            If lvIsNull Then
                returnField = ""
            Else
                ' A non-null column whose type name is in neither list, such as plain varchar,
                ' leaves returnField exactly as it was passed in.
                If FieldType = "DBTYPE_DBTIMESTAMP" _
                        Or FieldType = "DBTYPE_DATE" _
                        Or FieldType = "DBTYPE_TIME" _
                        Or FieldType = "DTYPE_DATETIME" _
                        Or FieldType = "nDBTYPE_DBTIMESTAMP" _
                        Or FieldType = "nDBTYPE_DATE" _
                        Or FieldType = "nDBTYPE_TIME" _
                        Or FieldType = "nDTYPE_DATETIME" _
                        Then
                    lvTime = CType(reader.GetValue(FieldIndex), Date)
                    returnField = lvTime.ToString("yyyy-MM-dd HH:mm:ss")
                ElseIf FieldType = "DBTYPE_CHAR" _
                        Or FieldType = "DBTYPE_WCHAR" _
                        Or FieldType = "nDBTYPE_CHAR" _
                        Or FieldType = "nDBTYPE_WCHAR" _
                        Then
                    lvString = CType(reader.GetValue(FieldIndex), String)
                    returnField = lvString.Trim
                End If
            End If
        Else
            Throw New System.Exception("Unknown type in ID3_AssignField")
        End If

        Return returnField
    End Function

#Region " Decryption procedures "
    ''' <summary>
    ''' Inverse of ID_EncodeString for the same key: it derives the same four multipliers from vlKey
    ''' and undoes the encoding passes in reverse order and direction. Strings of length 18 get four
    ''' passes and others two; an empty string returns empty, and a runtime error is logged and
    ''' returns an empty result.
    ''' </summary>
    Function ID_DecodeString(ByVal vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
        On Error GoTo ID_DecodeStringErr
        Dim lvProcedure As String = "ID_DecodeString"
        Dim lvData() As Integer
        Dim lvWorking As String
        Dim lvLen As Integer
        Dim lvX As Integer
        Dim lvChar1 As Integer
        Dim lvChar2 As Integer
        Dim lvChar3 As Integer
        Dim lvChar4 As Integer
        Dim lvxLen As Integer

        lvLen = Len(vsString)
        ' Index 0 is never used; characters are kept one-based to match Mid.
        ReDim lvData(lvLen)
        ID_DecodeString = "" 'Preset to Invalid Code to be returned
        ' Mod binds tighter than +, so each multiplier is a small offset plus the key's remainder;
        ' these four expressions must match the encoder's exactly.
        lvChar1 = 11 + vlKey Mod 233
        lvChar2 = 7 + vlKey Mod 239
        lvChar3 = 5 + vlKey Mod 241
        lvChar4 = 3 + vlKey Mod 251
        For lvX = 1 To lvLen
            lvData(lvX) = Asc(Mid(vsString, lvX, 1))
        Next
        If lvLen = 18 Then
            ' Undoes the encoder's last pass first: walking left to right means each right-hand
            ' neighbour is still in encoded form when used, mirroring the encoder's right-to-left
            ' walk. Mod binds tighter than Xor, so each product is reduced to 0-255 before the
            ' three-way XOR.
            For lvX = 1 To lvLen - 2
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 2) Xor lvChar4 * lvData(lvX + 1) Mod 256
            Next
            For lvX = lvLen To 3 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 2) Xor lvChar3 * lvData(lvX - 1) Mod 256
            Next
            For lvX = 1 To lvLen - 1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 1) Xor lvChar2 * lvData(lvX + 1) Mod 256
            Next
            For lvX = lvLen To 2 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 1) Xor lvChar1 * lvData(lvX - 1) Mod 256
            Next
        Else
            ' The same two passes that end the 18-character branch.
            For lvX = 1 To lvLen - 1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 1) Xor lvChar2 * lvData(lvX + 1) Mod 256
            Next
            For lvX = lvLen To 2 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 1) Xor lvChar1 * lvData(lvX - 1) Mod 256
            Next
        End If
        For lvX = 1 To lvLen
            ' Chr maps each 0-255 code back to a character, so the output has the same length as
            ' the input.
            ID_DecodeString = ID_DecodeString & Chr(lvData(lvX))
        Next
        Exit Function

ID_DecodeStringErr:
        ID_WriteLogEntry(lvProcedure, "Error: " & Err.Number & " - " & Err.Description, "L")
        Exit Function

    End Function
    ''' <summary>
    ''' Scrambles a string character by character: each pass XORs a character with a neighbour and
    ''' with a key-derived multiplier times another neighbour, modulo 256. The walking direction of
    ''' each pass is what lets ID_DecodeString undo it, so changing a pass here means changing its
    ''' mirror there.
    ''' </summary>
    Function ID_EncodeString(ByVal vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
        'If the calling app does not provide the vlKey, it will default to 1234567890.
        'ID_DecodeString with the same vlKey reverses the encoding.
        On Error GoTo ID_EncodeStringErr
        Dim lvProcedure As String = "ID_EncodeString"
        Dim lvData() As Integer
        Dim lvWorking As String
        Dim lvLen As Integer
        Dim lvX As Integer
        Dim lvChar1 As Integer
        Dim lvChar2 As Integer
        Dim lvChar3 As Integer
        Dim lvChar4 As Integer
        Dim lvxLen As Integer

        lvLen = Len(vsString)
        ReDim lvData(lvLen)
        ID_EncodeString = "" 'Preset to Invalid Code to be returned
        lvChar1 = 11 + vlKey Mod 233
        lvChar2 = 7 + vlKey Mod 239
        lvChar3 = 5 + vlKey Mod 241
        lvChar4 = 3 + vlKey Mod 251
        For lvX = 1 To lvLen
            lvData(lvX) = Asc(Mid(vsString, lvX, 1))
        Next
        If lvLen = 18 Then
            ' The first pass runs left to right, so each character mixes with its already-encoded
            ' left neighbour and every earlier character feeds into later ones.
            For lvX = 2 To lvLen
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 1) Xor lvChar1 * lvData(lvX - 1) Mod 256
            Next
            For lvX = lvLen - 1 To 1 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 1) Xor lvChar2 * lvData(lvX + 1) Mod 256
            Next
            ' The third and fourth passes reach two positions away and run only for 18-character
            ' strings.
            For lvX = 3 To lvLen
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 2) Xor lvChar3 * lvData(lvX - 1) Mod 256
            Next
            For lvX = lvLen - 2 To 1 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 2) Xor lvChar4 * lvData(lvX + 1) Mod 256
            Next
        Else
            For lvX = 2 To lvLen
                lvData(lvX) = lvData(lvX) Xor lvData(lvX - 1) Xor lvChar1 * lvData(lvX - 1) Mod 256
            Next
            For lvX = lvLen - 1 To 1 Step -1
                lvData(lvX) = lvData(lvX) Xor lvData(lvX + 1) Xor lvChar2 * lvData(lvX + 1) Mod 256
            Next
        End If
        For lvX = 1 To lvLen
            ID_EncodeString = ID_EncodeString & Chr(lvData(lvX))
        Next
        Exit Function

ID_EncodeStringErr:
        ID_WriteLogEntry(lvProcedure, "Error: " & Err.Number & " - " & Err.Description, "L")
        Exit Function

    End Function

#End Region

#Region " Notify ID_Batch Application "

    ''' <summary>
    ''' Sends one message using the [SMTP Notification] section of the INI, optionally with an
    ''' attachment; returns True on success and False with mvarLastErrorMessage set on any failure,
    ''' without raising. All parameters are ByRef and trimmed in place, so callers see their
    ''' variables trimmed and sometimes filled with INI defaults.
    ''' </summary>
    Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "",
                               Optional ByRef vsRecipient As String = "",
                               Optional ByRef vsCC As String = "",
                               Optional ByRef vsSubject As String = "",
                               Optional ByRef vsSender As String = "",
                               Optional ByRef vsAttachmentFile As String = "",
                               Optional ByRef vsAttachmentString As String = "",
                               Optional ByRef vsAttachmentFileName As String = "",
                               Optional ByRef vsReplyTo As String = "") As Boolean
        'Parameters: String - Notification Message to be sent.
        Dim lvTempAttachFolder As String = ""
        Dim lvFileAttachment As String = ""
        Dim lvSmtp As SMTP
        Dim lvRecipient As String
        Dim lvCC As String
        Dim lvHostName As String
        Dim lvMailPort As Int16
        Dim lvUid As String
        Dim lvPwd As String
        Dim lvSender As String
        Dim lvReplyTo As String
        Dim lvAttachmentFile As String = ""
        Dim lvTempDirectoryName As String
        Dim lvIniPathAndFilename As String
        Dim lvProcedure As String = "ID_SendMailNotification"
        Dim lvResult As String
        Dim lvError As Exception
        Dim lvWorkGUID As System.Guid
        Dim lvEnableSSL As Boolean = False
        Dim lvSectionName As String

        lvSmtp = New SMTP
        lvFileAttachment = ""
        ID_SendMailNotification = False
        mvarLastErrorMessage = ""

        If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - Start Notification", "", "L")

        vsNotifyMessage = Trim(vsNotifyMessage)
        vsRecipient = Trim(vsRecipient)
        vsCC = Trim(vsCC)
        vsSubject = Trim(vsSubject)
        vsSender = Trim(vsSender)
        vsReplyTo = Trim(vsReplyTo)
        vsAttachmentFile = Trim(vsAttachmentFile)
        vsAttachmentString = Trim(vsAttachmentString)
        vsAttachmentFileName = Trim(vsAttachmentFileName)

        Try

            'Get Notify Connection Information

            lvIniPathAndFilename = CompleteIxletecIniPath
            lvSectionName = "SMTP Notification"

            ' The host name is the only mandatory INI value; the read length of 256 limits each
            ' value to 255 characters.
            lvHostName = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailHostName",
                        lvIniPathAndFilename, 256)
            If lvHostName = "" Then
                mvarLastErrorMessage = "Notification Failed: Host Name not configured."
                ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                ID_SendMailNotification = False
                Exit Function
            End If
            lvMailPort = Val(ID_PrivateProfileGetString(lvSectionName, "NotifyEmailMailPort",
                        lvIniPathAndFilename, 256))

            ' A zero, missing or non-numeric port falls back to 25; a number too large for Int16
            ' ends in the outer Catch instead.
            If lvMailPort = 0 Then
                lvMailPort = 25
            End If
            lvSender = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailSender",
                        lvIniPathAndFilename, 256)
            lvReplyTo = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailReplyTo",
                    lvIniPathAndFilename, 256)
            lvRecipient = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailRecipient",
                        lvIniPathAndFilename, 256)
            lvCC = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailCC",
                        lvIniPathAndFilename, 256)
            lvUid = ID_PrivateProfileGetString(lvSectionName, "NotifyEmailUid",
                           lvIniPathAndFilename, 256)
            lvPwd = ID_PrivateProfileGetString(lvSectionName, "NotifyemailPwd",
                         lvIniPathAndFilename, 256)

            ' UseSSL is case-insensitive here, so y and Y both enable SSL.
            lvEnableSSL = IIf(ID_PrivateProfileGetString(lvSectionName, "UseSSL",
            lvIniPathAndFilename, 256).ToUpper = "Y", True, False)

            ' Caller values win; the reply-to address falls back to the INI and then to the
            ' sender.
            If vsSender = "" Then
                vsSender = lvSender
            End If
            If vsReplyTo = "" Then
                vsReplyTo = lvReplyTo
            End If
            If vsReplyTo = "" Then
                vsReplyTo = vsSender
            End If

            ' The INI CC is used only together with the INI recipient, and it then replaces any CC
            ' the caller passed.
            If vsRecipient = "" Then
                vsRecipient = lvRecipient
                vsCC = lvCC
            End If
            If vsSender = "" Then
                mvarLastErrorMessage = "Notification Failed: Sender Address not configured."
                ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                ID_SendMailNotification = False
                Exit Function
            End If

            If vsRecipient = "" Then
                mvarLastErrorMessage = "Notification Failed: Recipient Address not configured."
                ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                ID_SendMailNotification = False
                Exit Function
            End If

            ' A file plus a name is copied into a new GUID-named folder under TempDirectory with
            ' that name; a file alone is attached where it is; text alone is written to a new temp
            ' file named after vsAttachmentFileName, or Document.
            If vsAttachmentFile <> "" Then

                If vsAttachmentFileName <> "" Then
                    'copy the file to the temp directory so that it is not deleted after it is sent.

                    lvWorkGUID = Guid.NewGuid()
                    lvTempDirectoryName = lvWorkGUID.ToString
                    lvTempAttachFolder = IO.Path.Combine(Me.TempDirectory, lvTempDirectoryName)
                    IO.Directory.CreateDirectory(lvTempAttachFolder)
                    lvFileAttachment = IO.Path.Combine(lvTempAttachFolder, vsAttachmentFileName)
                    System.IO.File.Copy(vsAttachmentFile, lvFileAttachment, True)
                    lvAttachmentFile = lvFileAttachment
                Else
                    lvAttachmentFile = vsAttachmentFile
                End If
            Else
                If Not String.IsNullOrEmpty(vsAttachmentString) Then
                    lvWorkGUID = Guid.NewGuid()
                    lvTempDirectoryName = lvWorkGUID.ToString
                    lvTempAttachFolder = IO.Path.Combine(Me.TempDirectory, lvTempDirectoryName)
                    IO.Directory.CreateDirectory(lvTempAttachFolder)
                    If Not String.IsNullOrEmpty(vsAttachmentFileName) Then
                        lvFileAttachment = IO.Path.Combine(lvTempAttachFolder, vsAttachmentFileName)
                    Else
                        lvFileAttachment = IO.Path.Combine(lvTempAttachFolder, "Document")
                    End If

                    System.IO.File.WriteAllText(lvFileAttachment, vsAttachmentString)
                    lvAttachmentFile = lvFileAttachment
                End If

            End If

            ' Also rejects a caller-supplied path that does not exist.
            If Not String.IsNullOrEmpty(lvAttachmentFile) Then
                If Not System.IO.File.Exists(lvAttachmentFile) Then
                    mvarLastErrorMessage = "Notification Failed: Attachment file not found."
                    ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                    ID_SendMailNotification = False
                    Exit Function
                End If
            End If

            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - Create message", "", "L")

            lvSmtp.Server = lvHostName
            lvSmtp.Port = lvMailPort
            lvSmtp.MailTo = vsRecipient
            lvSmtp.MailFrom = vsSender
            ' After the Trim calls vsReplyTo is never Nothing, so ReplyTo is always assigned,
            ' possibly as an empty string.
            If Not vsReplyTo Is Nothing Then
                lvSmtp.ReplyTo = vsReplyTo
            End If
            lvSmtp.EnableSSL = lvEnableSSL
            lvSmtp.UserName = lvUid
            lvSmtp.UserPassword = lvPwd
            If Not String.IsNullOrEmpty(vsCC) Then
                lvSmtp.CC = vsCC
            End If
            lvSmtp.Subject = vsSubject
            lvSmtp.Body = vsNotifyMessage
            ' An empty subject becomes "Message from: " followed by Section.
            If lvSmtp.Subject = "" Then
                lvSmtp.Subject = "Message from: " & mvarSection
            End If

            If Not String.IsNullOrEmpty(lvAttachmentFile) Then
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - Add File Attachment", "", "L")
                lvSmtp.AddAttachment(lvAttachmentFile, "")
            End If


            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - Send Message", "", "L")

            Try
                lvResult = ""
                ' SendEmailMessage reports failure either through a False result with text in
                ' lvResult or by throwing; both paths end with False and a logged message.
                If Not lvSmtp.SendEmailMessage(lvResult) Then
                    mvarLastErrorMessage = "Error sending the message: " & lvResult
                    ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                    ID_SendMailNotification = False
                    Exit Function
                End If
            Catch lvError
                'Log error and exit function
                mvarLastErrorMessage = "Error sending the message: " & lvError.Message
                ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
                ID_SendMailNotification = False
                Exit Function
            End Try

            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - Disconnect from Mail Server", "", "L")

            ' lvFileAttachment is set only for temporary copies, so a caller's own attachment file
            ' is never deleted here.
            If Not String.IsNullOrEmpty(lvFileAttachment) Then
                System.IO.File.Delete(lvFileAttachment)
            End If

            lvSmtp = Nothing

            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure & " - End Notification", "", "L")

            ID_SendMailNotification = True

            Exit Function

        Catch lvError
            ' Catches failures outside the send itself, such as copying or writing the attachment
            ' or reading an oversized port number.
            mvarLastErrorMessage = "Error sending the message: " & lvError.Message
            ID_WriteLogEntry(lvProcedure, mvarLastErrorMessage, "L")
            Exit Function

        End Try

    End Function

#End Region

#Region " Queue Processing"
    ''' <summary>
    ''' Loads up to MaxResult queue entries for this application from IDV_REQUESTFLOW, replaces
    ''' QueueRecords with them and copies the first entry into the request properties, returning the
    ''' number loaded. It first checks that event 0 marks the flow as active, and the optional
    ''' transaction is attached to both queries.
    ''' </summary>
    Function ID_SearchQueue(Optional ByVal trans As DbTransaction = Nothing) As Integer
        Dim lvEntryType As Boolean
        Dim lvRequestStatus As String
        Dim lvExceptionCode As String
        Dim lvSupplierDateSent As Date?
        Dim rsCommand As DbCommand
        Dim rsDataReader As DbDataReader
        Dim lvProcedure As String = "ID_SearchQueue"
        Dim lvErrorNumber As Integer
        Dim lvStatementName As String

        ID_SearchQueue = 0

        ' Queue state is cleared before any query, so a raise further down leaves an empty, EOF
        ' queue and an unlocked RequestNumber.
        mvarQueueEOF = True
        mvarQueueRecord = 0
        mvarQueueCount = 0
        mvarRequestNumber = ""
        mvarEventDesc = ""
        mvarLastErrorMessage = ""

        If mvarDatabaseConnection.State = ConnectionState.Closed Then
            mvarDatabaseConnection.Open()
        End If
        rsCommand = mvarDB.CreateCommand(CommandType.Text, "")
        rsCommand.CommandText = "SELECT   EVENT_TYPE " &
                                "FROM " & mvarDB.DBPath & "ID_EVENT " &
                                "WHERE    EVENT_ID = 0 "
        rsCommand.Transaction = trans
        lvStatementName = "***** SQL error on ID_EVENT (Select) *****"
        Try
            rsDataReader = rsCommand.ExecuteReader()
            ' The Read result is not checked; with no EVENT_ID 0 row, ID2_AssignField returns 0
            ' and the flow counts as not active.
            rsDataReader.Read()
        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvProcedure = lvProcedure & " - " & lvStatementName
            lvStatementName = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText, "L")
            End If
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText)
            Exit Function

        End Try
        ' The EVENT_TYPE value is converted to Boolean; a 0 result, including the one from a
        ' failed read, raises ERROR_RequestFlowNotActive.
        lvEntryType = ID2_AssignField(rsDataReader, "EVENT_TYPE", False)

        If Not lvEntryType Then
            rsDataReader.Close()
            lvErrorNumber = ERROR_RequestFlowNotActive
            Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber))
            Exit Function

        End If

        rsDataReader.Close()

        rsCommand.Dispose()

        With rsCommand

            ' The configured WHERE text is ANDed in parentheses, so an OR inside it cannot widen
            ' the APPLICATION_ID filter; without an ORDER BY setting the queue is sorted by
            ' REQUEST_NUMBER.
            .CommandText = "SELECT   EVENT_ID, QUEUE_TYPE, REQUEST_STATUS, REQUEST_NUMBER, REQUEST_TYPE, EXCEPTION_CODE, SUPPLIER_DATE_SENT " &
                       "FROM " & mvarDB.DBPath & "IDV_REQUESTFLOW " &
                       "WHERE    APPLICATION_ID = " & mvarApplicationID
            If mvarWhereClause <> "" Then
                .CommandText = .CommandText & " AND (" & mvarWhereClause & ")"
            End If
            If mvarOrderByClause <> "" Then
                .CommandText = .CommandText & " ORDER BY " & mvarOrderByClause
            Else
                .CommandText = .CommandText & " ORDER BY REQUEST_NUMBER"
            End If
            .Connection = mvarDatabaseConnection
            .Transaction = trans
        End With
        lvStatementName = "***** SQL error on IDV_REQUESTFLOW (Select) *****"
        lvErrorNumber = 0
        Try
            rsDataReader = rsCommand.ExecuteReader()
        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvProcedure = lvProcedure & " - " & lvStatementName
            lvStatementName = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText, "L")
            End If
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & rsCommand.CommandText)
            Exit Function
        End Try

        mvarQueueRecords = New QueueRecords

        While rsDataReader.Read()
            lvRequestStatus = ID2_GetString(rsDataReader, "REQUEST_STATUS")
            lvExceptionCode = ID2_GetString(rsDataReader, "EXCEPTION_CODE")
            ' Nullable date, so a NULL SUPPLIER_DATE_SENT stays Nothing instead of becoming a
            ' default date.
            lvSupplierDateSent = ID2_GetDateTimeQ(rsDataReader, "SUPPLIER_DATE_SENT")

            ' EVENT_ID, QUEUE_TYPE, REQUEST_NUMBER and REQUEST_TYPE use typed getters, so a NULL
            ' in any of them throws out of the loop.
            mvarQueueRecords.Add(rsDataReader.GetInt32(rsDataReader.GetOrdinal("EVENT_ID")),
                                     rsDataReader.GetString(rsDataReader.GetOrdinal("QUEUE_TYPE")),
                                     lvRequestStatus,
                                     rsDataReader.GetString(rsDataReader.GetOrdinal("REQUEST_NUMBER")),
                                     rsDataReader.GetString(rsDataReader.GetOrdinal("REQUEST_TYPE")),
                                     lvExceptionCode,
                                     lvSupplierDateSent,
                                     ""
                                    )
            ' Stops once MaxResult entries are held: with a limit of 5000 and 7000 matching rows,
            ' only the first 5000 in sort order are loaded.
            If mvarQueueRecords.Count = mvarMaxResult Then
                Exit While
            End If

        End While

        Try
            rsDataReader.Close()
            rsCommand.Dispose()
        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvProcedure = lvProcedure & " - " & lvStatementName
            lvStatementName = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, lvStatementName, "L")
            End If
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName)
            Exit Function
        End Try

        If mvarQueueRecords.Count > 0 Then
            ' Index 0 holds the first entry, while QueueRecord counts from 1.
            mvarEventID = mvarQueueRecords(0).EventID
            mvarQueueType = mvarQueueRecords(0).QueueType
            mvarRequestStatus = mvarQueueRecords(0).RequestStatus
            mvarRequestNumber = mvarQueueRecords(0).RequestNumber
            mvarRequestType = mvarQueueRecords(0).RequestType
            mvarExceptionCode = mvarQueueRecords(0).ExceptionCode
            ' The Events key is the event number as text, so event 12 is looked up as "12".
            mvarEventDesc = mvarEvents.Item(mvarEventID.ToString()).EventDesc
            mvarQueueEOF = False
            mvarQueueRecord = 1
            ' From here the RequestNumber setter raises until a later search finds no rows.
            mvarQueueCount = mvarQueueRecords.Count
        Else
            mvarEventID = 0
            mvarQueueType = ""
            mvarRequestStatus = ""
            mvarRequestNumber = ""
            mvarRequestType = ""
            mvarExceptionCode = ""
            mvarEventDesc = ""
            mvarQueueEOF = True
            mvarQueueRecord = 0
            mvarQueueCount = 0
        End If

        ID_SearchQueue = mvarQueueRecords.Count

    End Function

#End Region

#Region " Formatting techniques "

    ''' <summary>
    ''' Cleans free text: it trims, turns double quotes into single quotes, then either removes
    ''' single quotes and acute accents or doubles them, and finally removes or collapses spaces.
    ''' Empty or blank input returns an empty string.
    ''' </summary>
    Public Function ID_RemoveProblemCharacters(vsRecord As String, Optional ByRef vbRemoveQuotes As Boolean = False, Optional ByRef vbPack As Boolean = False) As String
        'The Double Quote (Double Quote Mark) is replaced with the single quote (Single Quote Mark)
        On Error GoTo ID_RemoveProblemCharactersErr
        Dim lvProcedure As String = "ID_RemoveProblemCharacters"
        Dim lvWorkString As String = ""

        ID_RemoveProblemCharacters = ""

        vsRecord = Trim(vsRecord)

        If Len(vsRecord) = 0 Then
            Exit Function
        End If

        ' Runs before the quote handling, so converted double quotes are treated like any other
        ' single quote: with the default flags, say "hi" becomes say ''hi''.
        vsRecord = Replace(vsRecord, """", "'")
        If vbRemoveQuotes Then
            vsRecord = Replace(vsRecord, "'", "")
            vsRecord = Replace(vsRecord, "´", "")
        Else
            vsRecord = Replace(vsRecord, "'", "''") 'replace single quote
            ' An acute accent becomes two straight single quotes, not a doubled accent.
            vsRecord = Replace(vsRecord, "´", "''") 'replace single prime
        End If


        If vbPack Then
            vsRecord = Replace(vsRecord, " ", "") 'All spaces removed.
        Else
            ' Each Replace pass shortens runs of spaces, so three spaces need two passes: three to
            ' two, then two to one.
            While InStr(1, vsRecord, "  ") > 0 'Replace double spaces with single space
                vsRecord = Replace(vsRecord, "  ", " ") 'Replacing happens only once, loop will result in recursion
            End While
        End If
        ID_RemoveProblemCharacters = Trim(vsRecord)
        Exit Function

ID_RemoveProblemCharactersErr:
        ' Errors are logged under the procedure name with the current request number as context,
        ' and an empty result is returned.
        lvWorkString = "Error: " & Err.Number & " - " & Err.Description
        ID_WriteLogEntry(lvProcedure, "", "L")
        ID_WriteLogEntry(lvWorkString, mvarRequestNumber, "S")

        Exit Function

    End Function

    ''' <summary>
    ''' Formats a date as a brand-specific SQL literal: Oracle brands wrap it in to_date, Access
    ''' uses #...#, and others a quoted string, all month-first on a 12-hour clock. With time-zone
    ''' adjustment on, the value is first converted to UTC and then shifted by SystemTimeZoneBias
    ''' minutes.
    ''' </summary>
    Public Function ID_DateToInsUpdFormat(ByVal vdDateToFormat As Date, ByVal viDatabaseBrand As DatabaseBrand) As String
        Dim lvString As String
        Dim lvWorkString As String = ""
        Dim lvProcedure As String = "ID_DateToInsUpdFormat"

        On Error GoTo ID_DateToInsUpdFormatErr

        ID_DateToInsUpdFormat = ""
        If Not IsDate(vdDateToFormat) Then
            vdDateToFormat = Now
        End If
        If AdjustByTimeZone = True Then
            lvWorkString = vdDateToFormat.ToString("HH:mm:ss")
            ' Times of exactly 00:00:00, 00:00:01 or 23:59:59 are left unshifted, which keeps such
            ' boundary values on their own day.
            If lvWorkString = "00:00:00" Or lvWorkString = "00:00:01" Or lvWorkString = "23:59:59" Then
            Else
                ' With a bias of 300, a local time that is 17:00 UTC is written as 12:00; a
                ' negative bias moves the result later instead.
                vdDateToFormat = DateAdd(DateInterval.Minute, -SystemTimeZoneBias, ID_GetUTCDateTime(vdDateToFormat))
            End If
        End If
        ' hh with tt gives a 12-hour clock, so 14:05:00 is written as 02:05:00 PM.
        lvWorkString = "'" & vdDateToFormat.ToString("MM/dd/yyyy hh:mm:ss tt") & "'"
        ' Both Oracle brands share the to_date form, whose mask names the same month-day-year and
        ' 12-hour order as the text.
        If viDatabaseBrand = DatabaseBrand.ORACLE Or viDatabaseBrand = DatabaseBrand.ORACLEB Then
            lvString = "to_date(" & lvWorkString & ",'MM-DD-YYYY HH:MI:SS PM')"
        ElseIf viDatabaseBrand = DatabaseBrand.ACCESS Then
            lvString = "#" & vdDateToFormat.ToString("MM/dd/yyyy hh:mm:ss tt") & "#"
        Else
            lvString = lvWorkString
        End If
        ID_DateToInsUpdFormat = lvString
        Exit Function

ID_DateToInsUpdFormatErr:
        lvWorkString = "Error: " & Err.Number & " - " & Err.Description
        ID_WriteLogEntry(lvProcedure, "", "L")
        ID_WriteLogEntry(lvWorkString, mvarRequestNumber, "S")

        Exit Function

    End Function

#End Region

#Region " Audit "

    ''' <summary>
    ''' Inserts one ID_AUDIT row stamped with the current time and returns True; every validation or
    ''' database failure is logged and returns False instead of raising.
    ''' </summary>
    Public Function ID_AddAuditRecord(ByVal vsRequestNumber As String, ByVal vsStatusLocation As String, ByVal vsStatusFunction As String, ByVal vsUserID As String, Optional ByRef vsExceptionCode As String = "", Optional ByRef vsnote As String = "") As Boolean
        Dim lvErrorNumber As Integer
        Dim lvProcedure As String = "ID_AddAuditRecord"
        Dim lvStatementName As String = "***** SQL error on ID_AUDIT (Insert) *****"

        If RF.DatabaseConnection.State = ConnectionState.Closed Then
            RF.DatabaseConnection.Open()
        End If

        Try
            vsRequestNumber = Trim(vsRequestNumber)
            If Len(vsRequestNumber) = 0 Then
                ID_WriteLogEntry(lvProcedure, "Request Number Not Supplied", "L")
                Return False
            End If
            vsRequestNumber = "'" & Replace(vsRequestNumber, "'", "''") & "'"

            vsStatusLocation = vsStatusLocation.Trim()
            ' Status location and function must each be empty or a single character; empty ones
            ' are stored as NULL.
            If vsStatusLocation.Length > 1 Then
                ID_WriteLogEntry(lvProcedure, "Invalid Status Location Supplied", "L")
                Return False
            End If


            vsStatusFunction = vsStatusFunction.Trim()
            If vsStatusFunction.Length > 1 Then
                ID_WriteLogEntry(lvProcedure, "Invalid Status Function Supplied", "L")
                Return False
            End If

            If String.IsNullOrEmpty(vsUserID) Then
                ID_WriteLogEntry(lvProcedure, "The currently logged in user was not supplied", "L")
                Return False
            End If

            If String.IsNullOrEmpty(vsStatusLocation) Then
                vsStatusLocation = "NULL"
            Else
                vsStatusLocation = "'" & Replace(vsStatusLocation, "'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsStatusFunction) Then
                vsStatusFunction = "NULL"
            Else
                vsStatusFunction = "'" & Replace(vsStatusFunction, "'", "''") & "'"
            End If

            ' Truncation happens before quote doubling, so a 20-character user ID containing one
            ' quote yields 21 characters inside the literal.
            vsUserID = "'" & Replace(vsUserID.Trim().Substring(0,
                Math.Min(20, vsUserID.Trim().Length)), "'", "''") & "'"

            If String.IsNullOrEmpty(vsExceptionCode) Then
                vsExceptionCode = "NULL"
            Else
                vsExceptionCode = "'" & Replace(vsExceptionCode.Trim().Substring(0,
                Math.Min(3, vsExceptionCode.Trim().Length)), "'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsnote) Then
                vsnote = "NULL"
            Else
                ' Notes are cut to 254 characters for Access and 1000 otherwise, again before
                ' quotes are doubled.
                vsnote = "'" & Replace(vsnote.Trim().Substring(0,
                Math.Min(If(DB.DBBrand = DatabaseBrand.ACCESS, 254, 1000), vsnote.Trim().Length)), "'", "''") & "'"
            End If

            Try
                ' The statement text, timestamp included, is built only when no command is
                ' pending; the Finally below always clears it, so every call builds its own.
                If insAuditCmd Is Nothing Then
                    insAuditCmd = RF.DB.CreateCommand("INSERT INTO " & RF.DB.DBPath &
                            "ID_AUDIT (REQUEST_NUMBER,TIME_STAMP,STAT_LOCATION,STAT_FUNCTION,ACCESS_USER,EXCEPTION_CODE,NOTE) " +
                            "VALUES (" & vsRequestNumber & ", " + RF.ID_DateToInsUpdFormat(Now, RF.DB.DBBrand) & ", " & vsStatusLocation & ", " & vsStatusFunction & ", " & vsUserID & ", " & vsExceptionCode & ", " & vsnote & ")")
                End If

                insAuditCmd.ExecuteNonQuery()
                insAuditCmd.Dispose()
                insAuditCmd = Nothing
                Return True

            Catch ex As Exception
                lvErrorNumber = Err.Number
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
                If mvarDebugMode Then
                    ID_WriteLogEntry(lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & insAuditCmd.CommandText, "L")
                End If
                ' This raise is caught by the outer Catch below, which logs it and lets the
                ' function return False.
                Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & insAuditCmd.CommandText)
                Return False
            Finally
                insAuditCmd = Nothing
            End Try

        Catch ex As Exception
            Dim ErrMsg As String = "Error: " & ex.Message
            ID_WriteLogEntry(lvProcedure, ErrMsg, "L")
            ID_WriteLogEntry(ErrMsg, vsRequestNumber, "S")
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same validation and insert as ID_AddAuditRecord, but every failure is thrown to the caller
    ''' after logging, and an insert that affects no rows also counts as a failure.
    ''' </summary>
    Public Sub AddAuditRecord(ByVal vsRequestNumber As String, ByVal vsStatusLocation As String, ByVal vsStatusFunction As String, ByVal vsUserID As String, Optional ByRef vsExceptionCode As String = "", Optional ByRef vsnote As String = "")
        Dim lvErrorNumber As Integer
        Dim lvProcedure As String = "ID_AddAuditRecord"
        Dim rowsAffected As Long
        Dim lvStatementName As String
        Dim lvErrStatement As String = ""


        lvStatementName = "***** SQL error on ID_AUDIT (Insert) *****"

        Try
            If RF.DatabaseConnection.State = ConnectionState.Closed Then
                RF.DatabaseConnection.Open()
            End If

            vsRequestNumber = Trim(vsRequestNumber)
            If Len(vsRequestNumber) = 0 Then
                ID_WriteLogEntry("Request Number Not Supplied", "", "L")

                ' Thrown into the outer Catch, which logs it and rethrows it to the caller.
                Throw New Exception("Invalid Request Number.")
            End If

            vsRequestNumber = "'" & Replace(vsRequestNumber, "'", "''") & "'"

            vsStatusLocation = vsStatusLocation.Trim()
            If vsStatusLocation.Length > 1 Then
                ID_WriteLogEntry("Invalid Status Location Supplied", "", "L")
                Throw New Exception("Invalid Status Location Supplied.")
            End If


            vsStatusFunction = vsStatusFunction.Trim()
            If vsStatusFunction.Length > 1 Then
                ID_WriteLogEntry("Invalid Status Function Supplied", "", "L")
                Throw New Exception("Invalid Status Function Supplied.")
            End If

            If String.IsNullOrEmpty(vsUserID) Then
                ID_WriteLogEntry("The currently logged in user was not supplied", "", "L")
                Throw New Exception("The currently logged in user was not supplied.")
            End If

            If String.IsNullOrEmpty(vsStatusLocation) Then
                vsStatusLocation = "NULL"
            Else
                vsStatusLocation = "'" & Replace(vsStatusLocation, "'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsStatusFunction) Then
                vsStatusFunction = "NULL"
            Else
                vsStatusFunction = "'" & Replace(vsStatusFunction, "'", "''") & "'"
            End If

            vsUserID = "'" & Replace(vsUserID.Trim().Substring(0,
                Math.Min(20, vsUserID.Trim().Length)), "'", "''") & "'"

            If String.IsNullOrEmpty(vsExceptionCode) Then
                vsExceptionCode = "NULL"
            Else
                vsExceptionCode = "'" & Replace(vsExceptionCode.Trim().Substring(0,
                Math.Min(3, vsExceptionCode.Trim().Length)), "'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsnote) Then
                vsnote = "NULL"
            Else
                vsnote = "'" & Replace(vsnote.Trim().Substring(0,
                Math.Min(If(RF.DB.DBBrand = DatabaseBrand.ACCESS, 254, 1000), vsnote.Trim().Length)), "'", "''") & "'"
            End If

            Try
                If insAuditCmd Is Nothing Then
                    insAuditCmd = RF.DB.CreateCommand("INSERT INTO " & RF.DB.DBPath &
                            "ID_AUDIT (REQUEST_NUMBER,TIME_STAMP,STAT_LOCATION,STAT_FUNCTION,ACCESS_USER,EXCEPTION_CODE,NOTE) " +
                            "VALUES (" & vsRequestNumber & ", " & RF.ID_DateToInsUpdFormat(Now,
                            RF.DB.DBBrand) & ", " & vsStatusLocation & ", " & vsStatusFunction & ", " & vsUserID & ", " &
                            vsExceptionCode & ", " & vsnote &
                            ")")
                End If
                ID_WriteLogEntry("insAuditCmd: " & lvErrStatement, "", "L")
                rowsAffected = insAuditCmd.ExecuteNonQuery()
                insAuditCmd.Dispose()
                insAuditCmd = Nothing

                ' A zero row count becomes an exception, which the inner Catch logs and raises
                ' again through Err.Raise.
                If rowsAffected = 0 Then
                    Throw New Exception("Unable to Add Audit Record for Request Number - " & vsRequestNumber)
                End If

            Catch ex As Exception
                ID_WriteLogEntry("Inner: " & ex.Message, "", "L")
                lvErrorNumber = Err.Number
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
                ID_WriteLogEntry(lvStatementName & vbNewLine & "Database Statement: " & lvErrStatement, "",
                                 "L")

                ' The raise leaves this Catch and is handled by the outer one, which logs the
                ' message again and rethrows.
                Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & vbNewLine & "Database Statement: " & lvErrStatement)
                Exit Sub
            Finally
                insAuditCmd = Nothing
            End Try

        Catch ex As Exception
            Dim ErrMsg As String = "Error: " & ex.Message
            ID_WriteLogEntry("Outer: " & ErrMsg, "", "L")
            ID_WriteLogEntry(ErrMsg, "", "L")
            ID_WriteLogEntry(ErrMsg, vsRequestNumber, "S")
            ' Throw keeps the original exception and its stack for the caller.
            Throw
        End Try

    End Sub

#End Region

#Region " Activation Key functions "

    ''' <summary>
    ''' Accepts an 18- or 22-character activation key, rebuilds the serial number held in it,
    ''' validates that serial, reads the expiry date from scattered positions and sets the feature
    ''' flags encoded there. On success vsSerialNumber receives the rebuilt serial and the result is
    ''' True; on failure mvarLastErrorMessage gives the reason and neither the date nor any flag has
    ''' been changed.
    ''' </summary>
    Public Function ID_ParseActivationKey(ByVal vsActivationKey As String, ByRef vsSerialNumber As String) As Boolean
        Dim lvSerialNumber As String
        ID_ParseActivationKey = False

        mvarLastErrorMessage = ""

        Select Case Len(vsActivationKey)
            ' The 18-character layout carries only the scanning, access and mvarIxletecOCLCActive
            ' flags; the other four are left as they were, and New turns them on for such keys.
            Case 18 'Expanded Ixletec
                lvSerialNumber = "RI" & Mid(vsActivationKey, 12, 1) & "R" & Mid(vsActivationKey, 5, 1) & "E-" & Mid(vsActivationKey, 7, 1) & "L" & Mid(vsActivationKey, 1, 1) & Mid(vsActivationKey, 18, 1) & "A-" & Mid(vsActivationKey, 14, 1) & Mid(vsActivationKey, 8, 1) & "IS"
                ' ID_ValidateSerialNumber throws when a checked position is not a digit, and that
                ' exception leaves this function unhandled.
                If Not ID_ValidateSerialNumber(lvSerialNumber) Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Serial Number portion: " & lvSerialNumber
                    Exit Function
                End If
                Dim LvDate As String
                LvDate = Mid(vsActivationKey, 10, 1) & Mid(vsActivationKey, 17, 1) & Mid(vsActivationKey, 3, 1) & Mid(vsActivationKey, 13, 1) & "-" & Mid(vsActivationKey, 11, 1) & Mid(vsActivationKey, 6, 1) & "-" & Mid(vsActivationKey, 16, 1) & Mid(vsActivationKey, 2, 1)
                ' The assembled text has the form yyyy-MM-dd; IsDate rejects impossible
                ' combinations before DateValue converts it.
                If Not IsDate(LvDate) Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Date portion: " & LvDate
                    Exit Function
                End If

                mvarIxletecActiveToDate = DateValue(LvDate)

                If Mid(vsActivationKey, 4, 1) = "3" Then
                    mvarIxletecScanningActive = True
                Else
                    mvarIxletecScanningActive = False
                End If

                If Mid(vsActivationKey, 9, 1) = "6" Then
                    mvarIxletecAccessActive = True
                Else
                    mvarIxletecAccessActive = False
                End If

                If Mid(vsActivationKey, 15, 1) = "9" Then
                    mvarIxletecOCLCActive = True
                Else
                    mvarIxletecOCLCActive = False
                End If

            Case 22 'Smart Ixletec
                ' The 22-character branch reads back exactly the positions
                ' ID_GenerateActivationKey writes, so a change to either layout must be made in
                ' both.
                lvSerialNumber = "RI" & Mid(vsActivationKey, 14, 1) & "R" & Mid(vsActivationKey, 5, 1) & "E-" & Mid(vsActivationKey, 8, 1) & "L" & Mid(vsActivationKey, 1, 1) & Mid(vsActivationKey, 21, 1) & "A-" & Mid(vsActivationKey, 17, 1) & Mid(vsActivationKey, 9, 1) & "IS"
                If Not ID_ValidateSerialNumber(lvSerialNumber) Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Serial Number portion: " & lvSerialNumber
                    Exit Function
                End If
                Dim LvDate As String
                LvDate = Mid(vsActivationKey, 11, 1) & Mid(vsActivationKey, 20, 1) & Mid(vsActivationKey, 3, 1) & Mid(vsActivationKey, 16, 1) & "-" & Mid(vsActivationKey, 13, 1) & Mid(vsActivationKey, 6, 1) & "-" & Mid(vsActivationKey, 19, 1) & Mid(vsActivationKey, 2, 1)
                If Not IsDate(LvDate) Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Date portion: " & LvDate
                    Exit Function
                End If

                mvarIxletecActiveToDate = DateValue(LvDate)

                ' Each feature is on only when its position holds the digit the generator writes
                ' for enabled; the generator's disabled digit, or any other character, turns it
                ' off.
                If Mid(vsActivationKey, 7, 1) = "1" Then
                    mvarIxletecSearchActive = True
                Else
                    mvarIxletecSearchActive = False
                End If

                If Mid(vsActivationKey, 4, 1) = "3" Then
                    mvarIxletecScanningActive = True
                Else
                    mvarIxletecScanningActive = False
                End If

                If Mid(vsActivationKey, 10, 1) = "6" Then
                    mvarIxletecAccessActive = True
                Else
                    mvarIxletecAccessActive = False
                End If

                If Mid(vsActivationKey, 12, 1) = "7" Then
                    mvarIxletecISOILLActive = True
                Else
                    mvarIxletecISOILLActive = False
                End If

                If Mid(vsActivationKey, 15, 1) = "4" Then
                    mvarIxletecNCIPActive = True
                Else
                    mvarIxletecNCIPActive = False
                End If

                If Mid(vsActivationKey, 18, 1) = "9" Then
                    mvarIxletecOCLCActive = True
                Else
                    mvarIxletecOCLCActive = False
                End If

                If Mid(vsActivationKey, 22, 1) = "2" Then
                    mvarIxletecDoclineActive = True
                Else
                    mvarIxletecDoclineActive = False
                End If

            Case Else
                mvarLastErrorMessage = "Invalid Activation Key."
                Exit Function

        End Select

        vsSerialNumber = lvSerialNumber

        ID_ParseActivationKey = True

    End Function

    ''' <summary>
    ''' Recomputes the check character of a serial from five of its digits and the product code,
    ''' rebuilds the whole serial in the fixed RI?R?E-?L??A-??IS pattern and compares it exactly, so
    ''' any change to the letters, their case or the check digit fails.
    ''' </summary>
    Public Function ID_ValidateSerialNumber(ByVal vsSerialNumber As String, Optional ByVal vsProductCode As String = "") As Boolean
        Dim lvX As Integer
        Dim lvTwo As Integer
        Dim lvThree As Integer
        Dim lvFour As Integer
        Dim lvNine As Integer
        Dim lvCompare As Integer
        Dim lvWorking As Integer
        Dim lvResult As String

        ID_ValidateSerialNumber = False

        ' Without an explicit product code the serial's own fifth character is used, which makes
        ' the product position part of the check.
        If vsProductCode = "" Then
            vsProductCode = Mid(vsSerialNumber, 5, 1)
        End If

        ' CInt on these single characters throws when one is not a digit, and nothing here catches
        ' it.
        lvTwo = CInt(Mid(vsSerialNumber, 11, 1))
        lvThree = CInt(Mid(vsSerialNumber, 8, 1))
        lvFour = CInt(Mid(vsSerialNumber, 14, 1))
        lvNine = CInt(Mid(vsSerialNumber, 3, 1))
        lvCompare = CInt(Mid(vsSerialNumber, 10, 1))

        ' Prefixing 1 gives a two-digit base, so product 8 gives 18 and subtracting one digit
        ' keeps the result positive for any single-digit product.
        lvX = Val("1" & vsProductCode)

        ' Doubling with 10 subtracted when over 9: 7 becomes 14 and then 4, while 3 becomes 6.
        lvTwo = lvTwo * 2
        lvFour = lvFour * 2
        lvCompare = lvCompare * 2

        If lvTwo > 9 Then
            lvTwo = lvTwo - 10
        End If
        If lvFour > 9 Then
            lvFour = lvFour - 10
        End If
        If lvCompare > 9 Then
            lvCompare = lvCompare - 10
        End If

        lvWorking = lvTwo + lvThree + lvFour + lvNine + lvCompare
        ' Str puts a leading space before a non-negative number and Right takes the last digit, so
        ' a sum of 23 contributes 3; with product 1 that gives 11 - 3 = 8.
        lvWorking = lvX - Val(Right(Str(lvWorking), 1))

        ' Results of 10 or more drop by 10, so for a single-digit product code the check character
        ' is always one digit.
        If lvWorking > 9 Then
            lvWorking = lvWorking - 10
        End If

        lvResult = "RI" + Mid(vsSerialNumber, 3, 1) + "R" + vsProductCode + "E-" + Mid(vsSerialNumber, 8, 1) + "L" + Mid(vsSerialNumber, 10, 1) + Mid(vsSerialNumber, 11, 1) + "A-" + Mid(vsSerialNumber, 14, 1) + Trim(Str(lvWorking)) + "IS"

        If vsSerialNumber = lvResult Then
            ID_ValidateSerialNumber = True
        End If

    End Function

    ''' <summary>
    ''' Builds the 22-character key that ID_ParseActivationKey decodes, interleaving serial digits,
    ''' expiry date characters and one flag digit per feature at fixed positions. Returns an empty
    ''' string with mvarLastErrorMessage set when the serial fails validation or the date is already
    ''' past, and an empty string after logging on a runtime error.
    ''' </summary>
    Public Function ID_GenerateActivationKey(ByVal vsSerialNumber As String, ByVal vdActiveToDate As Date, Optional ByVal vbSearch As Boolean = False, Optional ByVal vbScanning As Boolean = False, Optional ByVal vbWebAccess As Boolean = False, Optional ByVal vbISOILL As Boolean = False, Optional ByVal vbNCIP As Boolean = False, Optional ByVal vbOCLC As Boolean = False, Optional ByVal vbDocline As Boolean = False) As String
        ID_GenerateActivationKey = "" 'Used to check for errors in calling program.
        On Error GoTo ID_GenerateActivationKeyErr
        Dim lvProcedure As String = "ID_GenerateActivationKey"
        Dim lvWorking As String
        Dim lvDate As String
        Dim lvSearch As String
        Dim lvScanning As String
        Dim lvWebAccess As String
        Dim lvISOILL As String
        Dim lvNCIP As String
        Dim lvOCLC As String
        Dim lvDocline As String

        mvarLastErrorMessage = ""

        ' Each flag is written as one of two digits, and ID_ParseActivationKey recognises only the
        ' first of each pair as enabled.
        If vbSearch Then
            lvSearch = "1"
        Else
            lvSearch = "0"
        End If
        If vbScanning Then
            lvScanning = "3"
        Else
            lvScanning = "2"
        End If
        If vbWebAccess Then
            lvWebAccess = "6"
        Else
            lvWebAccess = "5"
        End If
        If vbISOILL Then
            lvISOILL = "7"
        Else
            lvISOILL = "6"
        End If
        If vbNCIP Then
            lvNCIP = "4"
        Else
            lvNCIP = "3"
        End If
        If vbOCLC Then
            lvOCLC = "9"
        Else
            lvOCLC = "8"
        End If
        If vbDocline Then
            lvDocline = "2"
        Else
            lvDocline = "1"
        End If

        If Not ID_ValidateSerialNumber(vsSerialNumber) Then
            mvarLastErrorMessage = "Invalid Serial Number"
            Exit Function
        End If

        ' Compared with the current time, so today's date at midnight already counts as past.
        If vdActiveToDate < Now Then
            mvarLastErrorMessage = "The Active To Date is in the past."
            Exit Function
        End If

        ' Fixed yyyy-MM-dd text, so each date character has a known position: 1-4 year, 6-7 month
        ' and 9-10 day.
        lvDate = Format(vdActiveToDate, "yyyy-MM-dd")

        ID_GenerateActivationKey = Mid(vsSerialNumber, 10, 1) & Mid(lvDate, 10, 1) & Mid(lvDate, 3, 1) & lvScanning & Mid(vsSerialNumber, 5, 1) & Mid(lvDate, 7, 1) & lvSearch & Mid(vsSerialNumber, 8, 1) & Mid(vsSerialNumber, 15, 1) & lvWebAccess & Mid(lvDate, 1, 1) & lvISOILL & Mid(lvDate, 6, 1) & Mid(vsSerialNumber, 3, 1) & lvNCIP & Mid(lvDate, 4, 1) & Mid(vsSerialNumber, 14, 1) & lvOCLC & Mid(lvDate, 9, 1) & Mid(lvDate, 2, 1) & Mid(vsSerialNumber, 11, 1) & lvDocline
        Exit Function

ID_GenerateActivationKeyErr:
        ID_WriteLogEntry(lvProcedure, "Error: " & Err.Number & " - " & Err.Description, "L")
        Exit Function

    End Function

    ''' <summary>
    ''' Turns a five-digit seed and a product code into a serial in the pattern
    ''' ID_ValidateSerialNumber checks; seed digits 1, 3 and 5 are doubled, and they land in serial
    ''' positions 11, 14 and 10, exactly the ones the validator doubles.
    ''' </summary>
    Public Function ID_GenerateSerialNumber(ByVal vsSeedNumber As String, ByVal vsProductCode As String) As String

        ' CInt throws when the seed is shorter than five characters or holds a non-digit among
        ' them.
        Dim lvSeed1 As Integer = CInt(Mid(vsSeedNumber, 1, 1))
        Dim lvSeed2 As Integer = CInt(Mid(vsSeedNumber, 2, 1))
        Dim lvSeed3 As Integer = CInt(Mid(vsSeedNumber, 3, 1))
        Dim lvSeed4 As Integer = CInt(Mid(vsSeedNumber, 4, 1))
        Dim lvSeed5 As Integer = CInt(Mid(vsSeedNumber, 5, 1))
        Dim lvNumber As Integer = Val("1" & vsProductCode)
        Dim lvWorking As Integer

        lvSeed1 = lvSeed1 * 2
        lvSeed3 = lvSeed3 * 2
        lvSeed5 = lvSeed5 * 2
        If lvSeed1 > 9 Then
            lvSeed1 = lvSeed1 - 10
        End If
        If lvSeed3 > 9 Then
            lvSeed3 = lvSeed3 - 10
        End If
        If lvSeed5 > 9 Then
            lvSeed5 = lvSeed5 - 10
        End If

        lvWorking = lvSeed1 + lvSeed2 + lvSeed3 + lvSeed4 + lvSeed5

        ' Seed 12345 doubles to 2, 2, 6, 4 and 0, summing to 14; with product 1 the check digit is
        ' 11 - 4 = 7.
        lvWorking = lvNumber - Val(Right(Str(lvWorking), 1))

        If lvWorking > 9 Then
            lvWorking = lvWorking - 10
        End If

        ID_GenerateSerialNumber = "RI" + Mid(vsSeedNumber, 4, 1) + "R" + vsProductCode + "E-" + Mid(vsSeedNumber, 2, 1) + "L" + Mid(vsSeedNumber, 5, 1) + Mid(vsSeedNumber, 1, 1) + "A-" + Mid(vsSeedNumber, 3, 1) + Trim(Str(lvWorking)) + "IS"

    End Function

#End Region

#Region " Methods in Code"

    ''' <summary>
    ''' Finds the bootstrap INI in suggestPath, or in the startup folder when that is empty, loads
    ''' system settings and opens the connection, then loads every event and the view's field names,
    ''' raising when configuration is missing. It ends by deciding which features are active;
    ''' failures in that last step set mvarLastErrorMessage and leave IxletecActive False instead of
    ''' raising.
    ''' </summary>
    Friend Sub New(ByVal suggestPath As String)
        Dim lvWork As String = ""
        Dim lvWork2 As String = ""
        Dim lvErrorNumber As Integer = 0
        Dim lvScriptName As String
        Dim lvProcedure As String = "RequestFlow.New"
        Dim lvError As Exception
        Dim lvSerialNumber As String
        Dim lvStatementName As String

        If String.IsNullOrEmpty(suggestPath) Then suggestPath = Global.System.Windows.Forms.Application.StartupPath()

        mvarIxletecRootSuggestion = suggestPath
        ' Must exist before ID_LoadIxletecINISettings runs, because that method writes the
        ' connection settings into it.
        mvarDB = New DB()

        ' add class-level instances
        mvarValidAddress = New ValidAddress()
        mvarQueueEOF = True

        Try
            ID_LoadIxletecINISettings()
        Catch lvError
            lvErrorNumber = Err.Number
            lvScriptName = Err.Source
            ' Subtracting vbObjectError recovers an ERROR_ code; a known code keeps the original
            ' source and its friendly text, anything else is reported under this procedure with
            ' the raw description.
            lvWork = ID_IxletecErrorMessage(lvErrorNumber - vbObjectError, Err.Description)
            If lvWork <> "Unknown Error" Then 'When ID_IxletecErrorNumber returns "Unknown Error", there is no User Friendly Error Message Defined.
                lvProcedure = lvScriptName
                lvWork2 = lvWork
            Else
                lvProcedure = lvProcedure & " - " & lvWork2
                lvWork2 = Err.Description
            End If
            ' mvarDebugMode is still False at this point because application settings have not
            ' been read, so this log line is not written during construction.
            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvWork2, "L")
            Err.Raise(lvErrorNumber, lvProcedure, lvWork2)
            Exit Sub
        End Try

        'Load Events
        lvProcedure = "clsRF Class_Initialize - Load Events"
        Dim rsCommand As DbCommand
        Dim rsDataReader As DbDataReader

        rsCommand = mvarDB.CreateCommand(CommandType.Text, "")
        With rsCommand
            .CommandText = "SELECT * " &
                            "FROM " & mvarDB.DBPath & "ID_EVENT " &
                            "ORDER BY EVENT_ID"
            ' DatabaseConnection is the connection opened by the INI load just above.
            .Connection = DatabaseConnection
        End With
        Dim lvErrorNumber2 As Int16 = 0
        lvStatementName = "***** SQL error on ID_EVENT (Select) *****"
        Dim lvWorkString As String = vbNewLine & "Database Statement: " & rsCommand.CommandText
        Try
            rsDataReader = rsCommand.ExecuteReader()

        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvScriptName = Err.Source
            lvWork = ID_IxletecErrorMessage(lvErrorNumber - vbObjectError, Err.Description)
            If lvWork <> "Unknown Error" Then
                lvProcedure = lvScriptName
                lvStatementName = lvWork
            Else
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
            End If
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, lvStatementName & " - " & lvWorkString, "L")
            End If
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & " - " & lvWorkString)
            Exit Sub
        End Try

        ' An empty ID_EVENT table means the flow is not configured; at least one event row is
        ' required.
        If Not rsDataReader.Read Then
            rsDataReader.Close()
            lvErrorNumber = ERROR_RequestFlowNotConfigured
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvWorkString), "L")
            End If
            Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvWorkString))
            Exit Sub
        End If

        mvarEvents = New Events
        Do
            ' Every column goes through ID2_AssignField, so NULLs become an empty string or 0 and
            ' a missing column becomes 0 instead of failing; EVENT_ID is passed both first and
            ' last.
            mvarEvents.Add(ID2_AssignField(rsDataReader, "EVENT_ID"), _
                ID2_AssignField(rsDataReader, "APPLICATION_ID"), _
                ID2_AssignField(rsDataReader, "PROCESS_ID"), _
                ID2_AssignField(rsDataReader, "EVENT_SEQ"), _
                ID2_AssignField(rsDataReader, "EVENT_DESC"), _
                ID2_AssignField(rsDataReader, "EVENT_TYPE"), _
                ID2_AssignField(rsDataReader, "ICON_FILE"), _
                ID2_AssignField(rsDataReader, "NEXT_EVENT_ID"), _
                ID2_AssignField(rsDataReader, "ALT_EVENT_ID"), _
                ID2_AssignField(rsDataReader, "EVENT_RULE"), _
                ID2_AssignField(rsDataReader, "UPDATE1"), _
                ID2_AssignField(rsDataReader, "UPDATE2"), _
                ID2_AssignField(rsDataReader, "UPDATE3"), _
                ID2_AssignField(rsDataReader, "EVENT_ID")
            )
        Loop While rsDataReader.Read()

        Try
            rsDataReader.Close()
        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvScriptName = Err.Source
            lvWork = ID_IxletecErrorMessage(lvErrorNumber - vbObjectError, Err.Description)
            If lvWork <> "Unknown Error" Then
                lvProcedure = lvScriptName
                lvStatementName = lvWork
            Else
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
            End If
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, lvStatementName & " - " & lvWorkString, "L")
            End If
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName & " - " & lvWorkString)
            Exit Sub
        End Try

        'Load Request Flow and Fields
        lvProcedure = "clsRF Class_Initialize - Load RequestFlow fields"
        ' Reuses the command and connection from the event load.
        rsCommand.CommandText = "SELECT COLUMN_NAME " &
                                "FROM " & mvarDB.DBPath & "IDV_REQUESTFLOW_FIELDS "
        lvErrorNumber2 = 0
        lvStatementName = "***** SQL error on IDV_REQUESTFLOW_FIELDS (Select) *****"
        lvWorkString = vbNewLine & "Database Statement: " & rsCommand.CommandText
        Try
            rsDataReader = rsCommand.ExecuteReader()

        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvScriptName = Err.Source
            lvWork = ID_IxletecErrorMessage(lvErrorNumber - vbObjectError, Err.Description)
            If lvWork <> "Unknown Error" Then
                lvProcedure = lvScriptName
                lvStatementName = lvWork
            Else
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
            End If
            lvStatementName = lvStatementName & " - " & lvWorkString
            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName, "L")
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName)
            Exit Sub
        End Try

        If Not rsDataReader.Read Then
            rsDataReader.Close()
            lvErrorNumber = ERROR_RequestFlowViewNotConfigured
            If mvarDebugMode Then
                ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvWorkString), "L")
            End If
            Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvWorkString))
            Exit Sub
        End If
        mvarFields = New Fields
        Do
            ' Each column name is passed as both arguments of Add.
            mvarFields.Add(rsDataReader.GetString(rsDataReader.GetOrdinal("COLUMN_NAME")), rsDataReader.GetString(rsDataReader.GetOrdinal("COLUMN_NAME")))
        Loop While rsDataReader.Read()

        Try
            rsDataReader.Close()
        Catch ex As Exception
            lvErrorNumber = Err.Number
            lvScriptName = Err.Source
            lvWork = ID_IxletecErrorMessage(lvErrorNumber - vbObjectError, Err.Description)
            If lvWork <> "Unknown Error" Then
                lvProcedure = lvScriptName
                lvStatementName = lvWork
            Else
                lvProcedure = lvProcedure & " - " & lvStatementName
                lvStatementName = Err.Description
            End If
            lvStatementName = lvStatementName & " - " & lvWorkString
            If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, lvStatementName, "L")
            Err.Raise(lvErrorNumber, lvProcedure, lvStatementName)
            Exit Sub
        End Try

        ' Only P_CODE_ILL serials are checked this way: the activation key is taken from the
        ' EventRule of mvarEvents.Item(1) and must decode to the same serial as the INI's
        ' SerialNumber.
        If mvarProductCode = P_CODE_ILL Then
            mvarIxletecActive = False
            lvSerialNumber = mvarEvents.Item(1).EventRule
            If Not ID_ParseActivationKey(lvSerialNumber, lvWork) Then 'Returns the Product Code validated by the Activation Key
                lvErrorNumber = ERROR_ProductActivationFailed
                lvStatementName = mvarLastErrorMessage
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvStatementName), "L")
                mvarLastErrorMessage = ID_IxletecErrorMessage(lvErrorNumber, lvStatementName)
                Exit Sub
            End If
            If lvWork <> mvarSerialNumber Then
                lvErrorNumber = ERROR_ProductActivationFailed
                lvStatementName = "The Activation Key contains an invalid Serial Number."
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvStatementName), "L")
                mvarLastErrorMessage = ID_IxletecErrorMessage(lvErrorNumber, lvStatementName)
                Exit Sub
            End If

            Dim lvSpan As TimeSpan
            ' Both dates are at midnight, so TotalDays is a whole number of days.
            lvSpan = mvarIxletecActiveToDate.Subtract(Today())

            mvarIxletecActiveDays = lvSpan.TotalDays
            ' Keeps working up to 14 days after expiry: -14 passes and -15 fails, and a failure
            ' sets the message and returns without raising.
            If mvarIxletecActiveDays > -15 Then
                mvarIxletecActive = True
            Else
                lvErrorNumber = ERROR_ProductActivationFailed
                lvStatementName = "The Activation Key has expired.  Contact Ixletec International to purchase a new Activation Key."
                If mvarDebugMode Then ID_WriteLogEntry(lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvStatementName), "L")
                mvarLastErrorMessage = ID_IxletecErrorMessage(lvErrorNumber, lvStatementName)
                Exit Sub
            End If

            ' An 18-character key carries no flags for these four features, so they are turned on
            ' here.
            If Len(lvSerialNumber) = 18 Then
                mvarIxletecSearchActive = True
                mvarIxletecISOILLActive = True
                mvarIxletecNCIPActive = True
                mvarIxletecDoclineActive = True
            End If

        Else
            ' Any other product code enables every feature for 365 days from today.
            mvarIxletecActive = True
            mvarIxletecSearchActive = True
            mvarIxletecScanningActive = True
            mvarIxletecAccessActive = True
            mvarIxletecISOILLActive = True
            mvarIxletecNCIPActive = True
            mvarIxletecOCLCActive = True
            mvarIxletecDoclineActive = True


            mvarIxletecActiveToDate = Date.FromOADate(CDate(Today()).ToOADate + 365)
            mvarIxletecActiveDays = 365
        End If

    End Sub
    ''' <summary>
    ''' Reads [System Settings] from the INI in the suggested start directory, copies the connection
    ''' settings into mvarDB, then rebuilds the connection string and opens the shared connection.
    ''' Missing or invalid settings are noted in lvWork2, which feeds the error raised if loading
    ''' application settings fails afterwards.
    ''' </summary>
    Public Sub ID_LoadIxletecINISettings()
        Dim lvErrorNumber As Integer
        Dim lvIniPathAndFilename As String
        Dim oFileInfo As IO.FileInfo
        Dim lvWork As String

        Dim lvWork2 As String = ""
        Dim lvProcedure As String = "ID_LoadIxletecINISettings"
        Dim lvError As Exception
        Dim lvValueString As String

        If System.Environment.OSVersion.Platform = PlatformID.Win32Windows Then
            mvarOSisNT = False
        ElseIf System.Environment.OSVersion.Platform = PlatformID.Win32NT Then
            mvarOSisNT = True
        Else
            mvarOSisNT = True
        End If

        ' This is the only read of the suggested directory; later reads use the IxletecRoot found
        ' in this file.
        lvIniPathAndFilename = IO.Path.Combine(mvarIxletecRootSuggestion, "Ixletec.INI")
        oFileInfo = New IO.FileInfo(lvIniPathAndFilename)
        If Not oFileInfo.Exists Then
            lvErrorNumber = ERROR_IxletecINIAccessError
            Err.Raise(vbObjectError + lvErrorNumber, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "Looking in directory: " & lvIniPathAndFilename))
            Exit Sub
        End If

        mvarIxletecRoot = ID_PrivateProfileGetString("System Settings", "IxletecRoot", lvIniPathAndFilename)
        ' Most later checks also test that lvWork2 is still empty, so it usually holds the first
        ' problem found.
        If mvarIxletecRoot = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : IxletecRoot in file " & lvIniPathAndFilename
        End If
        ' A missing IxletecRoot becomes a single backslash.
        If Right(mvarIxletecRoot, 1) <> "\" Then
            mvarIxletecRoot = mvarIxletecRoot & "\"
        End If

        mvarAdjustByTimeZone = False
        lvValueString = ID_PrivateProfileGetString("System Settings", "SystemTimeZoneBias", lvIniPathAndFilename)
        ' Time-zone adjustment is enabled only when SystemTimeZoneBias is numeric. ID_IsDST is
        ' checked once, here: during DST the daylight bias is added, or 60 subtracted when it is
        ' missing, so a bias of 300 becomes 240.
        If IsNumeric(lvValueString) Then
            mvarSystemTimeZoneBias = Val(lvValueString)
            mvarAdjustByTimeZone = True
            If ID_IsDST() Then
                lvValueString = ID_PrivateProfileGetString("System Settings", "SystemDayLightBias", lvIniPathAndFilename)
                If IsNumeric(lvValueString) Then
                    'SystemDayLightBias should be -60 (or 60 if time is set back accordingly)
                    mvarSystemTimeZoneBias = mvarSystemTimeZoneBias + Val(lvValueString)
                Else
                    mvarSystemTimeZoneBias = mvarSystemTimeZoneBias - 60
                End If
            End If
        End If

        mvarODBCDataSource = ID_PrivateProfileGetString("System Settings", "ODBCDataSource", lvIniPathAndFilename)
        If mvarODBCDataSource = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : ODBCDataSource in file " & lvIniPathAndFilename
        Else
            mvarDB.DBSource = mvarODBCDataSource
        End If
        lvWork = ID_PrivateProfileGetString("System Settings", "DatabasePath", lvIniPathAndFilename)
        mvarDB.DBPath = lvWork

        mvarDatabaseServer = ID_PrivateProfileGetString("System Settings", "DatabaseServer", lvIniPathAndFilename)
        mvarDB.DBServer = mvarDatabaseServer

        lvValueString = ID_PrivateProfileGetString("System Settings", "DatabaseBrand", lvIniPathAndFilename)
        ' Enum.Parse accepts any numeric text, even a number with no named DatabaseBrand member;
        ' non-numeric text is recorded as a problem and the brand is left unchanged.
        If Not IsNumeric(lvValueString) Then
            lvWork2 = "The Setting [System Settings] : DatabaseBrand in file " & lvIniPathAndFilename & " is not valid."
        Else
            mvarDB.DBBrand = CType([Enum].Parse(GetType(DatabaseBrand), lvValueString), DatabaseBrand)
        End If
        If lvValueString = "" And lvWork2 = "" Then
            'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : DatabaseBrand in file " & lvIniPathAndFilename
        End If
        ' For every brand but Access a non-empty DatabasePath gets a trailing period, so dbo
        ' becomes dbo. and queries read dbo.ID_EVENT.
        If CInt(Val(lvValueString)) <> DB_ACCESS Then
            lvWork = Trim(lvWork)
            If lvWork <> "" And Right(lvWork, 1) <> "." Then
                lvWork = lvWork & "."
            End If
        End If
        mvarDB.DBPath = lvWork
        mvarSqlDatabaseID = ID_PrivateProfileGetString("System Settings", "SqlDatabaseID", lvIniPathAndFilename)
        If mvarSqlDatabaseID = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : SqlDatabaseID in file " & lvIniPathAndFilename
        Else
            mvarDB.DBID = mvarSqlDatabaseID
        End If

        mvarSqlUserID = ID_PrivateProfileGetString("System Settings", "SqlUserID", lvIniPathAndFilename)
        If mvarSqlUserID = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : SqlUserID in file " & lvIniPathAndFilename
        Else
            mvarDB.DBUserID = mvarSqlUserID
        End If
        mvarSqlUserPassword = ID_PrivateProfileGetString("System Settings", "SqlUserPassword", lvIniPathAndFilename)
        If mvarSqlUserPassword = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : SqlUserPassword in file " & lvIniPathAndFilename
        Else
            mvarDB.DBUserPass = mvarSqlUserPassword
        End If
        lvValueString = ID_PrivateProfileGetString("System Settings", "SqlDuplicateErrorNo", lvIniPathAndFilename)
        If Not IsNumeric(lvValueString) And lvWork2 = "" Then
            lvWork2 = "The Setting [System Settings] : SqlDuplicateErrorNo in file " & lvIniPathAndFilename & " is not valid."
        End If
        If lvValueString = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : SqlDuplicateErrorNo in file " & lvIniPathAndFilename
        End If
        ' Val turns a missing or non-numeric value into 0.
        mvarSqlDuplicateErrorNo = Val(lvValueString)

        mvarContactName = ID_PrivateProfileGetString("System Settings", "ContactName", lvIniPathAndFilename)
        mvarInstitutionName = ID_PrivateProfileGetString("System Settings", "InstitutionName", lvIniPathAndFilename)

        mvarSerialNumber = ID_PrivateProfileGetString("System Settings", "SerialNumber", lvIniPathAndFilename)
        mvarDefaultSupplier = ID_PrivateProfileGetString("System Settings", "DefaultSupplier", lvIniPathAndFilename)
        ' Implicit conversion of the fifth serial character to Int16; an empty or non-digit
        ' character throws here.
        mvarProductCode = Mid(mvarSerialNumber, 5, 1)

        mvarLeadUnlockCode = Val(ID_PrivateProfileGetString("System Settings", "LeadUnlockCode", lvIniPathAndFilename))
        If mvarLeadUnlockCode <> LEAD_Document And mvarLeadUnlockCode <> LEAD_OCR _
                And mvarLeadUnlockCode <> LEAD_PDF And mvarLeadUnlockCode <> LEAD_DocOCR _
                And mvarLeadUnlockCode <> LEAD_DocPDF Then
            mvarLeadUnlockCode = LEAD_Standard
        End If


        lvValueString = ID_PrivateProfileGetString("System Settings", "CustomerID", lvIniPathAndFilename)
        If Not IsNumeric(lvValueString) Then
            lvWork2 = "The Setting [System Settings] : CustomerID in file " & lvIniPathAndFilename & " is not valid."
        End If
        If lvValueString = "" And lvWork2 = "" Then 'Only Used for Service Application
            lvWork2 = "Unable to find Setting [System Settings] : CustomerID in file " & lvIniPathAndFilename
        End If
        mvarCustomerID = Val(lvValueString)

        lvValueString = ID_PrivateProfileGetString("System Settings", "ClientFileActive", lvIniPathAndFilename)
        ' ClientFileActive, ClientEqualsSupplier and PhoneFaxEditActive default to True and only
        ' an exact N turns them off; AutoGenerateClient defaults to False and needs an exact Y.
        mvarClientFileActive = True
        If lvValueString = "N" Then
            mvarClientFileActive = False
        End If
        lvValueString = ID_PrivateProfileGetString("System Settings", "AutoGenerateClient", lvIniPathAndFilename)
        mvarAutoGenerateClient = False
        If lvValueString = "Y" Then
            mvarAutoGenerateClient = True
        End If
        lvValueString = ID_PrivateProfileGetString("System Settings", "ClientEqualsSupplier", lvIniPathAndFilename)
        mvarClientEqualsSupplier = True
        If lvValueString = "N" Then
            mvarClientEqualsSupplier = False
        End If
        lvValueString = ID_PrivateProfileGetString("System Settings", "PhoneFaxEditActive", lvIniPathAndFilename)
        mvarPhoneFaxEditActive = True
        If lvValueString = "N" Then
            mvarPhoneFaxEditActive = False
        End If

        mvarLibraryRegistration = ID_PrivateProfileGetString("System Settings", "LibraryRegistration", lvIniPathAndFilename)
        mvarPatronRegistration = ID_PrivateProfileGetString("System Settings", "PatronRegistration", lvIniPathAndFilename)
        mvarSupplierRegistration = ID_PrivateProfileGetString("System Settings", "SupplierRegistration", lvIniPathAndFilename)

        lvValueString = ID_PrivateProfileGetString("Processed Requests", "QuotaTracking", lvIniPathAndFilename)
        ' QuotaTracking alone is read from [Processed Requests], and it compares
        ' case-insensitively.
        If UCase(lvValueString) = "N" Then
            mvarQuotaTracking = False
        Else
            mvarQuotaTracking = True
        End If
        'define mvarDatabaseConnection
        If lvErrorNumber <> 0 Then
            Err.Raise(lvErrorNumber, lvProcedure, lvWork2)
            Exit Sub
        End If

        ' The connection object comes from mvarDB the first time and is reused on later calls; it
        ' is closed first if open so its connection string can be replaced.
        If mvarDatabaseConnection Is Nothing Then
            mvarDatabaseConnection = Me.DB.Connection
        End If
        If mvarDatabaseConnection.State = ConnectionState.Open Then
            mvarDatabaseConnection.Close()
        End If

        Me.DB.ConnectionString = Me.DB.GetConnectionString()
        mvarDatabaseConnection.ConnectionString = Me.DB.ConnectionString

        ' open the connection
        Try
            ' A failed open raises ERROR_ODBCConnectError with the connection string in the
            ' message.
            mvarDatabaseConnection.Open()
        Catch lvError
            If lvWork2 = "" Then
                lvErrorNumber = Err.Number
                lvProcedure = lvProcedure & " - " & lvWork2
                lvWork2 = Err.Description
            End If
            lvErrorNumber = ERROR_ODBCConnectError
            Err.Raise(lvErrorNumber + vbObjectError, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, "Connection String: " & mvarDatabaseConnection.ConnectionString))
            Exit Sub
        End Try

        Try
            ' During construction mvarSection is still empty, so application settings are loaded
            ' later, by ID_LoadAppSettings.
            If mvarSection <> "" Then
                ID_LoadApplicationSettings()
            End If
        Catch lvError
            If lvWork2 = "" Then
                lvErrorNumber = Err.Number
                lvProcedure = lvProcedure & " - " & lvWork2
                lvWork2 = Err.Description
            End If
            ' A failure here becomes ERROR_MandatorySettingMissing, carrying the first recorded
            ' settings problem or, when none was recorded, the original error text.
            If lvWork2 <> "" Then
                lvErrorNumber = ERROR_MandatorySettingMissing
                Err.Raise(lvErrorNumber + vbObjectError, lvProcedure, ID_IxletecErrorMessage(lvErrorNumber, lvWork2))
                Exit Sub
            End If

            If lvErrorNumber <> 0 Then
                Err.Raise(lvErrorNumber, lvProcedure, lvWork2)
                Exit Sub
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Checks the current local time, so the answer reflects now, not the date being converted.
    ''' </summary>
    Public Function ID_IsDST() As Boolean
        Return Date.Now.IsDaylightSavingTime()
    End Function
    ''' <summary>
    ''' Returns the base UTC offset in minutes, such as -300 for UTC-5, and the standard zone name,
    ''' ignoring daylight saving; the result is always True.
    ''' </summary>
    Public Function ID_GetTimeZoneInformation(ByRef vlTimeZoneBias As Integer, ByRef vsTimeZone As String) As Boolean
        ' the .NET class TimeZone allows access to Windows Settings,
        ' which is OK if you want the current time zone, 
        ' but if you want to convert to another time zone, or figure out a time zone for a different machine,
        ' or get a list of the different time zones, see the System.TimeZoneInfo class. 
        Dim locale As System.TimeZoneInfo = System.TimeZoneInfo.Local
        vlTimeZoneBias = locale.BaseUtcOffset.TotalMinutes

        vsTimeZone = locale.StandardName

        Return True

    End Function

    ''' <summary>
    ''' ConvertTimeToUtc treats a date of Unspecified kind as local time.
    ''' </summary>
    Public Function ID_GetUTCDateTime(ByVal vdLocalDateTime As Date) As Date
        Return System.TimeZoneInfo.ConvertTimeToUtc(vdLocalDateTime)
    End Function
#End Region

End Class
