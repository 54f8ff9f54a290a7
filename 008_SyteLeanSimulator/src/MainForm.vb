Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' The program's window: edits the settings, runs the simulation in a BackgroundWorker with its
''' progress, cancels it, and shows the run's log and error.
''' </summary>
Public Class MainForm
    Inherits Form

    Private ReadOnly _options As New Options()
    ''' <summary>
    ''' Maps each Options property name to its input control. RunClicked writes values back by this
    ''' name, so every key must be a settable property of Options.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, Control)
    Private ReadOnly _progress As New ProgressBar() With {.Dock = DockStyle.Bottom}
    Private ReadOnly _logBox As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}
    Private ReadOnly _runButton As New Button() With {.Text = "Run Simulation", .AutoSize = True}
    Private ReadOnly _cancelButton As New Button() With {.Text = "Cancel", .AutoSize = True, .Enabled = False}
    ''' <summary>
    ''' WithEvents lets the Handles clauses below wire DoWork, ProgressChanged and
    ''' RunWorkerCompleted. Progress reporting is on so the worker handed to the simulator can raise
    ''' ProgressChanged, and cancelling goes through the simulator, not the worker.
    ''' </summary>
    Private WithEvents _worker As New BackgroundWorker() With {.WorkerReportsProgress = True}
    Private _simulator As Simulator
    Private _log As DebugLog

    Public Sub New()
        Text = "SyteLEAN Simulator"
        Width = 760
        Height = 600
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 4}
        AddField(grid, "IdoServerName", "IDO server (host:port)", New TextBox() With {.Text = _options.IdoServerName})
        AddField(grid, "IdoServerConfig", "Configuration group", New TextBox() With {.Text = _options.IdoServerConfig})
        AddField(grid, "IsIdoServerHTTPS", "HTTPS", New CheckBox() With {.Checked = _options.IsIdoServerHTTPS})
        AddField(grid, "IdoConfig", "Configuration", New TextBox() With {.Text = _options.IdoConfig})
        AddField(grid, "IdoUsername", "User", New TextBox() With {.Text = _options.IdoUsername})
        AddField(grid, "IdoPassword", "Password", New TextBox() With {.Text = _options.IdoPassword, .UseSystemPasswordChar = True})
        ' Lists every RecordCountEnum value. The saved selection is applied in the Load handler
        ' below, when the form is being shown.
        Dim itemCount As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .DataSource = [Enum].GetValues(GetType(RecordCountEnum))}
        AddField(grid, "ItemCount", "Items", itemCount)
        ' An editable combo box: a value typed outside the list is kept, because RunClicked saves
        ' the control's Text.
        Dim serviceLevel As New ComboBox() With {.Text = _options.SimServiceLevel}
        serviceLevel.Items.AddRange(New Object() {"80%", "85%", "90%", "95%", "97%", "98%", "99%", "99.5%", "99.9%"})
        AddField(grid, "SimServiceLevel", "Service level", serviceLevel)
        AddField(grid, "LicenseSite", "Licence site", New TextBox() With {.Text = _options.LicenseSite})
        AddField(grid, "LicenseDatabase", "Licence database", New TextBox() With {.Text = _options.LicenseDatabase})
        AddField(grid, "LicenseExpDate", "Licence expires (yyyy-MM-dd)", New TextBox() With {.Text = _options.LicenseExpDate})
        AddField(grid, "LicenseKey", "Licence key", New TextBox() With {.Text = _options.LicenseKey})
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True}
        buttons.Controls.AddRange(New Control() {_runButton, _cancelButton})
        ' Docked controls are laid out from the last added to the first. The progress bar takes
        ' the bottom, the grid takes the top with the buttons below it, and the log box fills what
        ' is left.
        Controls.Add(_logBox)
        Controls.Add(buttons)
        Controls.Add(grid)
        Controls.Add(_progress)
        AddHandler Load, Sub() itemCount.SelectedItem = _options.ItemCount
        AddHandler _runButton.Click, AddressOf RunClicked
        ' Does nothing before the first run, when no simulator exists yet.
        AddHandler _cancelButton.Click, Sub() If _simulator IsNot Nothing Then _simulator.Cancel()
    End Sub

    Private Sub AddField(grid As TableLayoutPanel, name As String, label As String, field As Control)
        field.Width = 200
        grid.Controls.Add(New Label() With {.Text = label, .AutoSize = True, .Anchor = AnchorStyles.Left})
        grid.Controls.Add(field)
        _fields(name) = field
    End Sub

    ''' <summary>
    ''' The check box and the enum combo box are copied by their types. For every other control, its
    ''' trimmed Text is set on the Options property of the same name through late binding.
    ''' </summary>
    Private Sub RunClicked(sender As Object, e As EventArgs)
        For Each field In _fields
            Select Case field.Key
                Case "IsIdoServerHTTPS" : _options.IsIdoServerHTTPS = CType(field.Value, CheckBox).Checked
                Case "ItemCount" : _options.ItemCount = CType(CType(field.Value, ComboBox).SelectedItem, RecordCountEnum)
                Case Else : CallByName(_options, field.Key, CallType.Set, field.Value.Text.Trim())
            End Select
        Next
        ' Settings are saved before the run starts, so they persist even if the run fails or is
        ' cancelled.
        _options.Save()
        _log = New DebugLog()
        ' Each run gets a fresh log and simulator, and the log box is cleared so only this run's
        ' lines show.
        _simulator = New Simulator(_options, _log)
        _logBox.Clear()
        _runButton.Enabled = False
        _cancelButton.Enabled = True
        ' Run stays disabled until completion, since RunWorkerAsync throws while the worker is
        ' busy.
        _worker.RunWorkerAsync()
    End Sub

    Private Sub Worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles _worker.DoWork
        ' Runs on a pool thread. An exception from Run arrives as e.Error in RunWorkerCompleted.
        _simulator.Run(_worker)
    End Sub

    Private Sub Worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles _worker.ProgressChanged
        ' Clamped because a ProgressBar with its default 0–100 range throws on values outside it;
        ' a report of 130, for example, shows as 100.
        _progress.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
        ' Lines is a snapshot taken under the log's lock, so reading it here while the worker adds
        ' lines gives a whole array.
        _logBox.Lines = _log.Lines
    End Sub

    Private Sub Worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
        ' A copy, so the status line is shown without being added to the log or its file.
        Dim lines As New List(Of String)(_log.Lines)
        ' An error takes precedence. The trial message appears only when there was no error and
        ' Options reports the copy inactive; with TrialRuns at 10, it names 10 runs.
        If e.Error IsNot Nothing Then
            lines.Add("Error: " & e.Error.Message)
        ElseIf Not _options.IsApplicationActive Then
            lines.Add("This copy's trial of " & Options.TrialRuns & " runs has ended; a valid licence key is needed to run the simulation.")
        Else
            lines.Add("Simulation complete.")
        End If
        _logBox.Lines = lines.ToArray()
        _runButton.Enabled = True
        _cancelButton.Enabled = False
    End Sub
End Class
