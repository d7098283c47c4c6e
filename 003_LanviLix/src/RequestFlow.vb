Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized


''' <summary>
''' ComClass exposes RequestFlow to COM clients, using the three GUID constants below as its class,
''' interface and events identifiers. Changing any of them gives the class a new COM identity, and
''' clients bound to the old values will no longer find it.
''' </summary>
<ComClass(RequestFlow.ClassId, RequestFlow.InterfaceId, RequestFlow.EventsId)> _
Public Class RequestFlow

    Public Const ClassId As String = "1bcdb0af-6521-434f-b2e3-954c15df43bb"
    Public Const InterfaceId As String = "74e22bf6-556f-412e-aa46-d6876f3e19e5"
    Public Const EventsId As String = "934522dd-9806-471e-be2f-5f4d4a8cc89d"

    Public Const DB_SQL_SERVER As Short = 1
    Public Const DB_ORACLE As Short = 2
    Public Const DB_SQLBASE As Short = 3
    Public Const DB_ACCESS As Short = 4
    Public Const DB_ORACLEB As Short = 5

    Public Const DUP_SQL_SERVER As Short = 22601
    Public Const DUP_ORACLE As Short = 20001
    Public Const DUP_SQLBASE As Short = 805
    Public Const DUP_ACCESS As Short = 3022
    Public Const DUP_ODBC As Short = 20030
    Public Const DUP_ADO As Integer = -2147217900

    Public Const P_CODE_EX As Short = 0
    Public Const P_CODE_RE As Short = 1
    Public Const P_CODE_DEMO As Short = 5
    Public Const P_CODE_PLUS As Short = 7
    ''' <summary>
    ''' 8 is the value New tests mvarProductCode against to decide whether an activation key must be
    ''' checked.
    ''' </summary>
    Public Const P_CODE_ILL As Short = 8

    Public Const CUST_EXPRESS As Short = 1000
    Public Const CUST_UofA As Short = 1001
    Public Const CUST_NLM As Short = 1002
    Public Const CUST_ALSADEX As Short = 1003
    Public Const CUST_LHL As Short = 1004
    Public Const CUST_UofM As Short = 1005
    Public Const CUST_ACU As Short = 1006
    Public Const CUST_ALU As Short = 1007
    Public Const CUST_AEAU As Short = 1008
    Public Const CUST_NBFU As Short = 1009
    Public Const CUST_NFSM As Short = 1010
    Public Const CUST_NSHD As Short = 1011
    Public Const CUST_NSWU As Short = 1012
    Public Const CUST_NBSAM As Short = 1013
    Public Const CUST_PCU As Short = 1014
    Public Const CUST_NIH As Short = 1015
    Public Const CUST_HF As Short = 1016
    Public Const CUST_AL As Short = 1017
    Public Const CUST_NORVALIO As Short = 1018
    Public Const CUST_NBMOU As Short = 1019
    Public Const CUST_NBSU As Short = 1020
    Public Const CUST_NFSMM As Short = 1021
    Public Const CUST_NSHDM As Short = 1022
    Public Const CUST_NFSCF As Short = 1023
    Public Const CUST_NFCBM As Short = 1024
    Public Const CUST_OOG As Short = 1025
    Public Const CUST_OOM As Short = 1026
    Public Const CUST_ACUM As Short = 1027
    Public Const CUST_ACUL As Short = 1028
    Public Const CUST_MWNJM As Short = 1029
    Public Const CUST_ALR As Short = 1030
    Public Const CUST_NAL As Short = 1031
    Public Const CUST_MWL As Short = 1032
    Public Const CUST_MWSBM As Short = 1033
    Public Const CUST_NBESLM As Short = 1034
    Public Const CUST_NBSCU As Short = 1035
    Public Const CUST_NSAS As Short = 1036
    Public Const CUST_UVA As Short = 1037
    Public Const CUST_ANL As Short = 1038
    Public Const CUST_ARC As Short = 1101
    Public Const CUST_ECRC As Short = 1102
    Public Const CUST_IxletecILL As Short = 7777

    ''' <summary>
    ''' Error codes for this class. They are raised as vbObjectError plus the code and turned into
    ''' text by ID_IxletecErrorMessage. New recovers them by subtracting vbObjectError from
    ''' Err.Number. Any number not listed here maps to the text "Unknown Error", which New treats as
    ''' the sign to keep the raw description.
    ''' </summary>
    Public Const ERROR_NoError As Short = 0
    Public Const ERROR_IxletecINIAccessError As Short = 1000
    Public Const ERROR_MandatorySettingMissing As Short = 1001
    Public Const ERROR_RequestFlowNotConfigured As Short = 1002
    Public Const ERROR_RequestFlowViewNotConfigured As Short = 1003
    Public Const ERROR_RequestFlowFieldMissing As Short = 1004
    Public Const ERROR_RequestFlowNotActive As Short = 1005
    Public Const ERROR_RequestFlowInvalidRequest As Short = 1006
    Public Const ERROR_InvalidDatabaseBrand As Short = 1007
    Public Const ERROR_ODBCConnectError As Short = 1008
    Public Const ERROR_TransactionFailed As Short = 1009
    Public Const ERROR_MandatoryParameterMissing As Short = 1010
    Public Const ERROR_ApplicationNotConfigured As Short = 1011
    Public Const ERROR_ApplicationInvalidUserID As Short = 1012
    Public Const ERROR_UCalcParsingError As Short = 1013
    Public Const ERROR_RequestIncomplete As Short = 1014
    Public Const ERROR_InvalidProperty As Short = 1015
    Public Const ERROR_RequestNumberReadOnly As Short = 1016
    Public Const ERROR_ProductActivationFailed As Short = 1017
    Public Const ERROR_UNKNOWN As Short = 9999

    ''' <summary>
    ''' The one connection every query in this class uses. ID_LoadIxletecINISettings takes it from
    ''' mvarDB the first time, sets its connection string and opens it. Later methods reopen it only
    ''' when its State is Closed.
    ''' </summary>
    Private mvarDatabaseConnection As System.Data.Common.DbConnection
    ''' <summary>
    ''' Set by ID_TerminateApp from the ID_APPLICATION row for this Application and Identifier, or
    ''' to 0 when it falls back to the System row. ID_SearchQueue filters IDV_REQUESTFLOW by this
    ''' value, so a search made before ID_TerminateApp has run uses 0.
    ''' </summary>
    Private mvarApplicationID As Short
    Private mvarStatusLocation As String
    Private mvarSoloApp As Boolean
    Private mvarApplication As String
    ''' <summary>
    ''' Holds the application name, or "Application - Identifier" when an identifier is set. It
    ''' names the INI section that ID_LoadApplicationSettings reads and the log file that
    ''' ID_WriteLogEntry writes. It is rebuilt whenever either part changes.
    ''' </summary>
    Private mvarIdentifier As String
    Private mvarSection As String
    ''' <summary>
    ''' mvarIxletecRootSuggestion is only the folder where Ixletec.INI is first looked for.
    ''' mvarIxletecRoot is the IxletecRoot value read from that file, given a trailing backslash at
    ''' load. It is the base for later INI reads, the Logs folder and the default temp folder.
    ''' </summary>
    Private mvarIxletecRoot As String
    Private mvarIxletecRootSuggestion As String
    ''' <summary>
    ''' Minutes that ID_DateToInsUpdFormat adds to local times when mvarAdjustByTimeZone is True.
    ''' Both come from [System Settings], and the daylight bias is folded in once, at load time.
    ''' </summary>
    Private mvarSystemTimeZoneBias As Short
    Private mvarAdjustByTimeZone As Boolean
    Private mvarODBCDataSource As String
    Private mvarDatabaseServer As String
    Private mvarSqlDatabaseID As String
    Private mvarSqlUserID As String
    Private mvarSqlUserPassword As String
    Private mvarTurnEncryptionOn As Boolean
    Private mvarSqlDuplicateErrorNo As Short
    Private mvarContactName As String
    Private mvarInstitutionName As String
    Private mvarSerialNumber As String
    Private mvarDefaultSupplier As String
    ''' <summary>
    ''' The fifth character of the serial number, as a number. 8 makes New require a valid
    ''' activation key; any other value turns every feature flag on.
    ''' </summary>
    Private mvarProductCode As Short
    Private mvarCustomerID As Short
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
    Private mvarAppDisplayArea As Short
    Private mvarUpdateStatus1 As String
    Private mvarUpdateStatus2 As String
    Private mvarUpdateStatus3 As String
    Private mvarWhereClause As String
    Private mvarOrderByClause As String
    ''' <summary>
    ''' Upper limit on the rows ID_SearchQueue loads. It is kept between 1 and 30000 and defaults to
    ''' 5000.
    ''' </summary>
    Private mvarMaxResult As Short
    ''' <summary>
    ''' Lies between -1 and 60 after loading, and is -1 when the setting is absent. ID_TerminateApp
    ''' uses it when called without an Integer argument; a value of 0 there means stop without
    ''' checking the login status.
    ''' </summary>
    Private mvarWaitTime As Short
    Private mvarEmailRecipient As String
    Private mvarTempDirectory As String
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
    ''' <summary>
    ''' Queue state filled by ID_SearchQueue. The collection holds at most mvarMaxResult rows,
    ''' mvarQueueCount is their number, mvarQueueRecord is the 1-based position of the current row
    ''' (0 when empty), and mvarQueueEOF is True when no row is current.
    ''' </summary>
    Private mvarQueueRecords As QueueRecords
    Private mvarQueueEOF As Boolean
    Private mvarQueueRecord As Integer
    Private mvarQueueCount As Integer
    ''' <summary>
    ''' Current request fields. ID_SearchQueue copies them from the first queue record, or clears
    ''' them when the search finds nothing.
    ''' </summary>
    Private mvarEventID As Short
    Private mvarQueueType As String
    Private mvarRequestNumber As String
    Private mvarRequestType As String
    Private mvarRequestStatus As String
    Private mvarExceptionCode As String
    Private mvarCheckedOut As Boolean
    Private mvarEventDesc As String
    Private mvarNextEventDesc As String
    ''' <summary>
    ''' Text of the latest soft failure. It is set by methods that return False instead of raising,
    ''' such as ID_ValidateLogin, ID_SendMailNotification and ID_ParseActivationKey, and by New when
    ''' the activation check fails.
    ''' </summary>
    Private mvarLastErrorMessage As String
    ''' <summary>
    ''' Loaded once in New from ID_EVENT, each entry keyed by its EVENT_ID as text. ID_SearchQueue
    ''' uses that key to look up the description of the current event.
    ''' </summary>
    Private mvarEvents As Events
    Private mvarFields As Fields
    ''' <summary>
    ''' Feature flags set in New from the product code and the activation key. mvarIxletecActive
    ''' gates ID_LoadAppSettings; the others record which features the key enables.
    ''' </summary>
    Private mvarIxletecActive As Boolean
    Private mvarIxletecSearchActive As Boolean
    Private mvarIxletecScanningActive As Boolean
    Private mvarIxletecAccessActive As Boolean
    Private mvarIxletecISOILLActive As Boolean
    Private mvarIxletecNCIPActive As Boolean
    Private mvarIxletecOCLCActive As Boolean
    Private mvarIxletecDoclineActive As Boolean
    ''' <summary>
    ''' End date decoded from the activation key (or a year from today when no key is needed), and
    ''' the whole days left until it, which New computes against today.
    ''' </summary>
    Private mvarIxletecActiveToDate As Date
    Private mvarIxletecActiveDays As Short
    Private mvarValidAddress As ValidAddress
    Private mvarSpecialCharacters As SpecialCharacters
    Private mvarStopWords As StopWords
    Private mvarDB As DB


