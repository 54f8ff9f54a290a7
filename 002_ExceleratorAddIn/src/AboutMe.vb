''' <summary>
''' The About dialog: the add-in's description and its licence key.
''' </summary>
Public Class AboutMe
    Inherits Form

    Public Sub New(key As String)
        Text = "About " & My.Application.Info.Title
        Width = 480
        Height = 220
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        ' An empty key shows as (none). The label is added before the button, so the bottom-docked
        ' button is laid out first and the filled label takes only the space left.
        Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Padding = New Padding(12),
                     .Text = My.Application.Info.Description & vbNewLine & vbNewLine & "Version " & My.Application.Info.Version.ToString() & vbNewLine & vbNewLine &
                             "License Key: " & If(key = "", "(none)", key)})
        Controls.Add(ok)
        ' Enter presses OK, whose DialogResult closes the dialog when it is shown modally.
        AcceptButton = ok
    End Sub
End Class
