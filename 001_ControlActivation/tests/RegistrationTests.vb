''' <summary>
''' Registration during activation, through the activation web service's stand-in (stubs/LiveCA),
''' which build.sh starts on the port that app.config names.
''' </summary>
Public Class RegistrationTests

    ''' <summary>
    ''' Mono reads application settings from the entry assembly's .config, and a test run has no
    ''' entry assembly: the service's client gets its URL from this assembly's .config (app.config).
    ''' </summary>
    Shared Sub New()
        ' Single throws when the setting is missing or appears more than once, so a bad app.config
        ' fails the type initialiser, and with it every test in this class, before any request is
        ' sent.
        Dim config = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        Dim url = config...<setting>.Single(Function(s) s.@name = "ControlActivation_LiveCA_ControlActivation").<value>.Value
        ' Url is set late-bound through CallByName, so oCA needs only a property of that name. The
        ' value lasts for the rest of the run, which is why
        ' AStoppedServiceShowsTheUnknownErrorMessage puts it back.
        CallByName(oCA, "Url", CallType.Let, url)
    End Sub

    ''' <summary>The main form on the CheckRegistration screen after Activate with a licence number.</summary>
    Private Function CheckRegistration() As ProductActivation
        ' Continue leaves the first screen for the licence-number screen. Three groups of five
        ' digits pass both checks that ScreenTests shows the Activate button making.
        Dim form = Open()
        form.btnContinue.PerformClick()
        form.txtLicense.Text = "12345-12345-12345"
        ' Activate is wrapped in Dialogs because it can show message boxes. With registration
        ' forced during activation, it stops on the choice between registering and already being
        ' registered.
        Dialogs(Sub() form.btnActivate.PerformClick())
        Return form
    End Function

    ''' <summary>The registration form's inputs by field name.</summary>
    Private Function Fields(form As ProductActivation) As Dictionary(Of String, Control)
        ' Only tagged controls count as inputs. The Tag is split on "|" and its third part is the
        ' key, so a Tag "a|b|Email" gives "Email". ToDictionary throws on two inputs with the same
        ' name.
        Return form.tblPanel1.Controls.Cast(Of Control).Where(Function(c) c.Tag IsNot Nothing).
            ToDictionary(Function(c) c.Tag.ToString.Split("|"c)(2))
    End Function

    ''' <summary>Register now: the form built from the service's definition.</summary>
    Private Function RegisterNow(form As ProductActivation) As Dictionary(Of String, Control)
        ' The click is wrapped in Dialogs because the service call can end in a message box, as
        ' code 30 does when the service cannot be reached.
        Dialogs(Sub() form.btnRegisterNow.PerformClick())
        Return Fields(form)
    End Function

    ''' <summary>Fills the form well, continues and gives the messages shown.</summary>
    Private Function Register(form As ProductActivation, username As String, password As String) As List(Of String)
        ' The keys keep the case the form gives them ("Username" but "password"). Company is left
        ' empty because it is optional.
        Dim fields = RegisterNow(form)
        fields("Username").Text = username
        fields("password").Text = password
        fields("confirmpassword").Text = password
        fields("FirstName").Text = "Ann"
        fields("LastName").Text = "Lee"
        fields("Email").Text = "ann@example.org"
        ' Index 1 is the first real country. Index 0 is the empty entry that the first test finds
        ' selected and the second test rejects.
        DirectCast(fields("Country"), ComboBox).SelectedIndex = 1
        Return Dialogs(Sub() form.btnContinue.PerformClick())
    End Function

    <Fact>
    Public Sub RegisterNowShowsTheDefinitionsFieldsWithTheListFilled()
        Dim form = CheckRegistration()
        Assert.True(form.grpAlreadyRegistered.Visible And form.grpNotRegistered.Visible)
        Dim fields = RegisterNow(form)
        Assert.True(form.tblPanel1.Visible)
        Assert.Equal(Settings.Text_Title_RegisterApplication, form.lblScreenTitle.Text)
        ' There must be one tagged input per row of the first table in form.ds, with none added or
        ' dropped.
        Assert.Equal(form.ds.Tables(0).Rows.Count, fields.Count)
        Assert.Equal("*"c, DirectCast(fields("password"), TextBox).PasswordChar)
        Dim country = DirectCast(fields("Country"), ComboBox)
        Assert.True(country.Items.Count > 1)
        ' The list opens on its empty first item, so the user must choose a country.
        Assert.Equal("", country.SelectedItem)
        Assert.IsType(Of CheckBox)(fields("Newsletter"))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub EmptyMandatoryFieldsAndPasswordMismatchAreMarkedAndTheFormKept()
        Dim form = CheckRegistration()
        Dim fields = RegisterNow(form)
        fields("Username").Text = "user" & Guid.NewGuid().ToString("N")
        fields("password").Text = "secret1"
        fields("confirmpassword").Text = "secret2"
        Dim texts = Dialogs(Sub() form.btnContinue.PerformClick())
        ' Validation errors go to ErrorProvider1, not to message boxes, so no dialog appears and
        ' the registration panel stays up.
        Assert.Empty(texts)
        Assert.True(form.tblPanel1.Visible)
        Assert.Equal(Settings.CA_Registration_Mandatory_Text, form.ErrorProvider1.GetError(fields("Email")))
        Assert.Equal("", form.ErrorProvider1.GetError(fields("Company")))
        Assert.Equal(Settings.CA_Registration_Mandatory_Select, form.ErrorProvider1.GetError(fields("Country")))
        ' A mismatch is marked on the confirmation field, not on the password.
        Assert.Equal(Settings.CA_Registration_Password_Mismatch, form.ErrorProvider1.GetError(fields("confirmpassword")))
        Assert.Equal("", form.ErrorProvider1.GetError(fields("Username")))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AGoodFormIsStoredThenActivationIsTriedAndItsUsernameIsTaken()
        ' GUID format "N" gives 32 hex digits with no dashes, so every run registers a username
        ' the service has not yet seen.
        Dim username = "user" & Guid.NewGuid().ToString("N")
        Dim form = CheckRegistration()
        Dim texts = Register(form, username, "secret")
        ' Registration succeeds, then activation is refused. The one message shown carries code
        ' 69, and the result screen shows the failure picture.
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_69, texts.Single())
        Assert.True(form.PicActFailure.Visible)
        Assert.Equal(Settings.Text_Title_UnSuccessfulActivation, form.lblScreenTitle.Text)
        form.Dispose()

        ' The same username with another password is refused as not unique. The form stays on the
        ' registration panel with the error beside Username, and no message box appears.
        form = CheckRegistration()
        texts = Register(form, username, "other")
        Assert.Empty(texts)
        Assert.True(form.tblPanel1.Visible)
        Assert.Equal(Settings.CA_Registration_Username_NotUnique, form.ErrorProvider1.GetError(Fields(form)("Username")))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub AlreadyRegisteredTriesActivationAndAWrongPasswordShowsItsMessage()
        Dim username = "user" & Guid.NewGuid().ToString("N")
        Dim form = CheckRegistration()
        ' The username is registered first, so the Already Registered path has an account to
        ' check.
        Register(form, username, "secret")
        form.Dispose()
        form = CheckRegistration()
        form.txtRegisteredUsername.Text = username
        form.txtRegisteredPassword.Text = "wrong"
        ' A wrong password gives exactly one message and keeps the group visible, so the user can
        ' retry on the same form.
        Assert.Equal({Settings.Text_PanelMain_Registration_InvalidUsernameAndPassword}, Dialogs(Sub() form.btnAlreadyRegistered.PerformClick()))
        Assert.True(form.grpAlreadyRegistered.Visible)

        form.txtRegisteredPassword.Text = "secret"
        ' The right password hides the group and goes on to activation, which is refused with code
        ' 69.
        Assert.Contains(Settings.CA_CPROT_ERROR_RETURN_CODE_69, Dialogs(Sub() form.btnAlreadyRegistered.PerformClick()).Single())
        Assert.False(form.grpAlreadyRegistered.Visible)
        Assert.True(form.PicActFailure.Visible)
        Assert.Equal(Settings.Text_Title_UnSuccessfulActivation, form.lblScreenTitle.Text)
        form.Dispose()
    End Sub
    <Fact>
    Public Sub AStoppedServiceShowsTheUnknownErrorMessage()
        Dim form = CheckRegistration()
        ' The current URL is saved so Finally can restore it. Otherwise every later test would
        ' also aim at the dead port.
        Dim url = CStr(CallByName(oCA, "Url", CallType.Get))
        ' Nothing listens on port 1 of this machine, so the call fails. Both Register Now and
        ' Already Registered then show exactly the code-30 message and keep the choice screen.
        CallByName(oCA, "Url", CallType.Let, "http://localhost:1/ECOSYSTEM/ControlActivation.asmx")
        Try
            Assert.Equal({Settings.CA_CPROT_ERROR_RETURN_CODE_30}, Dialogs(Sub() form.btnRegisterNow.PerformClick()))
            Assert.True(form.grpNotRegistered.Visible)
            form.txtRegisteredUsername.Text = "ann"
            form.txtRegisteredPassword.Text = "secret"
            Assert.Equal({Settings.CA_CPROT_ERROR_RETURN_CODE_30}, Dialogs(Sub() form.btnAlreadyRegistered.PerformClick()))
        Finally
            CallByName(oCA, "Url", CallType.Let, url)
            form.Dispose()
        End Try
    End Sub
End Class