#Region "***** READ ONLY (Public) PROPERTIES *****"
    ReadOnly Property DB As DB
        Get
            DB = mvarDB
        End Get
    End Property
    ReadOnly Property DatabaseConnection As System.Data.Common.DbConnection
        Get
            DatabaseConnection = mvarDatabaseConnection
        End Get
    End Property
    ReadOnly Property ApplicationID As Short
        Get
            ApplicationID = mvarApplicationID
        End Get
    End Property
    Property StatusLocation As String
        Get
            StatusLocation = mvarStatusLocation
        End Get
        Set(ByVal value As String)
            mvarStatusLocation = value
        End Set
    End Property
    ReadOnly Property SoloApp As Boolean
        Get
            SoloApp = mvarSoloApp
        End Get
    End Property
    ''' <summary>
    ''' The value is trimmed. The section name is rebuilt here and in the Identifier setter, so the
    ''' two stay consistent whichever is set last; e.g. Application "Loader" with Identifier "East"
    ''' gives Section "Loader - East".
    ''' </summary>
    Property Application As String
        Get
            Application = mvarApplication
        End Get
        Set(ByVal value As String)
            mvarApplication = Trim$(value)
            If mvarIdentifier = "" Then
                mvarSection = mvarApplication
            Else
                mvarSection = mvarApplication & " - " & mvarIdentifier
            End If
        End Set
    End Property
    ''' <summary>
    ''' A blank identifier makes Section just the application name, so logs and INI reads then use
    ''' the plain application section.
    ''' </summary>
    Property Identifier As String
        Get
            Identifier = mvarIdentifier
        End Get
        Set(ByVal value As String)
            mvarIdentifier = Trim$(value)
            If mvarIdentifier = "" Then
                mvarSection = mvarApplication
            Else
                mvarSection = mvarApplication & " - " & mvarIdentifier
            End If
        End Set
    End Property
    ReadOnly Property Section As String
        Get
            Section = mvarSection
        End Get
    End Property
    ''' <summary>
    ''' Built from IxletecRoot, the value read from the INI file, not from the folder New was given.
    ''' It names the same file only when IxletecRoot points at the folder where the INI was found.
    ''' </summary>
    ReadOnly Property CompleteIxletecIniPath As String
        Get
            CompleteIxletecIniPath = System.IO.Path.Combine(IxletecRoot, "Ixletec.INI")
        End Get
    End Property
    Property IxletecRoot As String
        Get
            IxletecRoot = mvarIxletecRoot
        End Get
        Set(ByVal value As String)
            mvarIxletecRoot = value
        End Set
    End Property
    ReadOnly Property SystemTimeZoneBias As Short
        Get
            SystemTimeZoneBias = mvarSystemTimeZoneBias
        End Get
    End Property
    ReadOnly Property AdjustByTimeZone As Boolean
        Get
            AdjustByTimeZone = mvarAdjustByTimeZone
        End Get
    End Property
    ReadOnly Property OdbcDataSource As String
        Get
            OdbcDataSource = mvarODBCDataSource
        End Get
    End Property
    ReadOnly Property DatabaseServer As String
        Get
            DatabaseServer = mvarDatabaseServer
        End Get
    End Property
    ReadOnly Property SqlDatabaseID As String
        Get
            SqlDatabaseID = mvarSqlDatabaseID
        End Get
    End Property
    ReadOnly Property SqlUserID As String
        Get
            SqlUserID = mvarSqlUserID
        End Get
    End Property
    ReadOnly Property SqlUserPassword As String
        Get
            SqlUserPassword = mvarSqlUserPassword
        End Get
    End Property
    ReadOnly Property TurnEncryptionOn As Boolean
        Get
            TurnEncryptionOn = mvarTurnEncryptionOn
        End Get
    End Property
    ReadOnly Property SqlDuplicateErrorNo As Short
        Get
            SqlDuplicateErrorNo = mvarSqlDuplicateErrorNo
        End Get
    End Property
    ReadOnly Property ContactName As String
        Get
            ContactName = mvarContactName
        End Get
    End Property
    ReadOnly Property InstitutionName As String
        Get
            InstitutionName = mvarInstitutionName
        End Get
    End Property
    ''' <summary>
    ''' Changing it after New does not recheck the activation key. ID_LoadApplicationSettings and
    ''' ID_ValidateLogin pass the current value to the password helpers as their key argument.
    ''' </summary>
    Property SerialNumber As String
        Get
            SerialNumber = mvarSerialNumber
        End Get
        Set(ByVal value As String)
            mvarSerialNumber = value
        End Set
    End Property
    Property DefaultSupplier As String
        Get
            DefaultSupplier = mvarDefaultSupplier
        End Get
        Set(ByVal value As String)
            mvarDefaultSupplier = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a Short but exposed as text, e.g. 8 is returned as "8".
    ''' </summary>
    ReadOnly Property ProductCode As String
        Get
            ProductCode = CStr(mvarProductCode)
        End Get
    End Property
    Property CustomerID As Short
        Get
            CustomerID = mvarCustomerID
        End Get
        Set(ByVal value As Short)
            mvarCustomerID = value
        End Set
    End Property
    ReadOnly Property ClientFileActive As Boolean
        Get
            ClientFileActive = mvarClientFileActive
        End Get
    End Property
    ReadOnly Property AutoGenerateClient As Boolean
        Get
            AutoGenerateClient = mvarAutoGenerateClient
        End Get
    End Property
    ReadOnly Property ClientEqualsSupplier As Boolean
        Get
            ClientEqualsSupplier = mvarClientEqualsSupplier
        End Get
    End Property
    ReadOnly Property PhoneFaxEditActive As Boolean
        Get
            PhoneFaxEditActive = mvarPhoneFaxEditActive
        End Get
    End Property
    ReadOnly Property LibraryRegistration As String
        Get
            LibraryRegistration = mvarLibraryRegistration
        End Get
    End Property
    ReadOnly Property PatronRegistration As String
        Get
            PatronRegistration = mvarPatronRegistration
        End Get
    End Property
    ReadOnly Property SupplierRegistration As String
        Get
            SupplierRegistration = mvarSupplierRegistration
        End Get
    End Property
    ReadOnly Property QuotaTracking As Boolean
        Get
            QuotaTracking = mvarQuotaTracking
        End Get
    End Property
    ''' <summary>
    ''' Setting a user ID before ID_LoadApplicationSettings runs stops that method from reading
    ''' AppLoginUserID and AppLoginPassword from the INI.
    ''' </summary>
    Property AppLoginUserID As String
        Get
            AppLoginUserID = mvarAppLoginUserID
        End Get
        Set(ByVal value As String)
            mvarAppLoginUserID = value
        End Set
    End Property
    Property AppLoginPassword As String
        Get
            AppLoginPassword = mvarAppLoginPassword
        End Get
        Set(ByVal value As String)
            mvarAppLoginPassword = value
        End Set
    End Property
    ReadOnly Property AppDisplayArea As Short
        Get
            AppDisplayArea = mvarAppDisplayArea
        End Get
    End Property
    ReadOnly Property UpdateStatus1 As String
        Get
            UpdateStatus1 = mvarUpdateStatus1
        End Get
    End Property
    ReadOnly Property UpdateStatus2 As String
        Get
            UpdateStatus2 = mvarUpdateStatus2
        End Get
    End Property
    ReadOnly Property UpdateStatus3 As String
        Get
            UpdateStatus3 = mvarUpdateStatus3
        End Get
    End Property
    ''' <summary>
    ''' Inserted verbatim, inside parentheses, into the WHERE clause of ID_SearchQueue.
    ''' ID_LoadApplicationSettings loads the INI value, and a caller can replace it before
    ''' searching.
    ''' </summary>
    Property WhereClause As String
        Get
            WhereClause = mvarWhereClause
        End Get
        Set(ByVal value As String)
            mvarWhereClause = value
        End Set
    End Property
    Property OrderByClause As String
        Get
            OrderByClause = mvarOrderByClause
        End Get
        Set(ByVal value As String)
            mvarOrderByClause = value
        End Set
    End Property
    ReadOnly Property MaxResult As Short
        Get
            MaxResult = mvarMaxResult
        End Get
    End Property
    ReadOnly Property WaitTime As Short
        Get
            WaitTime = mvarWaitTime
        End Get
    End Property
    ReadOnly Property EmailRecipient As String
        Get
            EmailRecipient = mvarEmailRecipient
        End Get
    End Property
    ReadOnly Property TempDirectory As String
        Get
            TempDirectory = mvarTempDirectory
        End Get
    End Property
    ReadOnly Property DebugMode As Boolean
        Get
            DebugMode = mvarDebugMode
        End Get
    End Property
    ReadOnly Property AppLoginGroup As String
        Get
            AppLoginGroup = mvarAppLoginGroup
        End Get
    End Property
    ReadOnly Property AppLoginLibraryID As Integer
        Get
            AppLoginLibraryID = mvarAppLoginLibraryID
        End Get
    End Property
    ReadOnly Property AppLoginAccessAllRequests As Boolean
        Get
            AppLoginAccessAllRequests = mvarAppLoginAccessAllRequests
        End Get
    End Property
    ReadOnly Property AppLoginBorrowLendFlag As String
        Get
            AppLoginBorrowLendFlag = mvarAppLoginBorrowLendFlag
        End Get
    End Property
    Property AppLoginCurrentForm As String
        Get
            AppLoginCurrentForm = mvarAppLoginCurrentForm
        End Get
        Set(ByVal value As String)
            mvarAppLoginCurrentForm = value
        End Set
    End Property
    ReadOnly Property AppLoginCurrentFormAdd As Boolean
        Get
            AppLoginCurrentFormAdd = mvarAppLoginCurrentFormAdd
        End Get
    End Property
    ReadOnly Property AppLoginCurrentFormUpdate As Boolean
        Get
            AppLoginCurrentFormUpdate = mvarAppLoginCurrentFormUpdate
        End Get
    End Property
    ReadOnly Property AppLoginCurrentFormDelete As Boolean
        Get
            AppLoginCurrentFormDelete = mvarAppLoginCurrentFormDelete
        End Get
    End Property
    Property AppLoginParentForm As String
        Get
            AppLoginParentForm = mvarAppLoginParentForm
        End Get
        Set(ByVal value As String)
            mvarAppLoginParentForm = value
        End Set
    End Property
    Property LibraryID As Integer
        Get
            LibraryID = mvarLibraryID
        End Get
        Set(ByVal value As Integer)
            mvarLibraryID = value
        End Set
    End Property
    Property PatronID As String
        Get
            PatronID = mvarPatronID
        End Get
        Set(ByVal value As String)
            mvarPatronID = value
        End Set
    End Property
    Property UpdateStatus As String
        Get
            UpdateStatus = mvarUpdateStatus
        End Get
        Set(ByVal value As String)
            mvarUpdateStatus = value
        End Set
    End Property

    ReadOnly Property OSisNT As Boolean
        Get
            OSisNT = mvarOSisNT
        End Get
    End Property

    ''' <summary>
    ''' Created on first read, so callers never receive Nothing. ID_SearchQueue replaces it with a
    ''' fresh collection on each search.
    ''' </summary>
    ReadOnly Property QueueRecords() As QueueRecords
        Get
            If mvarQueueRecords Is Nothing Then
                mvarQueueRecords = New QueueRecords()
            End If
            QueueRecords = mvarQueueRecords
        End Get
    End Property
    ''' <summary>
    ''' True from construction onward, and after any search that finds no rows.
    ''' </summary>
    ReadOnly Property QueueEOF As Boolean
        Get
            QueueEOF = mvarQueueEOF
        End Get
    End Property
    ''' <summary>
    ''' Setting it only stores the position; the current request fields do not move with it.
    ''' </summary>
    Property QueueRecord As Integer
        Get
            QueueRecord = mvarQueueRecord
        End Get
        Set(ByVal value As Integer)
            mvarQueueRecord = value
        End Set
    End Property
    ReadOnly Property QueueCount As Integer
        Get
            QueueCount = mvarQueueCount
        End Get
    End Property
    ReadOnly Property EventID As Integer
        Get
            EventID = mvarEventID
        End Get
    End Property
    ReadOnly Property QueueType As String
        Get
            QueueType = mvarQueueType
        End Get
    End Property
    ''' <summary>
    ''' Writable only while no queue is loaded (mvarQueueCount = 0). After a search that finds rows
    ''' it raises ERROR_RequestNumberReadOnly, until a later ID_SearchQueue resets the count and
    ''' finds nothing.
    ''' </summary>
    Property RequestNumber As String
        Get
            RequestNumber = mvarRequestNumber
        End Get
        Set(ByVal value As String)
            If mvarQueueCount = 0 Then
                mvarRequestNumber = value
            Else
                'The Request Number is read only while a Queue is being processed.
                Err.Raise(vbObjectError + ERROR_RequestNumberReadOnly, "RequestFlow Class (Let RequestNumber)", ID_IxletecErrorMessage(ERROR_RequestNumberReadOnly))
            End If
        End Set
    End Property
    ReadOnly Property RequestType As String
        Get
            RequestType = mvarRequestType
        End Get
    End Property
    ReadOnly Property RequestStatus As String
        Get
            RequestStatus = mvarRequestStatus
        End Get
    End Property
    ReadOnly Property ExceptionCode As String
        Get
            ExceptionCode = mvarExceptionCode
        End Get
    End Property
    ReadOnly Property CheckedOut As Boolean
        Get
            CheckedOut = mvarCheckedOut
        End Get
    End Property
    ReadOnly Property EventDesc As String
        Get
            EventDesc = mvarEventDesc
        End Get
    End Property
    ReadOnly Property NextEventDesc As String
        Get
            NextEventDesc = mvarNextEventDesc
        End Get
    End Property
    ReadOnly Property LastErrorMessage As String
        Get
            LastErrorMessage = mvarLastErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' New normally fills this collection from ID_EVENT; the lazy creation only covers use before
    ''' or without that load.
    ''' </summary>
    ReadOnly Property Events() As Events
        Get
            If mvarEvents Is Nothing Then
                mvarEvents = New Events()
            End If
            Events = mvarEvents
        End Get
    End Property
    ReadOnly Property Fields() As Fields
        Get
            If mvarFields Is Nothing Then
                mvarFields = New Fields()
            End If
            Fields = mvarFields
        End Get
    End Property
    ReadOnly Property IxletecActive As Boolean
        Get
            IxletecActive = mvarIxletecActive
        End Get
    End Property
    ReadOnly Property IxletecSearchActive As Boolean
        Get
            IxletecSearchActive = mvarIxletecSearchActive
        End Get
    End Property
    ReadOnly Property IxletecScanningActive As Boolean
        Get
            IxletecScanningActive = mvarIxletecScanningActive
        End Get
    End Property
    ReadOnly Property IxletecAccessActive As Boolean
        Get
            IxletecAccessActive = mvarIxletecAccessActive
        End Get
    End Property
    ReadOnly Property IxletecISOILLActive As Boolean
        Get
            IxletecISOILLActive = mvarIxletecISOILLActive
        End Get
    End Property
    ReadOnly Property IxletecNCIPActive As Boolean
        Get
            IxletecNCIPActive = mvarIxletecNCIPActive
        End Get
    End Property
    ReadOnly Property IxletecDoclineActive As Boolean
        Get
            IxletecDoclineActive = mvarIxletecDoclineActive
        End Get
    End Property
    ReadOnly Property IxletecOCLCActive As Boolean
        Get
            IxletecOCLCActive = mvarIxletecOCLCActive
        End Get
    End Property
    ReadOnly Property IxletecActiveToDate As Date
        Get
            IxletecActiveToDate = mvarIxletecActiveToDate
        End Get
    End Property
    ReadOnly Property IxletecActiveDays As Short
        Get
            IxletecActiveDays = mvarIxletecActiveDays
        End Get
    End Property
    ReadOnly Property ValidAddress() As ValidAddress
        Get
            If mvarValidAddress Is Nothing Then
                mvarValidAddress = New ValidAddress()
            End If
            ValidAddress = mvarValidAddress
        End Get
    End Property
    ''' <summary>
    ''' Created empty on first read unless a caller assigns its own instance through the setter.
    ''' </summary>
    Property SpecialCharacters() As SpecialCharacters
        Get
            If mvarSpecialCharacters Is Nothing Then
                mvarSpecialCharacters = New SpecialCharacters()
            End If
            SpecialCharacters = mvarSpecialCharacters
        End Get
        Set(ByVal value As SpecialCharacters)
            mvarSpecialCharacters = value
        End Set
    End Property
    Property StopWords() As StopWords
        Get
            If mvarStopWords Is Nothing Then
                mvarStopWords = New StopWords()
            End If
            StopWords = mvarStopWords
        End Get
        Set(ByVal value As StopWords)
            mvarStopWords = value
        End Set
    End Property

#End Region

#Region "CheckForExpiredRequests"
    Public Sub CheckForExpiredRequests()


    End Sub
#End Region

#Region "ID_LoadAppSettings"

    'This is the FIRST thing the calling application does!
    Public Function ID_LoadAppSettings(ByVal vsApplication As String, Optional ByRef vsIdentifier As String = "", _
                                       Optional ByRef vsAppLoginUserID As String = "", _
                                       Optional ByRef vsAppLoginPassword As String = "") As Boolean

        ' Starts as active and is cleared when New's activation check left the system inactive or
        ' when ID_TerminateApp says this instance must stop. Must be called after New, because New
        ' sets IxletecRoot, the connection and mvarIxletecActive.
        Dim vbActive As Boolean = True

        mvarApplication = Trim$(vsApplication)
        mvarIdentifier = Trim$(vsIdentifier)
        If mvarIdentifier = "" Then
            mvarSection = mvarApplication
        Else
            mvarSection = mvarApplication & " - " & mvarIdentifier
        End If
        ' A caller-supplied user ID replaces the INI login, so ID_LoadApplicationSettings skips
        ' reading AppLoginUserID and AppLoginPassword. An empty password defaults to the user ID
        ' itself, e.g. user "clerk" with no password logs in as clerk/clerk.
        If Trim$(vsAppLoginUserID) <> "" Then
            mvarAppLoginUserID = Trim$(vsAppLoginUserID)
            mvarAppLoginPassword = Trim$(vsAppLoginPassword)
            If mvarAppLoginPassword = "" Then
                mvarAppLoginPassword = mvarAppLoginUserID
            End If
        End If

        ' Reads this section's settings, including the WaitTime that ID_TerminateApp would
        ' otherwise use, before the login status is checked.
        ID_LoadApplicationSettings()
        ' When mvarIxletecActive is False, ID_TerminateApp is not called and mvarLastErrorMessage
        ' keeps the reason New recorded.
        If mvarIxletecActive = False Then
            vbActive = False
        Else
            ' With -1, ID_TerminateApp validates the login and returns without acting on a ONCE
            ' status. It returns True only for the status "OUT", and raises when the login fails.
            If ID_TerminateApp(-1) = True Then
                vbActive = False
                mvarLastErrorMessage = "Attempting to run when system is inactive."
            End If
        End If
        ID_LoadAppSettings = vbActive


    End Function
#End Region

#Region "ID_LoadApplicationSettings"
    ''' <summary>
    ''' Reads the per-application section (mvarSection) of Ixletec.INI under IxletecRoot into the
    ''' fields, range-checking numeric values. It needs IxletecRoot from ID_LoadIxletecINISettings,
    ''' which calls it only when a section is already set; ID_LoadAppSettings also calls it.
    ''' </summary>
    Public Sub ID_LoadApplicationSettings()
        Dim vlErrorNumber As Integer
        Dim vsINIPath As String
        Dim vsReturn As String
        Dim vsSource As String
        Dim aes As New AES

        vsSource = "ID_LoadApplicationSettings"
        vsINIPath = CompleteIxletecIniPath

        'Make sure the file exists, and it can be accessed.
        Dim fi As New System.IO.FileInfo(vsINIPath)
        ' A missing file is logged with just the method name, then raised as
        ' ERROR_IxletecINIAccessError with the searched path appended.
        If Not fi.Exists Then
            vlErrorNumber = ERROR_IxletecINIAccessError
            ID_WriteLogEntry(vsSource, "", "L")
            Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "Looking in directory: " & vsINIPath))
            Exit Sub
        End If

        'Simple Logon UserID and Password - no connection to the AccessUser table.
        If mvarAppLoginUserID = "" Then
            ' Runs only when no login was supplied. The INI user defaults to SYSTEM when blank.
            ' The INI password goes through CheckAndDecryptPassword with the serial number as key,
            ' and also becomes SYSTEM when the result is blank.
            mvarAppLoginUserID = ID_PrivateProfileGetString(mvarSection, "AppLoginUserID", vsINIPath)
            If mvarAppLoginUserID = "" Then
                mvarAppLoginUserID = "SYSTEM"
            End If
            mvarAppLoginPassword = ID_PrivateProfileGetString(mvarSection, "AppLoginPassword", vsINIPath)
            mvarAppLoginPassword = aes.CheckAndDecryptPassword(mvarAppLoginPassword, mvarSerialNumber)
            If mvarAppLoginPassword = "" Then
                mvarAppLoginPassword = "SYSTEM"
            End If
        End If

        ' Val reads unparseable text as 0, and CShort throws for values outside the Short range,
        ' e.g. 70000, before the Select runs. Any value other than 0 to 4 or 9 becomes 0.
        mvarAppDisplayArea = CShort(Val(ID_PrivateProfileGetString(mvarSection, "AppDisplayArea", vsINIPath)))
        Select Case mvarAppDisplayArea
            Case 0, 1, 2, 3, 4, 9
            Case Else
                mvarAppDisplayArea = 0
        End Select

        mvarUpdateStatus1 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus1", vsINIPath)
        ' Each status is cut to 20 characters first and trimmed afterwards, so a value with
        ' leading spaces keeps fewer than 20 visible characters.
        mvarUpdateStatus1 = Trim$(Left$(mvarUpdateStatus1, 20))
        mvarUpdateStatus2 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus2", vsINIPath)
        mvarUpdateStatus2 = Trim$(Left$(mvarUpdateStatus2, 20))
        mvarUpdateStatus3 = ID_PrivateProfileGetString(mvarSection, "UpdateStatus3", vsINIPath)
        mvarUpdateStatus3 = Trim$(Left$(mvarUpdateStatus3, 20))
        ' Both clauses are used as given by ID_SearchQueue; an empty OrderByClause there means
        ' ordering by REQUEST_NUMBER.
        mvarWhereClause = ID_PrivateProfileGetString(mvarSection, "WhereClause", vsINIPath)
        mvarOrderByClause = ID_PrivateProfileGetString(mvarSection, "OrderByClause", vsINIPath)
        mvarMaxResult = CShort(Val(ID_PrivateProfileGetString(mvarSection, "MaxResult", vsINIPath)))
        ' Out-of-range values fall back to 5000, e.g. 0 or -3; 30000 is kept. Text outside the
        ' Short range has already made CShort throw.
        If mvarMaxResult < 1 Or mvarMaxResult > 30000 Then
            mvarMaxResult = 5000
        End If

        ' An absent WaitTime becomes -1, which is distinct from an explicit "0". Other values are
        ' clamped, e.g. "90" to 60 and "-5" to -1, and non-numeric text reads as 0.
        vsReturn = ID_PrivateProfileGetString(mvarSection, "WaitTime", vsINIPath)
        If vsReturn = "" Then
            mvarWaitTime = -1
        Else
            mvarWaitTime = CShort(Val(vsReturn))
            If mvarWaitTime > 60 Then
                mvarWaitTime = 60
            ElseIf mvarWaitTime < -1 Then
                mvarWaitTime = -1
            End If
        End If
        mvarEmailRecipient = ID_PrivateProfileGetString(mvarSection, "EmailRecipient", vsINIPath)

        mvarTempDirectory = ID_PrivateProfileGetString(mvarSection, "TempDirectory", vsINIPath)
        If mvarTempDirectory = "" Then
            ' Defaults to the temp folder under IxletecRoot. Both branches leave the value ending
            ' in a backslash; ID_SendMailNotification creates its GUID folders under it.
            mvarTempDirectory = System.IO.Path.Combine(mvarIxletecRoot, "temp") & "\"
        ElseIf Right$(mvarTempDirectory, 1) <> "\" Then
            mvarTempDirectory = mvarTempDirectory & "\"
        End If

        ' Only an exact, upper-case "Y" turns debug mode on. Debug mode adds database logging to
        ' many methods and raises ID_WriteLogEntry's rollover size.
        vsReturn = ID_PrivateProfileGetString(mvarSection, "DebugMode", vsINIPath)
        mvarDebugMode = False
        If vsReturn = "Y" Then
            mvarDebugMode = True
        End If


    End Sub
#End Region

