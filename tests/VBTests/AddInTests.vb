Imports Excel = Microsoft.Office.Interop.Excel
Imports ExceleratorAddIn

''' <summary>
''' xUnit makes a new instance for each test, so every test starts on a fresh AddInHost whose
''' workbook has only Sheet1; Dispose stops the host's dialog-answering timer.
''' </summary>
Public Class AddInTests
    Implements IDisposable

    Private ReadOnly _host As New AddInHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Dispose()
    End Sub

    <Fact>
    Public Sub CreateConfigInfoWritesHeadersTableAndDropdown()
        _host.Click("CreateConfigInfoButton")

        Dim sheet As Excel.Worksheet = _host.Book.Worksheets("ConfigInfo")
        Assert.Equal({"ConfigInfo", "Sheet1"}, _host.SheetNames())
        Assert.Equal("GALTAVEX Excelerator Data Toolset", sheet.Cells(1, 1).Value2)
        Assert.Equal("Action Dropdown", sheet.Cells(3, 3).Value2)
        Assert.Equal("Key Props", sheet.Cells(3, 16).Value2)
        Assert.Equal(100.0, sheet.Cells(3, 5).ColumnWidth)
        Dim table As Excel.ListObject = sheet.ListObjects("Configuration")
        Assert.Equal("TableStyleLight1", table.TableStyle)
        ' Rows.Count plus the first row minus one gives the table's bottom row; a range that
        ' starts on row 3 and holds 12 rows ends on row 14.
        Assert.Equal(14, table.Range.Rows.Count + table.Range.Row - 1)
        ' The dropdown is checked on row 14, the table's last row, and row 15 below it has none.
        Assert.Equal("SELECT,INSERT,UPDATE,Method,FILTERSELECT", sheet.Cells(14, 3).Validation.Formula1)
        Assert.Null(sheet.Cells(15, 3).Validation.Formula1)
        ' A successful run opens no dialog and leaves the mouse pointer back at its default.
        Assert.Empty(_host.Dialogs)
        Assert.Equal(Excel.XlMousePointer.xlDefault, _host.Excel.Cursor)
    End Sub

    <Fact>
    Public Sub SecondCreateConfigInfoLeavesTheWorkbookAsItWas()
        _host.Click("CreateConfigInfoButton")
        ' A value typed into the sheet before the second click shows whether that click overwrote
        ' anything.
        _host.Book.Worksheets("ConfigInfo").Cells(4, 2).Value2 = "Items"

        _host.Click("CreateConfigInfoButton")

        Assert.Equal({"Error: ConfigInfo worksheet already exists."}, _host.Dialogs)
        Assert.Equal({"ConfigInfo", "Sheet1"}, _host.SheetNames())
        Assert.Equal("Items", _host.Book.Worksheets("ConfigInfo").Cells(4, 2).Value2)
        ' ScreenUpdating is back on even though the click stopped at the error.
        Assert.True(_host.Excel.ScreenUpdating)
    End Sub

    <Fact>
    Public Sub ButtonsRefuseWhileACellIsEdited()
        ' Ready set to False stands for a cell being edited; the click must refuse before it adds
        ' any sheet.
        _host.Excel.Ready = False

        _host.Click("CreateConfigInfoButton")

        Assert.Equal({"Error: End the current cell edit operation then try again."}, _host.Dialogs)
        Assert.Equal({"Sheet1"}, _host.SheetNames())
    End Sub

    <Fact>
    Public Sub UniqueSheetNameSkipsTakenNames()
        ' The names are taken in mixed case: "adu1" still blocks ADU1, so the next free name is
        ' ADU2.
        _host.Book.Worksheets.Add().Name = "ADU"
        _host.Book.Worksheets.Add().Name = "adu1"

        Assert.Equal("ADU2", Common.GetUniqueSheetName(_host.Excel.ActiveWindow, "ADU", 0))
        ' A name that is not taken comes back as given, with no number added.
        Assert.Equal("Rates", Common.GetUniqueSheetName(_host.Excel.ActiveWindow, "Rates", 0))
    End Sub
    <Fact>
    Public Sub AboutTipShowsTheStoredKey()
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryHelper.KeyPath)
            key.SetValue("LicenseKey", "TEST-KEY-1234")
        End Using
        Try
            Dim about = _host.Ribbon.Tabs(0).Groups(0).Items.OfType(Of Microsoft.Office.Tools.Ribbon.RibbonButton)().First(Function(b) b.Name = "AboutButton")
            ' The tip is not filled in at once, so WaitFor pumps messages until the stored key
            ' appears in it, or throws after 30 seconds.
            _host.WaitFor(Function() about.SuperTip.StartsWith("License Key: TEST-KEY-1234"))
            Assert.EndsWith("GALTAVEX Excelerator Data Toolset: an Excel add-in for loading and reading ERP data through the IDO request web service.", about.SuperTip)
        Finally
            ' Finally removes the key even if the wait times out, so GetLicenseKey then returns ""
            ' and no later test sees a stored key.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(RegistryHelper.KeyPath)
        End Try
        Assert.Equal("", RegistryHelper.GetLicenseKey())
    End Sub
End Class
