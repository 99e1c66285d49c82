' Event handlers for a license screen. Most buttons and links set ScreenMode to a Mode value and
' then call ScreenSetup to change the screen, while the others run a license operation through
' oProductActivation (remove, install, export) or oCA (register an existing account). The license
' calls return an Integer, and only 0 is treated as success; the handler then picks
' SuccessfulActivation or UnsuccessfulActivation and calls ScreenSetup again. Registration
' encrypts the credentials and license code, sends them, decrypts the reply and compares it with
' fixed words. The copy and paste buttons move text between the clipboard and the code and
' certificate text boxes.
Option Strict Off
Option Explicit On

Partial Public Class ProductActivation
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Each value is assigned to ScreenMode right before a ScreenSetup call, so ScreenMode always
	''' holds the step the form was last set up for.
	''' </summary>
	Public Enum Mode As Short
		ActivationRequired
		ActivateApplication
		SuccessfulActivation
		UnsuccessfulActivation
		RegisterApplication
		TryApplication
		TrialApplication
		DeactivateApplication
		ManualActivation
		ManualDeactivation
		CheckRegistration
		ImportCertificate
		ExportCertificate
	End Enum

	''' <summary>
	''' Asks for confirmation, then calls nRemoveLicense, which fills pReturnCode by reference; only
	''' a result of 0 goes on to show the removal code and the installation ID.
	''' </summary>
	Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
		Dim resp = MessageBox.Show("Are you sure?", My.Settings.CA_Information, MessageBoxButtons.YesNo)
		If resp = Windows.Forms.DialogResult.Yes Then
			Dim pResult As Integer
			Dim pReturnCode As String = ""
			pResult = 0
			Try
				pResult = oProductActivation.nRemoveLicense(pReturnCode)
			Catch exp As Exception
				'If using vb.Net the "MessageBox.Show" method pops a window with a message.
				MessageBox.Show(exp.Message, My.Settings.CA_Information)
				Exit Sub
			End Try
			If pResult = 0 Then
				MessageBox.Show(My.Settings.Text_PanelMain_DeActivateApplication_Successful, My.Settings.CA_Information)
				Try
					' Splits the code into three groups of four, e.g. "ABCDEFGHIJKL" becomes
					' "ABCD-EFGH-IJKL"; a code shorter than 12 characters makes Substring throw,
					' and the catch shows the raw code instead; characters after the twelfth are
					' not shown.
					txtRemovalCode.Text = pReturnCode.Substring(0, 4) & "-" & pReturnCode.Substring(4, 4) & "-" & pReturnCode.Substring(8, 4)
				Catch exp As Exception
					txtRemovalCode.Text = pReturnCode
				End Try
				pResult = 0
				Dim pInstallationID As String = ""
				Dim ErrMessage As String = ""
				Try
					pResult = oProductActivation.nDisplayInstallationID(pInstallationID)
					If pResult <> 0 Then
						ErrMessage = "nDisplayInstallationID: Execution error [ returnResult=" & pResult.ToString & "]"
					End If
				Catch ex As Exception
					ErrMessage = "nDisplayInstallationID: Execution error [" & ex.Message & "]"
				End Try
				' A failure here is thrown as an ApplicationException rather than shown in a
				' message box, after the license has already been removed, and the lines that
				' disable Remove and hide Back are then skipped.
				If ErrMessage <> "" Then
					Dim myApplicationException As New ApplicationException(ErrMessage)
					Throw myApplicationException
				End If
				txtInstallationID2.Text = oProductActivation.ReformatString(pInstallationID, 4, "-"c)
				' Disabling Remove stops a second removal from this screen, and hiding Back keeps
				' the user on the page that shows the removal code.
				btnRemove.Enabled = False
				btnBack.Visible = False

			End If
		End If
	End Sub
	Private Sub lnklblManualUnlock_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblManualUnlock.LinkClicked
		ScreenMode = Mode.ManualActivation
		ScreenSetup()
	End Sub
	''' <summary>
	''' Shows the Status dialog modally in place of the caption Help button; setting Cancel stops
	''' the form from entering its default help mode.
	''' </summary>
	Protected Overrides Sub OnHelpButtonClicked(ByVal e As System.ComponentModel.CancelEventArgs)
		Dim FormStatus As New Status
		FormStatus.ShowDialog()
		e.Cancel = True
	End Sub

	Private Sub btnPaste2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste2.Click
		' The field changes only when the clipboard holds text; otherwise it keeps its current
		' contents.
		If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
			txtUnlockCode.Text = Clipboard.GetDataObject.GetData(DataFormats.Text).ToString
		End If
	End Sub
	''' <summary>
	''' Strips delimiters and adds dashes only to all-numeric codes of 15 or 18 characters, e.g.
	''' "123451234512345" becomes "12345-12345-12345"; any other code is returned stripped, without
	''' dashes.
	''' </summary>
	Private Function Display_LicenseCode(ByVal pLicenseCode As String) As String
		pLicenseCode = oProductActivation.RemoveDelimiters(pLicenseCode)
		If IsNumeric(pLicenseCode) Then
			Select Case pLicenseCode.Length
				Case 15
					Display_LicenseCode = pLicenseCode.Substring(0, 5) & "-" & pLicenseCode.Substring(5, 5) & "-" & pLicenseCode.Substring(10, 5)
				Case 18
					Display_LicenseCode = pLicenseCode.Substring(0, 6) & "-" & pLicenseCode.Substring(6, 6) & "-" & pLicenseCode.Substring(12, 6)
				Case Else
					Display_LicenseCode = pLicenseCode
			End Select
		Else
			Display_LicenseCode = pLicenseCode
		End If
	End Function
	''' <summary>
	''' Both fields are trimmed and must be non-empty before anything is sent; the license code is
	''' taken from txtLicense with its delimiters removed.
	''' </summary>
	Private Sub btnAlreadyRegistered_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAlreadyRegistered.Click
		Dim pUsername As String = txtRegisteredUsername.Text.Trim
		Dim pPassword As String = txtRegisteredPassword.Text.Trim
		If pUsername = "" Then
			MessageBox.Show(My.Settings.Text_PanelMain_Registration_InvalidUsername, My.Settings.CA_Information)
			Exit Sub
		End If
		If pPassword = "" Then
			MessageBox.Show(My.Settings.Text_PanelMain_Registration_InvalidPassword, My.Settings.CA_Information)
			Exit Sub
		End If
		SetupWebProxy(oCA)
		Dim pUsernameEncrypted As String = oProductActivation.Encrypt(pUsername)
		Dim pPasswordEncrypted As String = oProductActivation.Encrypt(pPassword)
		Dim pLicenseCode As String = oProductActivation.RemoveDelimiters(txtLicense.Text)
		Dim pLicenseCodeEncrypted As String = oProductActivation.Encrypt(pLicenseCode)
		' Timer1 runs while the web call blocks, and the DoEvents loop pumps pending window
		' messages so the form repaints before RegisterExisting is called.
		PanelProgress.Visible = False
		Timer1.Enabled = True
		Dim value As Integer
		Application.DoEvents()
		For value = 1 To 100
			Application.DoEvents()
		Next
		Dim pReturnCodeEncrypted As String
		Try
			pReturnCodeEncrypted = oCA.RegisterExisting(pUsernameEncrypted, pPasswordEncrypted, pLicenseCodeEncrypted)
		Catch
			PanelProgress.Visible = False
			Timer1.Enabled = False
			MessageBox.Show(My.Settings.CA_CPROT_ERROR_RETURN_CODE_30, My.Settings.CA_Information)
			Exit Sub
		End Try
		Application.DoEvents()
		PanelProgress.Visible = False
		Timer1.Enabled = False
		Dim pReturnCode As String = oProductActivation.Decrypt(pReturnCodeEncrypted)
		' "OKAY" leads to SuccessfulActivation or UnsuccessfulActivation depending on
		' ActivateAfterregistration, "ERROR" always leads to UnsuccessfulActivation, "INVALID"
		' shows a message and stays on this step, and any other reply changes nothing.
		If pReturnCode = "OKAY" Then
			If ActivateAfterregistration() Then
				ScreenMode = Mode.SuccessfulActivation
				grpAlreadyRegistered.Visible = False
				grpNotRegistered.Visible = False
				ScreenSetup()
			Else
				ScreenMode = Mode.UnsuccessfulActivation
				grpAlreadyRegistered.Visible = False
				grpNotRegistered.Visible = False
				ScreenSetup()
			End If
		ElseIf pReturnCode = "INVALID" Then 'invalid username/password
			MessageBox.Show(My.Settings.Text_PanelMain_Registration_InvalidUsernameAndPassword, My.Settings.CA_Information)
		ElseIf pReturnCode = "ERROR" Then 'missing info
			ScreenMode = Mode.UnsuccessfulActivation
			grpAlreadyRegistered.Visible = False
			grpNotRegistered.Visible = False
			ScreenSetup()
		End If
	End Sub


	Private Sub btnRegisterNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegisterNow.Click
		ScreenMode = ProductActivation.Mode.RegisterApplication
		ScreenSetup()
	End Sub
	''' <summary>
	''' Launches the configured executable from mApplicationPath with the configured parameter; a
	''' failure to start the process is thrown on to the caller.
	''' </summary>
	Private Sub RunApplication()
		Dim pApplication As String = mApplicationPath & "\" & My.Settings.Application_Exe.ToString
		Dim pParameter As String = My.Settings.Application_Parameter
		Try
			System.Diagnostics.Process.Start(pApplication, pParameter)
		Catch ex As Exception
			Throw ex
		End Try

	End Sub
	Private Sub lnklblImportCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnklblImportCertificate.Click
		ScreenMode = ProductActivation.Mode.ImportCertificate
		ScreenSetup()
	End Sub
	Private Sub lnklblExportCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnklblExportCertificate.Click
		ScreenMode = ProductActivation.Mode.ExportCertificate
		ScreenSetup()
	End Sub
	Private Sub btnCopy_InstallationID3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_InstallationID3.Click
		Clipboard.SetDataObject(txtInstallationID3.Text, True)
	End Sub
	Private Sub btnCopy_ExportCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_ExportCertificate.Click
		Clipboard.SetDataObject(txtExportCertificate.Text, True)
	End Sub
	Private Sub btnPaste_LicenseCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste_LicenseCertificate.Click
		If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
			txtLicenseCertificate.Text = Clipboard.GetDataObject.GetData(DataFormats.Text).ToString
		End If
	End Sub

	Private Sub btnPaste_EC_LicenseCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste_EC_LicenseCode.Click
		If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
			txtExportLN.Text = Clipboard.GetDataObject.GetData(DataFormats.Text).ToString
		End If
	End Sub
	''' <summary>
	''' Accepts only a certificate of 187 or 16 characters after trimming and removing delimiters;
	''' the content itself is not checked here, so validation is left to nInstallLicense.
	''' </summary>
	Private Sub btnImportCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportCertificate.Click

		Dim pLicenseCode As String = oProductActivation.RemoveDelimiters(txtLicenseCertificate.Text.Trim)
		If Not (pLicenseCode.Length = 187 Or pLicenseCode.Length = 16) Then
			MessageBox.Show(My.Settings.CA_License_Not_Enough_Digits, My.Settings.CA_Information)
			Exit Sub
		End If
		Dim pResult As Integer
		pResult = 0
		Try
			pResult = oProductActivation.nInstallLicense(pLicenseCode)
		Catch exp As Exception
			'If using vb.Net the "MessageBox.Show" method pops a window with a message.
			MessageBox.Show(exp.Message, My.Settings.CA_Information)
			Exit Sub
		End Try
		' Any nonzero result from nInstallLicense is shown as UnsuccessfulActivation.
		If pResult <> 0 Then
			ScreenMode = Mode.UnsuccessfulActivation
			ScreenSetup()
		Else
			ScreenMode = Mode.SuccessfulActivation
			ScreenSetup()
		End If
	End Sub

	''' <summary>
	''' The license code must be all digits and 15 or 18 characters long, the same two lengths that
	''' Display_LicenseCode groups with dashes.
	''' </summary>
	Private Sub btnExportCertificate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportCertificate.Click
		Dim pLicenseCode As String = oProductActivation.RemoveDelimiters(txtExportLN.Text)
		If pLicenseCode = "" Or Not (pLicenseCode.Length = 15 Or pLicenseCode.Length = 18) Or Not IsNumeric(pLicenseCode) Then
			MessageBox.Show(My.Settings.CA_Cannot_Retrieve_Deactiavate, My.Settings.CA_Information)
			Exit Sub
		End If
		Dim resp = MessageBox.Show("Are you sure?", My.Settings.CA_Information, MessageBoxButtons.YesNo)
		If resp = Windows.Forms.DialogResult.Yes Then
			Dim pReturnCode As String = ""
			' On 0 the exported certificate text replaces the box contents and the button is
			' disabled so the export cannot run twice; on any other result the form is left as it
			' was without a message.
			If oProductActivation.nExportLicense(pLicenseCode, pReturnCode) = 0 Then
				MessageBox.Show(My.Settings.Text_PanelMain_DeActivateApplication_Successful, My.Settings.CA_Information)
				txtExportCertificate.Text = pReturnCode
				btnExportCertificate.Enabled = False
				btnBack.Visible = False
			End If
		End If
	End Sub
	''' <summary>
	''' Opens ActivateURL through the shell's default handler; any failure to start it is reported
	''' as a missing internet connection.
	''' </summary>
	Private Sub lnklblWebActivate2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblWebActivate2.LinkClicked
		Try
			System.Diagnostics.Process.Start(oProductActivation.ActivateURL)
		Catch
			MessageBox.Show(My.Settings.Text_Internet_Connection_Not_Present, My.Settings.CA_Information)
			Exit Sub
		End Try
	End Sub

	''' <summary>
	''' Same pattern as the activation link, using DeactivateURL.
	''' </summary>
	Private Sub lnklblWebDeactivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnklblWebDeactivate.Click
		Try
			System.Diagnostics.Process.Start(oProductActivation.DeactivateURL)
		Catch
			MessageBox.Show(My.Settings.Text_Internet_Connection_Not_Present, My.Settings.CA_Information)
			Exit Sub
		End Try
	End Sub

	Private Sub btnPaste_DeactivateLN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste_DeactivateLN.Click
		If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) Then
			txtDeactivateLN.Text = Clipboard.GetDataObject.GetData(DataFormats.Text).ToString
		End If
	End Sub

	Private Sub btnCopy_IC_LicenseCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_IC_LicenseCode.Click
		Clipboard.SetDataObject(txtImportLN.Text, True)
	End Sub

	''' <summary>
	''' Sets blnDeactivateImportLicense before switching modes, which is the only difference from
	''' lnklblImportCertificate_Click, since that handler leaves the flag unchanged.
	''' </summary>
	Private Sub lnklblImportCertificate2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblImportCertificate2.LinkClicked
		blnDeactivateImportLicense = True
		ScreenMode = Mode.ImportCertificate
		ScreenSetup()
	End Sub

	Private Sub grpAlreadyRegistered_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)

	End Sub
End Class
