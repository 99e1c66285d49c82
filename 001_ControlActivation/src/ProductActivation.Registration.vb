' Runs the registration and activation steps of a wizard-style form. btnContinue_Click dispatches
' on ScreenMode and then switches screens through ScreenSetup, launches the application with
' RunApplication, or calls license routines on oProductActivation. Registration_Setup fetches an
' encrypted field definition from the web service object oCA and loads it into the dataset ds. It
' then builds one label and input control per row in tblPanel1, tagging each input
' "Displayname|Manditory|Fieldname". Registration_Process reads those tags back to validate the
' input, copies the values into ds and sends them with installation data to oCA.RegActivate, so it
' depends on Registration_Setup having run first. While these long calls run, Timer1 shows
' PanelProgress on a tick, and the success and handled-failure paths turn it off again.
Imports System.IO
Imports System.Xml

Partial Public Class ProductActivation
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


#End Region

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click

        ' Screens handled here: the start options, the trial options with deactivation, the
        ' registration form and deactivation. Other modes do nothing on Continue.
        Select Case ScreenMode
            Case Is = Mode.ActivationRequired
                ' If none of the three options is checked, Continue does nothing on this screen.
                If optActivate.Checked = True Then
                    ScreenMode = Mode.ActivateApplication
                    ScreenSetup()
                ElseIf optTry.Checked = True Then
                    Try
                        RunApplication()
                    Catch
                        MessageBox.Show(My.MySettings.Default.Text_Application_Not_Present, My.MySettings.Default.CA_Information)
                        Exit Sub
                    End Try
                    CloseDown()
                    ScreenMode = Mode.TryApplication
                    ScreenSetup()
                ElseIf optBuy.Checked = True Then
                    ' The purchase address is opened through the shell. Any failure is reported as
                    ' a missing internet connection, and CloseDown runs either way because it sits
                    ' outside the Try.
                    Try
                        System.Diagnostics.Process.Start(My.MySettings.Default.Application_Purchase_URL)
                    Catch
                        MessageBox.Show(My.MySettings.Default.Text_Internet_Connection_Not_Present, My.MySettings.Default.CA_Information)
                    End Try
                    CloseDown()
                End If
            ' The trial screen repeats the start-screen choices and adds deactivation.
            Case Is = Mode.TrialApplication
                If optTrialActivate.Checked = True Then
                    ScreenMode = Mode.ActivateApplication
                    ScreenSetup()
                ElseIf optTrialTry.Checked = True Then
                    Try
                        RunApplication()
                    Catch
                        MessageBox.Show(My.MySettings.Default.Text_Application_Not_Present, My.MySettings.Default.CA_Information)
                        Exit Sub
                    End Try
                    CloseDown()
                    ScreenMode = Mode.TryApplication
                    ScreenSetup()
                ElseIf optTrialBuy.Checked = True Then
                    Try
                        System.Diagnostics.Process.Start(My.MySettings.Default.Application_Purchase_URL)
                    Catch
                        MessageBox.Show(My.MySettings.Default.Text_Internet_Connection_Not_Present, My.MySettings.Default.CA_Information)
                    End Try
                    CloseDown()
                ElseIf optTrialDeactivate.Checked = True Then
                    ScreenMode = Mode.DeactivateApplication
                    ScreenSetup()
                    ' This is set after ScreenSetup, so it overrides whatever visibility
                    ' ScreenSetup gave the Back button.
                    btnBack.Visible = True
                End If
            Case Is = Mode.RegisterApplication
                ' Passed ByRef. Registration_Process sets it True only for input-validation
                ' failures.
                Dim blnRegError As Boolean
                ' True goes to the successful activation screen. False with a validation error
                ' stays on the registration form so the marked fields can be corrected. Any other
                ' False goes to the unsuccessful activation screen.
                If (Registration_Process(blnRegError) = True) Then
                    ScreenMode = Mode.SuccessfulActivation
                    ' The generated fields are placed at the same position and size as the success
                    ' panel, so they are hidden before that screen is set up.
                    tblPanel1.Visible = False
                    ScreenSetup()
                Else
                    ' Registration_Process also returns False with the flag still False after a
                    ' web-service failure it has already reported, so that case reaches the
                    ' unsuccessful screen. Exceptions it throws are not caught here and leave this
                    ' handler.
                    If Not blnRegError Then
                        ScreenMode = Mode.UnsuccessfulActivation
                        ScreenSetup()
                    End If
                End If
            Case Is = Mode.DeactivateApplication
                If optDeactivateNo.Checked = True Then
                    Try
                        RunApplication()
                    Catch
                        MessageBox.Show(My.MySettings.Default.Text_Application_Not_Present, My.MySettings.Default.CA_Information)
                    End Try
                    CloseDown()
                ElseIf optDeactivateYes.Checked = True Then
                    Dim nCounter, nReturnCode As Integer, strDeactivate As String

                    strDeactivate = oProductActivation.RemoveDelimiters(txtDeactivateLN.Text)
                    ' After delimiter removal, the number must be all digits and exactly 15 or 18
                    ' characters long. For example, "12345-67890-12345" becomes 15 digits and
                    ' passes, while a 16-digit value is rejected with a message.
                    If strDeactivate = "" Or (strDeactivate.Length <> 15 And strDeactivate.Length <> 18) Or Not IsNumeric(strDeactivate) Then
                        MessageBox.Show(My.MySettings.Default.CA_Cannot_Retrieve_Deactiavate, My.MySettings.Default.CA_Information)
                        Exit Sub
                    Else
                        ' The panel is hidden and the timer started so that a tick can show it.
                        ' The DoEvents loop gives the message loop chances to handle that tick and
                        ' repaint before the blocking call.
                        PanelProgress.Visible = False
                        Timer1.Enabled = True
                        Application.DoEvents()
                        For nCounter = 1 To 100
                            Application.DoEvents()
                        Next nCounter
                        Try
                            ' A return code of 0 is treated as success. Exceptions are reported
                            ' with their own message after the progress display is stopped.
                            nReturnCode = oProductActivation.nReturnLicense(strDeactivate)

                        Catch ex As Exception
                            PanelProgress.Visible = False
                            Timer1.Enabled = False
                            MessageBox.Show(ex.Message, My.MySettings.Default.CA_Information)
                            Exit Sub
                        End Try
                        Application.DoEvents()

                        PanelProgress.Visible = False
                        Timer1.Enabled = False
                        ' A non-zero code hides the progress display and leaves the form open with
                        ' no message.
                        If nReturnCode = 0 Then
                            MessageBox.Show(My.MySettings.Default.Text_PanelMain_DeActivateApplication_Successful, My.MySettings.Default.CA_Information)
                            CloseDown()
                        End If
                    End If


                End If
        End Select
    End Sub