#Region "ID_PrivateProfileGetInt"
    ''' <summary>
    ''' Reads the setting through ID_PrivateProfileGetString and parses it with Integer.TryParse. A
    ''' missing or empty value returns defaultVal silently; unparseable text, e.g. "12a", is logged
    ''' and also returns defaultVal.
    ''' </summary>
    Function ID_PrivateProfileGetInt(ByVal vsSection As String, _
                       ByVal vsSetting As String, _
                       ByVal vsFileName As String, _
                       Optional defaultVal As Integer = 0) As Integer

        Dim vsSource As String
        Dim fullPath As String
        Dim strInt As String
        Dim i As Integer
        vsSource = "ID_PrivateProfileGetInt"
        fullPath = System.IO.Path.GetFullPath(vsFileName)
        strInt = ID_PrivateProfileGetString(vsSection, vsSetting, vsFileName)
        If String.IsNullOrEmpty(strInt) Then
            Return defaultVal
        Else
            If Not Integer.TryParse(strInt, i) Then
                ID_WriteLogEntry(vsSource, String.Format("[{0}]: {1}={2} could not be parsed to an Integer", vsSection, vsSetting, strInt), "L")
                Return defaultVal
            Else
                Return i
            End If
        End If

    End Function
#End Region

#Region "ID_PrivateProfileGetString"
    ''' <summary>
    ''' Upper limit for viKeyLength in ID_PrivateProfileGetString, and the byte size of the buffer
    ''' ID_PrivateProfileGetSection allocates.
    ''' </summary>
    Private Const MaxIniBuffer As Integer = 32767 'From Microsoft

    ''' <summary>
    ''' The ANSI entry point is named explicitly. The value is written into the StringBuilder, and
    ''' passing "" as lpDefault makes a missing key, section or file come back empty.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileStringA", SetLastError:=True)> _
    Private Shared Function API_GetPrivateProfileStringByKeyName(ByVal lpAppName As String, _
                ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
                ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' No A or W suffix is given, so the marshaller resolves the name with the default ANSI
    ''' character set. The section arrives in unmanaged memory as null-separated key=value strings
    ''' ended by an extra null, and the return value counts the characters copied, excluding the
    ''' final null.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileSection", SetLastError:=True)> _
    Private Shared Function API_GetPrivateProfileSection( _
            ByVal lpAppName As String, _
            ByVal lpReturnedString As IntPtr, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Int16
    End Function

    ''' <summary>
    ''' Returns the trimmed value of one key, or "" when the key, section or file is missing or the
    ''' call fails (failures are logged). viKeyLength is ByRef and is reset to 256 when outside 3 to
    ''' MaxIniBuffer, so the caller's variable can change.
    ''' </summary>
    Public Function ID_PrivateProfileGetString(ByVal vsSection As String, _
                                               ByVal vsSetting As String, _
                                               ByVal vsFileName As String, _
                                               Optional ByRef viKeyLength As Short = 256) As String

        Dim vsSource As String
        Dim sb As StringBuilder

        On Error GoTo ErrorHandler
        vsSource = "ID_PrivateProfileGetString"
        ID_PrivateProfileGetString = ""

        If viKeyLength < 3 Or viKeyLength > MaxIniBuffer Then
            viKeyLength = 256
        End If

        sb = New StringBuilder(1024)

        ' The size passed is viKeyLength - 1 and includes the terminating null, so with the
        ' default 256 a longer value is cut to 254 characters.
        API_GetPrivateProfileStringByKeyName(vsSection, vsSetting, "", sb, viKeyLength - 1, vsFileName)
        Return Trim$(sb.ToString())

ErrorHandler:
        ID_WriteLogEntry(vsSource, "Error: " & CStr(Err.Number) & " - " & Err.Description, "L")
        Exit Function

    End Function

#End Region

#Region "ID_PrivateProfileGetSection"
    ''' <summary>
    ''' Returns every key=value pair of one section as a NameValueCollection, or Nothing when the
    ''' file does not exist, the section is missing or empty, or an error occurs (logged). Entries
    ''' without "=" are dropped, and a repeated key adds a second value under the same name.
    ''' </summary>
    Public Function ID_PrivateProfileGetSection(ByVal vsFileName As String, _
                                          ByVal vsSection As String) As NameValueCollection

        On Error GoTo ErrorHandler
        Dim vsSource As String
        Dim lpReturnedString As IntPtr
        Dim numChars As Integer
        Dim sb As New StringBuilder(MaxIniBuffer)
        Dim myNVC As NameValueCollection = New NameValueCollection()
        Dim igNum As Integer
        Dim key As String
        Dim val As String
        vsSource = "ID_PrivateProfileGetString"
        If Not System.IO.File.Exists(vsFileName) Then
            Return Nothing
        End If
        ' Allocated in bytes. Since the ANSI call writes one byte per character, MaxIniBuffer
        ' bytes hold that many characters.
        lpReturnedString = Marshal.AllocHGlobal(MaxIniBuffer)
        numChars = API_GetPrivateProfileSection(vsSection, lpReturnedString, MaxIniBuffer, vsFileName)
        If numChars > 0 Then
            ' Each byte becomes one character. For example, a buffer holding a=1, null, b=2, null,
            ' null returns 8; the last character copied is the null after b=2, which the next step
            ' removes so that the split does not yield an empty trailing entry.
            For index As Integer = 0 To numChars - 1
                sb.Append(Convert.ToChar(Marshal.ReadByte(lpReturnedString, index)))
            Next
            sb.Remove(sb.Length - 1, 1)
            For Each s As String In sb.ToString().Split(Convert.ToChar(0))
                ' The entry is split at the first "=", so a value may itself contain "=", e.g.
                ' "k=a=b" gives key "k" and value "a=b".
                igNum = s.IndexOf("=")
                If igNum > -1 Then
                    key = s.Substring(0, igNum)
                    val = s.Substring(igNum + 1)
                    myNVC.Add(key, val)
                End If
            Next
        Else
            myNVC = Nothing
        End If

        Marshal.FreeHGlobal(lpReturnedString)
        Return myNVC

ErrorHandler:
        ID_WriteLogEntry(vsSource, "Error: " & CStr(Err.Number) & " - " & Err.Description, "L")
        Exit Function

    End Function

#End Region

#Region "ID_TerminateApp"
    ''' <summary>
    ''' Decides whether this instance should stop by reading LOGIN_STATUS from ID_APPLICATION and
    ''' validating the current login against ID_ACCESS_USER. True means stop: wait time 0, status
    ''' "OUT", or a ONCE status that it consumes. It also sets mvarApplicationID and mvarSoloApp,
    ''' and raises rather than returns on database or login failure.
    ''' </summary>
    Public Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean

        Dim vlErrorNumber As Integer
        Dim vsLoginStatus As String
        Dim vsSoloApp As String
        Dim vsIdentifier As String
        Dim vsSQLErrorMessage As String
        Dim vsNTErrorMessage As String
        Dim vsSource As String

        vlErrorNumber = 0
        vsSource = "ID_TerminateApp"

        ID_TerminateApp = True
        ' vvWaitTime is ByRef, so when it is omitted or not an Integer the caller's variable
        ' receives mvarWaitTime as a boxed Short. An explicit Short argument is replaced too,
        ' because only Integer passes the type test.
        If IsNothing(vvWaitTime) = True Then
            vvWaitTime = mvarWaitTime
        ElseIf Not TypeOf vvWaitTime Is Integer Then
            vvWaitTime = mvarWaitTime
        End If
        'If no WaitTime, it does not matter what the LoginStatus is.
        If CInt(vvWaitTime) = 0 Then
            Exit Function
        End If

        'Open the Database
        If mvarDatabaseConnection.State = ConnectionState.Closed Then mvarDatabaseConnection.Open()

        'See if any other instances of this Application are ONCE IN or OUT.
        ' If ONCE IN then see if it has waited long enough. If so - turn
        ' this instance of the application - OFF.
        vsLoginStatus = ""
        ' A blank identifier matches rows whose IDENTIFIER is NULL. Otherwise the identifier is
        ' quoted with apostrophes doubled, e.g. O'Hare becomes 'O''Hare'.
        If mvarIdentifier = "" Then
            vsIdentifier = " IS NULL"
        Else
            vsIdentifier = " = '" & Replace(mvarIdentifier, "'", "''") & "'"
        End If

        Dim reader As System.Data.Common.DbDataReader
        Dim com As System.Data.Common.DbCommand

        ' Table names here and throughout are DBPath followed by the table, so a non-Access
        ' DatabasePath such as "dbo" has already been given its trailing dot at load.
        com = mvarDB.CreateCommand(CommandType.Text, "")
        com.CommandText = "SELECT  APPLICATION_ID, LOGIN_STATUS, SOLO_APP " & _
                     "FROM    " & mvarDB.DBPath & "ID_APPLICATION " & _
                     "WHERE   APPLICATION = '" & Replace(mvarApplication, "'", "''") & "' AND " & _
                     "    IDENTIFIER " & vsIdentifier

        ' Query failures are raised with number -1, with the statement text appended; they are
        ' logged first only in debug mode.
        Try
            reader = com.ExecuteReader()
        Catch ex As Exception
            vsNTErrorMessage = "Error in TerminateApp Section 3: " & ex.Message
            vlErrorNumber = -1
            vsSource = vsSource & " - " & vsNTErrorMessage
            vsNTErrorMessage = ex.Message
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsNTErrorMessage & vbNewLine & _
                 "Database Statement: " & com.CommandText, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsNTErrorMessage & vbNewLine & _
                 "Database Statement: " & com.CommandText)
            Exit Function
        End Try

        ' The application's own row supplies the ID, the status and the SOLO_APP flag. SOLO_APP
        ' goes through ID2_AssignField, so a NULL flag arrives as "" or 0 and counts as not solo.
        If reader.Read Then
            mvarApplicationID = CShort(reader.GetInt32(reader.GetOrdinal("APPLICATION_ID")))
            vsLoginStatus = reader.GetString(reader.GetOrdinal("LOGIN_STATUS"))
            vsSoloApp = CStr(ID2_AssignField(reader, "SOLO_APP", False))
        Else
            'We need a valid Application/Identifier record to know
            ' whether this individual process is a Solo_App or not.
            'Fall back to the System record.
            mvarApplicationID = 0
            ' Without its own row the instance is treated as solo, and the System row with a NULL
            ' identifier supplies only LOGIN_STATUS. mvarApplicationID = 0 is what later sends the
            ' ONCE update to the System row.
            vsSoloApp = "Y"
            reader.Close()
            ' vsIdentifier stays " IS NULL" for the rest of the call, so the ONCE update below
            ' also targets the System row's NULL identifier.
            vsIdentifier = " IS NULL"
            com.CommandText = "SELECT  APPLICATION_ID, LOGIN_STATUS, SOLO_APP " & _
                    "FROM    " & mvarDB.DBPath & "ID_APPLICATION " & _
                    "WHERE   APPLICATION = 'System' AND " & _
                         "    IDENTIFIER " & vsIdentifier
            vsSQLErrorMessage = "***** SQL error on ID_APPLICATION (Select for System Setting) *****"
            Try
                reader = com.ExecuteReader()
            Catch ex As Exception
                vlErrorNumber = -1
                vsSource = vsSource & " - " & vsSQLErrorMessage
                vsSQLErrorMessage = ex.Message
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & _
                     "Database Statement: " & com.CommandText, "L")
                End If
                Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & _
                     "Database Statement: " & com.CommandText)
                Exit Function
            End Try
            ' Neither the application's own row nor a System row exists, so the call raises
            ' ERROR_ApplicationNotConfigured with the statement text.
            If reader.Read Then
                vsLoginStatus = reader.GetString(reader.GetOrdinal("LOGIN_STATUS"))
            Else
                reader.Close()
                vlErrorNumber = ERROR_ApplicationNotConfigured
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vbNewLine & _
                         "Database Statement: " & com.CommandText), "L")
                End If
                Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, vbNewLine & _
                     "Database Statement: " & com.CommandText))
                Exit Function
            End If

        End If

        ' Whichever row was read, its reader is closed here; a close failure raises with number
        ' -1.
        Try
            reader.Close()
        Catch ex As Exception
            vsSQLErrorMessage = ex.Message
            vlErrorNumber = -1
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = ex.Message
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
            Exit Function
        End Try


        ' Only "Y", in either case, marks a solo app. On the System fallback vsSoloApp was preset
        ' to "Y" and nothing from that row changes it.
        If UCase$(vsSoloApp) = "Y" Then
            mvarSoloApp = True
        Else
            mvarSoloApp = False
        End If

        ' "OUT" stops the instance without checking the login at all.
        If vsLoginStatus = "OUT" Then
            ID_TerminateApp = True
        Else
            'Check the User UserID and Password.
            If mvarAppLoginUserID = "" Then
                ' An empty user raises at once. ID_LoadApplicationSettings normally prevents this
                ' by defaulting the user to SYSTEM.
                vlErrorNumber = ERROR_ApplicationInvalidUserID
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, "User ID: The User ID is missing."), "L")
                End If
                Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "The User ID is missing."))
                Exit Function
            End If
            ' The password is compared exactly as held in mvarAppLoginPassword: already decrypted
            ' when it came from the INI, or as stored by ID_LoadAppSettings or ID_ValidateLogin.
            ' No further encryption is applied here.
            com.CommandText = "SELECT   ACCESS_USER, ACCESS_PASS " & _
                         "FROM " & mvarDB.DBPath & "ID_ACCESS_USER " & _
                         "WHERE    ACCESS_USER = '" & Replace(mvarAppLoginUserID, "'", "''") & "' AND " & _
                         "     ACCESS_PASS = '" & Replace(mvarAppLoginPassword, "'", "''") & "' "
            vsSQLErrorMessage = "***** SQL error on ID_ACCESS_USER (Select) *****"
            Try
                reader = com.ExecuteReader()
            Catch ex As Exception
                vlErrorNumber = -1
                vsSource = vsSource & " - " & vsSQLErrorMessage
                vsSQLErrorMessage = ex.Message
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & _
                     "Database Statement: " & com.CommandText, "L")
                End If
                Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & _
                     "Database Statement: " & com.CommandText)
                Exit Function
            End Try
            ' No row for this user and password pair raises ERROR_ApplicationInvalidUserID, naming
            ' the user when one is set.
            If reader.Read = False Then
                'No Rows found!
                reader.Close()
                vlErrorNumber = ERROR_ApplicationInvalidUserID
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, "User ID: " & mvarAppLoginUserID), "L")
                End If
                If mvarAppLoginUserID = "" Then
                    Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "The User ID is missing."))
                Else
                    Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "User ID: " & mvarAppLoginUserID))
                End If
            Else
                'Rows found! Read the rows looking for the correct combination
                vlErrorNumber = ERROR_ApplicationInvalidUserID
                ' Each row is compared again in .NET, where string equality is case-sensitive and
                ' text is trimmed by ID2_AssignField. A row the database matched only
                ' case-insensitively therefore leaves vlErrorNumber set and raises below.
                Do
                    If mvarAppLoginUserID = ID2_AssignField(reader, "ACCESS_USER", False) And _
                     mvarAppLoginPassword = ID2_AssignField(reader, "ACCESS_PASS", False) Then
                        vlErrorNumber = 0
                        Exit Do
                    End If
                Loop While reader.Read
                If vlErrorNumber <> 0 Then
                    'No Rows Match!
                    reader.Close()
                    If mvarDebugMode Then
                        ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, "User ID: " & mvarAppLoginUserID), "L")
                    End If
                    Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "User ID: " & mvarAppLoginUserID))
                Else
                    reader.Close()
                    'User/Password Match!
                    'ONCE IN - Delay! or leave?
                    If CInt(vvWaitTime) = -1 Then
                        ' -1 means continue without acting on the status, so a ONCE status is left
                        ' for a later call made with a real wait time.
                        ID_TerminateApp = False
                    ElseIf Left$(vsLoginStatus, 4) = "ONCE" Then
                        ' A status starting with "ONCE" is consumed. Characters 5 to 7 become the
                        ' new stored status, e.g. "ONCEOUT" becomes "OUT" and "ONCEIN" becomes
                        ' "IN", and this instance stops.
                        vsLoginStatus = Mid$(vsLoginStatus, 5, 3)
                        'The row whose status was read: the System record when there was none of its own.
                        com.CommandText = "UPDATE  " & mvarDB.DBPath & "ID_APPLICATION " & _
                               "SET     LOGIN_STATUS = '" & vsLoginStatus & "' " & _
                               "WHERE   APPLICATION = '" & Replace(If(mvarApplicationID = 0, "System", mvarApplication), "'", "''") & "' AND " & _
                               "    IDENTIFIER " & vsIdentifier
                        vsSQLErrorMessage = "***** SQL error on ID_APPLICATION (Update) *****"
                        ' Runs outside any Try, so an update failure reaches the caller as the
                        ' provider's exception rather than through Err.Raise.
                        com.ExecuteNonQuery()
                        ID_TerminateApp = True
                    Else
                        ' Any other status with a valid login lets the instance continue.
                        ID_TerminateApp = False
                    End If
                End If
            End If

        End If
    End Function


#End Region

#Region "ID_WriteLogEntry"
    ''' <summary>
    ''' Appends to IxletecRoot\Logs\&lt;section&gt;.log, or Testing.log before a section is set.
    ''' vsSection selects a line style, not an INI section: "L" and "C" stamp vsMessage1 with date
    ''' and time, "S" indents it as a continuation, and any other value omits it. A non-empty
    ''' vsMessage2 always follows indented. Returns True or throws.
    ''' </summary>
    Public Function ID_WriteLogEntry(ByVal vsMessage1 As String, _
                                     ByVal vsMessage2 As String, _
                                     ByVal vsSection As String) As Boolean

        Dim vsSource As String
        Dim vbSuccess As Boolean
        Dim vsApplication As String
        Dim viLogSize As Int32
        Dim vsDebug As String
        Dim vsLogPath As String
        Dim vsOldLogPath As String


        vsSource = "ID_WriteLogEntry"
        vbSuccess = False

        If mvarSection = "" Then
            vsApplication = "Testing"
        Else
            vsApplication = mvarSection
        End If
        ' Debug mode marks lines "*D" and raises the rollover threshold from 100,000 to 1,000,000
        ' bytes.
        If mvarDebugMode Then
            vsDebug = "D"
            viLogSize = 1000000
        Else
            vsDebug = ""
            viLogSize = 100000
        End If

        ' Before the INI has been read, IxletecRoot is empty and Path.Combine gives the relative
        ' path Logs\Testing.log under the current directory.
        vsLogPath = System.IO.Path.Combine(System.IO.Path.Combine(mvarIxletecRoot, "Logs"), vsApplication & ".log")
        vsOldLogPath = System.IO.Path.Combine(System.IO.Path.Combine(mvarIxletecRoot, "Logs"), vsApplication & ".old")

        Dim sw As System.IO.StreamWriter
        Try
            sw = New System.IO.StreamWriter(vsLogPath, True)
        Catch e As Exception

            ' A missing Logs folder is created and the open is retried once. Any other failure, or
            ' a second failure, propagates to the caller.
            If TypeOf e Is System.IO.DirectoryNotFoundException Then
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(mvarIxletecRoot, "Logs"))
                sw = New System.IO.StreamWriter(vsLogPath, True)
            Else
                Throw e
            End If
        End Try

        If (vsSection = "L") = True Or (vsSection = "C") Then
            ' "hh" with "tt" gives a 12-hour clock followed by the AM/PM designator.
            sw.WriteLine(System.DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss tt") & "  *" & vsDebug & " " & vsMessage1)
        ElseIf (vsSection = "S") Then
            'Subsequent messages get blank spaces as date after first line.
            sw.WriteLine("                         " & "*" & vsDebug & " " & vsMessage1)
        End If
        If vsMessage2 <> "" Then
            sw.WriteLine("                         " & "*" & vsDebug & " " & vsMessage2)
        End If
        If vsSection = "C" Then
            ' The version is written as Major.Minor.Revision, without Build, and padded with
            ' asterisks; e.g. "3.2.7" (5 characters) gets 60 of them.
            Dim strLog As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
            sw.WriteLine("**** Version: " & strLog & " " & New String("*"c, (65 - Len(strLog))))
        End If
        sw.Close()
        sw.Dispose()
        ' Only "C" entries trigger rollover. An existing .old file is deleted first because
        ' File.Move does not overwrite its destination.
        If vsSection = "C" And FileLen(vsLogPath) > viLogSize Then
            If System.IO.File.Exists(vsOldLogPath) = True Then
                System.IO.File.Delete(vsOldLogPath)
            End If
            System.IO.File.Move(vsLogPath, vsOldLogPath)
        End If
        vbSuccess = True

        ID_WriteLogEntry = vbSuccess
    End Function
#End Region

#Region "ID_IxletecErrorMessage"
    ''' <summary>
    ''' Maps an ERROR_ code to user text and appends vsAdditionalInfo after two spaces. Callers pass
    ''' the bare code, not vbObjectError plus the code. Unlisted numbers, including ERROR_NoError
    ''' and ERROR_UNKNOWN, give "Unknown Error".
    ''' </summary>
    Public Function ID_IxletecErrorMessage(ByVal vlErrorNumber As Integer, _
                                          Optional ByRef vsAdditionalInfo As String = "") As String
        Dim vsMessage As String
        Select Case vlErrorNumber
            Case ERROR_IxletecINIAccessError
                ' Names the application's startup folder rather than the path actually searched;
                ' the callers append that path through vsAdditionalInfo.
                vsMessage = "Error accessing the 'IXLETEC.INI' file in '" & _
                            System.Windows.Forms.Application.StartupPath & "'."
            Case ERROR_MandatorySettingMissing
                vsMessage = "Mandatory Setting Missing. Contact Support."
            Case ERROR_RequestFlowNotConfigured
                vsMessage = "Ixletec RequestFlow is NOT Configured. Contact Support."
            Case ERROR_RequestFlowViewNotConfigured
                vsMessage = "Ixletec RequestFlow view is NOT Configured. Contact Support."
            Case ERROR_RequestFlowFieldMissing
                'This should never happen to a user.
                vsMessage = "Field is missing from the view IDV_RequestFlow."
            Case ERROR_RequestFlowNotActive
                vsMessage = "Ixletec RequestFlow is NOT Active. Application Terminated."
            Case ERROR_RequestFlowInvalidRequest
                'This should never happen to a user.
                vsMessage = "Request Number is missing or not valid in the Current RequestFlow. Contact Support."
            Case ERROR_InvalidDatabaseBrand
                vsMessage = "Invalid Database Brand specified in Ixletec.ini. Contact Support."
            Case ERROR_ODBCConnectError
                'ODBC only.
                vsMessage = "ODBC access error occured while trying to connect. Contact Support."
            Case ERROR_TransactionFailed
                vsMessage = "Transaction Failed."
            Case ERROR_MandatoryParameterMissing
                vsMessage = "Mandatory Parameter Missing."
            Case ERROR_ApplicationNotConfigured
                vsMessage = "This Application is NOT Configured in ID_Application. Contact Support."
            Case ERROR_ApplicationInvalidUserID
                vsMessage = "Invalid Application UserID or Password."
            Case ERROR_UCalcParsingError
                vsMessage = "UCalc parsing error. Contact Support."
            Case ERROR_RequestIncomplete
                'Unusual occurence and most likely an internal technical error.
                vsMessage = "A portion of the request is missing. Contact Support."
            Case ERROR_InvalidProperty
                vsMessage = "Invalid use of property."
            Case ERROR_RequestNumberReadOnly
                vsMessage = "The Request Number is Read only while processing an active Queue."
            Case ERROR_ProductActivationFailed
                vsMessage = "The Activation Key is invalid or has expired."
            Case Else
                vsMessage = "Unknown Error"
        End Select
        If vsAdditionalInfo <> "" Then
            vsMessage = vsMessage & "  " & vsAdditionalInfo
        End If
        ID_IxletecErrorMessage = vsMessage

    End Function
#End Region

#Region "ID2_AssignField"
    ''' <summary>
    ''' Reads one column by name and normalises it. Text types are trimmed, NULL text becomes "" (or
    ''' the literal NULL when vbReturnAsField is True), and dates with vbReturnAsField become
    ''' yyyyMMddHHmmss. A NULL column whose type name is not in the text list, such as nvarchar,
    ''' returns 0. Any exception, including an unknown column name, also returns 0.
    ''' </summary>
    Public Function ID2_AssignField(ByVal reader As System.Data.Common.DbDataReader, ByVal fieldname As String, _
                        Optional ByRef vbReturnAsField As Boolean = False) As Object
        'Pass back values from the database. 
        ' Return an empty string if a text field is NULL,
        ' Return Zero value if a numeric field is NULL

        Dim returnField As Object
        Dim returnString As String

        returnString = ""
        returnField = 0

        Try
            Dim idx As Integer = reader.GetOrdinal(fieldname)
            Dim myType As String = reader.GetDataTypeName(idx)
            ' GetDataTypeName gives the provider's own type name, so both the DBTYPE_ names and
            ' the plain "varchar" and "char" spellings are tested.
            If reader.IsDBNull(idx) = True Then
                If myType = "DBTYPE_VARCHAR" Or myType = "DBTYPE_CHAR" Or myType = "DBTYPE_LONGVARCHAR" _
                    Or myType = "varchar" Or myType = "char" Then
                    returnField = ""
                    If vbReturnAsField = True Then
                        returnField = "NULL"
                    End If
                End If
            Else
                If myType = "DBTYPE_VARCHAR" Or myType = "DBTYPE_CHAR" Or myType = "DBTYPE_LONGVARCHAR" _
                    Or myType = "varchar" Or myType = "char" Then
                    returnString = CStr(reader.GetValue(idx))
                    returnString = returnString.Trim()
                    returnField = returnString

                Else
                    ' Non-text values are returned as the provider gives them, without trimming,
                    ' so a non-NULL nvarchar value keeps any padding.
                    returnField = reader.GetValue(idx)
                End If
                If vbReturnAsField = True And (myType = "DBTYPE_DBTIMESTAMP" Or myType = "DBTYPE_DATE" Or _
                     myType = "DBTYPE_TIME" Or myType = "DTYPE_DATETIME" Or myType = "datetime") Then
                    ' Replaces the value read above, so the date comes back as 14 digits, e.g. a
                    ' time of 2:05:09 PM ends in "140509".
                    returnField = CDate(reader.GetValue(idx)).ToString("yyyyMMddHHmmss")
                End If
            End If
        Catch ex As Exception
            'If the field is not there - just return a zero
            Return 0
        End Try
        Return returnField

    End Function

#End Region

#Region "ID2_GetString"
    ''' <summary>
    ''' NULL gives "". Date types are formatted yyyy-MM-dd HH:mm:ss and character types are trimmed;
    ''' every other type, numbers included, also gives "". Unlike ID2_AssignField, an unknown column
    ''' name throws from GetOrdinal.
    ''' </summary>
    Public Function ID2_GetString(ByVal reader As System.Data.Common.DbDataReader, ByVal fieldname As String) As String
        Dim idx As Integer = reader.GetOrdinal(fieldname)
        Dim dt As String = reader.GetDataTypeName(idx)
        Dim ise As Boolean = reader.IsDBNull(idx)
        If ise Then
            Return ""
        Else
            If dt = "DBTYPE_DBTIMESTAMP" Or dt = "DBTYPE_DATE" Or dt = "DBTYPE_TIME" Or dt = "datetime" Or _
                dt = "nDTYPE_DATETIME" Or dt = "nDBTYPE_TIME STAMP" Or _
                dt = "nDBTYPE_DATE" Or dt = "nDBTYPE_TIME" Or _
                dt = "nDTYPE_DATETIME" Then
                Return CDate(reader.GetValue(idx)).ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf dt = "DBTYPE_CHAR" Or dt = "DBTYPE_WCHAR" Or dt = "varchar" Or dt = "char" Or _
                dt = "nDBTYPE_CHAR" Or dt = "nDBTYPE_WCHAR" Or dt = "nvarchar" Or dt = "nchar" Then
                Return CType(reader.GetValue(idx), String).Trim
            End If

        End If

        Return ""

    End Function

#End Region

#Region "ID2_GetInteger"
    ''' <summary>
    ''' NULL gives 0. Only the type names DBTYPE_I4 and int are accepted; any other type, e.g.
    ''' smallint or bigint, throws.
    ''' </summary>
    Public Function ID2_GetInteger(ByVal reader As System.Data.Common.DbDataReader, ByVal fieldname As String) As Integer
        Dim idx As Integer = reader.GetOrdinal(fieldname)
        Dim dt As String = reader.GetDataTypeName(idx)
        Dim ise As Boolean = reader.IsDBNull(idx)
        If Not ise Then
            If dt = "DBTYPE_I4" Or dt = "int" Then
                Return CInt(reader.GetValue(idx))
            Else
                Throw New Exception("Unknown type in ID2_GetInteger")
            End If
        End If
        Return 0
    End Function

#End Region

#Region "ID2_GetDateTimeQ"
    ''' <summary>
    ''' Returns Nothing for NULL and for any non-date type; the caller receives that as an empty
    ''' Nullable(Of Date).
    ''' </summary>
    Public Function ID2_GetDateTimeQ(ByVal reader As System.Data.Common.DbDataReader, ByVal fieldname As String) As System.Nullable(Of Date)
        Dim idx As Integer = reader.GetOrdinal(fieldname)
        Dim dt As String = reader.GetDataTypeName(idx)
        Dim ise As Boolean = reader.IsDBNull(idx)
        If Not ise Then
            If dt = "DBTYPE_DBTIMESTAMP" Or dt = "DBTYPE_DATE" Or dt = "DBTYPE_TIME" Or _
                dt = "DTYPE_DATETIME" Or dt = "datetime" Or _
                dt = "nDBTYPE_DBTIMESTAMP" Or dt = "nDBTYPE_DATE" Or dt = "nDBTYPE_TIME" Or _
                dt = "nDTYPE_DATETIME" Or dt = "ndatetime" Then
                Return CDate(reader.GetValue(idx))
            End If
        End If
        Return Nothing
    End Function
#End Region

#Region "ID3_AssignField"
    ''' <summary>
    ''' Chooses the conversion from the runtime type of returnField, which is overwritten in place
    ''' and also returned. Integer gets 0 for NULL. Date throws on NULL. String gets "" for NULL, a
    ''' formatted date for date types, trimmed text for DBTYPE and nDBTYPE character types, and is
    ''' left as passed for other type names such as varchar. Any other type throws.
    ''' </summary>
    Public Function ID3_AssignField(ByVal reader As System.Data.Common.DbDataReader, ByVal fieldname As String, _
                                    ByRef returnField As Object) As Object
        Dim idx As Integer = reader.GetOrdinal(fieldname)
        Dim dt As String = reader.GetDataTypeName(idx)
        Dim ise As Boolean = reader.IsDBNull(idx)
        If ise Then
            If (TypeOf (returnField) Is System.Nullable(Of Date)) Then
                returnField = Nothing
            End If
        End If
        If TypeOf (returnField) Is Integer Then
            If ise Then
                returnField = 0
            Else
                returnField = reader.GetValue(idx)
            End If
        ElseIf TypeOf (returnField) Is Date Then
            If ise Then
                Throw New Exception("Don't know how to deal with this")
            Else
                returnField = reader.GetValue(idx)
            End If
        ElseIf TypeOf (returnField) Is System.Nullable(Of Date) Then
            If ise Then
                returnField = Nothing
            Else
                returnField = reader.GetValue(idx)
            End If
        ElseIf TypeOf (returnField) Is String Then
            If ise Then
                returnField = ""
            Else
                If dt = "DBTYPE_DBTIMESTAMP" Or dt = "DBTYPE_DATE" Or dt = "DBTYPE_TIME" Or _
                dt = "DTYPE_DATETIME" Or _
                dt = "nDBTYPE_DBTIMESTAMP" Or dt = "nDBTYPE_DATE" Or dt = "nDBTYPE_TIME" Or _
                dt = "nDTYPE_DATETIME" Then
                    returnField = CDate(reader.GetValue(idx)).ToString("yyyy-MM-dd HH:mm:ss")
                ElseIf dt = "DBTYPE_CHAR" Or dt = "DBTYPE_WCHAR" Or _
                    dt = "nDBTYPE_CHAR" Or dt = "nDBTYPE_WCHAR" Then
                    returnField = CType(reader.GetValue(idx), String).Trim
                End If
            End If
        Else
            Throw New Exception("Unknown type in ID3_AssignField")
        End If
        Return returnField
    End Function

#End Region

#Region "New"
    ''' <summary>
    ''' Builds a working instance in a fixed order: read the INI in the given folder and open the
    ''' connection, load all events, load the RequestFlow field list, then check the activation key.
    ''' Database failures and an empty ID_EVENT or IDV_REQUESTFLOW_FIELDS raise. A failed activation
    ''' check does not raise; it leaves mvarIxletecActive False with the reason in
    ''' mvarLastErrorMessage.
    ''' </summary>
    Friend Sub New(ByVal suggestPath As String)
        Dim com As System.Data.Common.DbCommand
        Dim reader As System.Data.Common.DbDataReader
        Dim vsActivationKey As String
        Dim vsSerialNumber As String = ""
        Dim vsSQLErrorMessage As String = ""
        Dim vsStatement As String
        Dim vlErrorNumber As Integer = 0
        Dim vsSource As String = "RequestFlow.New"
        Dim vsErrorMessage As String
        Dim vsErrorSource As String

        ' An empty folder means the process's current directory, so where Ixletec.INI is found
        ' then depends on how the host was started.
        If String.IsNullOrEmpty(suggestPath) Then
            suggestPath = System.IO.Directory.GetCurrentDirectory()
        End If
        mvarIxletecRootSuggestion = suggestPath
        ' mvarDB must exist before the INI is read, because ID_LoadIxletecINISettings writes the
        ' database settings into it and takes the connection from it.
        mvarDB = New DB()
        mvarValidAddress = New ValidAddress()
        mvarQueueEOF = True

        Try
            ID_LoadIxletecINISettings()
        Catch ex As Exception
            ' In a Catch, Err reflects the caught exception, so Err.Number minus vbObjectError
            ' recovers a code raised inside. A known code keeps its own source and text; anything
            ' else is re-raised with the raw description.
            vlErrorNumber = Err.Number
            vsErrorSource = Err.Source
            vsErrorMessage = ID_IxletecErrorMessage(vlErrorNumber - vbObjectError, Err.Description)
            If vsErrorMessage <> "Unknown Error" Then
                vsSource = vsErrorSource
                vsSQLErrorMessage = vsErrorMessage
            Else
                vsSource = vsSource & " - " & vsSQLErrorMessage
                vsSQLErrorMessage = Err.Description
            End If
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
            Exit Sub
        End Try

        'Load the Events.
        vsSource = "clsRF Class_Initialize - Load Events"
        ' Every ID_EVENT column is selected and read by name through ID2_AssignField, so a missing
        ' column gives 0 for numeric fields and "0" for text fields instead of failing.
        com = mvarDB.CreateCommand(CommandType.Text, "")
        With com
            .CommandText = "SELECT * FROM " & mvarDB.DBPath & "ID_EVENT ORDER BY EVENT_ID"
            .Connection = DatabaseConnection
        End With
        vsSQLErrorMessage = "***** SQL error on ID_EVENT (Select) *****"
        vsStatement = vbNewLine & "Database Statement: " & com.CommandText
        Try
            reader = com.ExecuteReader()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsErrorSource = Err.Source
            vsErrorMessage = ID_IxletecErrorMessage(vlErrorNumber - vbObjectError, Err.Description)
            If vsErrorMessage <> "Unknown Error" Then
                vsSource = vsErrorSource
                vsSQLErrorMessage = vsErrorMessage
            Else
                vsSource = vsSource & " - " & vsSQLErrorMessage
                vsSQLErrorMessage = Err.Description
            End If
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage & " - " & vsStatement, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & " - " & vsStatement)
            Exit Sub
        End Try

        ' An empty ID_EVENT table raises ERROR_RequestFlowNotConfigured with the statement text
        ' appended.
        If Not reader.Read Then
            reader.Close()
            vlErrorNumber = ERROR_RequestFlowNotConfigured
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement), "L")
            End If
            Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement))
        Else
            ' Events are added in EVENT_ID order, keyed by the EVENT_ID as text, which is the key
            ' ID_SearchQueue uses to look up descriptions.
            mvarEvents = New Events()
            Dim vlEventID, vlApplicationID, vlProcessID, vlEventSeq, vlEventType As Short
            Dim vsEventDesc As String
            Dim vsIconFile As String
            Dim vlNextEventID, vlAltEventID As Short
            Dim vsEventRule, vsUpdate1, vsUpdate2, vsUpdate3, vsKey As String
            Do
                vlEventID = CShort(ID2_AssignField(reader, "EVENT_ID", False))
                vlApplicationID = CShort(ID2_AssignField(reader, "APPLICATION_ID", False))
                vlProcessID = CShort(ID2_AssignField(reader, "PROCESS_ID", False))
                vlEventSeq = CShort(ID2_AssignField(reader, "EVENT_SEQ", False))
                vsEventDesc = CStr(ID2_AssignField(reader, "EVENT_DESC", False))
                vlEventType = CShort(ID2_AssignField(reader, "EVENT_TYPE", False))
                vsIconFile = CStr(ID2_AssignField(reader, "ICON_FILE", False))
                vlNextEventID = CShort(ID2_AssignField(reader, "NEXT_EVENT_ID", False))
                vlAltEventID = CShort(ID2_AssignField(reader, "ALT_EVENT_ID", False))
                vsEventRule = CStr(ID2_AssignField(reader, "EVENT_RULE", False))
                vsUpdate1 = CStr(ID2_AssignField(reader, "UPDATE1", False))
                vsUpdate2 = CStr(ID2_AssignField(reader, "UPDATE2", False))
                vsUpdate3 = CStr(ID2_AssignField(reader, "UPDATE3", False))
                vsKey = CStr(ID2_AssignField(reader, "EVENT_ID", False))
                mvarEvents.Add(vlEventID, vlApplicationID, vlProcessID, vlEventSeq, vsEventDesc, vlEventType, _
                               vsIconFile, vlNextEventID, vlAltEventID, vsEventRule, vsUpdate1, vsUpdate2, vsUpdate3, vsKey)
            Loop While reader.Read

            Try
                reader.Close()
            Catch ex As Exception
                vlErrorNumber = Err.Number
                vsErrorSource = Err.Source
                vsErrorMessage = ID_IxletecErrorMessage(vlErrorNumber - vbObjectError, Err.Description)
                If vsErrorMessage <> "Unknown Error" Then
                    vsSource = vsErrorSource
                    vsSQLErrorMessage = vsErrorMessage
                Else
                    vsSource = vsSource & " - " & vsSQLErrorMessage
                    vsSQLErrorMessage = Err.Description
                End If
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, vsSQLErrorMessage & " - " & vsStatement, "L")
                End If
                Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & " - " & vsStatement)
                Exit Sub
            End Try

            'Load the RequestFlow fields.
            vsSource = "clsRF Class_Initialize - Load RequestFlow fields"
            With com
                .CommandText = "SELECT COLUMN_NAME FROM " & mvarDB.DBPath & "IDV_REQUESTFLOW_FIELDS "
            End With
            vsSQLErrorMessage = "***** SQL error on IDV_REQUESTFLOW_FIELDS (Select) *****"
            vsStatement = vbNewLine & "Database Statement: " & com.CommandText
            Try
                reader = com.ExecuteReader()
            Catch ex As Exception
                vlErrorNumber = Err.Number
                vsErrorSource = Err.Source
                vsErrorMessage = ID_IxletecErrorMessage(vlErrorNumber - vbObjectError, Err.Description)
                If vsErrorMessage <> "Unknown Error" Then
                    vsSource = vsErrorSource
                    vsSQLErrorMessage = vsErrorMessage
                Else
                    vsSource = vsSource & " - " & vsSQLErrorMessage
                    vsSQLErrorMessage = Err.Description
                End If
                vsSQLErrorMessage = vsSQLErrorMessage & " - " & vsStatement
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
                End If
                Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
                Exit Sub
            End Try

            If Not reader.Read Then
                reader.Close()
                vlErrorNumber = ERROR_RequestFlowViewNotConfigured
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement), "L")
                End If
                Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement))
            Else
                ' COLUMN_NAME is passed as both arguments, and each name is read with GetString,
                ' which requires non-NULL text.
                mvarFields = New Fields()
                Do
                    mvarFields.Add(reader.GetString(reader.GetOrdinal("COLUMN_NAME")), reader.GetString(reader.GetOrdinal("COLUMN_NAME")))
                Loop While reader.Read

                Try
                    reader.Close()
                Catch ex As Exception
                    vlErrorNumber = Err.Number
                    vsErrorSource = Err.Source
                    vsErrorMessage = ID_IxletecErrorMessage(vlErrorNumber - vbObjectError, Err.Description)
                    If vsErrorMessage <> "Unknown Error" Then
                        vsSource = vsErrorSource
                        vsSQLErrorMessage = vsErrorMessage
                    Else
                        vsSource = vsSource & " - " & vsSQLErrorMessage
                        vsSQLErrorMessage = Err.Description
                    End If
                    vsSQLErrorMessage = vsSQLErrorMessage & " - " & vsStatement
                    If mvarDebugMode Then
                        ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
                    End If
                    Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
                    Exit Sub
                End Try

                'Check the Activation Key.
                If mvarProductCode = 8 Then
                    ' Product code 8 starts inactive and needs a valid key. The key text is held
                    ' in the EventRule of the entry the Events collection returns for 1.
                    mvarIxletecActive = False
                    vsActivationKey = mvarEvents(1).EventRule
                    ' Parsing also sets mvarIxletecActiveToDate and the feature flags the key
                    ' carries. A failure is recorded under 1017, which is
                    ' ERROR_ProductActivationFailed, with the parser's reason as extra text.
                    If Not ID_ParseActivationKey(vsActivationKey, vsSerialNumber) Then
                        vlErrorNumber = 1017
                        vsStatement = mvarLastErrorMessage
                        If mvarDebugMode Then
                            ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement), "L")
                        End If
                        mvarLastErrorMessage = ID_IxletecErrorMessage(vlErrorNumber, vsStatement)
                    Else
                        ' The serial rebuilt from the key must equal the INI SerialNumber exactly,
                        ' case included.
                        If vsSerialNumber <> mvarSerialNumber Then
                            vlErrorNumber = 1017
                            vsStatement = "The Activation Key contains an invalid Serial Number."
                            If mvarDebugMode Then
                                ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement), "L")
                            End If
                            mvarLastErrorMessage = ID_IxletecErrorMessage(vlErrorNumber, vsStatement)
                        Else
                            ' Both dates are at midnight, so TotalDays is a whole number. The key
                            ' stays active until 14 days after its end date: 10 days past gives
                            ' -10 and stays active, while 15 days past gives -15 and fails.
                            Dim tsActive As TimeSpan = mvarIxletecActiveToDate.Subtract(Today)
                            mvarIxletecActiveDays = CShort(tsActive.TotalDays)
                            If mvarIxletecActiveDays > -15 Then
                                mvarIxletecActive = True
                            Else
                                vlErrorNumber = 1017
                                vsStatement = "The Activation Key has expired.  Contact Ixletec International to purchase a new Activation Key."
                                If mvarDebugMode Then
                                    ID_WriteLogEntry(vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsStatement), "L")
                                End If
                                mvarLastErrorMessage = ID_IxletecErrorMessage(vlErrorNumber, vsStatement)
                                Exit Sub
                            End If
                            ' The 18-character layout has no Search, ISO ILL, NCIP or Docline
                            ' digits, so those features are switched on for it. A 22-character key
                            ' keeps the values ID_ParseActivationKey set.
                            If Len(vsActivationKey) = 18 Then
                                mvarIxletecSearchActive = True
                                mvarIxletecISOILLActive = True
                                mvarIxletecNCIPActive = True
                                mvarIxletecDoclineActive = True
                            End If
                        End If
                    End If
                Else
                    ' Any other product code needs no key and enables every feature for a year
                    ' from today.
                    mvarIxletecActive = True
                    mvarIxletecSearchActive = True
                    mvarIxletecScanningActive = True
                    mvarIxletecAccessActive = True
                    mvarIxletecISOILLActive = True
                    mvarIxletecNCIPActive = True
                    mvarIxletecOCLCActive = True
                    mvarIxletecDoclineActive = True
                    mvarIxletecActiveToDate = DateTime.FromOADate(Today.ToOADate() + 365)
                    mvarIxletecActiveDays = 365
                End If
            End If
        End If
    End Sub
