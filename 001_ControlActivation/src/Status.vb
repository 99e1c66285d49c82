''' <summary>
''' Shows license and machine-identification details read from the shared oProductActivation object,
''' and lets the user edit the proxy settings that the same object holds. Load runs the license
''' audit first. It then reads the license summary, expiry date, version, installation ID and
''' computer ID, throwing an ApplicationException at the first step that fails. The proxy tab is
''' prefilled from the object's proxy fields. Close validates the tab and writes the result both to
''' the proxy file and back to those fields, so the next Load shows it.
''' </summary>
Public Class Status
    Private mControlActivation_Version As String

    Private Sub Status_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Purpose: Get the Software Activation Status/Audit

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.CenterToScreen()

        ' strAuditReturn serves as the error flag for all three checked calls below; any non-empty
        ' value makes the following check throw and ends Load.
        Dim intReturnValue As Integer = 0
        Dim nTodaysUses As Integer = 0
        Dim strAuditReturn As String = ""
        Try
            ' Only an exception from the audit stops Load here; its return value is not tested,
            ' and the next call overwrites it.
            intReturnValue = oProductActivation.nAuditLicense(nTodaysUses)
        Catch ex As Exception
            strAuditReturn = "nAuditLicense: Execution error [" & ex.Message & "]"
        End Try
        If strAuditReturn <> "" Then
            Dim newEx As ApplicationException
            newEx = New ApplicationException(strAuditReturn)
            Throw newEx
        End If

        txtLicenseStatus1.Text = oProductActivation.LicenseSummary
        ' The expiry line is filled only when ExpiryDate is today or later, so a past date leaves
        ' txtLicenseStatus2 with its designer text.
        If oProductActivation.ExpiryDate >= Today Then
            txtLicenseStatus2.Text = My.Settings.Text_Status_Expires & " " & oProductActivation.ExpiryDate.ToShortDateString()
        End If

        ' nReturnVersion is called before Version is read.
        oProductActivation.nReturnVersion()
        txtFilechckVersion.Text = oProductActivation.Version

        'Installation ID
        Dim strInstallationID As String = ""
        Try
            intReturnValue = oProductActivation.nDisplayInstallationID(strInstallationID)
            ' A nonzero return code counts as a failure even without an exception, and the code is
            ' placed in the message.
            If intReturnValue <> 0 Then strAuditReturn = "nDisplayInstallationID: Execution error [ returnResult=" & intReturnValue.ToString & "]"
        Catch ex As Exception
            strAuditReturn = "nDisplayInstallationID: Execution error [" & ex.Message & "]"
        End Try
        If strAuditReturn <> "" Then
            Dim newEx As ApplicationException
            newEx = New ApplicationException(strAuditReturn)
            Throw newEx
        End If
        ' The ID passes through ReformatString with 4 and '-' before display, so the copy button
        ' copies this formatted text rather than the raw string.
        txtInstallationID.Text = oProductActivation.ReformatString(strInstallationID, 4, "-"c)

        'Computer ID
        Dim strComputerID As String = ""
        Try
            intReturnValue = oProductActivation.nGetComputerID(strComputerID)
            If intReturnValue <> 0 Then strAuditReturn = "nGetComputerID: Execution error [ returnResult=" & intReturnValue.ToString & "]"
        Catch ex As Exception
            strAuditReturn = "nGetComputerID: Execution error [" & ex.Message & "]"
        End Try
        If strAuditReturn <> "" Then
            Dim newEx As ApplicationException
            newEx = New ApplicationException(strAuditReturn)
            Throw newEx
        End If
        ' The computer ID is shown unchanged, so its copy button copies the raw value.
        txtComputerID.Text = strComputerID

        'Configure the form
        btnClose.Text = My.Settings.Text_Status_Close

        ' A PortNumber above zero marks a proxy as configured. For example, 0 or -1 leaves the
        ' proxy tab empty and unchecked, while 8080 fills and checks it. A non-empty ProxyUsername
        ' also ticks saved authentication.
        If Not oProductActivation.PortNumber <= 0 Then
            txtProxyPort.Text = oProductActivation.ProxyPort
            txtPortNumber.Text = oProductActivation.PortNumber.ToString
            chkProxy.Checked = True
            If oProductActivation.ProxyUsername <> "" Then
                txtProxyUsername.Text = oProductActivation.ProxyUsername
                txtProxyPassword.Text = oProductActivation.ProxyPassword
                chkSaveAuthentication.Checked = True
            End If
        End If

        ' ScreenConfigure assigns btnClose.Text again from the same setting, so the earlier
        ' assignment has no extra effect.
        ScreenConfigure()

    End Sub
    ''' <summary>
    ''' Only sets captions from My.Settings; it reads no activation data, so it may run at any point
    ''' after the controls exist.
    ''' </summary>
    Private Sub ScreenConfigure()
        ' Purpose: apply values from the Control Activation Settings to the Status form

        lblLicenseStatus.Text = My.Settings.Text_Status_LicenseStatus
        lblInstallationID2.Text = My.Settings.Text_Status_InstallationID
        lblComputerID.Text = My.Settings.Text_Status_ComputerID
        lblVersion.Text = My.Settings.Text_Status_FilechckVersion
        tabProxy.Text = My.Settings.Text_Status_ProxySettings
        lblProxyOptionalAuthentication.Text = My.Settings.Text_Status_OptionalAuthentication
        lblProxyUsername.Text = My.Settings.Text_Status_Username
        lblProxyPassword.Text = My.Settings.Text_Status_Password
        chkSaveAuthentication.Text = My.Settings.Text_Status_SaveAuthenticationInformation
        lnklblDiagnostics.Text = My.Settings.Text_Status_Diagnostics
        btnClose.Text = My.Settings.Text_Status_Close

    End Sub

    Private Sub btnCopy_InstallationID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_InstallationID.Click
        ' Passing True to SetDataObject keeps the text on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(txtInstallationID.Text, True)
    End Sub


    Private Sub btnCopy_ComputerID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_ComputerID.Click
        Clipboard.SetDataObject(txtComputerID.Text, True)
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        'Check if all the proxy information is correct
        If chkProxy.Checked Then
            'A proxy is being used

            Dim proxyPort As String
            Dim portNumberString As String
            Dim portNumber As Integer
            Dim proxyUsername As String
            Dim proxyPassword As String

            'Extract values from the form controls
            proxyPort = txtProxyPort.Text.Trim
            ' The trimmed values are both validated and saved, so " 8080 " is stored as "8080".
            portNumberString = txtPortNumber.Text.Trim

            proxyUsername = txtProxyUsername.Text.Trim
            proxyPassword = txtProxyPassword.Text.Trim

            'Check the values the form controls
            If proxyPort.Length = 0 Then
                MessageBox.Show(My.Settings.CA_Proxy_Server_Invalid, My.Settings.CA_Information)
                Exit Sub
            End If
            If Not IsNumeric(portNumberString) Then
                MessageBox.Show(My.Settings.CA_Proxy_Port_Invalid, My.Settings.CA_Information)
                Exit Sub
            Else
                ' A port passes if it is no longer than 6 characters after trimming and a whole
                ' number from 0 to 65535. For example, "8080" passes and "-1", "80.5" and
                ' "70000" fail. A value of 0 also passes, but the next Load treats PortNumber 0
                ' as no proxy.
                If portNumberString.Length > 6 OrElse Not Integer.TryParse(portNumberString, portNumber) OrElse portNumber < 0 OrElse portNumber > 65535 Then
                    MessageBox.Show(My.Settings.CA_Proxy_Port_Invalid, My.Settings.CA_Information)
                    Exit Sub
                End If
            End If
            'If user had indicated that they want to save the authentication information, check what was entered.
            If chkSaveAuthentication.Checked Then
                ' Username and password are required only when saving authentication is ticked.
                ' Otherwise both are blanked below, so no credentials reach the file or the
                ' fields.
                If proxyUsername = "" Then
                    MessageBox.Show("Proxy Username is invalid", My.Settings.CA_Information)
                    Exit Sub
                End If
                If proxyPassword = "" Then
                    MessageBox.Show("Proxy Password is invalid", My.Settings.CA_Information)
                    Exit Sub
                End If
            Else
                proxyUsername = ""
                proxyPassword = ""
            End If

            'If the following code is reached, all the proxy details are valid
            'So save the proxy details
            'Save the proxy information to file
            oProductActivation.SaveProxyFile(proxyPort, portNumber, proxyUsername, proxyPassword)
            'Copy the proxy information to global variables
            oProductActivation.ProxyPort = proxyPort
            ' Load prefills the proxy tab from these fields, so reopening the dialog shows what
            ' was just saved.
            oProductActivation.PortNumber = portNumber
            oProductActivation.ProxyUsername = proxyUsername
            oProductActivation.ProxyPassword = proxyPassword
        Else
            'Proxy not to be used
            oProductActivation.DeleteProxyFile()
            oProductActivation.ProxyPort = ""
            ' Zero is the value Load reads as no proxy, which keeps the tab unchecked on the next
            ' opening.
            oProductActivation.PortNumber = 0
            oProductActivation.ProxyUsername = ""
            oProductActivation.ProxyPassword = ""

        End If

        ' Close is reached only after every check has passed; each invalid entry exits earlier
        ' with a message and leaves the dialog open for correction.
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub lnklblDiagnostics_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblDiagnostics.LinkClicked
        ' Process.Start given a web address hands it to the system's default handler, normally a
        ' browser.
        System.Diagnostics.Process.Start("http://www.internetactivation.com/ECOSYSTEM/tutorial/Diagnostics.htm")
    End Sub
End Class
