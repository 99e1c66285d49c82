<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ProductActivation
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for non-control components such as timers and providers; controls on the form are
    ''' released through the form's own control collection instead.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The WithEvents fields let the Handles clauses on this form's event methods attach to
    ''' whatever control is assigned to them. Assigning a new control moves those handlers to it.
    ''' </summary>
    Friend WithEvents lnklblManualDeactivation As System.Windows.Forms.LinkLabel
    ''' <summary>
    ''' This panel is one of the screen panels that ScreenSetup shows one at a time, each moved into
    ''' pnlActivationRequired's place.
    ''' </summary>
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
    ''' <summary>
    ''' Each branch of ScreenSetup sets this, and it is copied into lblScreenTitle only once, at the
    ''' end of that method.
    ''' </summary>
    Private ScreenTitle As String
    ''' <summary>
    ''' This is set only in the TrialApplication branch of ScreenSetup, just before FillPeriod reads
    ''' it for the [PeriodType] placeholder.
    ''' </summary>
    Private TrialType As String
    'private variables
    Private blnUnlockCode As Boolean
    ''' <summary>
    ''' Set True in Load before the first ScreenSetup, and read by the RegisterApplication branch to
    ''' decide whether Registration_Setup runs.
    ''' </summary>
    Private blnCreateForm As Boolean
    Private sx1 As Integer
    Private sy1 As Integer
    Private blnReadLicense As Boolean
    ''' <summary>
    ''' Chooses which text box supplies the licence number shown on the ImportCertificate screen:
    ''' txtDeactivateLN when True, txtLicense when False.
    ''' </summary>
    Private blnDeactivateImportLicense As Boolean
    ''' <summary>
    ''' Starts at 0 explicitly; any meaning given to 0 must stay in step with this initial value.
    ''' </summary>
    Private ActivationMethod As Integer = 0
    ''' <summary>
    ''' Starts False, so deactivation is off until something sets it.
    ''' </summary>
    Private blnLicenseDeactivate As Boolean = False

#End Region

    ''' <summary>
    ''' The screens that led to the one shown, for Back; ShownMode is the screen on show, -1 before
    ''' the first.
    ''' </summary>
    Private PreviousScreens As New Stack(Of Short)
    ''' <summary>
    ''' The value -1 is also what btnBack_Click stores before redisplaying, so that ScreenSetup
    ''' pushes nothing for the screen being left.
    ''' </summary>
    Private ShownMode As Int16 = -1

    ''' <summary>
    ''' The calls run in a fixed order: proxy settings, host name, licence audit, activation method,
    ''' then screen choice. The screen is chosen from LicenseStatus whether or not the calls in the
    ''' Try succeeded.
    ''' </summary>
    Private Sub ProductActivation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The proxy saved by the Status dialog; a file without credentials still gives the proxy.
        Dim pProxyPort As String = "", pPortNumber As Integer = 0, pProxyUsername As String = "", pProxyPassword As String = ""
        ' The four locals go to ReadProxyFile and are then copied onto the matching properties.
        ' The object's proxy settings are therefore overwritten on every load, with the starting
        ' empty strings and 0 wherever the read left them unchanged.
        oProductActivation.ReadProxyFile(pProxyPort, pPortNumber, pProxyUsername, pProxyPassword)
        oProductActivation.ProxyPort = pProxyPort
        oProductActivation.PortNumber = pPortNumber
        oProductActivation.ProxyUsername = pProxyUsername
        oProductActivation.ProxyPassword = pProxyPassword

        blnCreateForm = True
        Dim pLicenseState As Integer = 0
        ' An ApplicationException from any of the three calls skips the calls after it; if it
        ' comes before nGetActivationMethod, ActivationMethod keeps its starting 0. Other
        ' exception types are not caught and leave Load.
        Try
            oProductActivation.nGetHostName()
            oProductActivation.nAuditLicense(pLicenseState)
            ActivationMethod = oProductActivation.nGetActivationMethod()
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, My.Settings.CA_Information)
        End Try
        ' The status is matched as exact text. Only "Evaluation-Ok" and "Activated" pick their own
        ' screens, and any other value goes to ActivationRequired, including whatever is left
        ' after a caught failure.
        Select Case oProductActivation.LicenseStatus
            Case "Evaluation-Ok"
                ScreenMode = Mode.TrialApplication
            Case "Activated"
                ScreenMode = Mode.DeactivateApplication
            Case Else
                ScreenMode = Mode.ActivationRequired
        End Select
        ScreenSetup()
    End Sub

    ''' <summary>
    ''' Shows the panel of ScreenMode in pnlActivationRequired's place, with grpBottom under it,
    ''' and the parts and bottom buttons of that screen.
    ''' </summary>
    Private Sub ScreenSetup()
        ' Setting properties on controls of a disposed form can throw, so nothing is touched once
        ' the form is gone.
        If IsDisposed Then Exit Sub
        ' The screen on show is pushed only when one has been shown and the mode actually changes.
        ' Redisplaying the same mode adds no history. Example: going from ActivationRequired to
        ' ActivateApplication pushes ActivationRequired, and a second ScreenSetup on
        ' ActivateApplication pushes nothing.
        If ShownMode >= 0 AndAlso ShownMode <> ScreenMode Then PreviousScreens.Push(ShownMode)
        ShownMode = ScreenMode

        Dim pnlShown As Panel
        ' Several modes share one panel, for instance four modes use pnlSuccessfulActivation. The
        ' second Select below tells them apart by which parts of the panel it shows. Any mode not
        ' listed falls back to pnlActivationRequired.
        Select Case ScreenMode
            Case Mode.ActivateApplication, Mode.ManualActivation
                pnlShown = pnlActivateApplication
            Case Mode.SuccessfulActivation, Mode.UnsuccessfulActivation, Mode.RegisterApplication, Mode.CheckRegistration
                pnlShown = pnlSuccessfulActivation
            Case Mode.TryApplication
                pnlShown = pnlTryApplication
            Case Mode.TrialApplication
                pnlShown = pnlTrialApplication
            Case Mode.DeactivateApplication
                pnlShown = pnlDeactivateApplication
            Case Mode.ManualDeactivation
                pnlShown = pnlManualDeactivation
            Case Mode.ImportCertificate
                pnlShown = pnlImportCertificate
            Case Mode.ExportCertificate
                pnlShown = pnlExportCertificate
            Case Else
                pnlShown = pnlActivationRequired
        End Select
        ' Every screen panel must be in this array, or a panel left out could stay visible over
        ' the chosen one.
        For Each pnl As Panel In New Panel() {pnlActivationRequired, pnlActivateApplication, pnlSuccessfulActivation, pnlTryApplication, _
                pnlTrialApplication, pnlDeactivateApplication, pnlManualDeactivation, pnlImportCertificate, pnlExportCertificate}
            pnl.Visible = pnl Is pnlShown
        Next
        ' pnlActivationRequired's position is the anchor for all screens. grpBottom is placed at
        ' the shown panel's Bottom (Top plus Height), so a panel with Top 40 and Height 300 puts
        ' the buttons at Y 340.
        pnlShown.Location = pnlActivationRequired.Location
        grpBottom.Location = New Point(pnlShown.Left, pnlShown.Bottom)

        ' These buttons are hidden on every call, and only the branches that need them show them
        ' again. Back appears only while history is non-empty.
        btnContinue.Visible = False
        btnStartTrial.Visible = False
        btnBack.Visible = PreviousScreens.Count > 0
        Select Case ScreenMode
            Case Mode.ActivationRequired
                ScreenTitle = My.Settings.Text_Title_ActivationRequired
                btnContinue.Visible = True
            Case Mode.ActivateApplication, Mode.ManualActivation
                ' ActivateApplication and ManualActivation share the panel. Only ManualActivation
                ' shows the installation ID and asks for an unlock code instead of a licence code.
                pnlInstallationID.Visible = ScreenMode = Mode.ManualActivation
                rtbActivateNotes.Text = My.Settings.Text_PanelMain_ActivateApplication_Notes
                lnklblManualActiviate.Visible = My.Settings.Flag_PanelMain_ActivateApplication_Show_Option1
                lnklblWebActivate.Visible = My.Settings.Flag_PanelMain_ActivateApplication_Show_Option2
                If ScreenMode = Mode.ManualActivation Then
                    ScreenTitle = My.Settings.Text_Title_UnlockApplication
                    lblEnterCode.Text = My.Settings.Text_PanelMain_ActivateApplication_EnterUnlockCode
                    ShowInstallationID(txtInstallationID)
                Else
                    ScreenTitle = My.Settings.Text_Title_ActivateApplication
                    lblEnterCode.Text = My.Settings.Text_PanelMain_ActivateApplication_EnterLicenseCode
                End If
            Case Mode.SuccessfulActivation, Mode.UnsuccessfulActivation, Mode.RegisterApplication, Mode.CheckRegistration
                PicActSuccess.Visible = ScreenMode = Mode.SuccessfulActivation
                PicActFailure.Visible = ScreenMode = Mode.UnsuccessfulActivation
                lnklblRegisterOnline.Visible = ScreenMode = Mode.SuccessfulActivation
                lnklblRegisterOnline.Text = My.Settings.Text_PanelMain_SuccessfulRegistration_RegisterOnline
                grpAlreadyRegistered.Visible = ScreenMode = Mode.CheckRegistration
                grpNotRegistered.Visible = ScreenMode = Mode.CheckRegistration
                tblPanel1.Visible = ScreenMode = Mode.RegisterApplication
                Select Case ScreenMode
                    Case Mode.SuccessfulActivation
                        ScreenTitle = My.Settings.Text_Title_SuccessfulActivation
                    Case Mode.UnsuccessfulActivation
                        ScreenTitle = My.Settings.Text_Title_UnSuccessfulActivation
                    Case Else
                        ScreenTitle = My.Settings.Text_Title_RegisterApplication
                End Select
                ' Registration_Setup runs only for RegisterApplication, and only while
                ' blnCreateForm is True.
                If ScreenMode = Mode.RegisterApplication Then
                    btnContinue.Visible = True
                    If blnCreateForm Then
                        ' The service's failure: its message, and back to the screen before.
                        Try
                            Registration_Setup()
                        Catch ex As ApplicationException
                            MessageBox.Show(ex.Message, My.Settings.CA_Information)
                            ' btnBack_Click pops the previous screen and calls ScreenSetup again
                            ' from inside this call. Exit Sub then stops this call from
                            ' overwriting that screen's title with the register title. With empty
                            ' history btnBack_Click does nothing, so the register panel stays and
                            ' the title label keeps its old text.
                            btnBack_Click(btnBack, EventArgs.Empty)
                            Exit Sub
                        End Try
                    End If
                End If
            Case Mode.TryApplication
                ScreenTitle = My.Settings.Text_Title_TryApplication
                rtbTermsAndConditions.Text = My.Settings.Application_TermsAndConditions
                btnStartTrial.Visible = True
                ' The button's state matches optAccept as it is when the screen is set up.
                btnStartTrial.Enabled = optAccept.Checked
            Case Mode.TrialApplication
                ' Days or uses left, in the texts of the trial or of the lease.
                Dim pPeriodLength As Integer = oProductActivation.LicensePeriod
                Dim pLeft, pTry As String
                If oProductActivation.PeriodType = "Lease" Then
                    TrialType = My.Settings.Text_LeaseLeft
                Else
                    TrialType = My.Settings.Text_TrialLeft
                End If
                If oProductActivation.PeriodType = "Uses" Then
                    pLeft = If(pPeriodLength = 1, My.Settings.Text_TrialLeft3, My.Settings.Text_TrialLeft4)
                    pTry = If(pPeriodLength = 1, My.Settings.Text_PanelMain_TrialActivate_Try3, My.Settings.Text_PanelMain_TrialActivate_Try4)
                Else
                    pLeft = If(pPeriodLength = 1, My.Settings.Text_TrialLeft1, My.Settings.Text_TrialLeft2)
                    pTry = If(pPeriodLength = 1, My.Settings.Text_PanelMain_TrialActivate_Try1, My.Settings.Text_PanelMain_TrialActivate_Try2)
                End If
                ScreenTitle = My.Settings.Text_Title_TrialApplication.Replace("[TrialType]", TrialType)
                ' FillPeriod reads TrialType, so TrialType must be assigned above before these two
                ' calls.
                grpTrailPeriod.Text = FillPeriod(pLeft, pPeriodLength)
                optTrialTry.Text = FillPeriod(pTry, pPeriodLength)
                ' Maximum grows to the remaining length when that is above the configured days.
                ' For example, 30 configured days with 45 left gives Maximum 45 and Value 45,
                ' while a negative remainder is shown as 0.
                uprgbar.Maximum = Math.Max(My.Settings.Trial_Period_Days, pPeriodLength)
                uprgbar.Value = Math.Max(0, pPeriodLength)
                btnContinue.Visible = True
            Case Mode.DeactivateApplication
                ScreenTitle = My.Settings.Text_Title_DeActivateApplication
                rtbDeactivateNotes.Text = My.Settings.Text_PanelMain_DeActivateApplication_Notes
                lnklblManualDeactivation.Text = My.Settings.Text_PanelMain_DeActivateApplication_ManualDeactivate
                lnklblManualDeactivation.Visible = My.Settings.Flag_PanelMain_DeActivateApplication_Show_Option1
                lnklblManualUnlock.Text = My.Settings.Text_PanelMain_ActivateApplication_ManualUnlock
                lnklblManualUnlock.Visible = CBool(My.Settings.Flag_PanelMain_DeActivateApplication_Show_Option2)
                btnContinue.Visible = True
            Case Mode.ManualDeactivation
                ScreenTitle = My.Settings.Text_Title_DeActivateApplication
                rtbManualDeActivationNotes.Text = My.Settings.Text_PanelMain_ManualDeActivation_Notes
                ShowInstallationID(txtInstallationID2)
            Case Mode.ImportCertificate
                ScreenTitle = My.Settings.Text_Title_ImportCertificate
                rtbImportNotes.Text = My.Settings.Text_PanelMain_ImportCertificate_Notes
                ' The code shown depends on blnDeactivateImportLicense, so the same screen can
                ' show the licence from the deactivation path or from the activation path.
                txtImportLN.Text = Display_LicenseCode(If(blnDeactivateImportLicense, txtDeactivateLN.Text, txtLicense.Text))
                ShowInstallationID(txtInstallationID3)
            Case Mode.ExportCertificate
                ScreenTitle = My.Settings.Text_Title_ExportCertificate
                rtbExportNotes.Text = My.Settings.Text_PanelMain_ExportCertificate_Notes
        End Select
        ' Branches that leave with Exit Sub never reach this line, so the title label keeps its
        ' previous text in those cases.
        lblScreenTitle.Text = ScreenTitle
    End Sub

    ''' <summary>
    ''' Placeholders are replaced in this order, and any placeholder missing from pText is simply
    ''' skipped. Example: "Only [PeriodLength] left" with 7 gives "Only 7 left".
    ''' </summary>
    Private Function FillPeriod(ByVal pText As String, ByVal pPeriodLength As Integer) As String
        Return pText.Replace("[PeriodType]", TrialType).Replace("[Application]", My.Settings.Product_Name).Replace("[PeriodLength]", pPeriodLength.ToString)
    End Function

    ''' <summary>
    ''' Used by three screens, each passing its own text box, so the installation ID is fetched
    ''' fresh every time one of them is set up.
    ''' </summary>
    Private Sub ShowInstallationID(ByVal txtShown As TextBox)
        Dim pInstallationID As String = ""
        oProductActivation.nDisplayInstallationID(pInstallationID)
        txtShown.Text = oProductActivation.ReformatString(pInstallationID, 4, "-"c)
    End Sub

    ''' <summary>
    ''' Activates the licence number in txtLicense online once the user is registered; the library's
    ''' message is shown when it refuses.
    ''' </summary>
    Private Function ActivateAfterregistration() As Boolean
        Try
            ' A return of 0 is success, the same rule btnActivate_Click uses. Unlike that method,
            ' this one does no digit or length check of its own before activating.
            Return oProductActivation.nInternetActivate(oProductActivation.RemoveDelimiters(txtLicense.Text)) = 0
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, My.Settings.CA_Information)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' In ManualActivation mode this installs an unlock code; in every other mode it activates
    ''' txtLicense online. Any path that gets a result then shows the success or failure screen.
    ''' Validation failures leave with the screen unchanged.
    ''' </summary>
    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        Dim pResult As Integer
        Try
            If ScreenMode = Mode.ManualActivation Then
                Dim pUnlockCode As String = oProductActivation.RemoveDelimiters(txtUnlockCode.Text)
                ' IsNumeric accepts any text VB can convert to a number, such as "12.5" or "1E5",
                ' so the length test below is what narrows the input.
                If Not IsNumeric(pUnlockCode) Then
                    MessageBox.Show(My.Settings.CA_UnlockCode_Only_Numbers, My.Settings.CA_Information)
                    Exit Sub
                End If
                ' The unlock code is 16 digits, as a short activation certificate is.
                If pUnlockCode.Length <> 16 Then
                    MessageBox.Show(My.Settings.CA_UnlockCode_Not_Enough_Digits, My.Settings.CA_Information)
                    Exit Sub
                End If
                pResult = oProductActivation.nInstallLicense(pUnlockCode)
            Else
                Dim pLicenseCode As String = oProductActivation.RemoveDelimiters(txtLicense.Text)
                If Not IsNumeric(pLicenseCode) Then
                    MessageBox.Show(My.Settings.CA_License_Only_Numbers, My.Settings.CA_Information)
                    Exit Sub
                End If
                ' Only 15 or 18 characters pass; for example, a 16-digit licence code is rejected
                ' with the not-enough-digits message.
                If pLicenseCode.Length <> 15 And pLicenseCode.Length <> 18 Then
                    MessageBox.Show(My.Settings.CA_License_Not_Enough_Digits, My.Settings.CA_Information)
                    Exit Sub
                End If
                ' The value must be exactly "During". Then registration comes first: the form
                ' moves to CheckRegistration and leaves without activating, so no result screen
                ' follows.
                If My.Settings.Application_Force_Registration = "During" Then
                    ScreenMode = Mode.CheckRegistration
                    ScreenSetup()
                    Exit Sub
                End If
                pResult = oProductActivation.nInternetActivate(pLicenseCode)
            End If
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, My.Settings.CA_Information)
            ' A caught failure counts as -1 and lands on the unsuccessful screen. Exceptions of
            ' other types are not caught here.
            pResult = -1
        End Try
        ' Only 0 counts as success, and any other result, negative or positive, shows
        ' UnsuccessfulActivation.
        If pResult = 0 Then
            ScreenMode = Mode.SuccessfulActivation
        Else
            ScreenMode = Mode.UnsuccessfulActivation
        End If
        ScreenSetup()
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        If PreviousScreens.Count = 0 Then Exit Sub
        ScreenMode = PreviousScreens.Pop()
        ' Without this reset, ScreenSetup would push the screen being left, and Back would then
        ' bounce between two screens instead of walking back through history.
        ShownMode = -1
        ScreenSetup()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        CloseDown()
    End Sub

    Private Sub lnklblManualActiviate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblManualActiviate.LinkClicked
        ' Because the mode changes, ScreenSetup pushes the current screen, so Back returns to it.
        ScreenMode = Mode.ManualActivation
        ScreenSetup()
    End Sub

    ''' <summary>
    ''' Opens the page as picVendorLogo_Click does; any failure is reported as no connection.
    ''' </summary>
    Private Sub OpenWebPage(ByVal pURL As String)
        Try
            ' Process.Start passes the address to the shell, which opens it with the system's
            ' handler for its scheme.
            System.Diagnostics.Process.Start(pURL)
        Catch
            MessageBox.Show(My.Settings.Text_Internet_Connection_Not_Present, My.Settings.CA_Information)
        End Try
    End Sub

    Private Sub lnklblWebActivate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblWebActivate.LinkClicked
        OpenWebPage(oProductActivation.ActivateURL)
    End Sub

    Private Sub lnklblRegisterOnline_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblRegisterOnline.LinkClicked
        ' A non-empty setting takes priority over RegisterURL. In VB a setting of Nothing also
        ' compares equal to "", so it falls back too.
        If My.Settings.Application_Register_URL <> "" Then
            OpenWebPage(My.Settings.Application_Register_URL)
        Else
            OpenWebPage(oProductActivation.RegisterURL)
        End If
    End Sub

    Private Sub lnklblSupportWebText_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblSupportWebText.LinkClicked
        OpenWebPage(My.Settings.Support_URL)
    End Sub

    Private Sub lnklblSupportEmailText_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblSupportEmailText.LinkClicked
        Try
            ' The mailto: prefix makes the shell open the default mail program. A failure shows
            ' the email-client message instead of OpenWebPage's connection message.
            System.Diagnostics.Process.Start("mailto:" & My.Settings.Support_Email)
        Catch
            MessageBox.Show(My.Settings.Text_Email_Client_Not_Present, My.Settings.CA_Information)
        End Try
    End Sub

    ''' <summary>
    ''' Both logos are the licensing service's and open its site.
    ''' </summary>
    Private Sub picLicensingLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picPoweredByLogo.Click, picTrustedLogo.Click
        ' This opens the same address as lnklblWebActivate.
        OpenWebPage(oProductActivation.ActivateURL)
    End Sub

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