#End Region

#Region "ID_LoadIxletecINISettings"
    ''' <summary>
    ''' Loads [System Settings] from Ixletec.INI in the given folder into the fields and mvarDB,
    ''' then opens the shared connection and, if a section is already set, loads that section's
    ''' settings. Problems with mandatory settings are collected and raised as
    ''' ERROR_MandatorySettingMissing only after every setting has been read; a failed open raises
    ''' ERROR_ODBCConnectError.
    ''' </summary>
    Public Sub ID_LoadIxletecINISettings()

        Dim vsINIPath As String
        Dim vsReturn As String
        Dim vsError As String
        Dim vsSource As String
        Dim aes As New AES
        Dim vsDBDesc As String
        Dim vsSqlUserPassword As String
        Dim vsTurnEncryptionOn As String
        Dim vsSqlDuplicateErrorNo As String
        Dim vlDBBrand As Integer
        Dim vlErrorNumber As Integer = 0
        Dim vsCustomerID As String
        Dim vsClientFileActive As String
        Dim vsAutoGenerateClient As String
        Dim vsClientEqualsSupplier As String
        Dim vsPhoneFaxEditActive As String

        vsError = ""
        vsSource = "ID_LoadIxletecINISettings"

        ' Win32Windows is the only platform treated as not NT; every other platform sets
        ' mvarOSisNT True.
        If System.Environment.OSVersion.Platform = PlatformID.Win32Windows Then
            mvarOSisNT = False
        ElseIf System.Environment.OSVersion.Platform = PlatformID.Win32NT Then
            mvarOSisNT = True
        Else
            mvarOSisNT = True
        End If

        ' Uses the given folder because IxletecRoot is not known yet; later reads use Ixletec.INI
        ' under IxletecRoot instead.
        vsINIPath = System.IO.Path.Combine(mvarIxletecRootSuggestion, "Ixletec.INI")

        'Make sure the file exists, and it can be accessed.
        Dim fi As New System.IO.FileInfo(vsINIPath)
        If Not fi.Exists Then
            vlErrorNumber = ERROR_IxletecINIAccessError
            Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "Looking in directory: " & vsINIPath))
            Exit Sub
        End If


        'System Settings default for all Applications. If blank, CHECK FOR ERROR!
        mvarIxletecRoot = ID_PrivateProfileGetString("System Settings", "IxletecRoot", vsINIPath)
        ' The "And vsError = """ tests keep the first problem found. The DatabaseBrand and
        ' CustomerID validity checks are the exceptions: they overwrite any earlier message.
        If mvarIxletecRoot = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : IxletecRoot in file " & vsINIPath
        End If
        ' An empty IxletecRoot still becomes "\" here, which later Path.Combine calls read as the
        ' root of the current drive, e.g. "\Logs".
        If Right$(mvarIxletecRoot, 1) <> "\" Then
            mvarIxletecRoot = mvarIxletecRoot & "\"
        End If

        'SystemTimeZoneBias is an Integer value in Minutes which is added to LocalTime (not corrected for DST)
        ' to arrive at UCT. The default is AdjustByTimeZone = False Or Nothing in INI file.
        mvarAdjustByTimeZone = False
        vsReturn = ID_PrivateProfileGetString("System Settings", "SystemTimeZoneBias", vsINIPath)
        ' A numeric SystemTimeZoneBias turns adjustment on. Daylight time is judged once, at load,
        ' from the current moment. In daylight time SystemDayLightBias is added, or 60 is
        ' subtracted when it is absent, e.g. 480 becomes 420.
        If IsNumeric(vsReturn) = True Then
            mvarSystemTimeZoneBias = CShort(Val(vsReturn)) 'SystemTimeZoneBias is an Integer value.
            mvarAdjustByTimeZone = True
            If ID_IsDST() = True Then
                vsReturn = ID_PrivateProfileGetString("System Settings", "SystemDayLightBias", vsINIPath)
                If IsNumeric(vsReturn) = True Then
                    'SystemDayLightBias is the Integer value to be added to SystemTimeZoneBias
                    ' so that it is correct for DayLight Savings Time.
                    mvarSystemTimeZoneBias = CShort(mvarSystemTimeZoneBias + Val(vsReturn))
                Else
                    'Assume 60 Minutes if there is no entry.
                    mvarSystemTimeZoneBias = CShort(mvarSystemTimeZoneBias - 60)
                End If
            End If
        End If

        mvarODBCDataSource = ID_PrivateProfileGetString("System Settings", "ODBCDataSource", vsINIPath)
        If mvarODBCDataSource = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : ODBCDataSource in file " & vsINIPath
        Else
            mvarDB.DBSource = mvarODBCDataSource
        End If

        'System Settings
        Dim vsDatabasePath As String = ID_PrivateProfileGetString("System Settings", "DatabasePath", vsINIPath)
        mvarDB.DBPath = vsDatabasePath
        mvarDatabaseServer = ID_PrivateProfileGetString("System Settings", "DatabaseServer", vsINIPath)
        mvarDB.DBServer = mvarDatabaseServer

        vsDBDesc = ID_PrivateProfileGetString("System Settings", "DatabaseBrand", vsINIPath)
        ' An empty brand fails IsNumeric as well, so it is reported as "not valid" rather than as
        ' missing.
        If IsNumeric(vsDBDesc) = False Then
            vsError = "The Setting [System Settings] : DatabaseBrand in file " & vsINIPath & " is not valid."
        Else
            ' Enum.Parse accepts the numeric text, e.g. "4" gives the member whose value is 4, and
            ' it also accepts numbers no member defines.
            mvarDB.DBBrand = CType([Enum].Parse(GetType(DB.DatabaseBrand), vsDBDesc), DB.DatabaseBrand)
        End If
        If vsDBDesc = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : DatabaseBrand in file " & vsINIPath
        End If


        ' Val reads the brand again, so a non-numeric brand gives 0. Every brand except ACCESS
        ' gets a trailing dot on a non-empty DatabasePath, e.g. "dbo" becomes "dbo.", so table
        ' names can be appended directly.
        vlDBBrand = CInt(Val(vsDBDesc))
        If vlDBBrand <> DB.DatabaseBrand.ACCESS Then
            vsDatabasePath = Trim$(vsDatabasePath)
            If vsDatabasePath <> "" And Right$(vsDatabasePath, 1) <> "." Then
                vsDatabasePath = vsDatabasePath & "."
            End If
        End If

        mvarDB.DBPath = vsDatabasePath


        mvarSqlDatabaseID = ID_PrivateProfileGetString("System Settings", "SqlDatabaseID", vsINIPath)
        If mvarSqlDatabaseID = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : SqlDatabaseID in file " & vsINIPath
        Else
            mvarDB.DBID = mvarSqlDatabaseID
        End If

        mvarSqlUserID = ID_PrivateProfileGetString("System Settings", "SqlUserID", vsINIPath)
        If mvarSqlUserID = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : SqlUserID in file " & vsINIPath
        Else
            mvarDB.DBUserID = mvarSqlUserID
        End If

        vsSqlUserPassword = ID_PrivateProfileGetString("System Settings", "SqlUserPassword", vsINIPath)
        If vsSqlUserPassword = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : SqlUserPassword in file " & vsINIPath
        End If

        ' Only an exact "Y" turns encryption on; anything else, absence included, turns it off.
        vsTurnEncryptionOn = ID_PrivateProfileGetString("System Settings", "TurnEncryptionOn", vsINIPath)
        If vsTurnEncryptionOn = "Y" Then
            'Override the current value setting.
            mvarTurnEncryptionOn = True
        Else
            mvarTurnEncryptionOn = False
        End If

        'This is used for SQL Server and Oracle only.
        vsSqlDuplicateErrorNo = ID_PrivateProfileGetString("System Settings", "SqlDuplicateErrorNo", vsINIPath)
        ' The value must be numeric, and CShort throws for numbers outside the Short range, e.g.
        ' 40000, when it is stored below.
        If IsNumeric(vsSqlDuplicateErrorNo) = False And vsError = "" Then
            vsError = "The Setting [System Settings] : SqlDuplicateErrorNo in file " & vsINIPath & " is not valid."
        End If
        If vsSqlDuplicateErrorNo = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : SqlDuplicateErrorNo in file " & vsINIPath
        End If
        mvarSqlDuplicateErrorNo = CShort(Val(vsSqlDuplicateErrorNo))

        mvarContactName = ID_PrivateProfileGetString("System Settings", "ContactName", vsINIPath)
        mvarInstitutionName = ID_PrivateProfileGetString("System Settings", "InstitutionName", vsINIPath)
        mvarSerialNumber = ID_PrivateProfileGetString("System Settings", "SerialNumber", vsINIPath)
        mvarDefaultSupplier = ID_PrivateProfileGetString("System Settings", "DefaultSupplier", vsINIPath)

        ' The product code is the fifth character of SerialNumber. An empty serial or a non-digit
        ' there makes CShort throw, before any collected setting problem is raised.
        mvarProductCode = CShort(Mid$(mvarSerialNumber, 5, 1))

        'Decrypt SqlPassword - if applicable
        mvarSqlUserPassword = aes.CheckAndDecryptPassword(vsSqlUserPassword, mvarSerialNumber)
        ' The SQL password was decrypted with the serial number as its key argument, which is why
        ' SerialNumber has to be read before it.
        mvarDB.DBUserPass = mvarSqlUserPassword

        vsCustomerID = ID_PrivateProfileGetString("System Settings", "CustomerID", vsINIPath)
        ' A non-numeric CustomerID overwrites any earlier message, and an empty one is reported as
        ' not valid, since IsNumeric("") is False.
        If IsNumeric(vsCustomerID) = False Then
            vsError = "The Setting [System Settings] : CustomerID in file " & vsINIPath & " is not valid."
        End If
        If vsCustomerID = "" And vsError = "" Then
            vsError = "Unable to find Setting [System Settings] : CustomerID in file " & vsINIPath
        End If
        mvarCustomerID = CShort(Val(vsCustomerID))
        vsClientFileActive = ID_PrivateProfileGetString("System Settings", "ClientFileActive", vsINIPath)
        ' ClientFileActive, ClientEqualsSupplier and PhoneFaxEditActive default to True, and only
        ' an exact "N" turns them off.
        mvarClientFileActive = True
        If vsClientFileActive = "N" Then
            mvarClientFileActive = False
        End If

        ' AutoGenerateClient works the other way round: it stays off unless the value is exactly
        ' "Y".
        vsAutoGenerateClient = ID_PrivateProfileGetString("System Settings", "AutoGenerateClient", vsINIPath)
        mvarAutoGenerateClient = False
        If vsAutoGenerateClient = "Y" Then
            mvarAutoGenerateClient = True
        End If

        vsClientEqualsSupplier = ID_PrivateProfileGetString("System Settings", "ClientEqualsSupplier", vsINIPath)
        mvarClientEqualsSupplier = True
        If vsClientEqualsSupplier = "N" Then
            mvarClientEqualsSupplier = False
        End If

        vsPhoneFaxEditActive = ID_PrivateProfileGetString("System Settings", "PhoneFaxEditActive", vsINIPath)
        mvarPhoneFaxEditActive = True
        If vsPhoneFaxEditActive = "N" Then
            mvarPhoneFaxEditActive = False
        End If

        'Used for special Registration.
        mvarLibraryRegistration = ID_PrivateProfileGetString("System Settings", "LibraryRegistration", vsINIPath)
        mvarPatronRegistration = ID_PrivateProfileGetString("System Settings", "PatronRegistration", vsINIPath)
        mvarSupplierRegistration = ID_PrivateProfileGetString("System Settings", "SupplierRegistration", vsINIPath)

        ' Read from the Processed Requests section; only "N", in either case, turns tracking off.
        Dim vsQuotaTracking As String = ID_PrivateProfileGetString("Processed Requests", "QuotaTracking", vsINIPath)
        If UCase$(vsQuotaTracking) = "N" Then
            mvarQuotaTracking = False
        Else
            mvarQuotaTracking = True
        End If


        ' Only now is the collected problem raised, so every setting above has been read and
        ' stored before the error surfaces.
        If vsError <> "" Then
            vlErrorNumber = ERROR_MandatorySettingMissing
            Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsError))
            Exit Sub
        Else
            ' The connection string comes from mvarDB's settings. An existing connection object is
            ' kept and reused on later calls.
            Me.DB.ConnectionString = Me.DB.GetConnectionString()
            If mvarDatabaseConnection Is Nothing Then
                mvarDatabaseConnection = Me.DB.Connection
            End If
            'Check to make sure that the Connection is closed before the
            'connection string is set, then open it.
            If mvarDatabaseConnection.State = ConnectionState.Open Then
                ' A DbConnection's connection string can only be changed while the connection is
                ' closed, so an open one is closed first.
                mvarDatabaseConnection.Close()
            End If

            mvarDatabaseConnection.ConnectionString = Me.DB.ConnectionString
            Try
                ' A failed open raises ERROR_ODBCConnectError with the connection string as the
                ' extra text.
                mvarDatabaseConnection.Open()
            Catch ex As Exception
                If vsError = "" Then
                    vlErrorNumber = Err.Number
                    vsSource = vsSource & " - " & vsError
                    vsError = Err.Description
                End If
                vlErrorNumber = ERROR_ODBCConnectError
                Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, "Connection String: " & mvarDatabaseConnection.ConnectionString))
                Exit Sub
            End Try

            Try
                ' mvarSection is empty during construction, so this only runs when the method is
                ' called again after a section has been set.
                If mvarSection <> "" Then
                    ID_LoadApplicationSettings()
                End If
            Catch ex As Exception
                ' A failure while loading the section is re-raised as
                ' ERROR_MandatorySettingMissing, carrying the original description.
                If vsError = "" Then
                    vlErrorNumber = Err.Number
                    vsSource = vsSource & " - " & vsError
                    vsError = Err.Description
                End If
                If vsError <> "" Then
                    vlErrorNumber = ERROR_MandatorySettingMissing
                    Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber, vsError))
                    Exit Sub
                Else
                    If vlErrorNumber <> 0 Then
                        Err.Raise(vlErrorNumber, vsSource, vsError)
                        Exit Sub
                    End If
                End If
            End Try
        End If

    End Sub

#End Region

#Region "ID_IsDST"
    ''' <summary>
    ''' Judged for the current moment in the local time zone.
    ''' </summary>
    Public Function ID_IsDST() As Boolean
        Return DateTime.Now.IsDaylightSavingTime
    End Function