#Region " Button Click Code "

    Private Sub btnPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste.Click
        ' Only text content is pasted. Any other clipboard format leaves the license box
        ' unchanged.
        If Clipboard.GetDataObject().GetDataPresent(DataFormats.Text) Then
            txtLicense.Text = Clipboard.GetDataObject().GetData(DataFormats.Text).ToString
        End If

    End Sub

    ''' <summary>
    ''' Unlike the Continue paths, a failed launch here still closes the form after the message.
    ''' </summary>
    Private Sub btnStartTrial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartTrial.Click

        Try
            RunApplication()
        Catch
            MessageBox.Show(My.MySettings.Default.Text_Application_Not_Present, My.MySettings.Default.CA_Information)
        End Try
        CloseDown()

    End Sub


    ''' <summary>
    ''' Opens the configured website through the shell. Failures are reported as a missing internet
    ''' connection.
    ''' </summary>
    Private Sub picVendorLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picVendorLogo.Click
        Try
            System.Diagnostics.Process.Start(My.MySettings.Default.Application_Website_URL)

        Catch
            MessageBox.Show(My.MySettings.Default.Text_Internet_Connection_Not_Present, My.MySettings.Default.CA_Information)

        End Try
    End Sub

    ''' <summary>
    ''' btnStartTrial follows the accept/decline choice, but only through Click. Setting Checked in
    ''' code leaves the button as it is.
    ''' </summary>
    Private Sub optAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAccept.Click
        If optAccept.Checked = True Then
            btnStartTrial.Enabled = True
        End If
    End Sub

    Private Sub optDecline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDecline.Click
        If optDecline.Checked = True Then
            btnStartTrial.Enabled = False
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Callers treat this as the end of the form: it is closed and then disposed.
    ''' </summary>
    Private Sub CloseDown()

        Close()
        Dispose()

    End Sub


    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Try
            ' The help file is opened by its shell association, and a failure reuses the internet
            ' connection message.
            System.Diagnostics.Process.Start(My.MySettings.Default.CA_Help_Filename)

        Catch
            MessageBox.Show(My.MySettings.Default.Text_Internet_Connection_Not_Present, My.MySettings.Default.CA_Information)

        End Try

    End Sub

