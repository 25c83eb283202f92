' Windows product activation from a small form, done through the system's own slmgr.vbs licensing
' script. The constructor lays out one column: status text, two status buttons, a key box, an
' install button and an output box. Each button handler calls RunSlmgr, which runs the script
' under cscript and hands back its captured text. InstallKey checks three things in turn before it
' runs anything: the key format, administrator rights and the user's confirmation. After that it
' installs the key and then requests activation.
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions

Friend NotInheritable Class MainForm

    Public Sub New()
        Text = "Windows Activation Helper"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(620, 500)
        Size = New Size(720, 560)
        Font = New Font("Segoe UI", 10)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(24),
            .ColumnCount = 1,
            .RowCount = 8,
            .BackColor = Color.FromArgb(248, 249, 252)
        }

        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' This seventh row is the only stretching one, and it holds keyButtons, so the output box
        ' grows as the window grows.
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Controls.Add(root)

        Dim title As New Label() With {
            .Text = "Windows activation",
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 22, FontStyle.Bold),
            .ForeColor = Color.FromArgb(25, 48, 79),
            .Margin = New Padding(0, 0, 0, 4)
        }
        root.Controls.Add(title)

        Dim intro As New Label() With {
            .Text = "Check activation or use a genuine product key you own.",
            .AutoSize = True,
            .Margin = New Padding(0, 0, 0, 18)
        }
        root.Controls.Add(intro)

        statusLabel.Text = "Activation status has not been checked yet."
        statusLabel.AutoSize = True
        statusLabel.Margin = New Padding(0, 0, 0, 12)
        root.Controls.Add(statusLabel)

        Dim statusButtons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .Margin = New Padding(0, 0, 0, 18)
        }
        statusButtons.Controls.Add(MakeButton("Check status", AddressOf CheckStatus))
        statusButtons.Controls.Add(MakeButton("Open Activation settings", AddressOf OpenActivationSettings))
        root.Controls.Add(statusButtons)

        Dim keyLabel As New Label() With {
            .Text = "Install your licensed product key",
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        }
        root.Controls.Add(keyLabel)

#If NET Then
        keyBox.PlaceholderText = "XXXXX-XXXXX-XXXXX-XXXXX-XXXXX"