#End Region

#Region "ID_GetTimeZoneInformation"
    ''' <summary>
    ''' Reports the local zone's standard offset from UTC in minutes, without daylight time, and its
    ''' standard name; it returns True in every case. The sign is the opposite of
    ''' SystemTimeZoneBias: a zone eight hours behind UTC gives -480 here, while adding 480 is what
    ''' turns its local time into UTC.
    ''' </summary>
    Public Function ID_GetTimeZoneInformation(ByRef vlTimeZoneBias As Integer, ByRef vsTimeZone As String) As Boolean

        Dim tmz As TimeZoneInfo = TimeZoneInfo.Local

        vlTimeZoneBias = CInt(tmz.BaseUtcOffset.TotalMinutes)
        vsTimeZone = tmz.StandardName

        Return True
    End Function
#End Region

    ''' <summary>
    ''' A value whose Kind is Utc is returned unchanged; Local and Unspecified values are converted
    ''' as local time.
    ''' </summary>
    Public Function ID_GetUTCDateTime(ByVal vdLocalDateTime As DateTime) As DateTime
        Return TimeZoneInfo.ConvertTimeToUtc(vdLocalDateTime)
    End Function

#Region "Byte Encoding/Decoding"

    ''' <summary>
    ''' Inverse of ID_EncodeString for the same key: it runs the encoder's passes in reverse order
    ''' and reverse direction. Mod binds tighter than Xor, so only the product with the multiplier
    ''' is reduced modulo 256. On error it logs and returns what had been assigned so far, normally
    ''' "".
    ''' </summary>
    Public Function ID_DecodeString(ByVal vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
        'Decodes a string that was encoded by ID_EncodeString with the same key.
        'INPUTS - String to Decode
        'OUTPUTS - Decoded string.

        On Error GoTo ErrorHandler
        Dim vlTextVariable() As Integer
        Dim vlLength As Integer
        Dim i As Integer, j As Integer, k As Integer, l As Integer
        Dim m As Integer

        Dim vsSource As String

        vsSource = "ID_DecodeString"

        vlLength = Len(vsString)
        ' The array runs from 0 to the length; index 0 is unused, so character n sits at index n,
        ' matching Mid$.
        ReDim vlTextVariable(vlLength)

        ID_DecodeString = ""

        ' Four multipliers come from the key, each at least 3; e.g. key 1000 gives m = 79, i = 51,
        ' j = 41 and k = 250.
        m = 11 + (vlKey Mod 233)
        i = 7 + (vlKey Mod 239)
        j = 5 + (vlKey Mod 241)
        k = 3 + (vlKey Mod 251)

        For l = 1 To vlLength
            vlTextVariable(l) = Asc(Mid$(vsString, l, 1))
        Next

        If vlLength = 18 Then
            ' Undoes the encoder's last pass first. Walking upward, each character still sees the
            ' same neighbour values the encoder used, because those neighbours had already reached
            ' their final values when the encoder read them.
            For l = 1 To vlLength - 2
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 2) Xor (k * vlTextVariable(l + 1)) Mod 256
            Next
            For l = vlLength To 3 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 2) Xor (j * vlTextVariable(l - 1)) Mod 256
            Next
            For l = 1 To vlLength - 1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 1) Xor (i * vlTextVariable(l + 1)) Mod 256
            Next
            For l = vlLength To 2 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 1) Xor (m * vlTextVariable(l - 1)) Mod 256
            Next
        Else
            ' Strings of any length other than 18 get only the two passes that undo the encoder's
            ' m and i passes.
            For l = 1 To vlLength - 1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 1) Xor (i * vlTextVariable(l + 1)) Mod 256
            Next
            For l = vlLength To 2 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 1) Xor (m * vlTextVariable(l - 1)) Mod 256
            Next
        End If

        For l = 1 To vlLength
            ' Every value stays below 256 because only XORs of byte-sized values are applied, so
            ' Chr can rebuild each character.
            ID_DecodeString = ID_DecodeString & Chr(vlTextVariable(l))
        Next

        Exit Function

