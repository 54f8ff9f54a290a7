Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CurrencyApi
Imports ExceleratorAddIn
Imports Microsoft.Win32.TaskScheduler
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The ribbon's jobs that reach a service: Currency Rates (the currency API stand-in), Calculate
''' ADU (the IDO request service stand-in, whose URL the currency API hands out), the Forms &amp;
''' Fields window and Schedule Excelerator (the Task Scheduler stand-in).
''' </summary>
Public Class RibbonServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Each test builds its own host, IDO service, rates table and task folder, and Dispose tears
    ''' them down.
    ''' </summary>
    Private ReadOnly _host As New AddInHost()
    Private ReadOnly _ido As IDOService
    ''' <summary>
    ''' The rates come from the XML shipped beside the currency API assembly and are kept so a test
    ''' can restart the API with a copy.
    ''' </summary>
    Private ReadOnly _rates As DataTable = CurrencyApiService.LoadRates(Path.Combine(Path.GetDirectoryName(GetType(CurrencyApiService).Assembly.Location), "CurrencyRates.xml"))
    Private _currencyApi As CurrencyApiService
    Private ReadOnly _taskFolder As String = Path.Combine(Path.GetTempPath(), "tasks-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Dates are offsets from today, so the rows land on the same side of the ADU date windows
        ' whenever the test runs.
        Dim today As Date = Date.Today
        Dim data As New DataSet()
        IDOService.AddTable(data, "Users", "UserName,Password", 1, {"sa", "demo"})
        IDOService.AddTable(data, "Configurations", "Name", 1, {"DEMO"})
        IDOService.AddTable(data, "SLInvParms", "ParmKey:Int32,DefWhse", 1, {0, "MAIN"})
        IDOService.AddTable(data, "SLItems", "Item,Description,MatlType,PMTCode", 1,
                            {"A", "Bolt", "M", "P"}, {"B", "Gear", "M", "P"}, {"C", "Frame", "M", "M"}, {"D", "Nut", "M", "P"})
        ' The expected ADU sheet shows which rows count: item A's issue 14 days back (-130) counts
        ' as history, its receipt R does not, item D's issue 200 days back gives no row, and item
        ' C, whose PMTCode is M, gets no row.
        IDOService.AddTable(data, "SLMatltrans", "TransNum:Int32,Item,Whse,TransDate:DateTime,TransType,RefType,Loc,Qty:Decimal", 1,
                            {1, "A", "MAIN", today.AddDays(-14), "I", "J", "STOCK", -130D}, {2, "A", "MAIN", today.AddDays(-3), "R", "P", "STOCK", 20D},
                            {3, "C", "MAIN", today.AddDays(-3), "I", "J", "STOCK", -50D}, {4, "D", "MAIN", today.AddDays(-200), "I", "J", "STOCK", -9D})
        ' Demand 7 and 10 days ahead counts and 500 units 60 days ahead does not; B's R
        ' requirement is left out, so B's demand is 45.
        IDOService.AddTable(data, "SLPlanningDetails", "PlanId:Int32,Item,RcptRqmt,DueDate:DateTime,QtyReq:Decimal", 1,
                            {1, "A", "Q", today.AddDays(7), 40D}, {2, "B", "Q", today.AddDays(10), 45D}, {3, "B", "R", today.AddDays(10), 99D}, {4, "A", "Q", today.AddDays(60), 500D})
        ' The IDO service starts before the currency API because the API is handed its URL.
        _ido = New IDOService(data)
        StartCurrencyApi(_rates)
        TaskService.Folder = _taskFolder
    End Sub

    ''' <summary>
    ''' Binding a listener to port 0 and releasing it yields a free port; the add-in's base URL
    ''' setting is then rewritten so the ribbon calls this instance and not an earlier one.
    ''' </summary>
    Private Sub StartCurrencyApi(rates As DataTable)
        If _currencyApi IsNot Nothing Then _currencyApi.Dispose()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The API hands out the IDO request URL and the user and configuration seeded in the IDO
        ' data, which CalculateAduButton then uses.
        _currencyApi = New CurrencyApiService("http://127.0.0.1:" & port & "/", rates, "http://" & _ido.Host & "/idorequestservice/requestservice.aspx", "sa", "demo", "DEMO")
        _currencyApi.Start()
        ExceleratorAddIn.My.MySettings.Default.SkyApiBaseUrl = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Dispose()
        _currencyApi.Dispose()
        _ido.Dispose()
    End Sub

    <Fact>
    Public Sub CurrencyRatesMakesASheetEachRun()
        _host.Click("CurrencyRatesButton")
        _host.WaitFor(Function() _host.Dialogs.Count = 1)
        _host.Click("CurrencyRatesButton")
        ' The second click waits for the first dialog, so the runs do not overlap; the newer
        ' sheet, CurrencyRates1, comes first in the sheet list.
        _host.WaitFor(Function() _host.Dialogs.Count = 2)

        Assert.Equal({"Success: Currency Rates have been downloaded.", "Success: Currency Rates have been downloaded."}, _host.Dialogs)
        Assert.Equal({"CurrencyRates1", "CurrencyRates", "Sheet1"}, _host.SheetNames())
        Dim sheet As Excel.Worksheet = _host.Book.Worksheets("CurrencyRates")
        Assert.Equal({"FromCurrCode", "ToCurrCode", "BuyRate", "SellRate", "EffDate", "UserCode"}, Enumerable.Range(1, 6).Select(Function(c) CStr(sheet.Cells(1, c).Value2)).ToArray())
        Assert.Equal("GBP", sheet.Cells(3, 1).Value2)
        Assert.Equal(1.2637D, sheet.Cells(3, 4).Value2)
        Assert.Equal("####0.00#####", sheet.Cells(3, 4).NumberFormat)
        ' An empty row 6 shows that nothing is written past the rates in the file.
        Assert.Null(sheet.Cells(6, 1).Value2)
    End Sub

    <Fact>
    Public Sub EmptyRatesAnswerLeavesNoSheet()
        ' DataTable.Clone copies the columns but no rows, so the API answers with no rates.
        StartCurrencyApi(_rates.Clone())

        _host.Click("CurrencyRatesButton")
        _host.WaitFor(Function() _host.Dialogs.Count = 1)

        Assert.Equal({"Error: Could Not retrieve currency rates."}, _host.Dialogs)
        Assert.Equal({"Sheet1"}, _host.SheetNames())
    End Sub

    <Fact>
    Public Sub CalculateAduMakesAnAduSheet()
        _host.Click("CalculateAduButton")
        _host.WaitFor(Function() _host.Dialogs.Count = 2)

        ' The first dialog has no message field, so the host records its form type name; the
        ' default Answer closes it with OK and the run goes on.
        Assert.Equal({"Runtime URL: EditRuntimeUrl", "Success: The ADU calculations have finished successfully."}, _host.Dialogs)
        Dim sheet As Excel.Worksheet = _host.Book.Worksheets("ADU")
        Assert.Equal({"Item", "Description", "HistoryQty", "DemandQty", "ADU"}, Enumerable.Range(1, 5).Select(Function(c) CStr(sheet.Cells(1, c).Value2)).ToArray())
        Assert.Equal({"A", "Bolt", "130", "40", "2"}, Enumerable.Range(1, 5).Select(Function(c) CStr(sheet.Cells(2, c).Value2)).ToArray())
        ' Both ADUs fit (HistoryQty + DemandQty) / 85: A gives 170 / 85 = 2 and B gives 45 / 85 ≈
        ' 0.5294, shown to four decimals.
        Assert.Equal({"B", "Gear", "0", "45", "0.5294"}, Enumerable.Range(1, 5).Select(Function(c) CStr(sheet.Cells(3, c).Value2)).ToArray())
        Assert.Null(sheet.Cells(4, 1).Value2)
    End Sub

    <Fact>
    Public Sub FormsAndFieldsWindowOpensOnceAndAgainAfterClosing()
        _host.Click("AvailableFormsFieldsButton")
        ' CSIForms is a shared field holding the open window: a second click reuses it, and
        ' closing the window sets it back to Nothing.
        Dim first As ViewCsiFormsAndFields = DecisionRibbon.CSIForms
        _host.Click("AvailableFormsFieldsButton")

        Assert.True(first.Visible)
        Assert.Same(first, DecisionRibbon.CSIForms)
        first.Close()
        Assert.Null(DecisionRibbon.CSIForms)
        _host.Click("AvailableFormsFieldsButton")
        Assert.NotSame(first, DecisionRibbon.CSIForms)
        DecisionRibbon.CSIForms.Close()
        Assert.Equal(6, StringsDB.Fields.Where(Function(f) f.Collection = "SLCurrates").Count())
    End Sub

    <Fact>
    Public Sub ScheduleRegistersDailyTasksNumberedAndCancelRegistersNothing()
        ' The workbook is saved first, so the task can take its full path, quoted, as its
        ' argument.
        _host.Book.SaveAs(Path.Combine(_taskFolder & " book", "Load plan.xlsx"))

        _host.Click("ScheduleExceleratorButton")
        _host.Click("ScheduleExceleratorButton")
        ' From here on only the task dialog is cancelled; every other dialog is still answered OK,
        ' so the third click registers nothing.
        _host.Answer = Function(f) If(TypeOf f Is TaskEditDialog, Windows.Forms.DialogResult.Cancel, Windows.Forms.DialogResult.OK)
        _host.Click("ScheduleExceleratorButton")

        ' The second task takes the base name with " 2" after it, and the cancelled run adds no
        ' file.
        Assert.Equal({"Excelerator Daily Process", "Excelerator Daily Process 2"}, Directory.GetFiles(_taskFolder).Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray())
        Dim task As XElement = XElement.Load(Path.Combine(_taskFolder, "Excelerator Daily Process.xml"))
        Assert.Equal("Excelerator.exe", task.<Exec>.@Path)
        Assert.Equal("""" & _host.Book.FullName & """", task.<Exec>.@Arguments)
        Assert.Equal("1", task.<Daily>.@DaysInterval)
        ' Each of the three clicks opens a Task dialog, but only the two that were not cancelled
        ' report success.
        Assert.Equal(3, _host.Dialogs.Where(Function(d) d.StartsWith("Task: ")).Count())
        Assert.Equal(2, _host.Dialogs.Where(Function(d) d.StartsWith("Success: Task Scheduled!")).Count())
    End Sub
End Class
