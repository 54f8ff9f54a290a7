' Adds the handlers behind an Excel ribbon tab. A once-a-second timer refreshes the About button
' tip from the stored license key. Some buttons launch helper programs or PDF guides found beside
' the add-in's own assembly, one registers a daily Windows scheduled task that processes the
' active workbook, and others build new worksheets: a ConfigInfo table, downloaded currency rates,
' or average-daily-usage results. The worksheet handlers share one pattern: refuse to run during a
' cell edit, set a wait cursor with screen updating off, work inside Try, and restore both in
' Finally. Shared state is the license key string and the single reusable forms-and-fields window.
Imports System.Data.SqlClient
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel
Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Win32.TaskScheduler

''' <summary>
''' Ribbon code-behind whose handlers run on Excel's UI thread, except the timer handler, which runs
''' on a timer thread.
''' </summary>
Public Class DecisionRibbon

    ''' <summary>
    ''' Shared so that every ribbon click sees the same window; while it holds a form, the button
    ''' reuses that form instead of opening a second one.
    ''' </summary>
    Public Shared CSIForms As ViewCsiFormsAndFields = Nothing
    ''' <summary>
    ''' Polls the license key; created and started in the Load handler with a one-second interval.
    ''' </summary>
    Private WithEvents _keyCheckTimer As Timers.Timer = Nothing
    ''' <summary>
    ''' Last license key read by the timer; stays empty until the first tick, so opening About in
    ''' the first second passes an empty key.
    ''' </summary>
    Dim _key As String = ""

    ''' <summary>
    ''' Loads the string database before anything else, because the currency handler later filters
    ''' StringsDB.Forms and StringsDB.Fields; then starts the key timer and fills in the button
    ''' tooltips.
    ''' </summary>
    Private Sub DecisionRibbon_Load(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load
        StringsDB.Load()
        ' Interval is in milliseconds, so the key is re-read about once a second for as long as
        ' the ribbon lives.
        _keyCheckTimer = New Timers.Timer(1000)
        AddHandler _keyCheckTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf KeyCheckTimer_Elapsed)
        _keyCheckTimer.Enabled = True
        Me.CurrencyRatesButton.SuperTip = "Download current exchange rate information so that it can be subsequently saved into the Currency Rates form in CSI."
        Me.CalculateAduButton.SuperTip = "Calculate the average daily usage for purchased materials that have some historical usage (material transactions) within the last 13 weeks or forecasted demand within the next 4 weeks (MRP or APS)."
        Me.ScheduleExceleratorButton.SuperTip = "Schedule Excelerator to process this DataLoad workbook at regular intervals via the Windows Scheduled Tasks Manager."
        Me.AvailableFormsFieldsButton.SuperTip = "View a list of available CSI Forms and Form Fields to help with designing queries."
        Me.CreateConfigInfoButton.SuperTip = "Create a new ConfigInfo configuration worksheet if one does not exist in this workbook."
        Me.IDOQueryButton.SuperTip = "The IDOQuery Utility reproduces and enhances the functionality found in the Infor .NET IDO Web Service Test Utility."
        Me.RunSimulationButton.SuperTip = "The SyteLEAN Simulator Utility produces an inventory supply analysis on the inventory and supply chain status of your most active purchased items."
        Me.SimulatorDocsButton.SuperTip = "Displays help docs for the SyteLEAN Simulator Utility."
        Me.RunImporterButton.SuperTip = "The Inventory Importer Utility uses miscellaneous receipts to load inventory data into Infor Cloud Suite Industrial."
        Me.ImporterDocsButton.SuperTip = "Displays help docs for the Inventory Importer Utility."
    End Sub

    ''' <summary>
    ''' Each tick re-reads the key, so a key added or removed in the registry shows up in the About
    ''' tooltip within about a second without reloading the add-in.
    ''' </summary>
    Private Sub KeyCheckTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        _key = RegistryHelper.GetLicenseKey()
        If _key <> "" Then
            AboutButton.SuperTip = "License Key: " + _key.Trim() + vbNewLine + vbNewLine + My.Application.Info.Description
        Else
            AboutButton.SuperTip = My.Application.Info.Description
        End If
    End Sub
    ''' <summary>
    ''' Passes the cached key rather than reading the registry again, so the dialog shows whatever
    ''' the latest timer tick stored.
    ''' </summary>
    Private Sub AboutButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AboutButton.Click
        Dim frm As AboutMe = New AboutMe(_key)
        frm.ShowDialog()
    End Sub


    ''' <summary>
    ''' Builds a daily scheduled task that runs an executable with the active workbook's full path
    ''' as its argument, then lets the user review and register it through the task editor dialog.
    ''' </summary>
    Private Sub ScheduleExceleratorButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ScheduleExceleratorButton.Click
        ' An in-progress cell edit blocks Excel's object model, so the handler stops before
        ' touching the workbook.
        If Common.IsEditMode() Then
            MessageBox.Show("End the current cell edit operation then try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Try
            ' The ribbon control's context is the Excel window the click came from; its
            ' Application gives access to the active workbook.
            Dim win As Excel.Window = e.Control.Context
            Using ts As TaskService = New TaskService("", Nothing, Nothing, Nothing, False)
                ' An empty server name connects to the local machine. Existing tasks are counted
                ' by a substring match on their path, so a name with a numeric suffix still counts
                ' toward the total.
                Dim taskCount As Integer = ts.AllTasks.Where(Function(t) t.Path.Contains("Excelerator Daily Process")).Count
                ' Example: one existing task gives a count of 1, bumped to 2, so the new task is
                ' named with suffix " 2"; with no existing task the count stays 0 and no suffix is
                ' added.
                If taskCount > 0 Then
                    taskCount += 1
                End If
                Dim newTaskName = "Excelerator Daily Process"
                If taskCount > 0 Then
                    newTaskName += " " + taskCount.ToString()
                End If
                Dim currentCredentials = Environment.UserDomainName + "\" + Environment.UserName
                Using def As TaskDefinition = ts.NewTask()
                    ' Password logon lets the task run whether or not the user is logged on; the
                    ' password is supplied when the task is registered.
                    def.Principal.LogonType = TaskLogonType.Password
                    ' Describe the task
                    def.RegistrationInfo.Description = "Schedule the Excelerator to automatically process this workbook once daily via Windows Task Scheduler."
                    ' Indicate that the task is enabled
                    def.Settings.Enabled = True
                    ' These settings let the task start on battery and on demand, and without
                    ' waiting for the machine to go idle.
                    def.Settings.DisallowStartIfOnBatteries = False
                    def.Settings.RunOnlyIfIdle = False
                    def.Settings.AllowDemandStart = True
                    ' A zero limit means no execution time limit, and hard termination is
                    ' disallowed, so a long run is not cut off by the scheduler.
                    def.Settings.ExecutionTimeLimit = TimeSpan.Zero
                    def.Settings.AllowHardTerminate = False

                    ' Create an action that will launch the app whenever the trigger fires
                    Using exec As ExecAction = New ExecAction()
                        exec.Path = "Excelerator.exe"
                        ' The task always processes whichever workbook was active when the button
                        ' was clicked. Its full path, quoted, is the only argument.
                        exec.Arguments = """" & win.Application.ActiveWorkbook.FullName & """"
                        ' The working directory is a fixed subfolder of the user's Documents
                        ' folder.
                        exec.WorkingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Excelerator"

                        ' Add the action to the task so that the app will be launched
                        def.Actions.Add(exec)

                        ' Create a daily trigger for the task.
                        Using tt As DailyTrigger = New DailyTrigger()
                            ' One-day interval means the action fires every day at the time of day
                            ' taken from StartBoundary.
                            tt.DaysInterval = 1

                            ' Always make sure the trigger is enabled!
                            '
                            tt.Enabled = True

                            ' Set the start boundary 5 minutes hence, rather than the 15 that would be added if
                            ' we didn't set the start boundary explicitly.
                            '
                            tt.StartBoundary = DateTime.Now.AddMinutes(5)

                            ' Finally, add the trigger to the task.
                            '
                            def.Triggers.Add(tt)

                            ' Let the user review the task and register it in the root folder.
                            '
                            Using dlg As TaskEditDialog = New TaskEditDialog(ts, def, True, True, newTaskName, ts.RootFolder.Path)
                                ' The success note only appears when the user accepts the dialog;
                                ' Cancel leaves nothing registered and shows no message.
                                If dlg.ShowDialog() = DialogResult.OK Then
                                    MessageBox.Show("Task Scheduled!" + vbCrLf + vbCrLf + "NOTE: Excelerator cannot run when this workbook is open!", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                End If
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, from connecting to the scheduler to reading the active workbook, ends
            ' here as a message box.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Opens the forms-and-fields viewer once and then only brings the existing window forward on
    ''' later clicks.
    ''' </summary>
    Private Sub AvailableFormsFieldsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles AvailableFormsFieldsButton.Click
        ' This check runs before the edit-mode check, so an open viewer can be raised even while a
        ' cell is being edited.
        If CSIForms IsNot Nothing Then
            CSIForms.BringToFront()
            CSIForms.Focus()
            Exit Sub
        End If

        If Common.IsEditMode() Then
            MessageBox.Show("End the current cell edit operation then try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim win As Excel.Window = e.Control.Context
        Try
            ' Wait cursor and frozen screen cover the viewer's construction; the Finally block
            ' restores both.
            win.Application.Cursor = Excel.XlMousePointer.xlWait
            win.Application.ScreenUpdating = False

            CSIForms = New ViewCsiFormsAndFields()
            CSIForms.Show()
            ' Exit Sub inside Try still runs the Finally block, so the cursor and screen updating
            ' are restored on success too.
            Exit Sub
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success and on failure, so Excel is never left with a wait cursor or frozen
            ' screen by this handler.
            win.Application.Cursor = Excel.XlMousePointer.xlDefault
            win.Application.ScreenUpdating = True
        End Try
    End Sub


    ''' <summary>
    ''' Creates a ConfigInfo sheet with a title, a sixteen-column header row, a styled Excel table
    ''' and a drop-down for the action column; refuses if the sheet already exists.
    ''' </summary>
    Private Sub CreateConfigInfoButton_Click(sender As Object, e As RibbonControlEventArgs) Handles CreateConfigInfoButton.Click
        If Common.IsEditMode() Then
            MessageBox.Show("End the current cell edit operation then try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim win As Excel.Window = e.Control.Context
        Try
            win.Application.Cursor = Excel.XlMousePointer.xlWait
            win.Application.ScreenUpdating = False

            Dim newSheet As Excel.Worksheet = Nothing
            ' Looking up a missing sheet by name throws, so the exception is swallowed and
            ' newSheet stays Nothing to mean the sheet is absent.
            Try
                newSheet = win.Application.ActiveWorkbook.Worksheets("ConfigInfo")
            Catch ex As System.Exception
                'Do nothing.
            End Try
            ' Throwing here sends the duplicate case to the outer Catch, which shows the message;
            ' no sheet is added.
            If newSheet IsNot Nothing Then
                Throw New Exception("ConfigInfo worksheet already exists.")
            End If
            ' Add with no arguments inserts the new sheet before the active sheet.
            newSheet = win.Application.ActiveWorkbook.Worksheets.Add()
            newSheet.Name = "ConfigInfo"
            newSheet.Activate()

            ' Row 1 holds the title and row 2 is left blank; the headers go in row 3 so the table
            ' starts there.
            newSheet.Cells(1, 1).Value2 = "GALTAVEX Excelerator Data Toolset"
            newSheet.Cells(1, 1).Font.Bold = True
            newSheet.Cells(1, 1).Font.Size = 18

            ' These sixteen headers, in this order, become the column names of the Configuration
            ' table built below.
            newSheet.Cells(3, 1).Value2 = "Active"
            newSheet.Cells(3, 2).Value2 = "Sheet Name"
            newSheet.Cells(3, 3).Value2 = "Action Dropdown"
            newSheet.Cells(3, 4).Value2 = "IDO"
            newSheet.Cells(3, 5).Value2 = "SyteLine Web ServiceURL"
            newSheet.Cells(3, 6).Value2 = "Config"
            newSheet.Cells(3, 7).Value2 = "User"
            newSheet.Cells(3, 8).Value2 = "Password"
            newSheet.Cells(3, 9).Value2 = "RecordCap"
            newSheet.Cells(3, 10).Value2 = "StartRow"
            newSheet.Cells(3, 11).Value2 = "EndRow"
            newSheet.Cells(3, 12).Value2 = "Filter"
            newSheet.Cells(3, 13).Value2 = "NoValidate"
            newSheet.Cells(3, 14).Value2 = "Secondary Table Props"
            newSheet.Cells(3, 15).Value2 = "Derived Props"
            newSheet.Cells(3, 16).Value2 = "Key Props"

            ' Header text is turned to read upward, which lets the narrow 7-wide columns still
            ' show long names.
            newSheet.Cells(3, 1).EntireRow.Orientation = XlOrientation.xlUpward
            newSheet.Cells(3, 1).EntireRow.Font.Bold = True
            newSheet.Cells(3, 1).EntireRow.Cells.HorizontalAlignment = Excel.Constants.xlLeft
            newSheet.Cells(3, 1).ColumnWidth = 7
            newSheet.Cells(3, 2).ColumnWidth = 25
            newSheet.Cells(3, 3).ColumnWidth = 15
            newSheet.Cells(3, 4).ColumnWidth = 25
            newSheet.Cells(3, 5).ColumnWidth = 100
            newSheet.Cells(3, 6).ColumnWidth = 30
            newSheet.Cells(3, 7).ColumnWidth = 25
            newSheet.Cells(3, 8).ColumnWidth = 25
            newSheet.Cells(3, 9).ColumnWidth = 7
            newSheet.Cells(3, 10).ColumnWidth = 7
            newSheet.Cells(3, 11).ColumnWidth = 7
            newSheet.Cells(3, 12).ColumnWidth = 30
            newSheet.Cells(3, 13).ColumnWidth = 7
            newSheet.Cells(3, 14).ColumnWidth = 7
            newSheet.Cells(3, 15).ColumnWidth = 7
            newSheet.Cells(3, 16).ColumnWidth = 30

            ' Rows 3 to 14 across 16 columns: the header row plus eleven empty data rows, each
            ' with one cell per header.
            Dim dataRange = newSheet.Range(newSheet.Cells(3, 1), newSheet.Cells(14, 16))
            newSheet.ListObjects.AddEx(Excel.XlListObjectSourceType.xlSrcRange, dataRange, System.Type.Missing, XlYesNoGuess.xlYes, System.Type.Missing, System.Type.Missing).Name = "Configuration"
            newSheet.ListObjects("Configuration").TableStyle = "TableStyleLight1"

            ' The list applies only to the Action Dropdown column, data rows 4 to 14, matching the
            ' table body; each cell accepts one of the five comma-separated choices.
            newSheet.Range(newSheet.Cells(4, 3), newSheet.Cells(14, 3)).Validation.Add(Excel.XlDVType.xlValidateList, System.Type.Missing, System.Type.Missing, "SELECT,INSERT,UPDATE,Method,FILTERSELECT")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            win.Application.Cursor = Excel.XlMousePointer.xlDefault
            win.Application.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' Launches a helper executable from the folder the add-in assembly was loaded from; if the
    ''' file is not there the click does nothing.
    ''' </summary>
    Private Sub IDOQueryButton_Click(sender As Object, e As RibbonControlEventArgs) Handles IDOQueryButton.Click
        ' CodeBase is a file URI, so it must be converted back to a local path before it can be
        ' combined with a file name.
        Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As UriBuilder = New UriBuilder(dllPath)
        ' UnescapeDataString turns escaped characters back into plain ones, so a folder shown as
        ' My%20Tools in the URI is used as My Tools on disk.
        Dim exePath As String = System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path)) & "\IDOQuery.exe"
        ' A missing file is ignored silently, with no message to the user.
        If System.IO.File.Exists(exePath) Then
            Process.Start(exePath)
        End If
    End Sub
    ''' <summary>
    ''' Same path-building steps as the query launcher, but starts the simulator executable.
    ''' </summary>
    Private Sub RunSimulationButton_Click(sender As Object, e As RibbonControlEventArgs) Handles RunSimulationButton.Click
        Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As UriBuilder = New UriBuilder(dllPath)
        Dim exePath As String = System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path)) & "\SyteLeanSimulator.exe"
        If System.IO.File.Exists(exePath) Then
            Process.Start(exePath)
        End If
    End Sub
    ''' <summary>
    ''' Opening a PDF path through Process.Start hands the file to whatever program Windows
    ''' associates with PDFs.
    ''' </summary>
    Private Sub SimulatorDocsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles SimulatorDocsButton.Click
        Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As UriBuilder = New UriBuilder(dllPath)
        Dim pdfPath As String = System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path)) & "\SyteLEANSimulator.pdf"
        If System.IO.File.Exists(pdfPath) Then
            Process.Start(pdfPath)
        End If
    End Sub

    ''' <summary>
    ''' Opens the importer user guide the same way, from the add-in's own folder.
    ''' </summary>
    Private Sub ImporterDocsButton_Click(sender As Object, e As RibbonControlEventArgs) Handles ImporterDocsButton.Click
        Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As UriBuilder = New UriBuilder(dllPath)
        Dim pdfPath As String = System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path)) & "\GALTAVEX_Inventory_Importer_User_Guide.pdf"
        If System.IO.File.Exists(pdfPath) Then
            Process.Start(pdfPath)
        End If
    End Sub
    ''' <summary>
    ''' Starts the importer executable beside the add-in, doing nothing when it is absent.
    ''' </summary>
    Private Sub RunImporterButton_Click(sender As Object, e As RibbonControlEventArgs) Handles RunImporterButton.Click
        Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim builder As UriBuilder = New UriBuilder(dllPath)
        Dim exePath As String = System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(builder.Path)) & "\InventoryImporter.exe"
        If System.IO.File.Exists(exePath) Then
            Process.Start(exePath)
        End If
    End Sub
    ''' <summary>
    ''' Downloads currency rates asynchronously, then writes them into a new sheet with a six-column
    ''' header taken from the field definitions for the SLCurrates collection.
    ''' </summary>
    Private Async Sub CurrencyRatesButton_Click(sender As Object, e As RibbonControlEventArgs) Handles CurrencyRatesButton.Click

        If Common.IsEditMode() Then
            MessageBox.Show("End the current cell edit operation then try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim win As Excel.Window = e.Control.Context
        Try
            win.Application.Cursor = Excel.XlMousePointer.xlWait
            win.Application.ScreenUpdating = False

            Dim dataTable As DataTable = Nothing
            Try
                ' Awaiting here returns control to Excel during the download while the wait cursor
                ' stays up; an empty result is treated as a failure.
                dataTable = Await SkyApiFunctions.GetCurrencyRates("", "")
                If dataTable.Rows.Count = 0 Then
                    Throw New Exception("Could Not retrieve currency rates.")
                End If
            Catch ex As Exception
                ' Rethrowing passes download failures, including the empty-result case, to the
                ' outer Catch, which shows the bare message.
                Throw ex
            End Try
            Try
                Dim newSheet As Excel.Worksheet = Nothing
                Dim configSheet As Excel.Worksheet = Nothing
                Try
                    configSheet = win.Application.ActiveWorkbook.Worksheets("ConfigInfo")
                Catch ex As Exception
                    'Do nothing.
                End Try
                ' When ConfigInfo exists the new sheet is placed right after it; otherwise Excel's
                ' default placement before the active sheet is used.
                If configSheet IsNot Nothing Then
                    newSheet = win.Application.ActiveWorkbook.Worksheets.Add(, configSheet)
                Else
                    newSheet = win.Application.ActiveWorkbook.Worksheets.Add()
                End If
                ' The final sheet name comes from Common.GetUniqueSheetName with the base
                ' CurrencyRates.
                newSheet.Name = Common.GetUniqueSheetName(win, "CurrencyRates", 0)
                newSheet.Activate()

                ' A missing or unnamed form definition is replaced by a fresh one carrying only
                ' the collection name.
                Dim form As FormDef = StringsDB.Forms.Where(Function(f) f.Collection = "SLCurrates").FirstOrDefault()
                If form Is Nothing OrElse form.Name = "" Then
                    form = New FormDef
                    form.Collection = "SLCurrates"
                End If
                ' All field definitions for the collection; the loop below keeps only the six
                ' wanted names, in a fixed order.
                Dim fields As List(Of FieldDef) = StringsDB.Fields.Where(Function(f) f.Collection = "SLCurrates").ToList()

                ' Order matters: header column n is labelled with name n and formatted from the
                ' data table's column n, so these names are expected to follow the table's column
                ' order.
                Dim keyFields = {"FromCurrCode", "ToCurrCode", "BuyRate", "SellRate", "EffDate", "UserCode"}
                Dim filteredFields As New List(Of FieldDef)
                For Each k In keyFields
                    Dim keyField = fields.Where(Function(f) f.Name = k).FirstOrDefault()
                    If keyField Is Nothing OrElse keyField.Name = "" Then
                        keyField = New FieldDef
                        keyField.Name = k
                    End If
                    filteredFields.Add(keyField)
                Next

                ' Header labels come from the field names, while each column's number format is
                ' chosen from the matching data table column's type.
                For colIndex As Integer = 0 To filteredFields.Count - 1
                    Dim newCell As Excel.Range = newSheet.Cells(1, colIndex + 1)
                    newCell.Value2 = filteredFields(colIndex).Name
                    newCell.Font.Bold = True

                    ' Example: a DateTime column shows full date and time, a Decimal shows at
                    ' least two decimals and up to seven, and any other type gets the text format.
                    Select Case dataTable.Columns.Item(colIndex).DataType.Name
                        Case "DateTime"
                            newCell.EntireColumn.NumberFormat = "MM/dd/yyyy hh:mm:ss AM/PM"
                        Case "Decimal"
                            newCell.EntireColumn.NumberFormat = "####0.00#####"
                        Case Else
                            newCell.EntireColumn.NumberFormat = "@"
                    End Select
                Next
                ' Values are copied cell by cell starting at row 2, directly under the header row.
                If dataTable.Rows.Count > 0 Then
                    For rowIndex As Integer = 0 To dataTable.Rows.Count - 1
                        For colIndex As Integer = 0 To dataTable.Columns.Count - 1
                            Dim newCell As Excel.Range = newSheet.Cells(rowIndex + 2, colIndex + 1)
                            newCell.Value2 = dataTable.Rows(rowIndex)(colIndex)
                        Next
                    Next
                End If
                newSheet.Columns.AutoFit()

                ' Cursor and screen updating are restored before the success box so the dialog
                ' appears over a normal, refreshed window; Finally restores them again.
                win.Application.Cursor = Excel.XlMousePointer.xlDefault
                win.Application.ScreenUpdating = True

                MessageBox.Show("Currency Rates have been downloaded.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                ' Failures while building the sheet are reported here with a prefix and do not
                ' reach the outer Catch.
                MessageBox.Show("Could not download currency rates: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Catch ex As Exception
            ' Reached for download failures and for anything thrown before the inner Try; the
            ' Finally block then restores screen updating.
            win.Application.Cursor = Excel.XlMousePointer.xlDefault
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            win.Application.Cursor = Excel.XlMousePointer.xlDefault
            win.Application.ScreenUpdating = True
        End Try

    End Sub
    ''' <summary>
    ''' Asks for connection details, runs the ADU calculation asynchronously, and writes its output
    ''' table into a new sheet with typed column formats.
    ''' </summary>
    Private Async Sub CalculateAduButton_Click(sender As Object, e As RibbonControlEventArgs) Handles CalculateAduButton.Click
        If Common.IsEditMode() Then
            MessageBox.Show("End the current cell edit operation then try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim win As Excel.Window = e.Control.Context

        Try
            ' The fetched credentials only prefill the dialog; the calculation uses whatever URL,
            ' user, password and config the user leaves in it.
            Dim credentials As SkyApiFunctions.Credentials = Await SkyApiFunctions.GetDemoUserCredentials()
            Dim urlDialog = New EditRuntimeUrl(win, credentials.ToString(), credentials.Username, credentials.Password, credentials.Config)
            ' Cancel skips all work and goes straight to Exit Sub, still passing through Finally.
            If urlDialog.ShowDialog() = DialogResult.OK Then

                win.Application.Cursor = Excel.XlMousePointer.xlWait
                win.Application.ScreenUpdating = False

                Dim aduCalculator As ADUCalculator = New ADUCalculator()
                ' The cursor and screen changes are made before this await, so Excel stays frozen
                ' with a wait cursor until the calculation returns or throws.
                Dim dataTable As ADUDataSet.OutputDataDataTable = Await aduCalculator.CalculateAsync(urlDialog.RuntimeURL, urlDialog.Username, urlDialog.Password, urlDialog.Config)

                Dim newSheet As Excel.Worksheet = Nothing
                Dim configSheet As Excel.Worksheet = Nothing
                Try
                    configSheet = win.Application.ActiveWorkbook.Worksheets("ConfigInfo")
                Catch ex As Exception
                    'Do nothing.
                End Try
                If configSheet IsNot Nothing Then
                    newSheet = win.Application.ActiveWorkbook.Worksheets.Add(, configSheet)
                Else
                    newSheet = win.Application.ActiveWorkbook.Worksheets.Add()
                End If
                newSheet.Name = Common.GetUniqueSheetName(win, "ADU", 0)
                newSheet.Activate()

                ' Unlike the currency sheet, headers here are the output table's own column names,
                ' so labels and formats always come from the same column.
                For colIndex As Integer = 0 To dataTable.Columns.Count - 1
                    Dim newCell As Excel.Range = newSheet.Cells(1, colIndex + 1)
                    newCell.Value2 = dataTable.Columns(colIndex).ColumnName
                    newCell.Font.Bold = True

                    ' Same format rule as the currency sheet: DateTime and Decimal get date and
                    ' numeric formats, every other type the text format.
                    Select Case dataTable.Columns(colIndex).DataType.Name
                        Case "DateTime"
                            newCell.EntireColumn.NumberFormat = "MM/dd/yyyy hh:mm:ss AM/PM"
                        Case "Decimal"
                            newCell.EntireColumn.NumberFormat = "####0.00#####"
                        Case Else
                            newCell.EntireColumn.NumberFormat = "@"
                    End Select
                Next
                If dataTable.Rows.Count > 0 Then
                    For rowIndex As Integer = 0 To dataTable.Rows.Count - 1
                        For colIndex As Integer = 0 To dataTable.Columns.Count - 1
                            Dim newCell As Excel.Range = newSheet.Cells(rowIndex + 2, colIndex + 1)
                            newCell.Value2 = dataTable.Rows(rowIndex)(colIndex)
                        Next
                    Next
                End If
                newSheet.Columns.AutoFit()

                MessageBox.Show("The ADU calculations have finished successfully.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Leaving from inside Try still runs Finally, which restores the cursor and screen
            ' updating on both the OK and Cancel paths.
            Exit Sub
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Also covers calculation failures, so an exception from the await never leaves Excel
            ' frozen.
            win.Application.Cursor = Excel.XlMousePointer.xlDefault
            win.Application.ScreenUpdating = True
        End Try


    End Sub
End Class
