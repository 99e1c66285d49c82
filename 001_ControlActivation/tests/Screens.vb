Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Runs the License Manager's main form as the program does, with the licence library's stand-in
''' set by the test's own call, and closes the message boxes that it shows.
''' </summary>
Public Module Screens

    Friend ReadOnly Settings As Global.ControlActivation.My.MySettings = Global.ControlActivation.My.MySettings.Default

    ' The stand-in's test-only call: licence status, expiry month, day, year and uses left.
    <DllImport("filechck.dll", EntryPoint:="FilechckTestSetState")>
    Public Function SetLicenceState(status As Integer, month As Integer, day As Integer, year As Integer, uses As Integer) As Integer
    End Function

    ''' <summary>The main form, loaded and shown, with the licence library in the given state.</summary>
    Public Function Open(Optional status As Integer = 0, Optional expiry As Date = Nothing, Optional uses As Integer = 0) As ProductActivation
        SetLicenceState(status, expiry.Month, expiry.Day, expiry.Year, uses)
        Dim form As New ProductActivation
        Dialogs(Sub() form.Show())
        Return form
    End Function

    ''' <summary>
    ''' Runs the action and answers each message box that opens meanwhile; returns their texts.
    ''' </summary>
    Public Function Dialogs(action As Action, Optional answer As DialogResult = DialogResult.Yes, Optional onDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If box.GetType().Name = "MessageBoxForm" Then
                                           texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                           box.DialogResult = answer
                                       ElseIf box.Modal AndAlso onDialog IsNot Nothing Then
                                           onDialog(box)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
            Application.DoEvents()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>Raises a control's event as the user's click does, e.g. "OnLinkClicked".</summary>
    Public Sub Raise(control As Control, onEvent As String, e As EventArgs)
        control.GetType().GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {e})
    End Sub

    Public Sub ClickLink(link As LinkLabel)
        Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
    End Sub

    ''' <summary>The panel on show: the one in pnlActivationRequired's place.</summary>
    Public Function Shown(form As ProductActivation) As Panel
        Return form.Controls.OfType(Of Panel)().Single(Function(p) p.Visible AndAlso p.Location = form.pnlActivationRequired.Location)
    End Function
End Module
