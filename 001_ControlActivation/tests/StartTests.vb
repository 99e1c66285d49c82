''' <summary>
''' Each test opens the main form through Open with a licence status, expiry and uses set in the
''' licence library. It then checks which panel Shown finds in pnlActivationRequired's place, along
''' with the title, buttons or trial details. Tests that set a non-zero status reset the state to
''' all zeros at the end. The last test checks that Encrypt and Decrypt round-trip text containing a
''' non-ASCII character.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoLicenceShowsActivationRequiredAndContinueActivates()
        Dim form = Open()
        Assert.Same(form.pnlActivationRequired, Shown(form))
        Assert.Equal(Settings.Text_Title_ActivationRequired, form.lblScreenTitle.Text)
        Assert.True(form.optActivate.Checked)
        Assert.True(form.btnContinue.Visible)
        Assert.False(form.btnBack.Visible)
        form.btnContinue.PerformClick()
        Assert.Same(form.pnlActivateApplication, Shown(form))
        Assert.True(form.btnBack.Visible)
        ' After Continue, the bottom group must sit below the activation panel.
        Assert.True(form.grpBottom.Top >= form.pnlActivateApplication.Bottom)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub TrialShowsDaysLeft()
        ' An expiry 11 days ahead is expected to show 10 days left and a bar value of 10.
        Dim form = Open(5, Today.AddDays(11))
        Assert.Same(form.pnlTrialApplication, Shown(form))
        Assert.Equal(10, form.uprgbar.Value)
        Assert.Equal("Time left: 10 days", form.grpTrailPeriod.Text)
        Assert.Equal("Try", form.lblScreenTitle.Text)
        form.Dispose()
        SetLicenceState(0, 0, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub ExpiredTrialAndActivatedLicence()
        ' Status 5 with an expiry three days past falls back to the activation-required panel.
        Dim form = Open(5, Today.AddDays(-3))
        Assert.Same(form.pnlActivationRequired, Shown(form))
        form.Dispose()
        form = Open(2)
        Assert.Same(form.pnlDeactivateApplication, Shown(form))
        Assert.Equal(Settings.Text_Title_DeActivateApplication, form.lblScreenTitle.Text)
        form.Dispose()
        SetLicenceState(0, 0, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim encrypted = oProductActivation.Encrypt("user:pässword")
        Assert.NotEqual("user:pässword", encrypted)
        Assert.Equal("user:pässword", oProductActivation.Decrypt(encrypted))
    End Sub
End Class
