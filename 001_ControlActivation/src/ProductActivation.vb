<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ProductActivation
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for non-control components such as timers and providers; controls on the form are
    ''' released through the form's own control collection instead.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lnklblManualDeactivation As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlManualDeactivation As System.Windows.Forms.Panel
    Friend WithEvents btnCopy_InstallationID As System.Windows.Forms.Button
    Friend WithEvents pnlInstallationID2 As System.Windows.Forms.Panel
    Friend WithEvents btnCopy_InstallationID2 As System.Windows.Forms.Button
    Friend WithEvents txtInstallationID2 As System.Windows.Forms.TextBox
    Friend WithEvents lblInstallationID2 As System.Windows.Forms.Label
    Friend WithEvents grpRemove As System.Windows.Forms.GroupBox
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnCopy_RemovalCode As System.Windows.Forms.Button
    Friend WithEvents txtRemovalCode As System.Windows.Forms.TextBox
    Friend WithEvents rtbManualDeActivationNotes As System.Windows.Forms.RichTextBox
    Friend WithEvents lnklblManualUnlock As System.Windows.Forms.LinkLabel
    Friend WithEvents txtUnlockCode As System.Windows.Forms.TextBox
    Friend WithEvents lblUnlockCode As System.Windows.Forms.Label
    Friend WithEvents btnPaste2 As System.Windows.Forms.Button
    Friend WithEvents optTrialDeactivate As System.Windows.Forms.RadioButton
    Friend WithEvents grpNotRegistered As System.Windows.Forms.GroupBox
    Friend WithEvents lblNotRegistered As System.Windows.Forms.Label
    Friend WithEvents btnRegisterNow As System.Windows.Forms.Button
    Friend WithEvents lblEnterRegistration As System.Windows.Forms.Label
    Friend WithEvents grpAlreadyRegistered As System.Windows.Forms.GroupBox
    Friend WithEvents txtRegisteredPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblRegisteredPassword As System.Windows.Forms.Label
    Friend WithEvents lblRegisteredUsername As System.Windows.Forms.Label
    Friend WithEvents lblAlreadyRegistered As System.Windows.Forms.Label
    Friend WithEvents btnAlreadyRegistered As System.Windows.Forms.Button
    Friend WithEvents txtRegisteredUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblEnterUsername As System.Windows.Forms.Label
    Friend WithEvents lblEnterProofOfRemovalCode As System.Windows.Forms.Label
    Friend WithEvents pnlImportCertificate As System.Windows.Forms.Panel
    Friend WithEvents rtbImportNotes As System.Windows.Forms.RichTextBox
    Friend WithEvents lnklblWebActivate2 As System.Windows.Forms.LinkLabel
    Friend WithEvents grpImportCertificate As System.Windows.Forms.GroupBox
    Friend WithEvents pnlInstallationID3 As System.Windows.Forms.Panel
    Friend WithEvents btnCopy_InstallationID3 As System.Windows.Forms.Button
    Friend WithEvents txtInstallationID3 As System.Windows.Forms.TextBox
    Friend WithEvents lblInstallationID3 As System.Windows.Forms.Label
    Friend WithEvents btnImportCertificate As System.Windows.Forms.Button
    Friend WithEvents btnPaste_LicenseCertificate As System.Windows.Forms.Button
    Friend WithEvents txtLicenseCertificate As System.Windows.Forms.TextBox
    Friend WithEvents lblEnterLicenseCertificate As System.Windows.Forms.Label
    Friend WithEvents pnlExportCertificate As System.Windows.Forms.Panel
    Friend WithEvents lnklblWebDeactivate As System.Windows.Forms.LinkLabel
    Friend WithEvents rtbExportNotes As System.Windows.Forms.RichTextBox
    Friend WithEvents grpExportCertificate As System.Windows.Forms.GroupBox
    Friend WithEvents lblEnterRemovalCertificate As System.Windows.Forms.Label
    Friend WithEvents btnCopy_ExportCertificate As System.Windows.Forms.Button
    Friend WithEvents txtExportCertificate As System.Windows.Forms.TextBox
    Friend WithEvents btnExportCertificate As System.Windows.Forms.Button
    Friend WithEvents lnklblImportCertificate As System.Windows.Forms.LinkLabel
    Friend WithEvents lnklblExportCertificate As System.Windows.Forms.LinkLabel
    Friend WithEvents txtExportLN As System.Windows.Forms.TextBox
    Friend WithEvents lblExportLN As System.Windows.Forms.Label
    Friend WithEvents btnPaste_EC_LicenseCode As System.Windows.Forms.Button
    Friend WithEvents btnPaste_DeactivateLN As System.Windows.Forms.Button
    Friend WithEvents txtImportLN As System.Windows.Forms.TextBox
    Friend WithEvents lblImportLN As System.Windows.Forms.Label
    Friend WithEvents btnCopy_IC_LicenseCode As System.Windows.Forms.Button
    Friend WithEvents lnklblImportCertificate2 As System.Windows.Forms.LinkLabel
    Friend WithEvents SpinningLoader As System.Windows.Forms.PictureBox

#Region "Variables & Constants"

    ''' <summary>
    ''' Created with each form instance. Being Public, callers may read it or replace it entirely,
    ''' so code here should not assume it is still the same object.
    ''' </summary>
    Public ds As New DataSet
    Private ProgressForm As Form
    Private ScreenPurpose As String
    ''' <summary>
    ''' Int16 holds values from -32768 to 32767; wider values must be narrowed before assignment.
    ''' </summary>
    Private ScreenMode As Int16
    Private ScreenTitle As String
    Private TrialType As String
    'private variables
    Private blnUnlockCode As Boolean
    Private blnCreateForm As Boolean
    Private sx1 As Integer
    Private sy1 As Integer
    Private blnReadLicense As Boolean
    Private blnDeactivateImportLicense As Boolean
    ''' <summary>
    ''' Starts at 0 explicitly; any meaning given to 0 must stay in step with this initial value.
    ''' </summary>
    Private workGetActivationMethod As Integer = 0
    ''' <summary>
    ''' Starts False, so deactivation is off until something sets it.
    ''' </summary>
    Private blnLicenseDeactivate As Boolean = False

#End Region

    ''' <summary>
    ''' InitializeComponent must run first; every control field above is Nothing until it does.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The debugger steps over this method rather than stopping inside it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only when disposing is True is this an explicit Dispose call rather than finalization,
        ' and only then is it valid to touch other managed objects. Components stays Nothing when
        ' nothing was registered in it, hence the check.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Always reached, on both the explicit and the finalizer path, so the base form can
        ' release its window handle.
        MyBase.Dispose(disposing)
    End Sub

End Class
