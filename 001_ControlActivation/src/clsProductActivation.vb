' Wraps a native licensing library so a Windows Forms application can check, activate, return,
' export and remove a product license, and keeps the last results in instance fields that the
' properties expose. Each public n-prefixed method calls one native entry point. It turns a
' missing library, a marshalling failure or a negative return code into an ApplicationException
' whose text is built by FormatError and looked up through nErrorMessage. Several wrappers first
' call nReturnVersion and refuse to run below version 593. nAuditLicense is the central status
' read: it translates the status value into LicenseStatus, LicenseSummary, PeriodType and
' LicensePeriod, then calls nViewExpirationDate or a nViewUses overload to fill in dates or use
' counts. Helper methods save and load proxy settings and a license number as small text files
' under mApplicationPath, with proxy credentials encrypted.
Option Strict On

Imports ControlActivation.Encryption
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' An instance remembers the outcome of the most recent wrapper calls in its m-prefixed fields
''' (host, computer ID, status, period, expiry, version). A property read therefore reflects
''' whichever method last ran, and a method that throws part-way can leave some fields updated and
''' others not.
''' </summary>
Public Class clsProductActivation

#Region "CommandLiner Return Codes and Errors"
    ''' <summary>
    ''' Return codes from the native calls. Zero means success and negative values are errors.
    ''' nErrorMessage maps each negative code listed here to a settings string of the same number.
    ''' </summary>
    Public Const CPROT_OK As Short = 0
    ''' <summary>
    ''' Positive code. nAuditLicense treats any non-negative return as a successful call and goes on
    ''' to interpret the status value, so this code takes that path as well.
    ''' </summary>
    Public Const CPROT_PRODUCT_AUTHORIZED As Short = 10000

    Public Const CPROT_MISSING_PARM As Short = -1
    Public Const CPROT_BAD_PARM As Short = -2
    Public Const CPROT_BAD_UNLOCK_CODE As Short = -3
    Public Const CPROT_PRODUCT_NOT_AUTHORIZED As Short = -4
    Public Const CPROT_DEMO_EXPIRED As Short = -5
    Public Const CPROT_EVAL_USES_EXPIRED As Short = -6
    Public Const CPROT_LEASE_EXPIRED As Short = -7
    Public Const CPROT_USES_EXHAUSED As Short = -8

    Public Const CPROT_OPEN_DRIVE_FAILURE As Short = -9
    Public Const CPROT_CANNOT_FIND_HARD_DRIVE As Short = -10
    Public Const CPROT_SERVICE_INSTALL_FAILED As Short = -11
    Public Const CPROT_SERVICE_FAILURE As Short = -12
    Public Const CPROT_HARDDRIVE_READ_FAILURE As Short = -13
    Public Const CPROT_HARDDRIVE_WRITE_FAILURE As Short = -14
    Public Const CPROT_NO_ROOM_FOR_ENTRY As Short = -15
    Public Const CPROT_FIND_ENTRY_FAILURE As Short = -16
    Public Const CPROT_INTERNET_DLL_NOT_PRESENT As Short = -17
    Public Const CPROT_CANNOT_LOAD_INTERNET_DLL As Short = -18
    Public Const CPROT_ERROR_GETTING_UNLOCKING_CODE As Short = -19
    Public Const CPROT_INVALID_LICENSE_NUMBER As Short = -20
    Public Const CPROT_INVALID_INSTALLATION_ID As Short = -21
    Public Const CPROT_WRONG_LICENSE_NUMBER As Short = -22
    Public Const CPROT_LICENSE_NUMBER_ALREADY_USED As Short = -23
    Public Const CPROT_CANNOT_ACCESS_WEB_SITE As Short = -24
    Public Const CPROT_CONCURRENT_USERS_EXCEEDED As Short = -25
    Public Const CPROT_UNABLE_TO_READ_FROM_MEDIA As Short = -26
    Public Const CPROT_UNABLE_TO_WRITE_TO_MEDIA As Short = -27
    Public Const CPROT_INVALID_MEDIA_DATA As Short = -28
    Public Const CPROT_LICENSE_ALREADY_INSTALLED As Short = -29
    Public Const CPROT_UNKNOWN_ERROR As Short = -30
    Public Const CPROT_INAPPROPRIATE_FUNCTION_CALL As Short = -31
    Public Const CPROT_LICENSE_ALREADY_RETURNED As Short = -32

    Public Const CPROT_DLL_NOT_CUSTOMIZED As Short = -33
    Public Const CPROT_UNDEFINED_LICENSE_CONDITION As Short = -34
    Public Const CPROT_SUBTRACTION_AMOUNT_GREATER_THAN_USES As Short = -35
    Public Const CPROT_USER_IS_CHANGING_DATE As Short = -36
    Public Const CPROT_NO_DRIVE_PRESENT As Short = -37
    Public Const CPROT_NOT_INITIALIZED As Short = -38
    Public Const CPROT_DLLNT_MISSING As Short = -39
    Public Const CPROT_DLL9X_MISSING As Short = -40
    Public Const CPROT_USBDLL9X_MISSING As Short = -41

    ''' <summary>
    ''' The numbering jumps from -41 to -53 and later has other gaps. nErrorMessage has no case for
    ''' the missing numbers, so such a code yields an empty message and the caller's error text
    ''' falls back to a bare "Execution Error".
    ''' </summary>
    Public Const CPROT_ASTDLL_MISSING As Short = -53
    Public Const CPROT_ASTDLL_VERSION_NOT_CURRENT As Short = -54
    Public Const CPROT_WRITE_DOES_NOT_VERIFY As Short = -55
    Public Const CPROT_UNABLE_VERIFY_WRITE As Short = -56

    ''' <summary>
    ''' Every version gate in this class reuses the text for -59 when the native library reports a
    ''' version below 593, or when its leading digit does not match the ViewUses overload being
    ''' called.
    ''' </summary>
    Public Const CPROT_FUNCTION_NOT_ALLOWED As Short = -59
    Public Const CPROT_SERVICE_MISSING As Short = -63
    Public Const CPROT_ERROR_GETTING_DISK_SPECIFICATIONS As Short = -64
    Public Const CPROT_SERVICE_VERSION_NOT_CURRENT As Short = -65
    Public Const CPROT_CANNOT_CONNECT_TO_INTERNET As Short = -68
    Public Const CPROT_LICENSE_NUMBER_NOT_AUTHORIZED As Short = -69
    Public Const CPROT_ERROR_GETTING_REMOVAL_CODE As Short = -70
    Public Const CPROT_VMWARE_ENVIRONMENT As Short = -71
    Public Const CPROT_VPC_ENVIRONMENT As Short = -72
    ''' <summary>
    ''' nInternetActivate handles this code specially: it opens the registration page and then polls
    ''' activation until the code changes.
    ''' </summary>
    Public Const CPROT_CUSTOMER_REGISTRATION_REQUIRED As Short = -73
    Public Const CPROT_PROBLEM_WITH_INTERNET_CONNECTION As Short = -74
    Public Const CPROT_CANNOT_CONNECT_TO_WEB_SITE As Short = -75
    Public Const CPROT_SOCKET_ERROR_1 As Short = -76
    Public Const CPROT_SOCKET_ERROR_2 As Short = -77
    Public Const CPROT_CANNOT_SEND_DATA As Short = -78
    Public Const CPROT_CANNOT_RECEIVE_DATA As Short = -79
    Public Const CPROT_LICENSE_READ_FAILURE As Short = -80
    Public Const CPROT_LICENSE_WRITE_FAILURE As Short = -81
    Public Const CPROT_MEDIA_INITIALIZED_ON_DRIVE_A As Short = -82
    Public Const CPROT_NO_INTERNAL_HARD_DRIVES_FOUND As Short = -83
    ''' <summary>
    ''' nAuditLicense rewrites this code to CPROT_MISSING_PARM before looking up the message, so a
    ''' caller of that method never sees -84 itself.
    ''' </summary>
    Public Const CPROT_WRONG_COMPUTER As Short = -84
    Public Const CPROT_DLLNT_VERSION_NOT_CURRENT As Short = -85
    Public Const CPROT_TABLE_ERROR As Short = -86
    Public Const CPROT_WIN98_OR_ME As Short = -87
    Public Const CPROT_DEMO_TIME_EXPIRED As Short = -88
    Public Const CPROT_USER_CHANGING_TIME As Short = -89

    Public Const CPROT_RETURNED_DATA_ERROR As Short = -98
    Public Const CPROT_COMPUTER_IS_BACKDATED As Short = -99
    Public Const CPROT_INTERNET_CONNECTION_REQUIRED As Short = -100
    Public Const CPROT_LICENSE_ACTIVATED_ON_DIFFERENT_COMPUTER As Short = -101
    Public Const CPROT_UNLOCK_KEY_NOT_ALLOWED As Short = -102
    Public Const CPROT_MOVE_LICENSE_NOT_ALLOWED As Short = -103
    Public Const CPROT_DRIVE_DOES_NOT_READ_RELIABLY As Short = -107
    Public Const CPROT_INSUFFICIENT_PERMISSIONS As Short = -108
    Public Const CPROT_RAM_FAILURE As Short = -109
    Public Const CPROT_REGISTER_TRIAL_ERROR As Short = -110
    Public Const CPROT_TM_ERROR As Short = -111
    Public Const CPROT_CHECK_REGISTRATION_ERROR As Short = -112
    Public Const CPROT_TRANSMISSION_ERROR As Short = -113
    Public Const CPROT_LICENSE_TABLE_ALTERED1 As Short = -114
    Public Const CPROT_LICENSE_TABLE_ALTERED2 As Short = -115
    Public Const CPROT_LICENSE_TABLE_ALTERED3 As Short = -116
    Public Const CPROT_LICENSE_MUST_BE_REACTIVATED As Short = -117

    ''' <summary>
    ''' Status values that AuditLicense writes into its ByRef argument. They form a separate number
    ''' space from the return codes above, so 0 here means never authorized even though CPROT_OK is
    ''' also 0.
    ''' </summary>
    Public Const CPROT_NEVER_AUTHORIZED As Short = 0
    Public Const CPROT_NOT_AUTHORIZED As Short = 1
    Public Const CPROT_UNLIMITED_USAGE As Short = 2
    ''' <summary>
    ''' Status values 3, 5, 7 and 13 make nAuditLicense read an expiry date. Values 4 and 6 make it
    ''' read a use count instead.
    ''' </summary>
    Public Const CPROT_LEASE_PERIOD_LIMITED As Short = 3

    Public Const CPROT_AUTHORIZED_USES_LIMITED As Short = 4
    Public Const CPROT_DEMO_DAYS_LIMITED As Short = 5
    Public Const CPROT_DEMO_USES_LIMITED As Short = 6
    Public Const CPROT_DEMO_USES_DAYS_LIMITED As Short = 7

    Public Const CPROT_LIMITED_NETWORK_LICENSES As Short = 8
    Public Const CPROT_DEMO_DAYS_EXPIRED As Short = 9
    Public Const CPROT_DEMO_USES_EXPIRED As Short = 10
    Public Const CPROT_LEASE_PERIOD_EXPIRED As Short = 11
    Public Const CPROT_AUTHORIZED_USES_EXPIRED As Short = 12
    Public Const CPROT_LEASE_USES_LIMITED As Short = 13
    Public Const CPROT_LEASE_OR_USES_RETURNED_TO_SERVER As Short = 14
    Public Const CPROT_DEMO_MINUTES_LIMITED As Short = 15
    Public Const CPROT_DEMO_MINUTES_IN_USE As Short = 16
    Public Const CPROT_DEMO_MINUTES_EXPIRED As Short = 17
    Public Const CPROT_LICENSE_REMOVED As Short = 20

    Public Const CPROT_RETURN_TRUE As String = "SUCCESS"
    Public Const CPROT_RETURN_FALSE As String = "FAIL"


#End Region

#Region "Function Interfaces"

    ''' <summary>
    ''' Native entry points. Each Shared declaration is called only from the matching n-prefixed
    ''' wrapper, which adds the exception handling and code translation. AuditLicense returns a
    ''' result code and writes the license status through parmValue.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="AuditLicense")> Public Shared Function AuditLicense(ByRef parmValue As Integer) As Integer
    End Function

    ''' <summary>
    ''' A StringBuilder argument acts as a writable buffer for the native side. Its capacity is
    ''' chosen by the wrapper (100 here), so a longer value would not fit.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="DisplayInstallationID")> Public Shared Function DisplayInstallationID(ByVal parmInstallationID As StringBuilder) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="EnterAuthenticationInformation")> Public Shared Function EnterAuthenticationInformation(ByVal parmProxyUsername As System.Text.StringBuilder, ByVal parmProxyPassword As System.Text.StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' ExportLicense writes its result text into the StringBuilder, which the wrapper sizes at 250
    ''' characters.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="ExportLicense")> Public Overloads Shared Function ExportLicense(ByVal parmLicenseNumber As String, ByVal parmReturnCode As System.Text.StringBuilder) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="GetActivationMethod")> Public Shared Function GetActivationMethod() As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="GetComputerID")> Public Shared Function GetComputerID(ByVal parmComputerID As StringBuilder) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="GetHostName")> Public Shared Function GetHostName(ByVal parmHostName As System.Text.StringBuilder) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="InstallLicense")> Public Shared Function InstallLicense(ByVal parmUnlockCode As String) As Integer
    End Function

    ''' <summary>
    ''' parmProxyPort carries the proxy text and parmPortNumber the numeric port. The wrappers pass
    ''' Nothing for the buffer when no proxy port is configured.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="InternetActivate")> Public Shared Function InternetActivate(ByVal parmLicenseCode As String, ByVal parmProxyPort As System.Text.StringBuilder, ByVal parmPortNumber As Integer) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="RemoveLicense")> Public Shared Function RemoveLicense(ByVal parmRemovalCode As System.Text.StringBuilder) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="ReturnLicense")> Public Shared Function ReturnLicense(ByVal parmLicenseCode As String, ByVal parmProxyPort As System.Text.StringBuilder, ByVal parmPortNumber As Integer) As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="ReturnVersion")> Public Shared Function ReturnVersion() As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="UsesLicenseCertificate")> Public Shared Function UsesLicenseCertificate() As Integer
    End Function

    ''' <summary>
    ''' Month, day and year come back through ByRef integers. nViewExpirationDate builds a Date only
    ''' when all three are positive.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="ViewExpirationDate")> Public Shared Function ViewExpirationDate(ByRef parmMonth As Integer, ByRef parmDay As Integer, ByRef parmYear As Integer) As Integer
    End Function

    ''' <summary>
    ''' Both ViewUses declarations bind to the same entry point and differ only in their parameter.
    ''' The wrappers choose one by the leading digit of the library version: 4 for this one, 5 for
    ''' the other.
    ''' </summary>
    <DllImport("filechck.dll", EntryPoint:="ViewUses")> Public Overloads Shared Function ViewUses() As Integer
    End Function

    <DllImport("filechck.dll", EntryPoint:="ViewUses")> Public Overloads Shared Function ViewUses(ByRef parmUsesNum As Integer) As Integer
    End Function