#Region "Registration_Setup"
    Private Sub Registration_Setup()

        ' oCA goes through SetupWebProxy before any of the web calls below.
        SetupWebProxy(oCA)
        Application.DoEvents()

        Timer1.Enabled = True
        ' 600000 is ten minutes when counted in milliseconds, the unit web-service client proxies
        ' use for Timeout.
        oCA.Timeout = 600000

        Dim strRegDef As String, ExError As ApplicationException
        Dim SReader As System.IO.StringReader
        Dim SLicenseNumber As String = oProductActivation.RemoveDelimiters(txtLicense.Text)

        ' Any failure is replaced by an ApplicationException carrying the return-code-30 text,
        ' after the progress display is stopped. The original exception is not kept.
        Try
            'Call webservice to retrieve definition of registration Data
            strRegDef = oCA.GetRegDefinition(SLicenseNumber, My.MySettings.Default.CA_Language)
        Catch ex As Exception
            Timer1.Enabled = False
            PanelProgress.Visible = False
            ExError = New ApplicationException(My.MySettings.Default.CA_CPROT_ERROR_RETURN_CODE_30)
            Throw ExError
        End Try
        ' The reply is decrypted to XML with an inline schema. ReadSchema creates the table whose
        ' columns FieldType, maxlength, Displayname, Manditory, Fieldname, Options and value are
        ' used here and in Registration_Process.
        SReader = New System.IO.StringReader(oProductActivation.Decrypt(strRegDef))
        ds.ReadXml(SReader, XmlReadMode.ReadSchema)


        '//Loop though all rows, assign control to be added to tplPanel1
        Dim c As Control

        Dim row As DataRow
        ' Clearing first means that building the form again does not stack a second set of fields
        ' under the first.
        tblPanel1.Controls.Clear()


        'Set properties of tbllayoutPanel1
        With tblPanel1
            ' The field area takes the success panel's place and size, and scrolls when the rows
            ' do not fit.
            .Top = 0
            .Left = 0
            .Height = pnlSuccessfulActivation.Height
            .Width = pnlSuccessfulActivation.Width
            .AutoScroll = True
        End With

        'Insert Text header 
        Dim txt_box As New TextBox
        txt_box.Text = My.MySettings.Default.CA_Registration_Header_Text
        tblPanel1.Controls.Add(txt_box)
        txt_box.Margin = New Padding(10, 0, 100, 0)
        txt_box.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        txt_box.Multiline = True
        txt_box.WordWrap = True
        txt_box.BorderStyle = BorderStyle.None
        txt_box.Height = My.MySettings.Default.CA_Registration_Header_Height
        ' The header spans two cells, and each field below adds a label and then its input. With
        ' two columns, each label therefore sits beside its input.
        tblPanel1.SetColumnSpan(txt_box, 2)


        'Insert controls
        'Check for fieldtype 1 = Text control
        For Each row In ds.Tables(0).Rows
            Application.DoEvents()
            ' Field types: 1 is a stretched text box, 2 a drop-down list filled from the service,
            ' 3 a text box at its default width, 4 a masked password box, 5 a checkbox. Any other
            ' value adds nothing for that row.
            Select Case row.Item("FieldType").ToString
                Case Is = "1"
                    c = New TextBox
                    Dim ctl_Label As New Label
                    ' maxlength is converted implicitly, so it must hold a number.
                    DirectCast(c, TextBox).MaxLength = row.Item("maxlength")
                    ' Registration_Process splits this tag on "|", so the order matters. For a tag
                    ' such as "User name|1|Username", index 0 is the display name, index 1 is the
                    ' mandatory flag ("1" means required) and index 2 is the field name.
                    c.Tag = row.Item("Displayname").ToString & "|" & row.Item("Manditory").ToString & "|" & row.Item("Fieldname").ToString
                    ctl_Label.Text = row.Item("Displayname").ToString
                    ctl_Label.Margin = New Padding(5, 6, 0, 0)
                    c.Margin = New Padding(10, 0, 100, 0)
                    c.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                    tblPanel1.Controls.Add(ctl_Label)
                    tblPanel1.Controls.Add(c)
                Case Is = "2"
                    c = New ComboBox
                    Dim ctl_Label As New Label
                    c.Tag = row.Item("Displayname").ToString & "|" & row.Item("Manditory").ToString & "|" & row.Item("Fieldname").ToString
                    ctl_Label.Text = row.Item("Displayname").ToString
                    Dim strReturnData As String
                    'Load comboboxes using webservice returning xml
                    Try
                        ' The row's Options value is sent encrypted. The encrypted reply is an XML
                        ' fragment whose elements carry a Text attribute, one per list entry.
                        strReturnData = oCA.GetComboData(oProductActivation.Encrypt(row.Item("Options").ToString))
                    Catch ex As Exception
                        Timer1.Enabled = False
                        PanelProgress.Visible = False
                        ExError = New ApplicationException(My.MySettings.Default.CA_CPROT_ERROR_RETURN_CODE_30)
                        Throw ExError
                    End Try
                    Dim xr As XmlReader = LoadXMLReader(oProductActivation.Decrypt(strReturnData))
                    LoadComboBox(xr, c)
                    DirectCast(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
                    ' The list must hold at least one entry from the service for index 0 to be
                    ' valid. With DropDownList, the first entry is then preselected.
                    DirectCast(c, ComboBox).SelectedIndex = 0
                    ctl_Label.Margin = New Padding(5, 6, 0, 0)
                    c.Margin = New Padding(10, 0, 100, 0)
                    c.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                    tblPanel1.Controls.Add(ctl_Label)
                    tblPanel1.Controls.Add(c)
                Case Is = "3"
                    c = New TextBox
                    Dim ctl_Label As New Label
                    DirectCast(c, TextBox).MaxLength = row.Item("maxlength")
                    c.Tag = row.Item("Displayname").ToString & "|" & row.Item("Manditory").ToString & "|" & row.Item("Fieldname").ToString
                    ctl_Label.Text = row.Item("Displayname").ToString
                    ctl_Label.Margin = New Padding(5, 6, 0, 0)
                    c.Margin = New Padding(10, 0, 100, 0)
                    tblPanel1.Controls.Add(ctl_Label)
                    tblPanel1.Controls.Add(c)
                Case Is = "4"
                    c = New TextBox
                    Dim ctl_Label As New Label
                    DirectCast(c, TextBox).MaxLength = row.Item("maxlength")

                    ' Masks typed characters; the text itself is stored unmasked.
                    DirectCast(c, TextBox).PasswordChar = "*"
                    c.Tag = row.Item("Displayname").ToString & "|" & row.Item("Manditory").ToString & "|" & row.Item("Fieldname").ToString
                    ctl_Label.Text = row.Item("Displayname").ToString
                    ctl_Label.Margin = New Padding(5, 6, 0, 0)
                    c.Margin = New Padding(10, 0, 100, 0)
                    tblPanel1.Controls.Add(ctl_Label)
                    tblPanel1.Controls.Add(c)
                Case Is = "5"
                    c = New System.Windows.Forms.CheckBox
                    Dim ctl_Label As New Label
                    c.Tag = row.Item("Displayname").ToString & "|" & row.Item("Manditory").ToString & "|" & row.Item("Fieldname").ToString
                    ' A checkbox shows its own caption, so its paired label is left empty only to
                    ' keep the two-cell pairing.
                    c.Text = row.Item("Displayname").ToString
                    ctl_Label.Text = ""
                    ctl_Label.Margin = New Padding(5, 6, 0, 0)
                    c.Margin = New Padding(10, 0, 100, 0)
                    c.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                    tblPanel1.Controls.Add(ctl_Label)
                    tblPanel1.Controls.Add(c)
            End Select
        Next
        Timer1.Enabled = False
        PanelProgress.Visible = False

        ' This is cleared only after every row was built, so an exception above leaves it
        ' unchanged.
        blnCreateForm = False

    End Sub
#End Region

#Region "Registration_Process"
    ''' <summary>
    ''' Returns True only when registration and ActivateAfterregistration both succeed. It returns
    ''' False with pRegErrFlag True for invalid input, and False with the flag False after a
    ''' reported web failure. It throws ApplicationException when the installation ID or computer ID
    ''' cannot be obtained.
    ''' </summary>
    Private Function Registration_Process(ByRef pRegErrFlag As Boolean) As Boolean

        SetupWebProxy(oCA)
        Dim Activation_DataTemp As String
        Dim Data_LicenseNumber As String
        Dim ctx_control As Control
        Dim ExError As ApplicationException
        ' Each starts as a blank Control with empty Text. When no field has the matching name, the
        ' password comparison therefore sees two empty strings and passes.
        Dim ctl_password As Control = New Control
        Dim ctl_passwordConfirm As Control = New Control
        Dim ctl_username As Control = New Control
        Dim strControlTagValue() As String = {""}
        Dim row As DataRow
        Dim strRegMessage As String
        Dim blnRegActivation As Boolean = False
        Dim Data_ComputerID As String
        Dim strActDataEncrypt As String


        Timer1.Enabled = True     ' Start the time (progress bar)
        'Provide error provider to user if manditory fields are blank
        'First clear all error providers
        ' (Clear, as SetError on each control would add the provider's icon window into
        ' tblPanel1.Controls under Mono, which the loop then reaches without end.)
        ErrorProvider1.Clear()
        pRegErrFlag = False
        Dim strRegDataEncrypt As String
        For Each ctx_control In tblPanel1.Controls
            Application.DoEvents()
            'Store password fields
            If TypeOf ctx_control Is TextBox Or TypeOf ctx_control Is ComboBox Or TypeOf ctx_control Is CheckBox Then
                ' Untagged controls, such as the header text box, are skipped. Every control
                ' checked below therefore had its own tag split in this pass.
                If ctx_control.Tag Is Nothing Then Continue For
                strControlTagValue = ctx_control.Tag.ToString.Split("|"c)
                ' Field names are compared case-sensitively. If several fields share one name, the
                ' last one in control order is kept.
                If strControlTagValue(2) = "password" Then ctl_password = ctx_control
                If strControlTagValue(2) = "confirmpassword" Then ctl_passwordConfirm = ctx_control
                If strControlTagValue(2) = "Username" Then ctl_username = ctx_control
            End If
            'Check for mandatory control
            If TypeOf ctx_control Is TextBox Then
                If ctx_control.Text = "" Then
                    If strControlTagValue(1) = "1" Then
                        ErrorProvider1.SetError(ctx_control, My.MySettings.Default.CA_Registration_Mandatory_Text)
                        pRegErrFlag = True
                    End If
                End If
            End If
            If TypeOf ctx_control Is ComboBox Then
                ' A list entry whose text is empty counts as not chosen, whatever the field's
                ' mandatory flag says.
                If DirectCast(ctx_control, ComboBox).SelectedItem.ToString = "" Then
                    ErrorProvider1.SetError(ctx_control, My.MySettings.Default.CA_Registration_Mandatory_Select)
                    pRegErrFlag = True
                End If
            End If
        Next
        'Check for duplicate passwords
        If Not IsNothing(ctl_password) And Not IsNothing(ctl_passwordConfirm) Then
            ' On a mismatch both boxes are marked, so the user sees which pair to correct.
            If ctl_password.Text <> ctl_passwordConfirm.Text Then
                ErrorProvider1.SetError(ctl_password, My.MySettings.Default.CA_Registration_Password_Mismatch)
                ErrorProvider1.SetError(ctl_passwordConfirm, My.MySettings.Default.CA_Registration_Password_Mismatch)
                pRegErrFlag = True
            End If
        End If
        'Call webservice for username check
        Dim strValue As String
        If Not IsNothing(ctl_username) Then
            'Check if username is unique
            Try
                ' The name is sent encrypted. On a service failure the function returns False. If
                ' an earlier field was already flagged, the caller still sees pRegErrFlag True and
                ' stays on the form; otherwise it moves to the unsuccessful screen.
                strValue = oCA.CheckUserName(oProductActivation.Encrypt(ctl_username.Text))
            Catch ex As Exception
                Timer1.Enabled = False
                PanelProgress.Visible = False
                MessageBox.Show(My.MySettings.Default.CA_CPROT_ERROR_RETURN_CODE_30, My.MySettings.Default.CA_Information)
                Exit Function
            End Try
            strValue = oProductActivation.Decrypt(strValue)
            ' Only the decrypted reply "YES" marks the name as taken; any other reply lets it
            ' through.
            If strValue = "YES" Then
                ErrorProvider1.SetError(ctl_username, My.MySettings.Default.CA_Registration_Username_NotUnique)
                pRegErrFlag = True
            End If
        End If

        Application.DoEvents()

        'Abort activation if error true (mandatory flag not set/passwords do not match)
        If pRegErrFlag Then
            ' All checks run before this exit, including the username call, so every faulty field
            ' is marked at once.
            Timer1.Enabled = False
            PanelProgress.Visible = False
            Exit Function
        End If
        'Write filled in values to ds
        For Each row In ds.Tables(0).Rows
            Application.DoEvents()
            For Each ctx_control In tblPanel1.Controls
                If ctx_control.Tag Is Nothing Then Continue For

                If TypeOf ctx_control Is TextBox Or TypeOf ctx_control Is ComboBox Or TypeOf ctx_control Is CheckBox Then
                    strControlTagValue = ctx_control.Tag.ToString.Split("|"c)
                End If
                If TypeOf ctx_control Is TextBox Then
                    If row.Item("Displayname").ToString = strControlTagValue(0) Then
                        row.Item("value") = ctx_control.Text
                        Exit For
                    End If 'row.Item("Displayname").ToString
                End If 'TypeOf ctx_control Is TextBox
                If TypeOf ctx_control Is ComboBox Then
                    If row.Item("Displayname").ToString = strControlTagValue(0) Then
                        ' The selected item object is stored as-is. A checkbox stores 1 or 0
                        ' below.
                        row.Item("value") = DirectCast(ctx_control, ComboBox).SelectedItem
                        Exit For
                    End If
                End If
                If TypeOf ctx_control Is CheckBox Then
                    If row.Item("Displayname").ToString = strControlTagValue(0) Then
                        If DirectCast(ctx_control, CheckBox).CheckState = System.Windows.Forms.CheckState.Checked Then
                            row.Item("value") = 1
                        Else
                            row.Item("value") = 0
                        End If
                        Exit For
                    End If
                End If
            Next
        Next


        'Encrypt ds and Install ID for transfer to webservice
        Dim sw As New StringWriter()
        ' The dataset name becomes the root element of the XML written for the first table, and
        ' the schema is included so the receiver can rebuild the columns.
        ds.DataSetName = "DRegDefault"
        ds.Tables(0).WriteXml(sw, XmlWriteMode.WriteSchema)


        'Send Activation_Data for verification

        'Assign Productkey
        'Make sure that the licensenumber is stripped of of any layout characters ( '-' )
        Data_LicenseNumber = oProductActivation.RemoveDelimiters(txtLicense.Text)
        Dim nReturnCode As Integer = 0, strData_InstallationID As String = ""


        'complete activation
        strRegMessage = ""
        ' A non-zero code or an exception both become one message, for example
        ' "nDisplayInstallationID: Execution error [ returnResult=5]" for code 5. It is thrown as
        ' an ApplicationException with the progress timer still running.
        Try
            nReturnCode = oProductActivation.nDisplayInstallationID(strData_InstallationID)
            If nReturnCode <> 0 Then
                strRegMessage = "nDisplayInstallationID: Execution error [ returnResult=" & nReturnCode.ToString & "]"
            End If

        Catch ex As Exception
            strRegMessage = "nDisplayInstallationID: Execution error [" & ex.Message & "]"
        End Try
        If (strRegMessage <> "") Then
            ExError = New ApplicationException(strRegMessage)
            Throw ExError
        End If

        ' strRegMessage is still empty here, because any earlier message was thrown, so the same
        ' pattern is reused for the computer ID.
        Data_ComputerID = ""
        nReturnCode = 0
        Try
            nReturnCode = oProductActivation.nGetComputerID(Data_ComputerID)
            If nReturnCode <> 0 Then
                strRegMessage = "nGetComputerID: Execution error [ returnResult=" & nReturnCode.ToString & "]"
            End If

        Catch ex As Exception
            strRegMessage = "nGetComputerID: Execution error [" & ex.Message & "]"
        End Try
        If (strRegMessage <> "") Then
            ExError = New ApplicationException(strRegMessage)
            Throw ExError
        End If


        ' The three parts are joined with no separator, so only their order and lengths separate
        ' them: installation ID, then license number, then computer ID.
        Activation_DataTemp = strData_InstallationID & Data_LicenseNumber & Data_ComputerID
        strRegDataEncrypt = oProductActivation.Encrypt(sw.ToString)
        strActDataEncrypt = oProductActivation.Encrypt(Activation_DataTemp)
        Application.DoEvents()


        'Register Activation
        Try
            ' The call's result is not used. Only an exception stops the process, with a message
            ' and a False result that leaves pRegErrFlag False.
            oCA.RegActivate(strRegDataEncrypt, strActDataEncrypt)
        Catch ex As Exception
            MessageBox.Show(My.MySettings.Default.CA_CPROT_ERROR_RETURN_CODE_30, My.MySettings.Default.CA_Information)
            Exit Function
        End Try
        Application.DoEvents()
        'Activate service
        If ActivateAfterregistration() = True Then
            blnRegActivation = True
        Else
            blnRegActivation = False
        End If
        Timer1.Enabled = False
        PanelProgress.Visible = False

        Registration_Process = blnRegActivation

    End Function
#End Region

#Region "load combobox/checkbox"
    'Create XML reader with specified namespace
    Public Function LoadXMLReader(ByVal xml As String) As XmlReader
        ' The reader accepts a fragment with several top-level elements. The "rk" prefix is bound
        ' to "urn:combo-items", so service XML can use rk: names without declaring them.
        Dim nameTable As New NameTable()
        Dim XmlnsManager As New XmlNamespaceManager(nameTable)
        XmlnsManager.AddNamespace("rk", "urn:combo-items")
        Dim context As New XmlParserContext(Nothing, XmlnsManager, Nothing, XmlSpace.None)
        Dim xmlFragmentReaderSettings As New XmlReaderSettings()
        xmlFragmentReaderSettings.ConformanceLevel = ConformanceLevel.Fragment
        Dim xmlFragmentReader As Xml.XmlReader = XmlReader.Create(New StringReader(xml), _
                                                           xmlFragmentReaderSettings, context)

        LoadXMLReader = xmlFragmentReader
    End Function

    'Load ComboBox with xml 
    Public Sub LoadComboBox(ByVal xr As XmlReader, ByVal cb As ComboBox)
        ' Each element that has attributes adds its Text attribute as one entry, in document
        ' order. For example, two rk:item elements with Text "A" and "B" give the entries A and B.
        ' Elements without attributes add nothing.
        While xr.Read()
            Dim curtext As String
            Select Case xr.NodeType
                Case XmlNodeType.Element
                    curtext = xr.GetAttribute("Text")
                    If xr.HasAttributes Then
                        cb.Items.Add(curtext)
                    End If
            End Select
        End While
    End Sub
#End Region
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Only the first tick after the panel was hidden shows and positions it; later ticks
        ' change nothing. Callers stop the timer and hide the panel themselves.
        If PanelProgress.Visible = False Then
            PanelProgress.Visible = True
            PanelProgress.Top = 140
            PanelProgress.Left = 340
            PanelProgress.BringToFront()

            PanelProgress.BorderStyle = BorderStyle.FixedSingle
        End If

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        'Create instance of the helpabout form
        Dim frm_HelpAbout As New HelpAbout
        ' Shown modally, so this form waits until the about box closes.
        frm_HelpAbout.ShowDialog()
    End Sub

    'copy to clipboard
    Private Sub btnCopy_InstallationID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_InstallationID.Click
        ' Passing True keeps the copied text on the clipboard after the application exits.
        Clipboard.SetDataObject(txtInstallationID.Text, True)

    End Sub

    Private Sub btnCopy_RemovalCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_RemovalCode.Click
        Clipboard.SetDataObject(txtRemovalCode.Text, True)
    End Sub

    Private Sub btnCopy_InstallationID2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy_InstallationID2.Click
        Clipboard.SetDataObject(txtInstallationID2.Text, True)
    End Sub

    Private Sub lnklblManualDeactivation_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblManualDeactivation.LinkClicked
        ' Activation methods 0 and 2 use the manual deactivation screen, and 1 and 3 the export
        ' certificate screen. Any other value keeps the current mode, but the screen is still set
        ' up again.
        Select Case ActivationMethod
            Case 0, 2
                ScreenMode = Mode.ManualDeactivation
            Case 1, 3
                ScreenMode = Mode.ExportCertificate
        End Select
        ScreenSetup()
    End Sub

End Class