ErrorHandler:
        ID_WriteLogEntry(vsSource, "Error: " & CStr(Err.Number) & " - " & Err.Description, "L")
        Exit Function

    End Function

    ''' <summary>
    ''' Uses two passes for most strings, forward with m and backward with i, and four when the
    ''' string is exactly 18 characters. Each pass reads neighbours already updated, spreading a
    ''' change in one character along the string. An empty string returns "" and a one-character
    ''' string comes back unchanged, because every pass needs a neighbour.
    ''' </summary>
    Public Function ID_EncodeString(ByVal vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
        'Encodes a string so that it is not readable as stored. Every character is
        ' modified so that the encoded string has an entirely different signature.
        'To Decode the string pass it to ID_DecodeString with the same key.
        'INPUTS - String to Encode
        'OUTPUTS - Encoded string.

        On Error GoTo ErrorHandler
        Dim vlTextVariable() As Integer
        Dim vlLength As Integer
        Dim i As Integer, j As Integer, k As Integer, l As Integer
        Dim m As Integer

        Dim vsSource As String

        vsSource = "ID_EncodeString"

        vlLength = Len(vsString)
        ReDim vlTextVariable(vlLength)

        ID_EncodeString = ""

        m = 11 + (vlKey Mod 233)
        i = 7 + (vlKey Mod 239)
        j = 5 + (vlKey Mod 241)
        k = 3 + (vlKey Mod 251)

        For l = 1 To vlLength
            vlTextVariable(l) = Asc(Mid$(vsString, l, 1))
        Next

        ' The two extra passes mix characters two apart, using j and k as multipliers.
        If vlLength = 18 Then
            For l = 2 To vlLength
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 1) Xor (m * vlTextVariable(l - 1)) Mod 256
            Next
            For l = vlLength - 1 To 1 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 1) Xor (i * vlTextVariable(l + 1)) Mod 256
            Next
            For l = 3 To vlLength
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 2) Xor (j * vlTextVariable(l - 1)) Mod 256
            Next
            For l = vlLength - 2 To 1 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 2) Xor (k * vlTextVariable(l + 1)) Mod 256
            Next
        Else
            For l = 2 To vlLength
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l - 1) Xor (m * vlTextVariable(l - 1)) Mod 256
            Next
            For l = vlLength - 1 To 1 Step -1
                vlTextVariable(l) = vlTextVariable(l) Xor vlTextVariable(l + 1) Xor (i * vlTextVariable(l + 1)) Mod 256
            Next
        End If

        For l = 1 To vlLength
            ID_EncodeString = ID_EncodeString & Chr(vlTextVariable(l))
        Next

        Exit Function

ErrorHandler:
        ID_WriteLogEntry(vsSource, "Error: " & CStr(Err.Number) & " - " & Err.Description, "L")
        Exit Function

    End Function

#End Region

#Region "ID_SendMailNotification"
    ''' <summary>
    ''' Sends one notification with the settings in the SMTP Notification INI section, filling blank
    ''' arguments from that section. Returns True when sent; every failure returns False, with the
    ''' reason in mvarLastErrorMessage and the log, instead of raising. All parameters are ByRef, so
    ''' the caller's variables come back trimmed and with defaults applied.
    ''' </summary>
    Public Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "", _
                                            Optional ByRef vsRecipient As String = "", _
                                            Optional ByRef vsCC As String = "", _
                                            Optional ByRef vsSubject As String = "", _
                                            Optional ByRef vsSender As String = "", _
                                            Optional ByRef vsAttachmentFile As String = "", _
                                            Optional ByRef vsAttachmentString As String = "", _
                                            Optional ByRef vsAttachmentFileName As String = "", _
                                            Optional ByRef vsReplyTo As String = "") As Boolean
        Dim vsINIPath As String
        Dim vsSource As String
        Dim vlSmtpPort As Short
        Dim vsSmtpHostName As String
        Dim vsNotifyEmailSender As String
        Dim vsNotifyEmailReplyTo As String
        Dim vsNotifyEmailRecipient As String
        Dim vsNotifyEmailCC As String
        Dim vsNotifyEmailUid As String
        Dim vsNotifyEmailPwd As String
        Dim vbUseSSL As Boolean = False
        Dim tempGuid As String
        Dim tempGuidFolder As String
        Dim tempPath As String = ""
        Dim attachmentFile As String = ""
        Dim smtp As New SMTP

        vsSource = "ID_SendMailNotification"

        ID_SendMailNotification = False
        mvarLastErrorMessage = ""
        If mvarDebugMode Then
            ID_WriteLogEntry(vsSource & " - Start Notification", "", "L")
        End If

        vsNotifyMessage = Trim$(vsNotifyMessage)
        vsRecipient = Trim$(vsRecipient)
        vsCC = Trim$(vsCC)
        vsSubject = Trim$(vsSubject)
        vsSender = Trim$(vsSender)
        vsReplyTo = Trim$(vsReplyTo)

        vsAttachmentFile = Trim$(vsAttachmentFile)
        vsAttachmentString = Trim$(vsAttachmentString)
        vsAttachmentFileName = Trim$(vsAttachmentFileName)

        Try
            ' Get the Notification Settings from the ini file.
            vsINIPath = CompleteIxletecIniPath
            Dim vsSection As String
            vsSection = "SMTP Notification"

            vsSmtpHostName = ID_PrivateProfileGetString(vsSection, "NotifyEmailHostName", vsINIPath)
            If vsSmtpHostName = "" Then
                mvarLastErrorMessage = "Notification Failed: Host Name not configured."
                ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                Return False
            End If
            ' A port of 0 or unreadable text falls back to 25. CShort throws above 32767, and the
            ' outer Catch turns that into a False result.
            vlSmtpPort = CShort(Val(ID_PrivateProfileGetString(vsSection, "NotifyEmailMailPort", vsINIPath)))
            If vlSmtpPort = 0 Then
                vlSmtpPort = 25
            End If
            vsNotifyEmailSender = ID_PrivateProfileGetString(vsSection, _
                                                              "NotifyEmailSender", vsINIPath)
            vsNotifyEmailReplyTo = ID_PrivateProfileGetString(vsSection, _
                                                              "NotifyEmailReplyTo", vsINIPath)
            vsNotifyEmailRecipient = ID_PrivateProfileGetString(vsSection, _
                                                              "NotifyEmailRecipient", vsINIPath)
            vsNotifyEmailCC = ID_PrivateProfileGetString(vsSection, _
                                                              "NotifyEmailCC", vsINIPath)
            vsNotifyEmailUid = ID_PrivateProfileGetString(vsSection, _
                                                             "NotifyEmailUid", vsINIPath)
            vsNotifyEmailPwd = ID_PrivateProfileGetString(vsSection, _
                                                          "NotifyemailPwd", vsINIPath)
            ' UseSSL is compared after ToUpper, so "y" and "Y" both enable it.
            vbUseSSL = (ID_PrivateProfileGetString(vsSection, _
                            "UseSSL", vsINIPath).ToUpper = "Y")


            '---------------------------------------------------------------------------
            'The next block of code sets up a blank or no email name to the
            ' default sender. This is in case no e-mail was provided from,
            ' for instance, a web site. The sender in that case defaults 
            ' to the sender specified in the IXLETEC.INI file.
            '---------------------------------------------------------------------------
            If vsSender = "" Then
                ' A blank sender takes the INI sender, e.g. for messages whose origin supplied no
                ' address.
                vsSender = vsNotifyEmailSender
            End If

            ' Reply-to falls back to the INI reply-to and then to the sender.
            If vsReplyTo = "" Then
                vsReplyTo = vsNotifyEmailReplyTo
            End If

            If vsReplyTo = "" Then
                vsReplyTo = vsSender
            End If

            '---------------------------------------------------------------------------
            'The next block of code sets up the RECIPIENT and the CC line. It 
            ' defaults to no CC line if the RECIPIENT is overriden by one of the
            ' parameters in this procedure. If you use the IXLETEC.INI file RECIPIENT it will 
            ' default to the CC line so it's already in the INI file.
            '---------------------------------------------------------------------------
            If vsRecipient = "" Then
                ' Taking the INI recipient also takes the INI CC, replacing any CC the caller
                ' gave. An explicit recipient keeps the caller's CC and ignores the INI one.
                vsRecipient = vsNotifyEmailRecipient
                vsCC = vsNotifyEmailCC
            End If

            'Check that there is a valid Sender
            If vsSender = "" Then
                mvarLastErrorMessage = "Notification Failed: Sender Address not configured."
                ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                Return False
            End If

            ' Checked after all fallbacks, so this fails only when neither the argument nor the
            ' INI gives a recipient.
            If vsRecipient = "" Then
                mvarLastErrorMessage = "Notification Failed: Recipient Address not configured."
                ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                Return False
            End If

            ' A file given with a new name is copied, overwriting, into a fresh GUID folder under
            ' TempDirectory with that name; a file without a name is attached from where it is.
            ' Only copied or written attachments set tempPath, which the Finally block uses to
            ' remove the GUID folder.
            If vsAttachmentFile <> "" Then
                If vsAttachmentFileName <> "" Then
                    'copy temporary file to temp folder -  create guid folder if it does not exist
                    tempGuid = Guid.NewGuid.ToString()
                    tempGuidFolder = Path.Combine(mvarTempDirectory, tempGuid)
                    Directory.CreateDirectory(tempGuidFolder)
                    tempPath = Path.Combine(tempGuidFolder, vsAttachmentFileName)

                    File.Copy(vsAttachmentFile, tempPath, True)
                    attachmentFile = tempPath
                Else
                    attachmentFile = vsAttachmentFile
                End If
            Else
                ' Text content is written to a file in a fresh GUID folder, named as given or
                ' "Document". A file path, when given, takes precedence over the text.
                If Not String.IsNullOrEmpty(vsAttachmentString) Then
                    'create guid folder if it does not exist
                    tempGuid = Guid.NewGuid.ToString()

                    tempGuidFolder = Path.Combine(mvarTempDirectory, tempGuid)
                    Directory.CreateDirectory(tempGuidFolder)

                    'create temporary file to temp folder
                    If Not String.IsNullOrEmpty(vsAttachmentFileName) Then
                        tempPath = Path.Combine(tempGuidFolder, vsAttachmentFileName)
                    Else
                        tempPath = Path.Combine(tempGuidFolder, "Document")
                    End If
                    File.WriteAllText(tempPath, vsAttachmentString)
                    attachmentFile = tempPath
                End If
            End If

            ' Also covers an attachment used in place, which has not been touched before this
            ' point.
            If Not String.IsNullOrEmpty(attachmentFile) Then
                If Not File.Exists(attachmentFile) Then
                    mvarLastErrorMessage = "Notification Failed: Attachment file not found."
                    ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                    Return False
                End If
            End If

            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource & " - Create message", "", "L")
            End If

            smtp.Server = vsSmtpHostName
            smtp.Port = vlSmtpPort
            smtp.MailTo = vsRecipient
            smtp.MailFrom = vsSender
            If Not vsReplyTo Is Nothing Then
                smtp.ReplyTo = vsReplyTo
            End If
            smtp.EnableSSL = vbUseSSL
            smtp.UserName = vsNotifyEmailUid
            smtp.UserPassword = vsNotifyEmailPwd
            If Not String.IsNullOrEmpty(vsCC) Then
                smtp.CC = vsCC
            End If
            smtp.Subject = vsSubject
            smtp.Body = vsNotifyMessage

            ' A blank subject becomes "Message from: " followed by the section name.
            If smtp.Subject = "" Then
                smtp.Subject = "Message from: " & mvarSection
            End If
            If Not String.IsNullOrEmpty(attachmentFile) Then
                If (mvarDebugMode) Then
                    ID_WriteLogEntry(vsSource & " - Add File Attachment", "", "L")
                End If
                smtp.AddAttachment(attachmentFile)
            End If
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource & " - Send Message", "", "L")
            End If

            Try
                Dim vsErrorMessage As String = ""

                ' A False result, with its error text, and a thrown exception both end as False
                ' with the message stored and logged.
                If Not smtp.SendEmailMessage(vsErrorMessage) Then
                    mvarLastErrorMessage = "Error sending the message: " & vsErrorMessage
                    ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                    Return False
                End If
            Catch ex As Exception
                mvarLastErrorMessage = "Error sending the message: " & ex.Message
                ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
                Return False
            End Try

            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource & " - Disconnect from Mail Server", "", "L")
            End If

            smtp = Nothing
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource & " - End Notification", "", "L")
            End If
            Return True
        Catch ex As Exception
            ' Falling out of this Catch returns the False assigned at the start.
            mvarLastErrorMessage = "Error sending the message: " & ex.Message
            ID_WriteLogEntry(vsSource, mvarLastErrorMessage, "L")
        Finally
            'The GUID folder of a copied or written attachment goes too, sent or not.
            If Not String.IsNullOrEmpty(tempPath) Then Directory.Delete(Path.GetDirectoryName(tempPath), True)
        End Try
    End Function
#End Region

