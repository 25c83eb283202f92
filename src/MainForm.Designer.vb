Partial Class MainForm
    Inherits Form

    Private ReadOnly statusLabel As New Label()
    Private ReadOnly keyBox As New TextBox()
    Private ReadOnly outputBox As New TextBox()
End Class
