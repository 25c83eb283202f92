' Each job through MainForm as Program creates it, run under stubs/run so that the program reaches
' the stand-ins of stubs/. One class, so that no two forms run at once.
Public Class MainFormTests
    Implements IDisposable

    Private ReadOnly state As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As New MainForm()
    Private ReadOnly boxTimer As New Timer() With {.Interval = 100}
    Private ReadOnly messages As New List(Of String)()
    Private ReadOnly statusLabel As Label
    Private ReadOnly keyBox As TextBox
    Private ReadOnly outputBox As TextBox
    Private answer As DialogResult = DialogResult.OK

    Public Sub New()
        ' The stand-ins keep their state in this folder, one for each test.
        Environment.SetEnvironmentVariable("STUBS_STATE", state)
        AddHandler boxTimer.Tick, AddressOf AnswerBoxes
        boxTimer.Start()
        form.Show()
        statusLabel = AllControls(form).OfType(Of Label)().Single(Function(label) label.Text = "Activation status has not been checked yet.")
        keyBox = AllControls(form).OfType(Of TextBox)().Single(Function(box) Not box.Multiline)
        outputBox = AllControls(form).OfType(Of TextBox)().Single(Function(box) box.Multiline)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxTimer.Dispose()
        form.Dispose()
    End Sub

    ' Under Mono a message box is a form of its own: its text is kept and it is answered.
    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
            messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
            box.DialogResult = answer
        Next
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    Private Sub Click(caption As String)
        AllControls(form).OfType(Of Button)().Single(Function(b) b.Text = caption).PerformClick()
    End Sub

    <Fact>
    Public Sub CheckStatusShowsTheLicensingAnswer()
        Click("Check status")
        Assert.Equal("Windows is not activated: no product key is installed.", statusLabel.Text)
        Assert.Equal(statusLabel.Text, outputBox.Text.Trim())
        ' The output box fills the height that the rows above and the legal note leave.
        Assert.Equal(outputBox.Parent.ClientSize.Height, outputBox.Bottom)
    End Sub

    <Fact>
    Public Sub OpenActivationSettingsStartsTheSettingsPage()
        Click("Open Activation settings")
        Dim log = Path.Combine(state, "settings.log")
        ' The Settings app is started, not waited for.
        For tries = 1 To 50
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("ms-settings:activation", File.ReadAllText(log).Trim())
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub InstallKeyInstallsTheKeyInCapitalsThenAsksForActivation()
        keyBox.Text = " abcde-12345-fghij-67890-klmno "
        answer = DialogResult.Yes
        Click("Install key and activate")
        Assert.Matches("^Installed product key ABCDE-12345-FGHIJ-67890-KLMNO successfully\.\n\n\s*Error: activation was refused: the installed product key ends in KLMNO\.\s*$", outputBox.Text)
        Assert.StartsWith("Activation request finished.", statusLabel.Text)
        Click("Check status")
        Assert.Equal("Windows is not activated: the installed product key ends in KLMNO.", statusLabel.Text)
    End Sub

    <Theory>
    <InlineData("", DialogResult.OK, "Enter a product key in the format XXXXX-XXXXX-XXXXX-XXXXX-XXXXX.")>
    <InlineData("ABCDE-12345-FGHIJ-67890-KLMNO", DialogResult.No, "This will install the product key you entered")>
    Public Sub InstallKeyRunsNothingWithoutAWellFormedConfirmedKey(key As String, reply As DialogResult, message As String)
        keyBox.Text = key
        answer = reply
        Click("Install key and activate")
        Assert.StartsWith(message, Assert.Single(messages))
        Assert.Equal("", outputBox.Text)
        ' The licensing stand-in makes its state folder at every call.
        Assert.False(Directory.Exists(state))
    End Sub
End Class