#Region "ID_SearchQueue"
    ''' <summary>
    ''' Loads this application's work queue. It first checks that event 0 has a non-zero EVENT_TYPE,
    ''' raising ERROR_RequestFlowNotActive otherwise, then reads IDV_REQUESTFLOW rows for
    ''' mvarApplicationID, filtered by WhereClause and sorted by OrderByClause. It stops at
    ''' mvarMaxResult rows, makes the first row current and returns the count. The optional
    ''' transaction is attached to both commands.
    ''' </summary>
    Public Function ID_SearchQueue(Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As Integer

        Dim vlErrorNumber As Integer
        Dim vsSQLErrorMessage As String
        Dim vsSource As String

        ID_SearchQueue = 0
        vlErrorNumber = 0
        vsSource = "ID_SearchQueue"
        ' Reset before any query, so a failed search leaves an empty queue and a writable
        ' RequestNumber.
        mvarQueueEOF = True
        mvarQueueRecord = 0
        mvarQueueCount = 0

        mvarRequestNumber = ""
        mvarEventDesc = ""
        mvarLastErrorMessage = ""

        If mvarDatabaseConnection.State = ConnectionState.Closed Then mvarDatabaseConnection.Open()
        Dim com As System.Data.Common.DbCommand

        com = mvarDB.CreateCommand(CommandType.Text, "")
        com.CommandText = "SELECT   EVENT_TYPE " & _
                     "FROM " & mvarDB.DBPath & "ID_EVENT " & _
                     "WHERE    EVENT_ID = 0 "

        com.Transaction = trans
        vsSQLErrorMessage = "***** SQL error on ID_EVENT (Select) *****"
        Dim reader As System.Data.Common.DbDataReader
        Try
            reader = com.ExecuteReader()
            ' The Read result is not tested. If event 0 is missing, ID2_AssignField's catch
            ' returns 0, so a missing row also counts as inactive.
            reader.Read()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText, "L")
            End If

            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText)
            Exit Function
        End Try

        ' CBool treats any non-zero EVENT_TYPE as active; 0 and NULL both mean inactive.
        Dim vbExists As Boolean = CBool(ID2_AssignField(reader, "EVENT_TYPE", False))
        If vbExists = False Then
            reader.Close()
            vlErrorNumber = ERROR_RequestFlowNotActive
            Err.Raise(vbObjectError + vlErrorNumber, vsSource, ID_IxletecErrorMessage(vlErrorNumber))
            Exit Function
        End If

        reader.Close()
        com.Dispose()

        ' The same command object is reused for the queue query, with its connection set
        ' explicitly to the shared connection.
        With com
            .CommandText = "SELECT   EVENT_ID, QUEUE_TYPE, REQUEST_STATUS, REQUEST_NUMBER, REQUEST_TYPE, EXCEPTION_CODE, SUPPLIER_DATE_SENT " & _
                         "FROM " & mvarDB.DBPath & "IDV_REQUESTFLOW " & _
                         "WHERE    APPLICATION_ID = " & mvarApplicationID
            If mvarWhereClause <> "" Then
                ' The clause is wrapped in parentheses so an OR inside it cannot escape the
                ' application filter; e.g. "A OR B" gives "APPLICATION_ID = 3 AND (A OR B)".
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

        vsSQLErrorMessage = "***** SQL error on IDV_REQUESTFLOW (Select) *****"
        Try
            reader = com.ExecuteReader()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText, "L")
            End If

            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText)

            Exit Function
        End Try
        mvarQueueRecords = New QueueRecords()
        Dim vsRequestStatus As String
        Dim vsException As String
        Dim vdDateSent As Nullable(Of Date)
        ' REQUEST_STATUS and EXCEPTION_CODE go through ID2_GetString, so NULL becomes "".
        ' QUEUE_TYPE, REQUEST_NUMBER and REQUEST_TYPE are read with GetString directly, which
        ' requires non-NULL text, and EVENT_ID with GetInt32.
        While reader.Read
            vsRequestStatus = ID2_GetString(reader, "REQUEST_STATUS")
            vsException = ID2_GetString(reader, "EXCEPTION_CODE")
            vdDateSent = ID2_GetDateTimeQ(reader, "SUPPLIER_DATE_SENT")
            mvarQueueRecords.Add(CShort(reader.GetInt32(reader.GetOrdinal("EVENT_ID"))), _
                                  reader.GetString(reader.GetOrdinal("QUEUE_TYPE")), _
                                  vsRequestStatus, _
                                  reader.GetString(reader.GetOrdinal("REQUEST_NUMBER")), _
                                  reader.GetString(reader.GetOrdinal("REQUEST_TYPE")), _
                                  vsException, _
                                  vdDateSent, _
                                  "")
            ' Checked after each Add, so exactly mvarMaxResult rows are kept when more match; with
            ' 5000, the 5001st row is never read.
            If mvarQueueRecords.Count = mvarMaxResult Then
                Exit While
            End If

        End While

        Try
            reader.Close()
            com.Dispose()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
            End If

            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)

            Exit Function
        End Try

        ' Record 0 of the collection becomes current with QueueRecord set to 1, so positions count
        ' from 1 while collection indexes count from 0. The description is looked up in mvarEvents
        ' by the event ID as text.
        If mvarQueueRecords.Count > 0 Then
            mvarEventID = CType(mvarQueueRecords(0).EventID, Short)
            mvarQueueType = CType(mvarQueueRecords(0).QueueType, String)
            mvarRequestStatus = CType(mvarQueueRecords(0).RequestStatus, String)
            mvarRequestNumber = CType(mvarQueueRecords(0).RequestNumber, String)
            mvarRequestType = CType(mvarQueueRecords(0).RequestType, String)
            mvarExceptionCode = CType(mvarQueueRecords(0).ExceptionCode, String)
            mvarEventDesc = mvarEvents.Item(mvarEventID.ToString()).EventDesc
            mvarQueueEOF = False
            mvarQueueRecord = 1
            mvarQueueCount = mvarQueueRecords.Count
        Else
            ' With no rows, every current field is cleared and the count returns to 0, which makes
            ' RequestNumber writable again.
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

#Region "ID_ValidateLogin"
    ''' <summary>
    ''' Checks a user ID and password against ID_ACCESS_USER and, when vsAccessForm is given, loads
    ''' the group's permissions for that form. Missing input, no matching user or no access to the
    ''' form returns False with mvarLastErrorMessage set; database errors raise. On success the
    ''' login is stored for later calls such as ID_TerminateApp.
    ''' </summary>
    Public Function ID_ValidateLogin(ByVal vsAppLoginUserID As String, _
                                     ByVal vsAppLoginPassword As String, _
                                     ByVal vsAccessForm As String) As Boolean

        Dim vlErrorNumber As Integer
        Dim vsSQLErrorMessage As String
        Dim vsAppLoginAllReqUser As String = ""
        Dim vsAppLoginAllReqGroup As String = ""
        Dim vsAppLoginUserPassword As String
        Dim aes As New AES
        Dim vsSource As String
        vsSource = "ID_ValidateLogin"

        vsAppLoginUserID = Trim$(vsAppLoginUserID)
        vsAppLoginPassword = Trim$(vsAppLoginPassword)
        If vsAppLoginUserID = "" Then
            'User MUST be validated.
            mvarLastErrorMessage = "User ID must be entered."
            ID_ValidateLogin = False
            Exit Function
        End If
        If vsAppLoginPassword = "" Then
            'User MUST be validated.
            mvarLastErrorMessage = "Password must be entered."
            ID_ValidateLogin = False
            Exit Function
        End If
        ' Permissions are cleared before anything else, so a failed attempt leaves no rights from
        ' an earlier login.
        mvarAppLoginAccessAllRequests = False
        mvarAppLoginCurrentForm = ""
        mvarAppLoginCurrentFormAdd = False
        mvarAppLoginCurrentFormUpdate = False
        mvarAppLoginCurrentFormDelete = False
        'Check for new User and Administrator
        If Len(vsAppLoginPassword) < 21 Then
            ' A password shorter than 21 characters is taken as typed text and also encrypted; a
            ' longer one is taken as already encrypted and is decrypted. The query accepts either
            ' stored form, e.g. a typed "secret" matches a row holding "secret" or its encrypted
            ' form.
            vsAppLoginUserPassword = vsAppLoginPassword
            vsAppLoginPassword = aes.CheckAndEncryptPassword(vsAppLoginPassword, mvarSerialNumber)
        Else
            vsAppLoginUserPassword = aes.CheckAndDecryptPassword(vsAppLoginPassword, mvarSerialNumber)
        End If
        If mvarDatabaseConnection.State = ConnectionState.Closed Then mvarDatabaseConnection.Open()
        Dim com As System.Data.Common.DbCommand
        Dim reader As System.Data.Common.DbDataReader
        com = mvarDB.CreateCommand(CommandType.Text, "")
        ' Each value goes through ID_RemoveProblemCharacters before being quoted, which also
        ' collapses runs of spaces, so a password with double spaces is compared in its collapsed
        ' form.
        com.CommandText = "SELECT   ACCESS_USER, ACCESS_PASS, ACCESS_GROUP, ACCESS_LIBRARY_ID, ACCESS_ALL_REQ_USER " & _
                     "FROM " & mvarDB.DBPath & "ID_ACCESS_USER " & _
                     "WHERE    ACCESS_USER = N'" & ID_RemoveProblemCharacters(vsAppLoginUserID) & _
                     "' AND      (ACCESS_PASS = N'" & ID_RemoveProblemCharacters(vsAppLoginUserPassword) & _
                     "' OR          ACCESS_PASS = N'" & ID_RemoveProblemCharacters(vsAppLoginPassword) & "') "
        vsSQLErrorMessage = "***** SQL error on ID_EVENT (Select) *****"
        Try
            reader = com.ExecuteReader()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText, "L")
            End If

            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText)
            Return False

        End Try

        ' No row for the pair fails with a message instead of raising.
        If reader.HasRows = False Then
            mvarLastErrorMessage = "This User ID/Password combination is not valid."
            reader.Close()
            com.Dispose()
            Return False
        End If
        While reader.Read
            ' Only rows whose trimmed ACCESS_USER equals the entered ID exactly, case included,
            ' set the group, library and per-user flag. When several such rows exist, the last one
            ' read wins.
            If vsAppLoginUserID = ID2_GetString(reader, "ACCESS_USER") Then
                mvarLastErrorMessage = "" 'ok.
                mvarAppLoginGroup = ID2_GetString(reader, "ACCESS_GROUP")
                mvarAppLoginLibraryID = ID2_GetInteger(reader, "ACCESS_LIBRARY_ID")
                vsAppLoginAllReqUser = ID2_GetString(reader, "ACCESS_ALL_REQ_USER")
            End If
        End While
        Try
            reader.Close()
            com.Dispose()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
            Return False
        End Try

        ' The stored password is the encrypted form when a short plain one was typed, or the long
        ' form as it was entered.
        mvarAppLoginUserID = vsAppLoginUserID
        mvarAppLoginPassword = vsAppLoginPassword
        'If Function is NOT blank, then we need to get the permissions.
        If vsAccessForm = "" Then
            ' Without a form, the permission flags stay False and no group lookup is made.
            Return True
        End If
        com = mvarDB.CreateCommand(CommandType.Text, "")
        ' Joins the form's function row to its group row; only the first matching row is read.
        com.CommandText = "SELECT   F.ACCESS_OPT_ADD, F.ACCESS_OPT_UPDATE, F.ACCESS_OPT_DELETE,          G.ACCESS_ALL_REQ_GRP, G.ACCESS_BORROW_LEND " & _
                     "FROM " & mvarDB.DBPath & "ID_ACCESS_FUNCTION F, " & _
                             mvarDB.DBPath & "ID_ACCESS_GROUP G " & _
                     "WHERE    F.ACCESS_FUNCTION = N'" & ID_RemoveProblemCharacters(vsAccessForm) & _
                     "' AND      F.ACCESS_GROUP = N'" & ID_RemoveProblemCharacters(mvarAppLoginGroup) & _
                     "' AND      F.ACCESS_GROUP = G.ACCESS_GROUP"
        vsSQLErrorMessage = "***** SQL error on (Select) *****"
        Try
            reader = com.ExecuteReader()
            reader.Read()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText, "L")
            End If

            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage & vbNewLine & "Database Statement: " & com.CommandText)
            Exit Function
        End Try

        If reader.HasRows = False Then
            mvarLastErrorMessage = "You do not have Access to this Function."
            reader.Close()
            com.Dispose()
            Return False
        End If
        mvarAppLoginCurrentForm = vsAccessForm
        ' Anything except an exact "N" grants the option, including NULL, which ID2_GetString
        ' returns as "".
        If ID2_GetString(reader, "ACCESS_OPT_ADD") <> "N" Then
            mvarAppLoginCurrentFormAdd = True
        End If
        If ID2_GetString(reader, "ACCESS_OPT_UPDATE") <> "N" Then
            mvarAppLoginCurrentFormUpdate = True
        End If
        If ID2_GetString(reader, "ACCESS_OPT_DELETE") <> "N" Then
            mvarAppLoginCurrentFormDelete = True
        End If
        vsAppLoginAllReqGroup = ID2_GetString(reader, "ACCESS_ALL_REQ_GRP")
        mvarAppLoginBorrowLendFlag = ID2_GetString(reader, "ACCESS_BORROW_LEND")
        Try
            reader.Close()
            com.Dispose()
        Catch ex As Exception
            vlErrorNumber = Err.Number
            vsSource = vsSource & " - " & vsSQLErrorMessage
            vsSQLErrorMessage = Err.Description
            If mvarDebugMode Then
                ID_WriteLogEntry(vsSource, vsSQLErrorMessage, "L")
            End If
            Err.Raise(vlErrorNumber, vsSource, vsSQLErrorMessage)
            Return False
        End Try
        'See if Group or User gets ALL_REQ access
        If vsAppLoginAllReqUser = "" Then
            ' A non-blank per-user flag overrides the group's: user "N" denies all-request access
            ' even when the group says "Y". A blank user flag defers to the group.
            If vsAppLoginAllReqGroup = "Y" Then
                mvarAppLoginAccessAllRequests = True
            Else
                mvarAppLoginAccessAllRequests = False
            End If
        Else
            If vsAppLoginAllReqUser = "Y" Then
                mvarAppLoginAccessAllRequests = True
            Else
                mvarAppLoginAccessAllRequests = False
            End If
        End If
        Return True

    End Function
#End Region

#Region "ID_RemoveProblemCharacters"
    ''' <summary>
    ''' Prepares text for a quoted SQL literal. It trims, turns double quotes into apostrophes, then
    ''' doubles apostrophes and acute accents (or deletes both when vbRemoveQuotes is set), and
    ''' either removes every space (vbPack) or collapses runs of spaces. Input Ann "B" followed by
    ''' two spaces and Lee becomes Ann ''B'' Lee. Empty or all-space input returns "".
    ''' </summary>
    Public Function ID_RemoveProblemCharacters(ByVal vsRecord As String, _
                                                Optional ByRef vbRemoveQuotes As Boolean = False, _
                                                Optional ByRef vbPack As Boolean = False) As String
        On Error GoTo ErrorHandler
        Dim vsSource As String
        vsSource = "ID_RemoveProblemCharacters"
        Dim vsErrString As String
        ID_RemoveProblemCharacters = ""
        vsRecord = Trim$(vsRecord)
        If Len(vsRecord) = 0 Then
            Exit Function
        End If
        ' Double quotes are turned into apostrophes first, so they are then escaped or removed
        ' together with real apostrophes.
        vsRecord = Replace(vsRecord, Chr(34), "'", 1)
        If vbRemoveQuotes Then
            vsRecord = Replace(vsRecord, "'", "", 1)
            vsRecord = Replace(vsRecord, "´", "", 1)
        Else
            vsRecord = Replace(vsRecord, "'", "''", 1)
            ' An acute accent becomes two apostrophes, so inside a quoted literal it reads as one
            ' apostrophe.
            vsRecord = Replace(vsRecord, "´", "''", 1)
        End If
        If vbPack Then
            vsRecord = Replace(vsRecord, " ", "", 1)
        Else
            ' Each Replace pass only halves a run of spaces, so the loop repeats until no pair
            ' remains; e.g. five spaces need three passes.
            Do While InStr(1, vsRecord, "  ") > 0
                vsRecord = Replace(vsRecord, "  ", " ", 1)
            Loop
        End If

        ID_RemoveProblemCharacters = Trim$(vsRecord)

        Exit Function

ErrorHandler:
        vsErrString = "Error: " & CStr(Err.Number) & " - " & Err.Description
        ID_WriteLogEntry(vsSource, "", "L")
        ID_WriteLogEntry(vsErrString, mvarRequestNumber, "S")
        Exit Function

    End Function


#End Region

#Region "ID_DateToInsUpdFormat"
    ''' <summary>
    ''' Turns a date into a literal for INSERT or UPDATE text: a quoted 'MM/dd/yyyy hh:mm:ss tt' by
    ''' default, wrapped in to_date for ORACLE and ORACLEB, or between # signs for ACCESS. On error
    ''' it logs and returns "".
    ''' </summary>
    Public Function ID_DateToInsUpdFormat(ByVal vdDateToFormat As Date, ByVal viDatabaseBrand As DB.DatabaseBrand) As String
        On Error GoTo ErrorHandler
        Dim vsSource As String
        Dim vsTimeEntry As String
        Dim vsError As String

        vsSource = "ID_DateToInsUpdFormat"
        ID_DateToInsUpdFormat = ""

        If IsDate(vdDateToFormat) = False Then
            vdDateToFormat = Now()
        End If
        ' With adjustment on, SystemTimeZoneBias minutes are added, e.g. 10:00 with a bias of 480
        ' becomes 18:00, except at the three marker times described below.
        If AdjustByTimeZone = True Then
            vsTimeEntry = vdDateToFormat.ToString("HH:mm:ss")
            'If Converting a Date String back into a Date, the hour will change by subtraction
            ' of the TimeZone value SystemTimeZoneBias (ie - 7 hours for PST). So if we get
            ' a Time 00:00:00, which signifies a blank entry, or 00:00:01, which signifies
            ' an empty date field, or 23:59:59, which signifies the maximum date, do not
            ' adjust for the time zone. Doing so would change the date to something out
            ' of range that has no meaning in SQL.
            If vsTimeEntry = "00:00:00" Or vsTimeEntry = "00:00:01" Or vsTimeEntry = "23:59:59" Then
                ' Since calculation on these dates introduces erroneous dates,
                ' don't adjust for the TimeZone.
            Else
                vdDateToFormat = DateAdd(DateInterval.Minute, CDbl(SystemTimeZoneBias), vdDateToFormat)
            End If
        End If

        ID_DateToInsUpdFormat = "'" & vdDateToFormat.ToString("MM/dd/yyyy hh:mm:ss tt") & "'"
        ' The to_date mask matches the quoted text built above: month, day, four-digit year,
        ' 12-hour time and the AM/PM marker.
        If viDatabaseBrand = DB.DatabaseBrand.ORACLE Or viDatabaseBrand = DB.DatabaseBrand.ORACLEB Then
            Return "to_date(" & ID_DateToInsUpdFormat & ",'MM-DD-YYYY HH:MI:SS PM')"
        End If
        ' Access gets the same text, unquoted, between # signs.
        If viDatabaseBrand = DB.DatabaseBrand.ACCESS Then
            Return "#" & vdDateToFormat.ToString("MM/dd/yyyy hh:mm:ss tt") & "#"
        End If

        Exit Function

ErrorHandler:
        vsError = "Error: " & CStr(Err.Number) & " - " & Err.Description
        ID_WriteLogEntry(vsSource, "", "L")
        ID_WriteLogEntry(vsError, mvarRequestNumber, "S")
        Exit Function
    End Function
#End Region

