Imports System.ComponentModel
Imports System.IO
Imports ClosedXML.Excel
Imports SyteLeanSimulator

''' <summary>
''' The simulator, run as the main form runs it: Options, DebugLog, Simulator.Run in a
''' BackgroundWorker, against the stand-in service, exporting into a copy of the shipped workbook
''' in a folder of its own.
''' </summary>
Public Class SimulatorTests
    Implements IDisposable

    ''' <summary>
    ''' Each test class instance gets its own uniquely named temp folder, so exports and logs from
    ''' one test are never read by another.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "sim-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This is kept so that Dispose can put back the process-wide current directory that the
    ''' constructor changes.
    ''' </summary>
    Private ReadOnly _oldFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly _service As IDOService

    Public Sub New()
        Directory.CreateDirectory(_folder)
        ' The shipped workbook is taken from the folder of the assembly that defines Options and
        ' copied here, so every export writes into a fresh copy and the shipped file stays
        ' unchanged.
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Options).Assembly.Location), "PullItemSimulationExport.xlsx"), Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
        ' The tests look for the workbook, the CSV and PullItemSimulation.log in this folder,
        ' which relies on the simulator resolving those file names against the current directory.
        Directory.SetCurrentDirectory(_folder)
        Dim today As Date = Date.Today
        ' SLItems rows follow the column order in NewData, so item A has unit cost 3, days supply
        ' 10, lead time 16 and year-to-date usage 500. Only A and B get SLItemwhses rows (200 and
        ' 5 on hand), while C has a material transaction but no stock row. Item B's demand rows
        ' differ only in RcptRqmt, Q for 40 and R for 99.
        Dim data As DataSet = NewData({New Object() {"A", "Bolt", "M", "P", 3D, 10D, 16, 1, 1D, 1D, "PLN", "FAST", 500D},
                                       New Object() {"B", "Gear", "M", "P", 2D, 0D, 4, 1, 1D, 1D, "PLN", "DRIVE", 100D},
                                       New Object() {"C", "Washer", "M", "P", 0.5D, 0D, 4, 1, 1D, 1D, "PLN", "FAST", 900D}},
                                      {New Object() {"A", "MAIN", 200D, 0D, 0D, 0D}, New Object() {"B", "MAIN", 5D, 0D, 0D, 0D}},
                                      {New Object() {1, "A", "MAIN", today.AddDays(-14), "I", "J", "STOCK", -130D},
                                       New Object() {2, "A", "MAIN", today.AddDays(-20), "R", "P", "STOCK", 500D},
                                       New Object() {3, "C", "MAIN", today.AddDays(-14), "I", "J", "STOCK", -5D}},
                                      {New Object() {1, "A", "Q", today.AddDays(7), 50D}, New Object() {2, "B", "Q", today.AddDays(10), 40D}, New Object() {3, "B", "R", today.AddDays(10), 99D}})
        ' The service is built from this data and is disposed in Dispose after the directory is
        ' restored.
        _service = New IDOService(data)
        ' These connection settings match the Users row (sa/demo) and the Configurations row
        ' (DEMO), and point the simulator at the service's host.
        Dim options As New Options() With {.IdoServerName = _service.Host, .IdoServerConfig = "", .IdoUsername = "sa", .IdoPassword = "demo", .IdoConfig = "DEMO",
                                           .SimServiceLevel = "95%", .ItemCount = RecordCountEnum.All, .RunCount = 0, .LicenseKey = ""}
    End Sub

    ''' <summary>
    ''' The service's data: user sa, configuration DEMO, warehouse MAIN and the items, stock, material
    ''' transactions and planned demand given.
    ''' </summary>
    Private Shared Function NewData(items()() As Object, stock()() As Object, trans()() As Object, plans()() As Object) As DataSet
        ' Row values must follow each column list in order. A column carries its type after a
        ' colon, and the others are given as text.
        Dim data As New DataSet()
        IDOService.AddTable(data, "Users", "UserName,Password", 1, {"sa", "demo"})
        IDOService.AddTable(data, "Configurations", "Name", 1, {"DEMO"})
        IDOService.AddTable(data, "SLInvParms", "ParmKey:Int32,DefWhse", 1, {0, "MAIN"})
        IDOService.AddTable(data, "SLItems", "Item,Description,MatlType,PMTCode,UnitCost:Decimal,DaysSupply:Decimal,LeadTime:Int32,LowLevel:Int32,OrderMin:Decimal,OrderMult:Decimal,PlanCode,ProductCode,QtyUsedYtd:Decimal", 1, items)
        IDOService.AddTable(data, "SLItemwhses", "Item,Whse,QtyOnHand:Decimal,QtyOrdered:Decimal,QtyTrans:Decimal,QtyWip:Decimal", 2, stock)
        ' The purchase order table gets columns but no rows, so runs see no open purchase orders.
        IDOService.AddTable(data, "SLPoitems", "PoNum,Item,Whse,Stat,RefType,QtyOrdered:Decimal", 1)
        IDOService.AddTable(data, "SLMatltrans", "TransNum:Int32,Item,Whse,TransDate:DateTime,TransType,RefType,Loc,Qty:Decimal", 1, trans)
        IDOService.AddTable(data, "SLPlanningDetails", "PlanId:Int32,Item,RcptRqmt,DueDate:DateTime,QtyReq:Decimal", 1, plans)
        Return data
    End Function

    ''' <summary>
    ''' The directory is restored first so the next test does not start inside this test's folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(_oldFolder)
        _service.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the simulator the way the main form does and returns its log. The ProgressChanged
    ''' handler calls Cancel when the reported percentage equals cancelAt, so the default of -1
    ''' cancels only if -1 is ever reported.
    ''' </summary>
    Private Function Run(options As Options, Optional cancelAt As Integer = -1) As DebugLog
        Dim log As New DebugLog()
        Dim simulator As New Simulator(options, log)
        Dim worker As New BackgroundWorker() With {.WorkerReportsProgress = True}
        Dim progress As New List(Of Integer)
        AddHandler worker.ProgressChanged, Sub(s, e)
                                               progress.Add(e.ProgressPercentage)
                                               If e.ProgressPercentage = cancelAt Then simulator.Cancel()
                                           End Sub
        Dim failure As Exception = Nothing
        Dim done As New Threading.ManualResetEventSlim()
        ' BackgroundWorker catches an exception thrown in DoWork and hands it to
        ' RunWorkerCompleted as e.Error, instead of letting it escape.
        AddHandler worker.DoWork, Sub(s, e) simulator.Run(worker)
        AddHandler worker.RunWorkerCompleted, Sub(s, e)
                                                  failure = e.Error
                                                  done.Set()
                                              End Sub
        ' The completed handler records the failure before setting done, so once the pump sees
        ' done set, failure already holds its final value.
        worker.RunWorkerAsync()
        ' The worker reports to the thread that started it, as to the main form's, so that thread
        ' pumps its messages while it waits.
        Assert.True(AddInHost.Pump(Function() done.IsSet, 60))
        ' Rethrowing on the test thread lets the tests assert on a simulator error as if Run had
        ' thrown it directly.
        If failure IsNot Nothing Then Throw failure
        Return log
    End Function

    <Fact>
    Public Sub RunExportsItemsAndTotalsToTheWorkbook()
        Dim log As DebugLog = Run(New Options())

        Using book As New XLWorkbook(Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
            Dim data As IXLWorksheet = book.Worksheet("Data")
            ' The header row is skipped and rows are keyed by the item in column 1. ToDictionary
            ' would throw if an item were exported twice.
            Dim rows = data.RowsUsed().Skip(1).ToDictionary(Function(r) r.Cell(1).GetString())
            ' Item C is expected to be missing from the export even though it has a transaction.
            Assert.Equal(New String() {"A", "B"}, rows.Keys.OrderBy(Function(k) k).ToArray())
            ' Columns are found by header text, so the assertions do not depend on column order.
            ' First throws if a header is missing.
            Dim column = Function(name As String) data.Row(1).CellsUsed().First(Function(c) c.GetString() = name).Address.ColumnNumber
            Dim a As IXLRow = rows("A")
            Assert.Equal(2.3, a.Cell(column("ADU")).GetDouble())
            Assert.Equal(15.88, a.Cell(column("Std_Dev")).GetDouble())
            Assert.Equal(104.15, a.Cell(column("Safety_Stock")).GetDouble())
            Assert.Equal(163.95, a.Cell(column("Max_Supply")).GetDouble())
            Assert.Equal("Excess", a.Cell(column("Buffer_Status")).GetString())
            Assert.Equal("Excess", a.Cell(column("On_Hand_Status")).GetString())
            Assert.Equal(108.16, a.Cell(column("Excess_Inventory")).GetDouble())
            Dim b As IXLRow = rows("B")
            Assert.Equal(2, b.Cell(column("ADU")).GetDouble())
            Assert.Equal(3.28, b.Cell(column("Safety_Stock")).GetDouble())
            Assert.Equal("Critical", b.Cell(column("Buffer_Status")).GetString())
            Assert.Equal("Expedite", b.Cell(column("On_Hand_Status")).GetString())
            Assert.Equal(6.28, b.Cell(column("Buffer_Action_Qty")).GetDouble())
            ' Totals cells are read as text by row and column.
            Dim totals As IXLWorksheet = book.Worksheet("Totals")
            Assert.Equal("1", totals.Cell(2, 2).GetString())
            Assert.Equal("1", totals.Cell(3, 2).GetString())
            Assert.Equal("1", totals.Cell(3, 5).GetString())
            ' This total equals item A's Excess_Inventory of 108.16 asserted above.
            Assert.Equal("108.16", totals.Cell(2, 8).GetString())
        End Using
        ' The history ADU written to the log is 2, while the exported ADU for A is 2.3.
        Assert.Contains(".   History ADU: 2", log.Lines)
        Assert.True(File.ReadAllText(Path.Combine(_folder, "PullItemSimulation.log")).Contains("Buffer Data processing complete."))
    End Sub
    <Fact>
    Public Sub MissingWorkbookExportsCsvInstead()
        ' Without the workbook the run is expected to fall back to a CSV export.
        File.Delete(Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
        ' The count is taken before the run so the assertion after it shows the fallback leaves
        ' the count unchanged.
        Dim running As Integer = Microsoft.Office.Interop.Excel.Application.Running

        Run(New Options())

        Assert.Equal(running, Microsoft.Office.Interop.Excel.Application.Running)

        Dim lines() As String = File.ReadAllLines(Path.Combine(_folder, "PullItemSimulationExport.csv"))
        Assert.StartsWith("""Pull_Item"",""Description"",""ADU"",", lines(0))
        ' There are three lines: the header, then A and B. Values are written with two decimals,
        ' so A's ADU of 2.3 appears as 2.30.
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("""A"",""Bolt"",2.30,15.88,", lines(1))
    End Sub

    <Fact>
    Public Sub CanceledRunStopsWithoutExporting()
        Dim log As New DebugLog()
        ' Cancel is called before Run, and Run is called directly on the test thread with a worker
        ' that never starts.
        Dim simulator As New Simulator(New Options(), log)
        simulator.Cancel()

        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() simulator.Run(New BackgroundWorker() With {.WorkerReportsProgress = True}))

        Assert.Equal("Simulation was canceled.", ex.Message)
        ' A fresh Options instance is read, so the run count it holds must still be 0 after the
        ' canceled run.
        Assert.Equal(0, New Options().RunCount)
        Using book As New XLWorkbook(Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
            ' Only the header row remains, which shows that nothing was exported.
            Assert.Equal(1, book.Worksheet("Data").RowsUsed().Count())
        End Using
    End Sub

    <Fact>
    Public Sub TrialEndsAfterTheTenthRun()
        ' Starting one short of TrialRuns makes this run the last one allowed.
        Dim options As New Options() With {.RunCount = Options.TrialRuns - 1}
        Run(options)
        Assert.True(options.IsApplicationActive)
        ' A new instance is expected to read the count back as TrialRuns.
        Assert.Equal(Options.TrialRuns, New Options().RunCount)

        ' With this key the assertions expect IsKeyValid to be false and the application to be
        ' inactive.
        options = New Options() With {.LicenseSite = "Site", .LicenseDatabase = "DB", .LicenseExpDate = Date.Today.AddYears(1).ToString("yyyy-MM-dd"),
                                      .LicenseKey = Convert.ToBase64String(New Byte(255) {})}
        Dim log As DebugLog = Run(options)

        Assert.False(options.IsKeyValid)
        Assert.False(options.IsApplicationActive)
        ' An empty log shows the run did no simulation work at all.
        Assert.Empty(log.Lines)
    End Sub

    <Fact>
    Public Sub UnknownServiceLevelStopsTheRunBeforeExport()
        ' The assertion only requires "key" somewhere in the message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() Run(New Options() With {.SimServiceLevel = "42%"}))

        Assert.Contains("key", ex.Message)
        Using book As New XLWorkbook(Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
            Assert.Equal(1, book.Worksheet("Data").RowsUsed().Count())
        End Using
    End Sub

    <Fact>
    Public Sub WeeklyHistoryAndDemandLandInTheirWeeksAcrossTheYearEnd()
        ' Usage in each of the last 12 weeks and demand in each of the next 3, mid-week; in
        ' December and in the first weeks of a year some of these weeks lie in another year.
        Dim midWeek As Date = Date.Today.AddDays(3 - (7 + Date.Today.DayOfWeek - Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek) Mod 7)
        ' midWeek is the fourth day of the current week. With Sunday as the first day and a Friday
        ' today, (7 + 5 - 0) Mod 7 is 5 and 3 - 5 is -2, which gives Wednesday. Transaction k lies
        ' k weeks back with quantity -k, and demand k lies k weeks ahead with 10k.
        Dim data As DataSet = NewData({New Object() {"D", "Nut", "M", "P", 3D, 10D, 16, 1, 1D, 1D, "PLN", "FAST", 500D}}, {New Object() {"D", "MAIN", 50D, 0D, 0D, 0D}},
                                      Enumerable.Range(1, 12).Select(Function(k) New Object() {k, "D", "MAIN", midWeek.AddDays(-7 * k), "I", "J", "STOCK", -k * 1D}).ToArray(),
                                      Enumerable.Range(1, 3).Select(Function(k) New Object() {k, "D", "Q", midWeek.AddDays(7 * k), 10D * k}).ToArray())
        ' This service replaces the constructor's for this run only, and its host is passed in
        ' through IdoServerName.
        Using service As New IDOService(data)
            Run(New Options() With {.IdoServerName = service.Host})
        End Using

        Using book As New XLWorkbook(Path.Combine(_folder, "PullItemSimulationExport.xlsx"))
            Dim sheet As IXLWorksheet = book.Worksheet("Data")
            Dim value = Function(name As String) sheet.Cell(2, sheet.Row(1).CellsUsed().First(Function(c) c.GetString() = name).Address.ColumnNumber).GetDouble()
            ' History k is expected to hold the usage from k weeks back, so History1 through
            ' History12 read 1 through 12.
            Assert.Equal(Enumerable.Range(1, 12).Select(Function(k) CDbl(k)).ToArray(), Enumerable.Range(1, 12).Select(Function(k) value("History" & k)).ToArray())
            ' Future4 is 0 because demand was given for only three weeks ahead.
            Assert.Equal({10.0, 20.0, 30.0, 0.0}, Enumerable.Range(1, 4).Select(Function(k) value("Future" & k)).ToArray())
        End Using
    End Sub
End Class
