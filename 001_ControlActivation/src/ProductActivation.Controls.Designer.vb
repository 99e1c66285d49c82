Partial Class ProductActivation
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "

    Friend WithEvents grpBottom As System.Windows.Forms.GroupBox
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnStartTrial As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnContinue As System.Windows.Forms.Button
    Friend WithEvents grpLeft As System.Windows.Forms.GroupBox
    Friend WithEvents picTrustedLogo As System.Windows.Forms.PictureBox
    Friend WithEvents grpSupport As System.Windows.Forms.GroupBox
    Friend WithEvents lnklblSupportWebText As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSupportPhoneText As System.Windows.Forms.Label
    Friend WithEvents lblSupportPhoneLiteral As System.Windows.Forms.Label
    Friend WithEvents lnklblSupportEmailText As System.Windows.Forms.LinkLabel
    Friend WithEvents grpTop As System.Windows.Forms.Panel
    Friend WithEvents lblScreenTitle As System.Windows.Forms.Label
    Friend WithEvents pnlTrialApplication As System.Windows.Forms.Panel
    Friend WithEvents grpTrailPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents uprgbar As System.Windows.Forms.ProgressBar
    Friend WithEvents optTrialBuy As System.Windows.Forms.RadioButton
    Friend WithEvents optTrialTry As System.Windows.Forms.RadioButton
    Friend WithEvents optTrialActivate As System.Windows.Forms.RadioButton
    Friend WithEvents pnlDeactivateApplication As System.Windows.Forms.Panel
    Friend WithEvents optDeactivateNo As System.Windows.Forms.RadioButton
    Friend WithEvents optDeactivateYes As System.Windows.Forms.RadioButton
    Friend WithEvents rtbDeactivateNotes As System.Windows.Forms.RichTextBox
    Friend WithEvents lblDeactivateApplication As System.Windows.Forms.Label
    Friend WithEvents pnlTryApplication As System.Windows.Forms.Panel
    Friend WithEvents optDecline As System.Windows.Forms.RadioButton
    Friend WithEvents optAccept As System.Windows.Forms.RadioButton
    Friend WithEvents rtbTermsAndConditions As System.Windows.Forms.RichTextBox
    Friend WithEvents lblTermsAndConditions As System.Windows.Forms.Label
    Friend WithEvents lblTryApplicationText As System.Windows.Forms.Label
    Friend WithEvents pnlSuccessfulActivation As System.Windows.Forms.Panel
    Friend WithEvents lnklblRegisterOnline As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlActivateApplication As System.Windows.Forms.Panel
    Friend WithEvents lnklblWebActivate As System.Windows.Forms.LinkLabel
    Friend WithEvents lnklblManualActiviate As System.Windows.Forms.LinkLabel
    Friend WithEvents grpLicense As System.Windows.Forms.GroupBox
    Friend WithEvents btnActivate As System.Windows.Forms.Button
    Friend WithEvents btnPaste As System.Windows.Forms.Button
    Friend WithEvents txtLicense As System.Windows.Forms.TextBox
    Friend WithEvents lblEnterCode As System.Windows.Forms.Label
    Friend WithEvents pnlActivationRequired As System.Windows.Forms.Panel
    Friend WithEvents lblActivationRequiredText As System.Windows.Forms.Label
    Friend WithEvents optBuy As System.Windows.Forms.RadioButton
    Friend WithEvents optTry As System.Windows.Forms.RadioButton
    Friend WithEvents optActivate As System.Windows.Forms.RadioButton
    Friend WithEvents picVendorLogo As System.Windows.Forms.PictureBox
    Friend WithEvents picPoweredByLogo As System.Windows.Forms.PictureBox
    Friend WithEvents hlpControlActivation As System.Windows.Forms.HelpProvider
    Friend WithEvents tblPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Friend WithEvents lblDeactivateLN As System.Windows.Forms.Label
    Friend WithEvents txtDeactivateLN As System.Windows.Forms.TextBox
    Friend WithEvents PicActSuccess As System.Windows.Forms.PictureBox
    Friend WithEvents rtbActivateNotes As System.Windows.Forms.RichTextBox
    Friend WithEvents PanelProgress As System.Windows.Forms.Panel
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents PicActFailure As System.Windows.Forms.PictureBox
    Friend WithEvents pnlInstallationID As System.Windows.Forms.Panel
    Friend WithEvents txtInstallationID As System.Windows.Forms.TextBox
    Friend WithEvents lblInstallationID As System.Windows.Forms.Label
#End Region
End Class
