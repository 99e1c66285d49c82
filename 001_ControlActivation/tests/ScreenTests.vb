Imports System.ComponentModel
Imports System.IO

''' <summary>
''' What each screen does, from the program's start, with the licence library's stand-in, which
''' refuses every activation and return.
''' </summary>
Public Class ScreenTests

    ''' <summary>
    ''' Opens the program and uses Continue, with the default option, to reach the licence-number
    ''' screen.
    ''' </summary>
    Private Shared Function OnActivateScreen() As ProductActivation
        Dim form = Open()
        form.btnContinue.PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub ActivateChecksTheNumberThenRegistrationOrTheRefusal()
        Dim form = OnActivateScreen()
        form.txtLicense.Text = "12345-abcde-12345"
        ' Letters are rejected with the digits-only message even though the groups are full
        ' length. Two groups of five digits get the too-few-digits message. After both refusals
        ' the Activate panel is still shown.
        Assert.Equal({Settings.CA_License_Only_Numbers}, Dialogs(Sub() form.btnActivate.PerformClick()))
        form.txtLicense.Text = "12345-12345"
        Assert.Equal({Settings.CA_License_Not_Enough_Digits}, Dialogs(Sub() form.btnActivate.PerformClick()))
        Assert.Same(form.pnlActivateApplication, Shown(form))

        form.txtLicense.Text = "12345-12345-12345"
        ' A valid number, with registration During, stops on the registration choice and shows
        ' both groups.
        Dialogs(Sub() form.btnActivate.PerformClick())
        Assert.True(form.grpAlreadyRegistered.Visible AndAlso form.grpNotRegistered.Visible)

        form.btnBack.PerformClick()
        ' Settings are shared across tests. With registration Never, Activate skips the choice and
        ' is refused with code 69.
        Settings.Application_Force_Registration = "Never"
        Try
            Dim messages = Dialogs(Sub() form.btnActivate.PerformClick())
            Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_69, messages.Single())
            ' The result panel is named for success but is used for failure too. Only the failure
            ' picture tells them apart.
            Assert.Same(form.pnlSuccessfulActivation, Shown(form))
            Assert.True(form.PicActFailure.Visible)
            Assert.False(form.PicActSuccess.Visible)
        Finally
            ' Restored in Finally so that a failed assert cannot leave registration switched off
            ' for the other tests.
            Settings.Application_Force_Registration = "During"
        End Try
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ManualActivationShowsTheInstallationIDAndInstallsTheUnlockCode()
        Dim form = OnActivateScreen()
        ClickLink(form.lnklblManualActiviate)
        Assert.True(form.pnlInstallationID.Visible)
        ' The installation ID is shown as three groups of four digits.
        Assert.Matches("^\d{4}-\d{4}-\d{4}$", form.txtInstallationID.Text)
        form.txtUnlockCode.Text = "1234-5678"
        ' Two groups get the too-few-digits message. Four groups containing hex letters get the
        ' digits-only message. Four groups of digits pass both checks and are refused with code 3.
        Assert.Equal({Settings.CA_UnlockCode_Not_Enough_Digits}, Dialogs(Sub() form.btnActivate.PerformClick()))
        form.txtUnlockCode.Text = "1234-5678-90ab-cdef"
        Assert.Equal({Settings.CA_UnlockCode_Only_Numbers}, Dialogs(Sub() form.btnActivate.PerformClick()))
        form.txtUnlockCode.Text = "1234-5678-9012-3456"
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_3, Dialogs(Sub() form.btnActivate.PerformClick()).Single())
        Assert.True(form.PicActFailure.Visible)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub BackReturnsThroughTheScreensAndCancelCloses()
        Dim form = OnActivateScreen()
        ClickLink(form.lnklblManualActiviate)
        ' The first Back leaves manual activation for the Activate screen. The second returns to
        ' the first screen, where Back is hidden.
        form.btnBack.PerformClick()
        Assert.False(form.pnlInstallationID.Visible)
        Assert.Equal(Settings.Text_Title_ActivateApplication, form.lblScreenTitle.Text)
        form.btnBack.PerformClick()
        Assert.Same(form.pnlActivationRequired, Shown(form))
        Assert.False(form.btnBack.Visible)
        ' Cancel disposes the form rather than just hiding it.
        form.btnCancel.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ImportCertificateChecksItsLengthAndInstallsIt()
        Dim form = OnActivateScreen()
        ' The number has no dashes, and the certificate screen shows it as 5-5-5, so 15 digits
        ' become 12345-12345-12345.
        form.txtLicense.Text = "123451234512345"
        Raise(form.lnklblImportCertificate, "OnClick", EventArgs.Empty)
        Assert.Same(form.pnlImportCertificate, Shown(form))
        Assert.Equal("12345-12345-12345", form.txtImportLN.Text)
        Assert.Matches("^\d{4}-\d{4}-\d{4}$", form.txtInstallationID3.Text)
        form.txtLicenseCertificate.Text = "1234"
        ' A certificate that is too short gets the licence-number message. Sixteen digits in
        ' groups of four reach the licence library and are refused with code 3.
        Assert.Equal({Settings.CA_License_Not_Enough_Digits}, Dialogs(Sub() form.btnImportCertificate.PerformClick()))
        form.txtLicenseCertificate.Text = "1234-5678-9012-3456"
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_3, Dialogs(Sub() form.btnImportCertificate.PerformClick()).Single())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub DeactivateReturnsTheLicenceOnlineAndIsRefused()
        ' Open(2) opens where deactivation is offered. SetLicenceState(0, 0, 0, 0, 0) afterwards
        ' resets the state so later tests begin without a licence.
        Dim form = Open(2)
        form.optDeactivateYes.Checked = True
        form.txtDeactivateLN.Text = "1234"
        ' Four digits cannot identify a licence. Fifteen digits go online and are refused with
        ' code 69, and the deactivate panel stays up.
        Assert.Equal({Settings.CA_Cannot_Retrieve_Deactiavate}, Dialogs(Sub() form.btnContinue.PerformClick()))
        form.txtDeactivateLN.Text = "123451234512345"
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_69, Dialogs(Sub() form.btnContinue.PerformClick()).Single())
        Assert.Same(form.pnlDeactivateApplication, Shown(form))
        form.Dispose()
        SetLicenceState(0, 0, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub ManualDeactivationRemovesAnInstalledLicenceOnly()
        Dim form = Open()
        form.btnContinue.PerformClick()
        ClickLink(form.lnklblManualDeactivation)
        Assert.Same(form.pnlManualDeactivation, Shown(form))
        Assert.Matches("^\d{4}-\d{4}-\d{4}$", form.txtInstallationID2.Text)
        ' With no licence, Remove reports code 4 in its last message and stays enabled.
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_4, Dialogs(Sub() form.btnRemove.PerformClick()).Last())
        Assert.True(form.btnRemove.Enabled)
        form.Dispose()

        form = Open(2)
        ClickLink(form.lnklblManualDeactivation)
        ' With a licence, Remove asks for confirmation and then reports success. It shows a 4-4-4
        ' removal code, then disables Remove and hides Back so the removal cannot be repeated.
        Assert.Equal({"Are you sure?", Settings.Text_PanelMain_DeActivateApplication_Successful}, Dialogs(Sub() form.btnRemove.PerformClick()))
        Assert.Matches("^\d{4}-\d{4}-\d{4}$", form.txtRemovalCode.Text)
        Assert.False(form.btnRemove.Enabled)
        Assert.False(form.btnBack.Visible)
        form.Dispose()
        SetLicenceState(0, 0, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub ExportCertificateOfAnInstalledLicence()
        Dim form = Open()
        ClickLinkOf(form, form.lnklblExportCertificate)
        form.txtExportLN.Text = "123451234512345"
        ' Without a licence, export shows no message. It throws an ApplicationException carrying
        ' code 4, and that exception passes out through Dialogs.
        Dim refused = Assert.Throws(Of ApplicationException)(Sub() Dialogs(Sub() form.btnExportCertificate.PerformClick()))
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_4, refused.Message)
        form.Dispose()

        form = Open(2)
        ClickLinkOf(form, form.lnklblExportCertificate)
        Assert.Same(form.pnlExportCertificate, Shown(form))
        form.txtExportLN.Text = "12"
        ' Too short a number gets the same cannot-retrieve message as deactivation. A full number
        ' asks for confirmation, writes a 16-digit certificate and disables the button.
        Assert.Equal({Settings.CA_Cannot_Retrieve_Deactiavate}, Dialogs(Sub() form.btnExportCertificate.PerformClick()))
        form.txtExportLN.Text = "123451234512345"
        Assert.Equal({"Are you sure?", Settings.Text_PanelMain_DeActivateApplication_Successful}, Dialogs(Sub() form.btnExportCertificate.PerformClick()))
        Assert.Matches("^\d{16}$", form.txtExportCertificate.Text)
        Assert.False(form.btnExportCertificate.Enabled)
        form.Dispose()
        SetLicenceState(0, 0, 0, 0, 0)
    End Sub

    Private Shared Sub ClickLinkOf(form As ProductActivation, link As LinkLabel)
        ' If the form did not open on the deactivate panel, it first walks Continue, the
        ' manual-deactivation link and two Backs before the link's OnClick is raised.
        If Not form.pnlDeactivateApplication.Visible Then
            form.btnContinue.PerformClick()
            ClickLink(form.lnklblManualDeactivation)
            form.btnBack.PerformClick()
            form.btnBack.PerformClick()
        End If
        Raise(link, "OnClick", EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub TryStartsTheApplicationBesideTheProgram()
        Dim form = Open()
        form.optTry.Checked = True
        ' With no application file beside the program, Try shows the not-present message and
        ' leaves the form open.
        Assert.Equal({Settings.Text_Application_Not_Present}, Dialogs(Sub() form.btnContinue.PerformClick()))
        Assert.False(form.IsDisposed)

        Dim started = Path.Combine(mApplicationPath, "started.txt")
        Dim application = Path.Combine(mApplicationPath, Settings.Application_Exe)
        ' The fake application is a shell script that writes its arguments to started.txt. chmod
        ' makes it runnable, so this test needs sh.
        File.WriteAllText(application, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & started & """" & vbLf)
        Shell("chmod +x """ & application & """", AppWinStyle.Hide, True)
        Try
            Settings.Application_Parameter = "--trial"
            ' A successful start shows no message and disposes the form. The script runs on its
            ' own, so the loop checks every 100 ms, for up to 10 s, until the file appears.
            Assert.Empty(Dialogs(Sub() form.btnContinue.PerformClick()))
            Assert.True(form.IsDisposed)
            Dim deadline = Now.AddSeconds(10)
            Do Until File.Exists(started) OrElse Now > deadline
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal("--trial", File.ReadAllText(started).Trim())
        Finally
            ' Resets the parameter and deletes both files, so later tests again find no
            ' application.
            Settings.Application_Parameter = ""
            File.Delete(application)
            File.Delete(started)
        End Try
    End Sub

    <Fact>
    Public Sub TermsAcceptEnableStartTrialAndDeclineDisablesIt()
        Dim form = Open()
        ' Decline disables Start Trial and Accept enables it. Unlike Try, Start Trial without an
        ' application shows the message and still disposes the form.
        Raise(form.optDecline, "OnClick", EventArgs.Empty)
        Assert.False(form.btnStartTrial.Enabled)
        Raise(form.optAccept, "OnClick", EventArgs.Empty)
        Assert.True(form.btnStartTrial.Enabled)
        Assert.Equal({Settings.Text_Application_Not_Present}, Dialogs(Sub() Raise(form.btnStartTrial, "OnClick", EventArgs.Empty)))
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub PagesAndMailWithoutABrowserOrMailClient()
        Dim form = Open()
        Dim noConnection = Settings.Text_Internet_Connection_Not_Present
        ' Help, the support web link, the three logos and the web-activate link each show the
        ' no-connection message when no browser opens. The support e-mail link shows the
        ' mail-client message instead.
        Assert.Equal({noConnection}, Dialogs(Sub() form.btnHelp.PerformClick()))
        Assert.Equal({noConnection}, Dialogs(Sub() ClickLink(form.lnklblSupportWebText)))
        Assert.Equal({noConnection}, Dialogs(Sub() Raise(form.picPoweredByLogo, "OnClick", EventArgs.Empty)))
        Assert.Equal({noConnection}, Dialogs(Sub() Raise(form.picTrustedLogo, "OnClick", EventArgs.Empty)))
        Assert.Equal({noConnection}, Dialogs(Sub() Raise(form.picVendorLogo, "OnClick", EventArgs.Empty)))
        Assert.Equal({Settings.Text_Email_Client_Not_Present}, Dialogs(Sub() ClickLink(form.lnklblSupportEmailText)))
        form.btnContinue.PerformClick()
        Assert.Equal({noConnection}, Dialogs(Sub() ClickLink(form.lnklblWebActivate)))
        form.btnBack.PerformClick()
        form.optBuy.Checked = True
        ' Buy shows the no-connection message and then closes the form.
        Assert.Equal({noConnection}, Dialogs(Sub() form.btnContinue.PerformClick()))
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub AboutShowsTheNameAndVersion()
        Dim form = Open()
        Dim about As Form = Nothing
        ' onDialog receives the modal dialog. Setting DialogResult to OK closes it so the click
        ' can return, and the dialog is kept for the asserts that follow.
        Dialogs(Sub() ClickLink(form.LinkLabel1), onDialog:=Sub(dialog)
                                                               about = dialog
                                                               dialog.DialogResult = DialogResult.OK
                                                           End Sub)
        Assert.IsType(Of HelpAbout)(about)
        ' Single throws unless HelpAbout has exactly one Label.
        Assert.Contains(Settings.Application_Name, about.Controls.OfType(Of Label).Single().Text)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub CopyAndPasteButtons()
        Dim form = OnActivateScreen()
        ClickLink(form.lnklblManualActiviate)
        ' Copy puts the installation ID on the clipboard. Both Paste buttons read it back, into
        ' the unlock-code field and then into the licence field.
        form.btnCopy_InstallationID.PerformClick()
        Assert.Equal(form.txtInstallationID.Text, Clipboard.GetText())
        form.btnPaste2.PerformClick()
        Assert.Equal(form.txtInstallationID.Text, form.txtUnlockCode.Text)
        form.btnPaste.PerformClick()
        Assert.Equal(form.txtInstallationID.Text, form.txtLicense.Text)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub StatusChecksTheProxy()
        Dim status As New Status
        status.Show()
        status.chkProxy.Checked = True
        status.txtPortNumber.Text = "8080"
        ' The proxy server name goes in txtProxyPort, so leaving it empty gives the server-invalid
        ' message. A non-numeric port and a port above every valid number both give the port
        ' message. Each refusal keeps Status open.
        Assert.Equal({Settings.CA_Proxy_Server_Invalid}, Dialogs(Sub() status.btnClose.PerformClick()))
        status.txtProxyPort.Text = "proxy.local"
        status.txtPortNumber.Text = "80a"
        Assert.Equal({Settings.CA_Proxy_Port_Invalid}, Dialogs(Sub() status.btnClose.PerformClick()))
        status.txtPortNumber.Text = "9999999999"
        Assert.Equal({Settings.CA_Proxy_Port_Invalid}, Dialogs(Sub() status.btnClose.PerformClick()))
        Assert.False(status.IsDisposed)
        status.Dispose()
    End Sub

    <Fact>
    Public Sub StatusFromTheHelpButtonSavesTheProxyForTheNextStart()
        Dim form = Open()
        Dim proxyFile = Path.Combine(mApplicationPath, "ProxySettings.txt")
        Dim status As Status = Nothing
        ' Fills in a proxy with saved authentication and closes through Close, the same path the
        ' previous test validates.
        Dim closing As Action(Of Form) = Sub(dialog)
                                             status = DirectCast(dialog, Status)
                                             status.chkProxy.Checked = True
                                             status.txtProxyPort.Text = "proxy.local"
                                             status.txtPortNumber.Text = "8080"
                                             status.txtProxyUsername.Text = "me"
                                             status.txtProxyPassword.Text = "secret"
                                             status.chkSaveAuthentication.Checked = True
                                             status.btnClose.PerformClick()
                                         End Sub
        Try
            ' Raising OnHelpButtonClicked opens Status modally, as the title-bar Help button
            ' would.
            Dialogs(Sub() Raise(form, "OnHelpButtonClicked", New CancelEventArgs()), onDialog:=closing)
            Assert.Equal(Settings.CA_Status_No_License, status.txtLicenseStatus1.Text)
            Assert.Equal("5.9.3", status.txtFilechckVersion.Text)
            Assert.Matches("^\d{4}-\d{4}-\d{4}$", status.txtInstallationID.Text)
            Dim saved = File.ReadAllLines(proxyFile)
            ' The first saved line is the port, a dash, then the server. The second line must not
            ' hold the password in plain text.
            Assert.Equal("8080-proxy.local", saved(0))
            Assert.DoesNotContain("secret", saved(1))
            form.Dispose()
            ' PortNumber on oProductActivation is cleared so that the second start must read the
            ' proxy back from the file.
            oProductActivation.PortNumber = 0

            form = Open()
            Dialogs(Sub() Raise(form, "OnHelpButtonClicked", New CancelEventArgs()), onDialog:=Sub(dialog)
                                                                                                   status = DirectCast(dialog, Status)
                                                                                                   dialog.Close()
                                                                                               End Sub)
            Assert.True(status.chkProxy.Checked)
            Assert.Equal("8080", status.txtPortNumber.Text)
            ' The password is restored on reopening, even though the file does not hold it in
            ' plain text.
            Assert.Equal("secret", status.txtProxyPassword.Text)
        Finally
            ' Deletes the file and clears the shared proxy values, so other tests start without a
            ' proxy.
            File.Delete(proxyFile)
            oProductActivation.PortNumber = 0
            oProductActivation.ProxyUsername = ""
            form.Dispose()
        End Try
    End Sub
End Class