#End If
        keyBox.Dock = DockStyle.Top
        keyBox.Margin = New Padding(0, 6, 0, 10)
        root.Controls.Add(keyBox)

        Dim keyButtons As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        keyButtons.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The second row takes all leftover height, so outputBox fills the space under the install
        ' button.
        keyButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        keyButtons.Controls.Add(MakeButton("Install key and activate", AddressOf InstallKey))

        outputBox.Multiline = True
        outputBox.ReadOnly = True
        outputBox.ScrollBars = ScrollBars.Vertical
        outputBox.Dock = DockStyle.Fill
        outputBox.BackColor = Color.White
        outputBox.Margin = New Padding(0, 10, 0, 0)
        keyButtons.Controls.Add(outputBox)
        root.Controls.Add(keyButtons)

        Dim legal As New Label() With {
            .Text = "This tool uses Windows licensing commands and Microsoft Activation settings. It does not provide keys or connect to third-party activation servers.",
            .AutoSize = True,
            .MaximumSize = New Size(650, 0),
            .ForeColor = Color.DimGray,
            .Margin = New Padding(0, 12, 0, 0)
        }
        root.Controls.Add(legal)
    End Sub

    ''' <summary>
    ''' Every button goes through here so they share sizing and spacing, and the caller's handler is
    ''' attached to Click.
    ''' </summary>
    Private Function MakeButton(caption As String, handler As EventHandler) As Button
        Dim newButton As New Button()
        newButton.Text = caption
        newButton.AutoSize = True
        newButton.Padding = New Padding(8, 5, 8, 5)
        newButton.Margin = New Padding(0, 0, 10, 0)
        AddHandler newButton.Click, handler
        Return newButton
    End Function

    Private Sub CheckStatus(sender As Object, e As EventArgs)
        Try
            ' The /xpr switch reports the activation or expiry state. The trimmed text goes to the
            ' status label and the raw text to the output box.
            Dim result = RunSlmgr("/xpr")
            statusLabel.Text = If(String.IsNullOrWhiteSpace(result), "Windows returned no activation details. Open Activation settings for more information.", result.Trim())
            outputBox.Text = result
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    Private Sub OpenActivationSettings(sender As Object, e As EventArgs)
        Try
            ' A ms-settings URI can only be opened through the shell, hence UseShellExecute set to
            ' True.
            Process.Start(New ProcessStartInfo("ms-settings:activation") With {.UseShellExecute = True})
        Catch ex As Exception
            ShowError("Could not open Activation settings: " & ex.Message)
        End Try
    End Sub

    Private Sub InstallKey(sender As Object, e As EventArgs)
        ' Input is trimmed and upper-cased first, so " abcde-12345-fghij-67890-klmno " passes as
        ' "ABCDE-12345-FGHIJ-67890-KLMNO".
        Dim key = keyBox.Text.Trim().ToUpperInvariant()
        ' Only five hyphen-joined groups of five letters or digits (29 characters) pass, so
        ' nothing else is appended to the script's command line.
        If Not Regex.IsMatch(key, "^[A-Z0-9]{5}(-[A-Z0-9]{5}){4}$") Then
            MessageBox.Show("Enter a product key in the format XXXXX-XXXXX-XXXXX-XXXXX-XXXXX.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Installing a key needs elevation. The check is made before the confirmation prompt, so
        ' an unelevated user is never asked to confirm.
        If Not IsAdministrator() Then
            MessageBox.Show("Installing a product key requires administrator access. Close this app, then choose Run as administrator.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim answer = MessageBox.Show("This will install the product key you entered and ask Windows to activate online. Continue only if you are licensed to use this key.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If answer <> DialogResult.Yes Then Return

        Try
            ' /ipk runs before /ato, and both outputs are joined by a blank line. RunSlmgr does
            ' not inspect the exit code, so /ato still runs if /ipk reports an error.
            outputBox.Text = RunSlmgr("/ipk " & key) & Environment.NewLine & Environment.NewLine & RunSlmgr("/ato")
            statusLabel.Text = "Activation request finished. Review the result below or check Activation settings."
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    Private Function RunSlmgr(arguments As String) As String
        ' The script's path is built from the System folder and quoted, in case it contains
        ' spaces.
        Dim script = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "slmgr.vbs")
        ' cscript runs the script in console mode, so its messages reach the redirected streams
        ' rather than dialog boxes, and //NoLogo drops the host banner.
        Using licensingProcess = Process.Start(New ProcessStartInfo() With {
                .FileName = "cscript.exe",
                .Arguments = "//NoLogo """ & script & """ " & arguments,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            })
            ' Process.Start can return Nothing when no new process was started.
            If licensingProcess Is Nothing Then Throw New InvalidOperationException("Could not start the Windows licensing script.")
            Dim output = licensingProcess.StandardOutput.ReadToEnd()
            Dim errors = licensingProcess.StandardError.ReadToEnd()
            ' Both streams are read to the end before waiting, so the returned text is complete
            ' once the process has exited.
            licensingProcess.WaitForExit()
            ' Error text is appended only when it is non-blank. Otherwise the standard output is
            ' returned unchanged.
            Return If(String.IsNullOrWhiteSpace(errors), output, output & Environment.NewLine & errors)
        End Using
    End Function

    ''' <summary>
    ''' Under UAC this is true only when the process itself runs elevated, not merely when the user
    ''' is an administrator.
    ''' </summary>
    Private Shared Function IsAdministrator() As Boolean
        Using identity = WindowsIdentity.GetCurrent()
            Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
        End Using
    End Function

    Private Sub ShowError(message As String)
        ' The form's own Text serves as the dialog caption, as in the other message boxes.
        MessageBox.Show(message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
