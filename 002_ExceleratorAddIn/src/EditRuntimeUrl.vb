Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Edits the runtime URL, user, password and configuration the ADU calculation uses.
''' </summary>
Public Class EditRuntimeUrl
    Inherits Form

    Private ReadOnly _url As New TextBox() With {.Width = 420}
    Private ReadOnly _user As New TextBox() With {.Width = 200}
    Private ReadOnly _password As New TextBox() With {.Width = 200, .UseSystemPasswordChar = True}
    Private ReadOnly _config As New TextBox() With {.Width = 200}

    ''' <summary>
    ''' The four boxes start from the given values. The properties below read the boxes' current
    ''' text, so after OK they give the edited values.
    ''' </summary>
    Public Sub New(win As Excel.Window, url As String, user As String, password As String, config As String)
        Text = "Runtime URL"
        Width = 600
        Height = 240
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        _url.Text = url
        _user.Text = user
        _password.Text = password
        _config.Text = config
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        ' Each pair adds a label and then its box. With two columns, the panel sets them side by
        ' side, one row per setting.
        For Each row In {Tuple.Create("Runtime URL", CType(_url, Control)), Tuple.Create("User", CType(_user, Control)),
                         Tuple.Create("Password", CType(_password, Control)), Tuple.Create("Configuration", CType(_config, Control))}
            grid.Controls.Add(New Label() With {.Text = row.Item1, .AutoSize = True})
            grid.Controls.Add(row.Item2)
        Next
        Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        ' With right-to-left flow, Cancel, added first, sits at the right edge and OK sits to its
        ' left.
        buttons.Controls.AddRange(New Control() {cancel, ok})
        ' The grid is added before the bottom-docked buttons, so the buttons are docked first and
        ' the grid fills what remains.
        Controls.Add(grid)
        Controls.Add(buttons)
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    Public ReadOnly Property RuntimeURL As String
        Get
            Return _url.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property Username As String
        Get
            Return _user.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other values, the password is returned untrimmed, so any leading or trailing
    ''' spaces in it are kept.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return _password.Text
        End Get
    End Property

    Public ReadOnly Property Config As String
        Get
            Return _config.Text.Trim()
        End Get
    End Property
End Class