#End Region


#Region "Properties"

    ''' <summary>
    ''' Every URL property is built from mHostName. After a failed nGetHostName, which clears that
    ''' field first, this one returns just the scheme prefix.
    ''' </summary>
    Public ReadOnly Property ActivateURL() As String
        Get
            Return "http://" + mHostName
        End Get
    End Property

    Public ReadOnly Property ComputerID() As String
        Get
            Return mComputerID
        End Get
    End Property

    Public Property Constant_X() As Integer
        Set(ByVal Value As Integer)
            mConstantX = Value
        End Set

        Get
            Constant_X = mConstantX
        End Get
    End Property

    Public Property Constant_Y() As Integer
        Set(ByVal Value As Integer)
            mConstantY = Value
        End Set

        Get
            Constant_Y = mConstantY
        End Get
    End Property

    Public Property Constant_Z() As Integer
        Set(ByVal Value As Integer)
            mConstantZ = Value
        End Set

        Get
            Constant_Z = mConstantZ
        End Get
    End Property

    Public Property CustomerID() As Integer
        Set(ByVal Value As Integer)
            mCustomerID = Value
        End Set

        Get
            CustomerID = mCustomerID
        End Get
    End Property

    ''' <summary>
    ''' Same host as ActivateURL with a fixed path appended, so it changes whenever nGetHostName
    ''' replaces mHostName.
    ''' </summary>
    Public ReadOnly Property DeactivateURL() As String
        Get
            Return "http://" + mHostName + "/ECOSYSTEM/ActivationServer/tiactivate/deactivate.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Set by nViewExpirationDate, and also by nAuditLicense, only when the library returns a
    ''' positive year, month and day. Otherwise it keeps its previous value, or the Date default if
    ''' never set.
    ''' </summary>
    Public ReadOnly Property ExpiryDate() As System.DateTime
        Get
            Return mExpiryDate
        End Get
    End Property

    Public ReadOnly Property HostName() As String
        Get
            HostName = mHostName
        End Get

    End Property

    ''' <summary>
    ''' Returns mInstallationID as stored. nDisplayInstallationID hands its result back through its
    ''' parameter and does not write this field.
    ''' </summary>
    Public ReadOnly Property InstallationID() As String
        Get
            Return mInstallationID
        End Get
    End Property

    ''' <summary>
    ''' Meaning depends on PeriodType. For "Lease", "Trial" or "Demo" it is whole days counted from
    ''' tomorrow to the expiry date. For "Uses" it is the value the ViewUses overload returned.
    ''' </summary>
    Public ReadOnly Property LicensePeriod() As Integer
        Get
            Return mLicensePeriod
        End Get
    End Property

    Public Property LicenseNumber() As String
        Set(ByVal sValue As String)
            mLicenseNumber = sValue
        End Set
        Get
            Return mLicenseNumber
        End Get
    End Property

    ''' <summary>
    ''' One of "None", "Activated", "Evaluation-Ok", "Evaluation-Expired", "Deactivated" or
    ''' "Indeterminate", as assigned by nAuditLicense.
    ''' </summary>
    Public ReadOnly Property LicenseStatus() As String
        Get
            Return mLicenseStatus
        End Get
    End Property

    Public ReadOnly Property LicenseSummary() As String
        Get
            Return mLicenseSummary
        End Get
    End Property

    ''' <summary>
    ''' Empty until nAuditLicense sees status 3, 4, 5, 6, 7 or 13. It then becomes "Lease", "Trial",
    ''' "Demo" or "Uses", and keeps that value across later audits that do not set it.
    ''' </summary>
    Public ReadOnly Property PeriodType() As String
        Get
            Return mPeriodType
        End Get
    End Property

    ''' <summary>
    ''' A value above zero makes nInternetActivate and nReturnLicense take the proxy path and pass
    ''' ProxyPort to the library. Zero or less sends Nothing for the proxy text.
    ''' </summary>
    Public Property PortNumber() As Integer
        Set(ByVal Value As Integer)
            mPortNumber = Value
        End Set

        Get
            Return mPortNumber
        End Get
    End Property

    Public Property ProductID() As Integer
        Set(ByVal Value As Integer)
            mProductID = Value
        End Set

        Get
            Return mProductID
        End Get
    End Property

    ''' <summary>
    ''' Proxy text handed to the native calls in a 100-character buffer. ReadProxyFile and
    ''' SaveProxyFile store it after the dash on the first line of the proxy file.
    ''' </summary>
    Public Property ProxyPort() As String
        Set(ByVal Value As String)
            mProxyPort = Value
        End Set
        Get
            Return mProxyPort
        End Get
    End Property

    Public Property ProxyUsername() As String
        Set(ByVal Value As String)
            mProxyUsername = Value
        End Set
        Get
            Return mProxyUsername
        End Get
    End Property

    ''' <summary>
    ''' Held as plain text in memory. Only SaveProxyFile writes it to disk, joined to the username
    ''' and encrypted.
    ''' </summary>
    Public Property ProxyPassword() As String
        Set(ByVal Value As String)
            mProxyPassword = Value
        End Set

        Get
            Return mProxyPassword
        End Get
    End Property

    ''' <summary>
    ''' Opened in the browser by nInternetActivate, with SiteID and serial query arguments appended.
    ''' </summary>
    Public ReadOnly Property RegisterURL() As String
        Get
            Return "http://" + mHostName + "/ECOSYSTEM/activationserver/tiactivate/checkreg.aspx"
        End Get
    End Property

    Public ReadOnly Property Uses() As Integer
        Get
            Return mUses
        End Get
    End Property

    ''' <summary>
    ''' Dotted form such as "5.9.3", written by every call to nReturnVersion. It is empty until that
    ''' method has run.
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property

    Public ReadOnly Property WebServiceURL() As String
        Get
            Return "http://" + mHostName + "/ECOSYSTEM/ControlActivation.asmx"
        End Get
    End Property

#End Region

#Region "Variable Definitions"

    Private mConstantX As Integer = 0
    Private mConstantY As Integer = 0
    Private mConstantZ As Integer = 0
    Private mCustomerID As Integer = 0
    Private mProductID As Integer = 0
    ''' <summary>
    ''' Starts as "None" so LicenseStatus has a value before the first audit.
    ''' </summary>
    Private mLicenseStatus As String = "None"
    Private mLicenseSummary As String = ""
    Private mLicensePeriod As Integer = 0
    Private mPeriodType As String = ""
    Private mLicenseNumber As String
    Private mComputerID As String
    Private mInstallationID As String
    Private mVersion As String
    Private mPortNumber As Integer = 0
    Private mProxyPort As String = ""
    Private mProxyUsername As String = ""
    Private mProxyPassword As String = ""
    Private mExpiryDate As Date
    Private mUses As Integer

    ''' <summary>
    ''' Default activation host used by the URL properties until nGetHostName replaces it with the
    ''' library's value.
    ''' </summary>
    Private mHostName As String = "www.internetactivation.com"

    ''' <summary>
    ''' File names are joined to mApplicationPath with a backslash by every file helper below.
    ''' </summary>
    Private Const PROXYFILE As String = "ProxySettings.txt"
    Private Const LICENSEFILE As String = "License.txt"

#End Region

#Region "Event Interfaces"
    Public Event FlagError(ByVal ErrMessage As String)
#End Region

#Region "Function Definitions"

    ''' <summary>
    ''' Reads the license status through AuditLicense and maps parmValue onto LicenseSummary and
    ''' LicenseStatus. For lease and demo states it then reads the expiry date; for use-limited
    ''' states it reads the remaining uses. The return code is passed back unchanged.
    ''' CPROT_PRODUCT_NOT_AUTHORIZED is returned without an exception so callers can still inspect
    ''' the status. Any other negative code raises an ApplicationException.
    ''' </summary>
    Public Function nAuditLicense(ByRef parmValue As Integer) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer = 0
        Dim ex As Exception

        ' Shared wrapper pattern: the Catch blocks only record a formatted message, and the
        ' Finally block converts it into an ApplicationException. A failed call therefore never
        ' reaches the code below, while a clean call leaves the message empty.
        Try
            lReturnCode = AuditLicense(parmValue)
        Catch e1 As System.DllNotFoundException

            ' Raised by the runtime when the native library cannot be found, which gets its own
            ' settings text. Any other marshalling or call failure is reported with the
            ' return-code-30 text.
            lErrorMessage = FormatError("AuditLicense", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex
            lErrorMessage = FormatError("AuditLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        'Set base error notification
        mLicenseSummary = ""

        'Code returns a status code and general error code.  The
        'general error code is removed.
        If (lReturnCode >= 0) Or (lReturnCode = CPROT_PRODUCT_NOT_AUTHORIZED) Then

            'Need to make further analysis of the exact status of
            'the license...
            Select Case parmValue
                ' Cases 0 and 1 both mean no usable license. The summary text is taken from
                ' application settings so it can be changed without touching code.
                Case CPROT_NEVER_AUTHORIZED, CPROT_NOT_AUTHORIZED
                    mLicenseSummary = My.Settings.CA_Status_No_License
                    mLicenseStatus = "None"

                Case CPROT_UNLIMITED_USAGE
                    mLicenseSummary = My.Settings.CA_Status_Unlimited_License
                    mLicenseStatus = "Activated"

                Case CPROT_LEASE_PERIOD_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Product_Leased
                    mLicenseStatus = "Activated"

                Case CPROT_AUTHORIZED_USES_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Product_Limited_Uses
                    mLicenseStatus = "Activated"

                ' Demo status values 5, 6 and 7 share one summary. Status 5 and 7 go on to the
                ' expiry-date block below, and status 6 goes to the use-count block.
                Case CPROT_DEMO_DAYS_LIMITED, CPROT_DEMO_USES_LIMITED, CPROT_DEMO_USES_DAYS_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Mode
                    mLicenseStatus = "Evaluation-Ok"

                Case CPROT_LIMITED_NETWORK_LICENSES
                    mLicenseSummary = My.Settings.CA_Status_Server_License
                    mLicenseStatus = "Activated"

                ' Expired demo, lease and uses states all report "Evaluation-Expired". None of 9,
                ' 10, 11 or 12 is in the date or uses lists below, so no period is computed for
                ' them.
                Case CPROT_DEMO_DAYS_EXPIRED, CPROT_DEMO_USES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Expired
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_LEASE_PERIOD_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Lease_Expired
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_AUTHORIZED_USES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Licensed_No_Uses_Left
                    mLicenseStatus = "Evaluation-Expired"

                Case CPROT_LEASE_USES_LIMITED
                    mLicenseSummary = My.Settings.CA_Status_Leased_Limited_Uses
                    mLicenseStatus = "Activated"

                Case CPROT_LEASE_OR_USES_RETURNED_TO_SERVER
                    mLicenseSummary = My.Settings.CA_Status_License_Returned
                    mLicenseStatus = "Deactivated"

                Case CPROT_DEMO_MINUTES_LIMITED, CPROT_DEMO_MINUTES_IN_USE
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Mode
                    mLicenseStatus = "Evaluation-Ok"
                Case CPROT_DEMO_MINUTES_EXPIRED
                    mLicenseSummary = My.Settings.CA_Status_Evaluation_Minutes
                    mLicenseStatus = "Evaluation-Expired"
                Case CPROT_LICENSE_REMOVED
                    mLicenseSummary = My.Settings.CA_Status_License_Removed
                    mLicenseStatus = "Deactivated"

                ' Any status not listed, for example 18 or 19, is reported as indeterminate rather
                ' than raising an error.
                Case Else
                    mLicenseSummary = My.Settings.CA_Status_Indeterminate
                    mLicenseStatus = "Indeterminate"
            End Select

        Else
            'Provide interpreted error
            If lReturnCode = CPROT_WRONG_COMPUTER Then
                ' A wrong-computer result is reported with the missing-parameter message, and the
                ' caller also receives -1 as the return value.
                lReturnCode = CPROT_MISSING_PARM
                ' prevents fault response for older versions
            End If

            If lReturnCode <> CPROT_OK Then
                ' An empty lookup result means the code has no settings entry, and the message
                ' then carries only the numeric code.
                Dim errorMessage As String = nErrorMessage(lReturnCode)
                lErrorMessage = nErrorMessage(lReturnCode)
                If errorMessage = "" Then
                    lErrorMessage = FormatError("AuditLicense", lReturnCode, "Execution Error")
                Else
                    lErrorMessage = FormatError("AuditLicense", lReturnCode, "Execution Error - " & errorMessage)
                End If
            End If
        End If

        ' Only the error branch above can fill the message at this point. A not-authorized return
        ' (-4) therefore falls through with its status already interpreted.
        If lErrorMessage <> "" Then
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        ' Lease mode
        ' validate expiry date
        If parmValue = 3 Or parmValue = 5 Or parmValue = 7 Or parmValue = 13 Then
            ' Status 3 and 13 are both leases, 5 is a trial and 7 a demo. The branch is entered
            ' for exactly these four values.
            Select Case parmValue
                Case 3 : mPeriodType = "Lease"
                Case 5 : mPeriodType = "Trial"
                Case 7 : mPeriodType = "Demo"
                Case 13 : mPeriodType = "Lease"
            End Select

            Dim lReturnTotalDays As Integer
            Dim lMonth As Integer
            Dim lDay As Integer
            Dim lYear As Integer
            Dim lExpiryDate As System.DateTime
            Dim d As Long
            Dim tomorrow As System.DateTime

            ' This call throws on a non-zero return code, so a failing date read aborts the audit
            ' after status and summary are already set. Its return value is not used further here.
            lReturnTotalDays = nViewExpirationDate(lMonth, lDay, lYear)

            ' The date is built only when the library returns all three parts above zero. An
            ' invalid combination such as month 13 would make the Date constructor throw.
            If lYear > 0 AndAlso lMonth > 0 AndAlso lDay > 0 Then
                lExpiryDate = New Date(lYear, lMonth, lDay)
                tomorrow = DateAdd(DateInterval.Day, 1, Today)
                ' Days are counted from tomorrow, not today. If the expiry date is ten days after
                ' today, tomorrow is nine days before it, so d is 9. Expiry today gives -1.
                d = DateDiff(DateInterval.Day, tomorrow, lExpiryDate)

                ' Update
                mLicenseStatus = "Evaluation-Ok"
                ' The status is overwritten here, so a lease that the Select above marked
                ' "Activated" reports "Evaluation-Ok" once its date has been read.
                mLicensePeriod = CInt(d)
                mExpiryDate = lExpiryDate
            End If


        End If

        ' usage mode
        If parmValue = 6 Or parmValue = 4 Then
            ' Status 4 (authorized uses) and 6 (demo uses) both count remaining uses. As with the
            ' date branch, this overwrites an "Activated" status from the Select.
            mPeriodType = "Uses"

            ' Update
            mLicenseStatus = "Evaluation-Ok"

            Dim Version As Integer = 0
            Try
                ' A version failure is only recorded, not thrown. Version stays 0, so neither
                ' ViewUses branch runs and mLicensePeriod keeps its previous value.
                Version = nReturnVersion()
            Catch exx As Exception
                lErrorMessage = FormatError("AuditLicense", 0, "Execution Error - " & exx.Message)
            End Try
            ' Only the first decimal digit is compared. For example, 593 gives "5" and selects the
            ' overload that takes a counter.
            Dim TestVersion As String = Version.ToString().Substring(0, 1)
            If TestVersion = "4" Then
                ' Each overload checks the leading digit again and throws if it does not match, so
                ' the branch must agree with the check inside that overload.
                mLicensePeriod = nViewUses()
            ElseIf TestVersion = "5" Then
                mLicensePeriod = nViewUses(1)
            End If

        End If

        nAuditLicense = lReturnCode
    End Function

    ''' <summary>
    ''' Hands proxy credentials to the native library before a proxy-based call. nInternetActivate
    ''' calls this whenever a port number and a username are set. It needs a library version of at
    ''' least 593 and raises an ApplicationException on any non-zero return.
    ''' </summary>
    Public Function nEnterAuthenticationInformation(ByVal pProxyUsername As String, ByVal pProxyPassword As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim localVersion As Integer = 0

        'Version validation
        localVersion = nReturnVersion()
        ' Version gate shared by several wrappers. nReturnVersion returns the raw integer, so 592
        ' fails and 600 passes. The library is still called once, inside nReturnVersion, before
        ' the gate can refuse.
        If (localVersion) < 593 Then
            lErrorMessage = FormatError("EnterAuthenticationInformation", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        ' Each credential is copied into a buffer with capacity 100, so longer values would exceed
        ' what this wrapper allocates.
        Dim lUsername As System.Text.StringBuilder = New StringBuilder(pProxyUsername, 100)
        Dim lPassword As System.Text.StringBuilder = New StringBuilder(pProxyPassword, 100)

        Try
            lReturnCode = EnterAuthenticationInformation(lUsername, lPassword)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("EnterAuthenticationInformation", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("EnterAuthenticationInformation", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try


        ' Any non-zero code is treated as a failure here, including positive ones.
        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("EnterAuthenticationInformation", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("EnterAuthenticationInformation", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        nEnterAuthenticationInformation = lReturnCode
    End Function

    ''' <summary>
    ''' Exports the given license through the native library and returns the library's result text
    ''' through pReturnCode. Like the other gated wrappers, it requires version 593 or later.
    ''' </summary>
    Public Function nExportLicense(ByVal pLicenseNumber As String, ByRef pReturnCode As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim localVersion As Integer = 0

        'Version validation
        localVersion = nReturnVersion()
        If (localVersion) < 593 Then
            lErrorMessage = FormatError("ExportLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        Dim lLicenseNumberVar As String = pLicenseNumber

        ' A 250-character output buffer for the export result. pReturnCode receives its contents
        ' only after a zero return code.
        Dim lReturnCodeVar As System.Text.StringBuilder = New StringBuilder(250)


        Try
            lReturnCode = ExportLicense(lLicenseNumberVar, lReturnCodeVar)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ExportLicense", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ExportLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try


        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("ExportLicense", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("ExportLicense", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        ' Reached only on success, so on failure the caller's variable keeps whatever it held
        ' before the call.
        pReturnCode = lReturnCodeVar.ToString

        nExportLicense = lReturnCode

    End Function


    ''' <summary>
    ''' Returns the library's activation method as a non-negative integer. Only negative values are
    ''' treated as errors, so any zero or positive result is passed straight back.
    ''' </summary>
    Public Function nGetActivationMethod() As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim localVersion As Integer = 0

        nReturnVersion()

        'Version validation
        localVersion = nReturnVersion()
        If (localVersion) < 593 Then
            lErrorMessage = FormatError("GetActivationMethod", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If


        Try
            lReturnCode = GetActivationMethod()
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("GetActivationMethod", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("GetActivationMethod", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try


        ' A negative value is an error code. Everything else is the actual answer and is returned
        ' as is.
        If lReturnCode < 0 Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("GetActivationMethod", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("GetActivationMethod", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        nGetActivationMethod = lReturnCode

    End Function

    ''' <summary>
    ''' Fetches the installation ID into a 100-character buffer and returns it through the ByRef
    ''' parameter. The result is not stored in mInstallationID.
    ''' </summary>
    Public Function nDisplayInstallationID(ByRef parmInstallationID As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer

        Dim lInstallationID As System.Text.StringBuilder = New StringBuilder(100)


        Try
            lReturnCode = DisplayInstallationID(lInstallationID)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("DisplayInstallationID", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("DisplayInstallationID", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try


        ' The caller's variable is cleared before the code check. A failing call therefore leaves
        ' it empty as well as raising an exception.
        parmInstallationID = ""

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("DisplayInstallationID", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("DisplayInstallationID", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        parmInstallationID = lInstallationID.ToString
        nDisplayInstallationID = lReturnCode
    End Function

    ''' <summary>
    ''' Fetches the computer ID into a 100-character buffer. nInternetActivate relies on this for
    ''' the SiteID value in the registration URL.
    ''' </summary>
    Public Function nGetComputerID(ByRef parmComputerID As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer

        Dim lComputerID As System.Text.StringBuilder = New StringBuilder(100)

        Try
            lReturnCode = GetComputerID(lComputerID)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("GetComputerID", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("GetComputerID", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try


        parmComputerID = ""

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("GetComputerID", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("GetComputerID", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        parmComputerID = lComputerID.ToString
        nGetComputerID = lReturnCode
    End Function

    ''' <summary>
    ''' Replaces mHostName with the host reported by the library, which changes every URL property.
    ''' The field is cleared first, so a version-gate or native failure leaves the URLs without a
    ''' host.
    ''' </summary>
    Public Function nGetHostName() As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim localVersion As Integer = 0
        Dim lHostName As System.Text.StringBuilder

        'reset the hostname
        mHostName = ""

        'Version validation
        localVersion = nReturnVersion()
        If (localVersion) < 593 Then
            lErrorMessage = FormatError("GetHostName", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        lHostName = New StringBuilder(100)

        Try
            lReturnCode = GetHostName(lHostName)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("GetHostName", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("GetHostName", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("GetHostName", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("GetHostName", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        ' Written only after a zero return code.
        mHostName = lHostName.ToString

        nGetHostName = lReturnCode
    End Function

    ''' <summary>
    ''' Installs a license from an unlock code given by the caller. A zero return is success and any
    ''' other code raises an ApplicationException.
    ''' </summary>
    Public Function nInstallLicense(ByVal pUnlockCode As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer

        Try
            lReturnCode = InstallLicense(pUnlockCode)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("InstallLicense", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("InstallLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("InstallLicense", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("InstallLicense", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        nInstallLicense = lReturnCode
    End Function

    ''' <summary>
    ''' Activates the given key over the internet. It reads the computer ID, optionally sends proxy
    ''' credentials, and calls InternetActivate through the proxy when PortNumber is above zero. If
    ''' the server answers CPROT_CUSTOMER_REGISTRATION_REQUIRED, it opens the registration page and
    ''' retries every two seconds until the answer changes. On success it stores the key in
    ''' mLicenseNumber and may open the registration page according to the
    ''' Application_Force_Registration setting. Any other final code raises an ApplicationException.
    ''' </summary>
    Public Function nInternetActivate(ByVal pKey As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lvalidateRegistration As Boolean = False
        Dim lReturnCode As Integer
        Dim lErrorNum As Integer = 0
        Dim lValidateAuth As Integer

        Dim lComputerID As String = ""
        Try
            ' Must come first, because mComputerID is used to build the registration URL further
            ' down.
            lErrorNum = nGetComputerID(lComputerID)
        Catch ex As Exception
            lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & ex.Message)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End Try
        mComputerID = lComputerID

        ' Processes pending window messages so the form stays responsive between the blocking
        ' native calls.
        Application.DoEvents()

        Dim lLicenseCodeVar As String = pKey
        ' Proxy settings are copied from the instance fields once, so the initial call and every
        ' retry use the same values.
        Dim lProxyPortVar As System.Text.StringBuilder = New StringBuilder(mProxyPort, 100)
        Dim lPortNumberVar As Integer = mPortNumber
        Dim lUsernameVar As String = mProxyUsername
        Dim lPasswordVar As String = mProxyPassword

        lReturnCode = CPROT_OK
        lValidateAuth = 0
        Application.DoEvents()
        Try
            If lPortNumberVar > 0 Then
                If lUsernameVar <> "" Then
                    Try
                        ' An exception from this call is rethrown inside the outer Try, so the
                        ' outer Catch replaces it and the caller sees the generic return-code-30
                        ' text.
                        lValidateAuth = nEnterAuthenticationInformation(lUsernameVar, lPasswordVar)
                    Catch ex As Exception
                        lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & ex.Message)
                        Dim e As New System.ApplicationException(lErrorMessage)
                        Throw e
                    End Try
                End If
                lReturnCode = InternetActivate(lLicenseCodeVar, lProxyPortVar, lPortNumberVar)
            Else
                ' Without a port number, no proxy text is sent, and credentials are never passed
                ' to the library.
                lReturnCode = InternetActivate(lLicenseCodeVar, Nothing, lPortNumberVar)
            End If

        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try
        Application.DoEvents()
        ' Remembered so the optional registration step after success does not open the page a
        ' second time.
        If lReturnCode = CPROT_CUSTOMER_REGISTRATION_REQUIRED Then
            lvalidateRegistration = True
            Try
                ' Query arguments are appended as raw strings. SiteID is the computer ID read
                ' above and serial is the key being activated.
                Process.Start(RegisterURL + "?SiteID=" + mComputerID + "&serial=" + lLicenseCodeVar)
            Catch ex As Exception
                lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.Text_Internet_Connection_Not_Present)
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End Try

            ' Keeps asking until the server stops answering "registration required". The
            ' two-second sleep plus DoEvents lets the user finish registering in the browser
            ' meanwhile.
            Do While lReturnCode = CPROT_CUSTOMER_REGISTRATION_REQUIRED
                Application.DoEvents()
                System.Threading.Thread.Sleep(2000)
                Try
                    If lPortNumberVar > 0 Then
                        If lUsernameVar <> "" Then
                            Try
                                lValidateAuth = nEnterAuthenticationInformation(lUsernameVar, lPasswordVar)
                            Catch ex As Exception
                                lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & ex.Message)
                                Dim e As New System.ApplicationException(lErrorMessage)
                                Throw e
                            End Try
                        End If
                        lReturnCode = InternetActivate(lLicenseCodeVar, lProxyPortVar, lPortNumberVar)
                    Else
                        lReturnCode = InternetActivate(lLicenseCodeVar, Nothing, lPortNumberVar)
                    End If
                Catch ex1 As System.DllNotFoundException
                    lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
                Catch ex As Exception
                    lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
                Finally
                    If lErrorMessage <> "" Then
                        Dim e As New System.ApplicationException(lErrorMessage)
                        Throw e
                    End If
                End Try
            Loop
        End If
        Application.DoEvents()
        ' Only a zero code stores the key. A success from the retry loop arrives here the same way
        ' as one from the first call.
        If lReturnCode = CPROT_OK Then
            mLicenseNumber = pKey

            ' With the setting "Before", the registration page opens after a successful activation
            ' unless the registration loop already opened it.
            If Not lvalidateRegistration And My.Settings.Application_Force_Registration = "Before" Then
                Try
                    Process.Start(RegisterURL + "?SiteID=" + mComputerID + "&serial=" + lLicenseCodeVar)
                Catch ex As Exception
                    lErrorMessage = FormatError("InternetActivate", 0, "Execution Error - " & My.Settings.Text_Internet_Connection_Not_Present)
                    Dim e As New System.ApplicationException(lErrorMessage)
                    Throw e
                End Try
            End If


        End If


        ' Also covers any code the polling loop ended on. A code without a settings message
        ' produces the bare "Execution Error" text.
        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)

            If errorMessage = "" Then
                lErrorMessage = FormatError("InternetActivate", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("InternetActivate", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        nInternetActivate = lReturnCode
    End Function

    ''' <summary>
    ''' Removes the local license and returns the library's removal code through the ByRef
    ''' parameter. The output buffer holds 20 characters.
    ''' </summary>
    Public Function nRemoveLicense(ByRef pRemovalCode As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer

        Dim lRemovalCode As System.Text.StringBuilder = New StringBuilder(20)

        Try
            lReturnCode = RemoveLicense(lRemovalCode)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("RemoveLicense", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("RemoveLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("RemoveLicense", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("RemoveLicense", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        ' Set only after a zero return code.
        pRemovalCode = lRemovalCode.ToString
        nRemoveLicense = lReturnCode
    End Function

    ''' <summary>
    ''' Returns the license for the given key to the server, using the proxy text when PortNumber is
    ''' above zero. Unlike nInternetActivate, it does not send proxy credentials. On success the key
    ''' is stored in mLicenseNumber.
    ''' </summary>
    Public Function nReturnLicense(ByVal pKey As String) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Application.DoEvents()
        Dim lLicenseCodeVar As String = pKey
        Dim lProxyPortVar As System.Text.StringBuilder = New StringBuilder(mProxyPort, 100)
        Dim lPortNumberVar As Integer = mPortNumber

        Application.DoEvents()
        Try
            If lPortNumberVar > 0 Then
                lReturnCode = ReturnLicense(lLicenseCodeVar, lProxyPortVar, lPortNumberVar)
            Else
                lReturnCode = ReturnLicense(lLicenseCodeVar, Nothing, lPortNumberVar)
            End If

        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ReturnLicense", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ReturnLicense", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try
        Application.DoEvents()

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("ReturnLicense", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("ReturnLicense", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        mLicenseNumber = pKey

        nReturnLicense = lReturnCode
    End Function

    ''' <summary>
    ''' Returns the library's raw version integer and stores a dotted form in mVersion. The gated
    ''' wrappers, nAuditLicense and both nViewUses overloads all rely on this method, so any failure
    ''' here surfaces through them.
    ''' </summary>
    Public Function nReturnVersion() As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer


        Try
            lReturnCode = ReturnVersion()
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ReturnVersion", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ReturnVersion", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        'ByDefinition: 0.0.0
        Dim lVersionDigits As String = lReturnCode.ToString

        ' Takes the first three decimal digits as major, minor and patch. For example, 593 becomes
        ' "5.9.3". The integer is expected to have at least three digits.
        mVersion = lVersionDigits.Substring(0, 1) & "." & lVersionDigits.Substring(1, 1) & "." & lVersionDigits.Substring(2, 1)

        nReturnVersion = lReturnCode
    End Function

    ''' <summary>
    ''' Asks whether the license uses a certificate and returns that value. Only negative results
    ''' count as errors, and the call needs library version 593 or later.
    ''' </summary>
    Public Function nUsesLicenseCertificate() As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim localVersion As Integer = 0

        'Version validation
        localVersion = nReturnVersion()
        If (localVersion) < 593 Then
            lErrorMessage = FormatError("UsesLicenseCertificate", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If


        Try
            lReturnCode = UsesLicenseCertificate()
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("UsesLicenseCertificate", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("UsesLicenseCertificate", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        If lReturnCode < 0 Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("UsesLicenseCertificate", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("UsesLicenseCertificate", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        nUsesLicenseCertificate = lReturnCode

    End Function

    ''' <summary>
    ''' Reads the expiry date into local variables and copies them to the caller even when they are
    ''' zero. A non-zero return code raises an ApplicationException before anything is copied.
    ''' </summary>
    Public Function nViewExpirationDate(ByRef parmMonth As Integer, ByRef parmDay As Integer, ByRef parmYear As Integer) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer

        Dim lMonth As Integer
        Dim lDay As Integer
        Dim lYear As Integer

        Try
            lReturnCode = ViewExpirationDate(lMonth, lDay, lYear)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ViewExpirationDate", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ViewExpirationDate", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        If lReturnCode <> CPROT_OK Then
            Dim errorMessage As String = nErrorMessage(lReturnCode)
            lErrorMessage = nErrorMessage(lReturnCode)
            If errorMessage = "" Then
                lErrorMessage = FormatError("ViewExpirationDate", lReturnCode, "Execution Error")
            Else
                lErrorMessage = FormatError("ViewExpirationDate", lReturnCode, "Execution Error - " & errorMessage)
            End If

            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If
        Dim lExpiryDate As Date
        ' mExpiryDate is updated only for a complete, positive date, so a zero part leaves the
        ' previous expiry in place.
        If lYear > 0 AndAlso lMonth > 0 AndAlso lDay > 0 Then
            lExpiryDate = New Date(lYear, lMonth, lDay)
            mExpiryDate = lExpiryDate
        End If

        parmMonth = lMonth
        parmDay = lDay
        parmYear = lYear
        nViewExpirationDate = lReturnCode
    End Function

    ''' <summary>
    ''' Version-4 form of the uses query: it refuses to run unless the library version's leading
    ''' digit is 4, and returns the native result directly, without checking it for errors.
    ''' </summary>
    Public Function nViewUses() As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim TestVersion As Integer = 0

        Try
            TestVersion = nReturnVersion()
        Catch ex As Exception
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & ex.Message)
        End Try

        ' If nReturnVersion throws, TestVersion stays 0 and its leading digit "0" fails this
        ' check. The caller then sees the function-not-allowed text rather than the version error.
        If Not TestVersion.ToString().Substring(0, 1) = "4" Then
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        Try
            lReturnCode = ViewUses()
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        nViewUses = lReturnCode

    End Function

    ''' <summary>
    ''' Version-5 form of the uses query. It requires a leading version digit of 5 and passes
    ''' pUseCounter by reference to the native call. nAuditLicense calls it with 1.
    ''' </summary>
    Public Function nViewUses(ByVal pUseCounter As Integer) As Integer
        Dim lErrorMessage As String = ""
        Dim lReturnCode As Integer
        Dim TestVersion As Integer = 0

        Try
            TestVersion = nReturnVersion()
        Catch ex As Exception
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & ex.Message)
        End Try

        If Not TestVersion.ToString().Substring(0, 1) = "5" Then
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_59)
            Dim e As New System.ApplicationException(lErrorMessage)
            Throw e
        End If

        ' The counter is copied to a local because the native call takes it ByRef. Any value the
        ' library writes back is not returned to the caller.
        Dim lcounter As Integer = pUseCounter

        Try
            lReturnCode = ViewUses(lcounter)
        Catch ex1 As System.DllNotFoundException
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_FILECHCK_MISSING)
        Catch ex As Exception
            lErrorMessage = FormatError("ViewUses", 0, "Execution Error - " & My.Settings.CA_CPROT_ERROR_RETURN_CODE_30)
        Finally
            If lErrorMessage <> "" Then
                Dim e As New System.ApplicationException(lErrorMessage)
                Throw e
            End If
        End Try

        nViewUses = lReturnCode

    End Function

    ''' <summary>
    ''' Reverses Encrypt. The input is Base64 text, and it is decrypted with the same Rijndael
    ''' provider settings and the same key text that Encrypt uses, so the two must change together.
    ''' </summary>
    Public Function Decrypt(ByVal Value As String) As String
        ' Consts
        Dim Key As String = "<ENCRYPTION_KEY>"

        ' Perform decryption
        Dim Algorithm As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim Hash As New Encryption.Data(Key)
        Dim EncodedData As New Encryption.Data
        ' The input is loaded as Base64, matching the ToBase64 output of Encrypt.
        EncodedData.Base64 = Value
        Dim DecodedData As Encryption.Data = Algorithm.Decrypt( _
                EncodedData, Hash)
        ' Return string
        Decrypt = DecodedData.ToString
    End Function

    ''' <summary>
    ''' Returns True when the file was deleted or did not exist, and False only when the check or
    ''' the delete throws.
    ''' </summary>
    Public Function DeleteProxyFile() As Boolean
        DeleteProxyFile = False
        Try
            If File.Exists(mApplicationPath & "\" & PROXYFILE) Then
                File.Delete(mApplicationPath & "\" & PROXYFILE)
            End If
        Catch ex As Exception
            Exit Function
        End Try
        DeleteProxyFile = True
    End Function

    ''' <summary>
    ''' Same rules as DeleteProxyFile, applied to the license file.
    ''' </summary>
    Public Function DeleteLicenseFile() As Boolean
        DeleteLicenseFile = False
        Try
            If File.Exists(mApplicationPath & "\" & LICENSEFILE) Then
                File.Delete(mApplicationPath & "\" & LICENSEFILE)
            End If
        Catch ex As Exception
            Exit Function
        End Try
        DeleteLicenseFile = True
    End Function

    ''' <summary>
    ''' Encrypts text with the Rijndael provider and the fixed key text, and returns Base64 so the
    ''' result can be written as one line in the proxy file.
    ''' </summary>
    Public Function Encrypt(ByVal Value As String) As String
        ' Consts
        Dim Key As String = "<ENCRYPTION_KEY>"

        ' Perform encryption
        Dim Algorithm As New Encryption.Symmetric(Encryption.Symmetric.Provider.Rijndael, True)
        Dim Hash As New Encryption.Data(Key)
        Dim DecodedData As New Encryption.Data(Value)
        Dim EncodedData As Encryption.Data = Algorithm.Encrypt( _
                DecodedData, Hash)

        ' Return string
        Encrypt = EncodedData.ToBase64
    End Function

    ''' <summary>
    ''' Builds the message text for every ApplicationException in this class. The section is padded
    ''' to 50 characters and the code to 5, with colons between fields. For example, ("GetHostName",
    ''' -24, "Execution Error") gives "GetHostName" plus 39 spaces, then ":-24  :Error:Execution
    ''' Error". PadRight never shortens longer values.
    ''' </summary>
    Public Function FormatError(ByVal pErrorSection As String, ByVal pErrorCode As Integer, ByVal pErrorMessage As String) As String
        Dim lErrorSection As String = pErrorSection.Trim
        Dim lErrorCode As String = pErrorCode.ToString
        Dim lErrorMessage As String = pErrorMessage.Trim
        Dim lDelimitor As String = ":"

        lErrorSection = lErrorSection.PadRight(50)  '50 char
        lErrorCode = lErrorCode.PadRight(5) '5 char

        FormatError = lErrorSection & lDelimitor & lErrorCode & lDelimitor & "Error" & lDelimitor & lErrorMessage
    End Function

    ''' <summary>
    ''' Same fixed-width layout as FormatError, except that the third field holds the caller's
    ''' parameter instead of the word "Error".
    ''' </summary>
    Public Function FormatCLResult(ByVal pReturnSection As String, ByVal pReturnCode As Integer, ByVal pReturnParameter As String, ByVal pReturnMessage As String) As String
        Dim lReturnSection As String = pReturnSection.Trim
        Dim lReturnCode As String = pReturnCode.ToString

        Dim lReturnParameter As String = pReturnParameter.Trim
        Dim lReturnMessage As String = pReturnMessage.Trim

        Dim lDelimitor As String = ":"

        lReturnSection = lReturnSection.PadRight(50)  '50 char
        lReturnCode = lReturnCode.PadRight(5) '5 char

        FormatCLResult = lReturnSection & lDelimitor & lReturnCode & lDelimitor & lReturnParameter & lDelimitor & lReturnMessage
    End Function

    ''' <summary>
    ''' Reads the first line of the license file into parmLicenseNumber. It returns False if the
    ''' file cannot be opened or read.
    ''' </summary>
    Public Function ReadLicenseFile(ByRef parmLicenseNumber As String) As Boolean
        Dim objReader As StreamReader
        Dim lReadBuffer As FileStream

        ReadLicenseFile = False
        Try
            lReadBuffer = New FileStream(mApplicationPath & "\" & LICENSEFILE, FileMode.Open, FileAccess.Read)
            objReader = New StreamReader(lReadBuffer)
            ' An empty file makes ReadLine return Nothing, and the method still reports True.
            parmLicenseNumber = objReader.ReadLine
            objReader.Close()
        Catch ex As Exception
            Exit Function
        End Try
        ReadLicenseFile = True
    End Function

    ''' <summary>
    ''' Parses the two-line file written by SaveProxyFile. Line one is the port number and proxy
    ''' text joined by "-". Line two is the encrypted "username:password". The result is True only
    ''' if every step succeeds.
    ''' </summary>
    Public Function ReadProxyFile(ByRef pProxyPort As String, ByRef pPortNumber As Integer, ByRef pProxyUsername As String, ByRef pProxyPassword As String) As Boolean
        Dim lProxySettings(1) As String
        Dim objReader As StreamReader
        Dim lReadBuffer As FileStream
        Dim lLineCtr As Integer = 0
        Dim lDelimeterPos As Integer = 0

        ReadProxyFile = False
        Try
            lReadBuffer = New FileStream(mApplicationPath & "\" & PROXYFILE, FileMode.Open, FileAccess.Read)
            objReader = New StreamReader(lReadBuffer)

            ' Lines are stored in a two-slot array, matching the at most two lines SaveProxyFile
            ' writes.
            While objReader.Peek >= 0
                lProxySettings(lLineCtr) = objReader.ReadLine
                lLineCtr = lLineCtr + 1
            End While
            objReader.Close()
        Catch ex As Exception
            Exit Function
        End Try
        'The proxy connection
        lDelimeterPos = 0
        Try
            ' The split is at the first dash. For example, "8080-proxy" gives port 8080 and proxy
            ' text "proxy". The port values are assigned before the credential step, so they can
            ' be filled even when the method later returns False.
            lDelimeterPos = lProxySettings(0).IndexOf("-")
            pPortNumber = CInt(lProxySettings(0).Substring(0, lDelimeterPos))
            pProxyPort = lProxySettings(0).Substring((lDelimeterPos + 1), lProxySettings(0).Length - (lDelimeterPos + 1))
        Catch ex As Exception
            Exit Function
        End Try
        'The username and password
        Try
            Dim tempProxy As String
            ' A file saved without a username has no second line. Decrypting the missing line then
            ' fails, and the method returns False after setting the port values.
            tempProxy = Decrypt(lProxySettings(1))
            lDelimeterPos = tempProxy.IndexOf(":")
            ' The split is at the first colon, so a username must not contain ":". The password
            ' may contain colons.
            pProxyUsername = tempProxy.Substring(0, lDelimeterPos)
            pProxyPassword = tempProxy.Substring((lDelimeterPos + 1), tempProxy.Length - (lDelimeterPos + 1))
        Catch ex As Exception
            Exit Function
        End Try
        ReadProxyFile = True
    End Function

    ''' <summary>
    ''' Splits a string into blocks of parmBlockLength characters joined by parmDelimiter. For
    ''' example, ("ABCDEFGH", 4, "-") gives "ABCD-EFGH". RemoveDelimiters strips such separators
    ''' again.
    ''' </summary>
    Public Function ReformatString(ByVal parmString As String, ByVal parmBlockLength As Int16, ByVal parmDelimiter As Char) As String
        Dim lstring As String = ""
        Dim pos As Integer = 0
        Dim max As Integer = 0
        Dim lchar As Integer = 0

        ' max is the index of the last block. With 8 characters and blocks of 4 it is 1, so the
        ' loop emits two blocks and one delimiter.
        max = CInt(parmString.Length / parmBlockLength) - 1


        For pos = 0 To max
            lchar = pos * parmBlockLength
            lstring = lstring & parmString.Substring(lchar, parmBlockLength)
            If pos <> max Then
                lstring = lstring & parmDelimiter
            End If
        Next
        ReformatString = lstring
    End Function

    ''' <summary>
    ''' Strips spaces, slashes and dashes so that a code typed with separators can be passed on. For
    ''' example, "AB-CD EF/GH" becomes "ABCDEFGH".
    ''' </summary>
    Public Function RemoveDelimiters(ByVal pCode As String) As String
        Dim lstring As String = pCode
        'Remove delimiters - spaces, slashes, and dashes
        lstring = lstring.Replace(" ", "")
        lstring = lstring.Replace("/", "")
        lstring = lstring.Replace("-", "")

        RemoveDelimiters = lstring
    End Function

    ''' <summary>
    ''' Writes the proxy file: line one is the port number and proxy text joined by "-", and line
    ''' two, only when a username is given, is the encrypted "username:password". It returns False
    ''' if the file cannot be written.
    ''' </summary>
    Public Function SaveProxyFile(ByVal pProxyPort As String, ByVal pPortNumber As Integer, ByVal pProxyUsername As String, ByVal pProxyPassword As String) As Boolean
        Dim lProxySettings(1) As String
        Dim i As Integer = 0
        'The proxy connection
        lProxySettings(0) = pPortNumber.ToString & "-" & pProxyPort
        'The username and password
        If pProxyUsername <> "" Then
            ' Both credentials are encrypted as one string so ReadProxyFile can split them at the
            ' first colon after decrypting.
            lProxySettings(1) = Encrypt(pProxyUsername.ToString & ":" & pProxyPassword.ToString)
        End If

        Try
            Dim objWriter As StreamWriter
            Dim lWriteBuffer As FileStream = New FileStream(mApplicationPath & "\" & PROXYFILE, FileMode.Create, FileAccess.Write)
            objWriter = New StreamWriter(lWriteBuffer)
            Dim line As String = ""
            For i = 0 To 1
                line = lProxySettings(i)
                ' Empty entries are skipped, so without a username the file holds a single line.
                If line <> "" Then
                    objWriter.WriteLine(line)
                End If
            Next
            objWriter.Close()
        Catch ex As Exception
            Exit Function
        End Try
        SaveProxyFile = True
    End Function

    ''' <summary>
    ''' Overwrites the license file with one line holding the license number. It returns False only
    ''' if creating or writing the file throws.
    ''' </summary>
    Public Function WriteLicenseFile(ByVal parmLicenseNumber As String) As Boolean
        Dim objWriter As StreamWriter
        Dim lWriteBuffer As FileStream


        WriteLicenseFile = False
        Try
            lWriteBuffer = New FileStream(mApplicationPath & "\" & LICENSEFILE, FileMode.Create, FileAccess.Write)
            objWriter = New StreamWriter(lWriteBuffer)
            objWriter.WriteLine(parmLicenseNumber)
            objWriter.Close()
            WriteLicenseFile = True
        Catch ex As Exception
            Exit Function
        End Try
        WriteLicenseFile = True
    End Function

    ''' <summary>
    ''' Maps a negative return code to its message in application settings, one settings entry per
    ''' defined code. Each wrapper uses the result to build its exception text.
    ''' </summary>
    Public Function nErrorMessage(ByVal pErrorNumber As Integer) As String
        Dim lErrorMessage As String

        Select Case pErrorNumber
            Case -1
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_1
            Case -2
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_2
            Case -3
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_3
            Case -4
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_4
            Case -5
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_5
            Case -6
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_6
            Case -7
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_7
            Case -8
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_8
            Case -9
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_9
            Case -10
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_10
            Case -11
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_11
            Case -12
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_12
            Case -13
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_13
            Case -14
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_14
            Case -15
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_15
            Case -16
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_16
            Case -17
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_17
            Case -18
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_18
            Case -19
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_19
            Case -20
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_20
            Case -21
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_21
            Case -22
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_22
            Case -23
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_23
            Case -24
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_24
            Case -25
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_25
            Case -26
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_26
            Case -27
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_27
            Case -28
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_28
            Case -29
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_29
            Case -30
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_30
            Case -31
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_31
            Case -32
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_32
            Case -33
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_33
            Case -34
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_34
            Case -35
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_35
            Case -36
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_36
            Case -37
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_37
            Case -38
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_38
            Case -39
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_39
            Case -40
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_40
            Case -41
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_41
            Case -53
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_53
            Case -54
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_54
            Case -55
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_55
            Case -56
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_56
            Case -59
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_59
            Case -63
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_63
            Case -64
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_64
            Case -65
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_65
            Case -68
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_68
            Case -69
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_69
            Case -70
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_70
            Case -71
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_71
            Case -72
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_72
            Case -73
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_73
            Case -74
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_74
            Case -75
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_75
            Case -76
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_76
            Case -77
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_77
            Case -78
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_78
            Case -79
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_79
            Case -80
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_80
            Case -81
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_81
            Case -82
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_82
            Case -83
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_83
            Case -84
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_84
            Case -85
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_85
            Case -86
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_86
            Case -87
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_87
            Case -88
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_88
            Case -89
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_89
            Case -98
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_98
            Case -99
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_99
            Case -100
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_100
            Case -101
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_101
            Case -102
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_102
            Case -103
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_103
            Case -107
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_107
            Case -108
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_108
            Case -109
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_109
            Case -110
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_110
            Case -111
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_111
            Case -112
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_112
            Case -113
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_113
            Case -114
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_114
            Case -115
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_115
            Case -116
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_116
            Case -117
                lErrorMessage = My.Settings.CA_CPROT_ERROR_RETURN_CODE_117
            ' Zero, positive codes and undefined negatives such as -42 all return an empty string.
            ' Callers then report only the numeric code.
            Case Else
                lErrorMessage = ""
        End Select

        nErrorMessage = lErrorMessage
    End Function

#End Region

End Class