#Region "ID_AddAuditRecord"
    ''' <summary>
    ''' Shared by both audit methods and by every instance. Each call creates it, runs it once and
    ''' disposes it in Finally, so it does not carry one call's values into the next.
    ''' </summary>
    Private Shared insAuditCmd As System.Data.Common.DbCommand = Nothing
    ''' <summary>
    ''' Writes one ID_AUDIT row stamped with the current time and returns True; bad input or any
    ''' failure is logged and returns False. Status location and function may be at most one
    ''' character (blank becomes NULL); the user ID is cut to 20 characters, the exception code to 3
    ''' and the note to 254 for ACCESS or 1000 otherwise.
    ''' </summary>
    Public Function ID_AddAuditRecord(ByVal vsRequestNumber As String, _
                               ByVal vsStatusLocation As String, _
                               ByVal vsStatusFunction As String, _
                               ByVal vsUserID As String, _
                               Optional ByRef vsExceptionCode As String = "", _
                               Optional ByRef vsnote As String = "") As Boolean

        Dim vsSource As String = "ID_AddAuditRecord"
        Dim SQLErrorMessage As String = "***** SQL error on ID_AUDIT (Insert) *****"

        ' Runs outside the Try, so a failure to open the connection reaches the caller instead of
        ' returning False.
        If Statics.RF.DatabaseConnection.State = ConnectionState.Closed Then Statics.RF.DatabaseConnection.Open()

        Try
            vsRequestNumber = Trim$(vsRequestNumber)
            If Len(vsRequestNumber) = 0 Then
                ID_WriteLogEntry(vsSource, "Request Number Not Supplied", "L")
                Return False
            End If
            ' The request number is quoted with apostrophes doubled, e.g. AB'1 becomes 'AB''1'.
            vsRequestNumber = "'" & Replace(vsRequestNumber, "'", "''") & "'"

            vsStatusLocation = vsStatusLocation.Trim
            ' A value longer than one character after trimming is rejected, not truncated.
            If vsStatusLocation.Length > 1 Then
                ID_WriteLogEntry(vsSource, "Invalid Status Location Supplied", "L")
                Return False
            End If

            vsStatusFunction = vsStatusFunction.Trim
            If vsStatusFunction.Length > 1 Then
                ID_WriteLogEntry(vsSource, "Invalid Status Function Supplied", "L")
                Return False
            End If

            If String.IsNullOrEmpty(vsUserID) Then
                ID_WriteLogEntry(vsSource, "The currently logged in user was not supplied", "L")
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

            ' The ID is cut to 20 characters before apostrophes are doubled, so the doubling never
            ' pushes the stored value past 20.
            vsUserID = "'" & vsUserID.Trim.Substring(0, Math.Min(20, vsUserID.Trim.Length)).Replace("'", "''") & "'"

            If String.IsNullOrEmpty(vsExceptionCode) Then
                vsExceptionCode = "NULL"
            Else
                vsExceptionCode = "'" & vsExceptionCode.Trim.Substring(0, Math.Min(3, vsExceptionCode.Trim.Length)).Replace("'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsnote) Then
                vsnote = "NULL"
            Else
                ' The note is trimmed and cut the same way, with its limit chosen by the database
                ' brand.
                vsnote = "'" & vsnote.Trim.Substring(0, Math.Min(If(Me.DB.DBBrand = LanviLix.DB.DatabaseBrand.ACCESS, 254, 1000), vsnote.Trim.Length)).Replace("'", "''") & "'"
            End If

            Try

                If insAuditCmd Is Nothing Then
                    ' The INSERT is built from the already-quoted values, and TIME_STAMP goes
                    ' through ID_DateToInsUpdFormat, so it gets the same time-zone adjustment as
                    ' other dates.
                    insAuditCmd = Statics.RF.DB.CreateCommand("INSERT INTO " & Statics.RF.DB.DBPath & "ID_AUDIT " & _
                        "(REQUEST_NUMBER,TIME_STAMP,STAT_LOCATION,STAT_FUNCTION,ACCESS_USER,EXCEPTION_CODE,NOTE) " & _
                         "VALUES (" & _
                         vsRequestNumber & ", " & _
                         Statics.RF.ID_DateToInsUpdFormat(Date.Now, Statics.RF.DB.DBBrand) & ", " & _
                         vsStatusLocation & ", " & _
                         vsStatusFunction & ", " & _
                         vsUserID & ", " & _
                         vsExceptionCode & ", " & _
                         vsnote & ")")
                End If
                insAuditCmd.ExecuteNonQuery()
            Catch ex As Exception
                ' The failure is re-raised with Err.Raise, and the outer Catch turns it into a
                ' logged False result after Finally has disposed the command.
                Dim errNo As Integer = Err.Number
                vsSource = vsSource & " - " & SQLErrorMessage
                SQLErrorMessage = Err.Description
                If mvarDebugMode Then
                    ID_WriteLogEntry(vsSource, SQLErrorMessage & vbCrLf & "Database Statement: " & insAuditCmd.CommandText, "L")
                End If
                Err.Raise(errNo, vsSource, SQLErrorMessage & vbCrLf & "Database Statement: " & insAuditCmd.CommandText)
                Exit Function
            Finally
                ' Let go after a failed insert too, so the next call builds its own INSERT.
                If insAuditCmd IsNot Nothing Then insAuditCmd.Dispose()
                insAuditCmd = Nothing
            End Try
            Return True

        Catch ex As Exception
            ' Logs a stamped line, then the message and request number as indented continuation
            ' lines.
            Dim errMsg As String = "Error: " & ex.Message
            ID_WriteLogEntry(vsSource, errMsg, "L")
            ID_WriteLogEntry(errMsg, vsRequestNumber, "S")
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Does the same validation and INSERT as ID_AddAuditRecord, but failures are thrown to the
    ''' caller instead of returned. Zero affected rows also counts as a failure. Each error is
    ''' logged before it is rethrown.
    ''' </summary>
    Public Sub AddAuditRecord(ByVal vsRequestNumber As String, _
                               ByVal vsStatusLocation As String, _
                               ByVal vsStatusFunction As String, _
                               ByVal vsUserID As String, _
                               Optional ByRef vsExceptionCode As String = "", _
                               Optional ByRef vsnote As String = "")

        Dim vsSource As String = "ID_AddAuditRecord"
        Dim SQLErrorMessage As String = "***** SQL error on ID_AUDIT (Insert) *****"

        Dim vsValues As String = ""

        Try
            ' Unlike ID_AddAuditRecord, the open happens inside the Try, so a connection failure
            ' is logged before it is rethrown.
            If Statics.RF.DatabaseConnection.State = ConnectionState.Closed Then Statics.RF.DatabaseConnection.Open()

            vsRequestNumber = Trim$(vsRequestNumber)
            If Len(vsRequestNumber) = 0 Then
                ID_WriteLogEntry("Request Number Not Supplied", "", "L")
                Throw New Exception("Invalid Request Number.")
            End If
            vsRequestNumber = "'" & Replace(vsRequestNumber, "'", "''") & "'"

            vsStatusLocation = vsStatusLocation.Trim
            If vsStatusLocation.Length > 1 Then
                ID_WriteLogEntry("Invalid Status Location Supplied", "", "L")
                Throw New Exception("Invalid Status Location Supplied.")
            End If

            vsStatusFunction = vsStatusFunction.Trim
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

            vsUserID = "'" & vsUserID.Trim.Substring(0, Math.Min(20, vsUserID.Trim.Length)).Replace("'", "''") & "'"

            If String.IsNullOrEmpty(vsExceptionCode) Then
                vsExceptionCode = "NULL"
            Else
                vsExceptionCode = "'" & vsExceptionCode.Trim.Substring(0, Math.Min(3, vsExceptionCode.Trim.Length)).Replace("'", "''") & "'"
            End If

            If String.IsNullOrEmpty(vsnote) Then
                vsnote = "NULL"
            Else
                vsnote = "'" & vsnote.Trim.Substring(0, Math.Min(If(Statics.RF.DB.DBBrand = LanviLix.DB.DatabaseBrand.ACCESS, 254, 1000), vsnote.Trim.Length)).Replace("'", "''") & "'"
            End If

            Try

                If insAuditCmd Is Nothing Then
                    insAuditCmd = Statics.RF.DB.CreateCommand("INSERT INTO " & Statics.RF.DB.DBPath & "ID_AUDIT " & _
                        "(REQUEST_NUMBER,TIME_STAMP,STAT_LOCATION,STAT_FUNCTION,ACCESS_USER,EXCEPTION_CODE,NOTE) " & _
                         "VALUES (" & _
                         vsRequestNumber & ", " & _
                         Statics.RF.ID_DateToInsUpdFormat(Date.Now, Statics.RF.DB.DBBrand) & ", " & _
                         vsStatusLocation & ", " & _
                         vsStatusFunction & ", " & _
                         vsUserID & ", " & _
                         vsExceptionCode & ", " & _
                         vsnote & ")")
                End If
                ID_WriteLogEntry("insAuditCmd: " & vsValues, "", "L")
                Dim reccnt As Long = insAuditCmd.ExecuteNonQuery()
                ' An INSERT that affects no rows is treated as a failure and goes through the same
                ' logging and raise as a database error.
                If (reccnt = 0) Then
                    Throw New Exception("Unable to Add Audit Record for Request Number - " & vsRequestNumber)
                End If

            Catch ex As Exception
                ID_WriteLogEntry("Inner: " & ex.Message, "", "L")
                Dim errNo As Integer = Err.Number
                vsSource = vsSource & " - " & SQLErrorMessage
                SQLErrorMessage = Err.Description
                ID_WriteLogEntry(SQLErrorMessage & vbCrLf & "Database Statement: " & vsValues, "", "L")
                Err.Raise(errNo, vsSource, SQLErrorMessage & vbCrLf & "Database Statement: " & vsValues)
                Exit Sub
            Finally
                ' Let go after a failed insert too, so the next call builds its own INSERT.
                If insAuditCmd IsNot Nothing Then insAuditCmd.Dispose()
                insAuditCmd = Nothing
            End Try

        Catch ex As Exception
            Dim errMsg As String = "Error: " & ex.Message
            ID_WriteLogEntry("Outer: " & errMsg, "", "L")
            ID_WriteLogEntry(errMsg, "", "L")
            ID_WriteLogEntry(errMsg, vsRequestNumber, "L")
            'The caller learns that no audit record was written.
            Throw
        End Try

    End Sub

#End Region

#Region "Serial Number/Activation Key Generation and Encoding"
#Region "ID_ParseActivationKey"
    ''' <summary>
    ''' Decodes an 18- or 22-character activation key. It rebuilds the serial from fixed key
    ''' positions and checks it with ID_ValidateSerialNumber, rebuilds the end date as yyyy-MM-dd
    ''' from other positions, and sets mvarIxletecActiveToDate and the feature flags from single
    ''' digits. Returns True with the rebuilt serial in vsSerialNumber; any other length, an invalid
    ''' serial or an invalid date returns False with mvarLastErrorMessage set.
    ''' </summary>
    Public Function ID_ParseActivationKey(ByVal vsActivationKey As String, ByRef vsSerialNumber As String) As Boolean
        Dim vsCalcSerialNumber As String
        Dim vsDate As String

        ID_ParseActivationKey = False
        mvarLastErrorMessage = ""
        Select Case Len(vsActivationKey)
            ' This class builds no 18-character key. Its layout carries only Scanning, Access and
            ' OCLC digits, which is why New turns the other features on for it.
            Case 18
                'Format the SERIAL NUMBER from the 18 digit activation key.
                vsCalcSerialNumber = "RI" & _
                    Mid$(vsActivationKey, 12, 1) & "R" & _
                    Mid$(vsActivationKey, 5, 1) & "E-" & _
                    Mid$(vsActivationKey, 7, 1) & "L" & _
                    Mid$(vsActivationKey, 1, 1) & Mid$(vsActivationKey, 18, 1) & "A-" & _
                    Mid$(vsActivationKey, 14, 1) & Mid$(vsActivationKey, 8, 1) & "IS"
                ' The serial is checked before anything else is read, so a bad serial leaves the
                ' date and flags unchanged.
                If ID_ValidateSerialNumber(vsCalcSerialNumber) = False Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Serial Number portion: " & vsCalcSerialNumber
                    Exit Function
                End If
                'Decode the date portion of the activation key.
                vsDate = Mid$(vsActivationKey, 10, 1) & Mid$(vsActivationKey, 17, 1) & Mid$(vsActivationKey, 3, 1) & _
                         Mid$(vsActivationKey, 13, 1) & "-" & _
                         Mid$(vsActivationKey, 11, 1) & Mid$(vsActivationKey, 6, 1) & "-" & _
                         Mid$(vsActivationKey, 16, 1) & Mid$(vsActivationKey, 2, 1)
                ' The rebuilt text has the shape dddd-dd-dd; IsDate rejects impossible values,
                ' such as month 13, before DateValue stores the date.
                If IsDate(vsDate) = False Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Date portion: " & vsDate
                    Exit Function
                End If
                mvarIxletecActiveToDate = DateValue(vsDate)
                'Decode the Product Code
                If Mid$(vsActivationKey, 4, 1) = "3" Then
                    mvarIxletecScanningActive = True
                Else
                    mvarIxletecScanningActive = False
                End If
                If Mid$(vsActivationKey, 9, 1) = "6" Then
                    mvarIxletecAccessActive = True
                Else
                    mvarIxletecAccessActive = False
                End If

                'Decode the Project Code pattern for this style Activation Key.
                If Mid$(vsActivationKey, 15, 1) = "9" Then
                    mvarIxletecOCLCActive = True
                Else
                    mvarIxletecOCLCActive = False
                End If

            ' Uses the layout ID_GenerateActivationKey builds: serial characters at positions 1,
            ' 5, 8, 9, 14, 17 and 21, date digits at 2, 3, 6, 11, 13, 16, 19 and 20, and feature
            ' digits at 4, 7, 10, 12, 15, 18 and 22.
            Case 22
                'Format the SERIAL NUMBER from the 22 digit activation key.
                vsCalcSerialNumber = "RI" & _
                                     Mid$(vsActivationKey, 14, 1) & "R" & _
                                     Mid$(vsActivationKey, 5, 1) & "E-" & _
                                     Mid$(vsActivationKey, 8, 1) & "L" & _
                                     Mid$(vsActivationKey, 1, 1) & Mid$(vsActivationKey, 21, 1) & "A-" & _
                                     Mid$(vsActivationKey, 17, 1) & Mid$(vsActivationKey, 9, 1) & "IS"
                If ID_ValidateSerialNumber(vsCalcSerialNumber) = False Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Serial Number portion: " & vsCalcSerialNumber
                    Exit Function
                End If
                'Decode the date portion of the activation key.
                vsDate = Mid$(vsActivationKey, 11, 1) & Mid$(vsActivationKey, 20, 1) & Mid$(vsActivationKey, 3, 1) & _
                         Mid$(vsActivationKey, 16, 1) & "-" & _
                         Mid$(vsActivationKey, 13, 1) & Mid$(vsActivationKey, 6, 1) & "-" & _
                         Mid$(vsActivationKey, 19, 1) & Mid$(vsActivationKey, 2, 1)
                If IsDate(vsDate) = False Then
                    mvarLastErrorMessage = "The Activation Key is invalid.  Invalid Date portion: " & vsDate
                    Exit Function
                End If
                mvarIxletecActiveToDate = DateValue(vsDate)
                'Decode the Product Code
                If Mid$(vsActivationKey, 7, 1) = "1" Then
                    mvarIxletecSearchActive = True
                Else
                    mvarIxletecSearchActive = False
                End If
                If Mid$(vsActivationKey, 4, 1) = "3" Then
                    mvarIxletecScanningActive = True
                Else
                    mvarIxletecScanningActive = False
                End If
                If Mid$(vsActivationKey, 10, 1) = "6" Then
                    mvarIxletecAccessActive = True
                Else
                    mvarIxletecAccessActive = False
                End If
                If Mid$(vsActivationKey, 12, 1) = "7" Then
                    mvarIxletecISOILLActive = True
                Else
                    mvarIxletecISOILLActive = False
                End If
                If Mid$(vsActivationKey, 15, 1) = "4" Then
                    mvarIxletecNCIPActive = True
                Else
                    mvarIxletecNCIPActive = False
                End If
                'Decode the Project Code pattern for this style Activation Key.
                If Mid$(vsActivationKey, 18, 1) = "9" Then
                    mvarIxletecOCLCActive = True
                Else
                    mvarIxletecOCLCActive = False
                End If
                If Mid$(vsActivationKey, 22, 1) = "2" Then
                    mvarIxletecDoclineActive = True
                Else
                    mvarIxletecDoclineActive = False
                End If

            Case Else
                mvarLastErrorMessage = "Invalid Activation Key."
                Exit Function
        End Select
        ' Reached only after a successful parse; every failure path has already left with False.
        vsSerialNumber = vsCalcSerialNumber
        ID_ParseActivationKey = True

    End Function

#End Region

#Region "ID_ValidateSerialNumber"

    ''' <summary>
    ''' Checks the 17-character layout RI?R?E-?L??A-??IS. It takes the five seed digits from
    ''' positions 11, 8, 14, 3 and 10, recomputes the check digit as ID_GenerateSerialNumber does,
    ''' rebuilds the whole string and compares. A non-digit at a seed position makes CInt throw
    ''' instead of returning False.
    ''' </summary>
    Public Function ID_ValidateSerialNumber(ByVal vsSerialNumber As String, Optional ByVal vsProductCode As String = "") As Boolean

        Dim vlNumber1 As Integer
        Dim vlNumber2 As Integer
        Dim vlNumber3 As Integer
        Dim vlNumber4 As Integer
        Dim vlNumber5 As Integer
        Dim vlProductNumber As Integer
        Dim vlCheckSum As Integer
        Dim vsSeed As String
        ID_ValidateSerialNumber = False

        ' The product code defaults to the serial's own fifth character; passing a different code
        ' makes an otherwise matching serial fail the comparison.
        If vsProductCode = "" Then
            vsProductCode = Mid$(vsSerialNumber, 5, 1)
        End If
        'Recover the seed digits from the serial number and rebuild the check digit.
        vlNumber1 = CInt(Mid$(vsSerialNumber, 11, 1))
        vlNumber2 = CInt(Mid$(vsSerialNumber, 8, 1))
        vlNumber3 = CInt(Mid$(vsSerialNumber, 14, 1))
        vlNumber4 = CInt(Mid$(vsSerialNumber, 3, 1))
        vlNumber5 = CInt(Mid$(vsSerialNumber, 10, 1))
        ' Prefixing "1" turns the product code into a two-digit number, e.g. "8" gives 18.
        vlProductNumber = CInt(Val("1" & vsProductCode))

        ' The first, third and fifth seed digits are doubled and reduced below 10 by dropping the
        ' tens, e.g. 7 gives 14 and then 4.
        vlNumber1 = vlNumber1 * 2
        vlNumber3 = vlNumber3 * 2
        vlNumber5 = vlNumber5 * 2

        If vlNumber1 > 9 Then
            vlNumber1 = vlNumber1 - 10
        End If
        If vlNumber3 > 9 Then
            vlNumber3 = vlNumber3 - 10
        End If
        If vlNumber5 > 9 Then
            vlNumber5 = vlNumber5 - 10
        End If
        ' Str$ puts a leading space before positive numbers, and Right$ takes the last digit of
        ' the sum. Seed digits 1 to 5 with product 8 give 2 + 2 + 6 + 4 + 0 = 14, last digit 4; 18
        ' - 4 = 14, reduced to 4.
        vlCheckSum = vlNumber1 + vlNumber2 + vlNumber3 + vlNumber4 + vlNumber5
        vlCheckSum = CInt(vlProductNumber - Val(Right$(Str$(vlCheckSum), 1)))

        If vlCheckSum > 9 Then
            vlCheckSum = vlCheckSum - 10
        End If

        ' Rebuilds the serial with the given product code and the recomputed check digit; every
        ' other character must match exactly for the serial to pass.
        vsSeed = "RI" & Mid$(vsSerialNumber, 3, 1) & "R" & vsProductCode & "E-" & _
                 Mid$(vsSerialNumber, 8, 1) & "L" & Mid$(vsSerialNumber, 10, 1) & _
                 Mid$(vsSerialNumber, 11, 1) & "A-" & _
                 Mid$(vsSerialNumber, 14, 1) & Trim$(Str$(vlCheckSum)) & "IS"

        'Compare.
        If vsSerialNumber = vsSeed Then
            ID_ValidateSerialNumber = True
        End If

    End Function
#End Region

#Region "ID_GenerateActivationKey"

    ''' <summary>
    ''' Builds the 22-character key that ID_ParseActivationKey reads: serial characters, the date
    ''' digits of the yyyy-MM-dd form, and one digit per feature chosen from an on/off pair. Returns
    ''' "" with mvarLastErrorMessage set when the serial fails ID_ValidateSerialNumber or the end
    ''' date is earlier than now.
    ''' </summary>
    Public Function ID_GenerateActivationKey(ByVal vsSerialNumber As String, ByVal vdActiveToDate As Date, _
                                              Optional ByVal vbSearch As Boolean = False, _
                                              Optional ByVal vbScanning As Boolean = False, _
                                              Optional ByVal vbWebAccess As Boolean = False, _
                                              Optional ByVal vbISOILL As Boolean = False, _
                                              Optional ByVal vbNCIP As Boolean = False, _
                                              Optional ByVal vbOCLC As Boolean = False, _
                                              Optional ByVal vbDocline As Boolean = False) As String
        Dim vsSearch As String
        Dim vsScanning As String
        Dim vsWebAccess As String
        Dim vsISOILL As String
        Dim vsNCIP As String
        Dim vsOCLC As String
        Dim vsDocline As String
        ID_GenerateActivationKey = ""

        On Error GoTo L0

        Dim vsSource As String = "ID_GenerateActivationKey"

        Dim vsActiveToDate As String


        mvarLastErrorMessage = ""
        ' Each feature digit is chosen from a pair, and the parser tests only for the first, "on"
        ' value of each pair.
        If vbSearch Then
            vsSearch = "1"
        Else
            vsSearch = "0"
        End If

        If vbScanning Then
            vsScanning = "3"
        Else
            vsScanning = "2"
        End If

        If vbWebAccess Then
            vsWebAccess = "6"
        Else
            vsWebAccess = "5"
        End If
        If vbISOILL Then
            vsISOILL = "7"
        Else
            vsISOILL = "6"
        End If
        If vbNCIP Then
            vsNCIP = "4"
        Else
            vsNCIP = "3"
        End If

        If vbOCLC Then
            vsOCLC = "9"
        Else
            vsOCLC = "8"
        End If

        If vbDocline Then
            vsDocline = "2"
        Else
            vsDocline = "1"
        End If


        'Check the Serial Number.
        If ID_ValidateSerialNumber(vsSerialNumber) = False Then
            mvarLastErrorMessage = "Invalid Serial Number"
            Exit Function
        End If
        'Check the Date.
        If Date.Compare(vdActiveToDate, Now()) < 0 Then
            mvarLastErrorMessage = "The Active To Date is in the past."
            Exit Function
        End If

        ' The fixed yyyy-MM-dd form puts the hyphens at positions 5 and 8, which the key skips; it
        ' uses characters 1 to 4, 6, 7, 9 and 10.
        vsActiveToDate = Format$(vdActiveToDate, "yyyy-MM-dd")

        ' Serial characters 3, 5, 8, 10, 11, 14 and 15 go to key positions 14, 5, 8, 1, 21, 17 and
        ' 9, the positions ID_ParseActivationKey reads back.
        Return Mid$(vsSerialNumber, 10, 1) & Mid$(vsActiveToDate, 10, 1) & Mid$(vsActiveToDate, 3, 1) _
                 & vsScanning & Mid$(vsSerialNumber, 5, 1) _
                 & Mid$(vsActiveToDate, 7, 1) & vsSearch & Mid$(vsSerialNumber, 8, 1) _
                 & Mid$(vsSerialNumber, 15, 1) & vsWebAccess & Mid$(vsActiveToDate, 1, 1) _
                 & vsISOILL & Mid$(vsActiveToDate, 6, 1) _
                 & Mid$(vsSerialNumber, 3, 1) & vsNCIP & Mid$(vsActiveToDate, 4, 1) _
                 & Mid$(vsSerialNumber, 14, 1) & vsOCLC & Mid$(vsActiveToDate, 9, 1) _
                 & Mid$(vsActiveToDate, 2, 1) & Mid$(vsSerialNumber, 11, 1) & vsDocline

' Reached only through On Error, since the Return above leaves first; the result stays "".
L0:
        ID_WriteLogEntry(vsSource, "Error: " & CStr(Err.Number) & " - " & Err.Description, "L")
        Exit Function

    End Function

#End Region

#Region "ID_GenerateSerialNumber"
    ''' <summary>
    ''' Builds a serial in the RI?R?E-?L??A-??IS layout, placing seed digits 4 and 2, then 5 and 1,
    ''' then 3, with the product code and check digit in the remaining slots. For example, seed
    ''' "12345" with code "8" gives "RI4R8E-2L51A-34IS". Non-digit seed characters make CInt throw.
    ''' </summary>
    Public Function ID_GenerateSerialNumber(ByVal vsSeedNumber As String, ByVal vsProductCode As String) As String
        Dim vlNumber1 As Integer
        Dim vlNumber2 As Integer
        Dim vlNumber3 As Integer
        Dim vlNumber4 As Integer
        Dim vlNumber5 As Integer
        Dim vlProductNumber As Integer
        Dim vsSerialNumber As String
        Dim vlCheckSum As Integer

        vlNumber1 = CInt(Mid$(vsSeedNumber, 1, 1))
        vlNumber2 = CInt(Mid$(vsSeedNumber, 2, 1))
        vlNumber3 = CInt(Mid$(vsSeedNumber, 3, 1))
        vlNumber4 = CInt(Mid$(vsSeedNumber, 4, 1))
        vlNumber5 = CInt(Mid$(vsSeedNumber, 5, 1))

        ' The code is used as given, so a code longer than one character lengthens the serial and
        ' shifts every later position.
        vlProductNumber = CInt(Val("1" & vsProductCode))
        'Double the first, third and fifth digits, dropping the tens.
        vlNumber1 = vlNumber1 * 2
        vlNumber3 = vlNumber3 * 2
        vlNumber5 = vlNumber5 * 2

        If vlNumber1 > 9 Then
            vlNumber1 = vlNumber1 - 10
        End If
        If vlNumber3 > 9 Then
            vlNumber3 = vlNumber3 - 10
        End If
        If vlNumber5 > 9 Then
            vlNumber5 = vlNumber5 - 10
        End If
        vlCheckSum = vlNumber1 + vlNumber2 + vlNumber3 + vlNumber4 + vlNumber5
        vlCheckSum = CInt(vlProductNumber - Val(Right$(Str$(vlCheckSum), 1)))

        If vlCheckSum > 9 Then
            vlCheckSum = vlCheckSum - 10
        End If
        ' The seed digits are placed where ID_ValidateSerialNumber reads them back: seed 1 at
        ' position 11, 2 at 8, 3 at 14, 4 at 3 and 5 at 10, with the check digit at 15.
        vsSerialNumber = "RI" & Mid$(vsSeedNumber, 4, 1) & "R" & vsProductCode & "E-" & _
                 Mid$(vsSeedNumber, 2, 1) & "L" & Mid$(vsSeedNumber, 5, 1) & _
                 Mid$(vsSeedNumber, 1, 1) & "A-" & _
                 Mid$(vsSeedNumber, 3, 1) & Trim$(Str$(vlCheckSum)) & "IS"
        Return vsSerialNumber
    End Function
#End Region

#End Region

End Class
