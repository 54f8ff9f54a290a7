Imports System.IO
Imports System.ServiceModel
Imports Excelerator
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' The mail-folder library over the mail-server and Outlook stand-ins, each test with its own store.
''' </summary>
Public Class ExceleratorTests
    Private Const Mailbox As String = "user@example.com"
    ''' <summary>
    ''' A new GUID folder under the temp path gives each test instance its own store, so no test
    ''' sees another's posts.
    ''' </summary>
    Private ReadOnly _store As String = Path.Combine(Path.GetTempPath(), "mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _client As New ExchangeClient(New BasicHttpBinding(), New EndpointAddress("https://localhost/EWS/Exchange.asmx"))
    Private ReadOnly _token As String

    ''' <summary>
    ''' StoreFolder is shared through the type names, so each new test instance points it back at
    ''' its own store before any call.
    ''' </summary>
    Public Sub New()
        ExchangeService.StoreFolder = Path.Combine(_store, "Exchange")
        NetOffice.OutlookApi.Application.StoreFolder = Path.Combine(_store, "Outlook")
        Directory.CreateDirectory(Path.Combine(ExchangeService.StoreFolder, Mailbox, "Stock"))
        ' Shared Stock exists only under Public Folders and not in the mailbox, which is what
        ' PublicFolderIsFoundWhenTheMailboxHasNone depends on.
        Directory.CreateDirectory(Path.Combine(ExchangeService.StoreFolder, "Public Folders", "Shared Stock"))
        Directory.CreateDirectory(Path.Combine(NetOffice.OutlookApi.Application.StoreFolder, "Default", Mailbox, "Stock"))
        _token = _client.CreateSessionToken(Mailbox, "secret", Mailbox)
    End Sub

    ''' <summary>
    ''' Only the first table of the returned DataSet is used.
    ''' </summary>
    Private Function Load(folder As String) As DataTable
        Return _client.LoadDataSet(_token, folder, "_Subject,Qty,Bin,Counted", "", "", "", 0).Tables(0)
    End Function

    ''' <summary>
    ''' SaveDataSet takes no folder argument, so the table name carries the target folder; the
    ''' column types are what the loaded table is compared against.
    ''' </summary>
    Private Shared Function NewTable(folder As String) As DataTable
        Dim table As New DataTable(folder)
        table.Columns.Add("_Subject", GetType(String))
        table.Columns.Add("_Class", GetType(String))
        table.Columns.Add("Qty", GetType(Integer))
        table.Columns.Add("Bin", GetType(String))
        table.Columns.Add("Counted", GetType(Boolean))
        Return table
    End Function

    ''' <summary>
    ''' Counted is left DBNull, so the post is saved without that property; _Class is set to a
    ''' custom post class that the load hands back.
    ''' </summary>
    Private Sub Add(table As DataTable, subject As String, qty As Integer, bin As String)
        Dim row As DataRow = table.NewRow()
        row("_Subject") = subject
        row("Qty") = qty
        row("Bin") = bin
        row("_Class") = "IPM.Post.Stock"
        table.Rows.Add(row)
    End Sub

    <Fact>
    Public Sub SaveAddsChangesAndDeletesPostsThenLoadShowsThem()
        ' FromBase64String throws unless the token is Base64, and the decoded text must not
        ' contain the password.
        Assert.DoesNotContain("secret", Text.Encoding.UTF8.GetString(Convert.FromBase64String(_token)))
        Dim table As DataTable = NewTable("Stock")
        Add(table, "Bolt", 12, "A1")
        Add(table, "Gear", 3, "B2")
        Dim data As New DataSet()
        data.Tables.Add(table)
        _client.SaveDataSet(_token, data, False, "", "", "")
        ' The saved rows hold their new ids, so the same table saves a property that Gear lacked.
        table.Rows(1)("Counted") = True
        ' If the second save added posts instead of updating the two it made, the load below would
        ' return four rows, not two.
        _client.SaveDataSet(_token, data, False, "", "", "")

        table = Load("Stock")
        Assert.Equal({"Bolt", "Gear"}, table.Rows.Cast(Of DataRow)().Select(Function(r) r("_Subject")).OrderBy(Function(s) s).ToArray())
        Assert.Equal("Stock", table.TableName)
        Assert.Equal("IPM.Post.Stock", table.Rows(0)("_Class"))
        Assert.Equal(GetType(Integer), table.Columns("Qty").DataType)
        ' Bolt never got Counted, and DBNull.ToString gives an empty string, hence "Bolt:".
        Assert.Equal({"Bolt:", "Gear:True"}, table.Rows.Cast(Of DataRow)().Select(Function(r) r("_Subject") & ":" & r("Counted").ToString()).OrderBy(Function(s) s).ToArray())

        Dim gear As DataRow = table.Rows.Cast(Of DataRow)().First(Function(r) r("_Subject").ToString() = "Gear")
        gear("Qty") = 30
        table.Rows.Cast(Of DataRow)().First(Function(r) r("_Subject").ToString() = "Bolt").Delete()
        Add(table, "Washer", 100, "")
        ' The loaded table belongs to the DataSet that LoadDataSet returned, so that DataSet is
        ' passed; it holds one edit, one delete and one add.
        _client.SaveDataSet(_token, table.DataSet, False, "", "", "")

        Dim reloaded As DataTable = Load("Stock")
        ' Gear keeps B2 although only its Qty changed, and Washer's empty Bin reads back as empty.
        Assert.Equal({"Gear:30:B2", "Washer:100:"}, reloaded.Rows.Cast(Of DataRow)().Select(Function(r) r("_Subject") & ":" & r("Qty") & ":" & r("Bin").ToString()).OrderBy(Function(s) s).ToArray())
        ' Exactly two files remain after the delete and the add, so Bolt's post is gone from the
        ' mailbox folder.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(ExchangeService.StoreFolder, Mailbox, "Stock")).Length)
    End Sub

    <Fact>
    Public Sub PublicFolderIsFoundWhenTheMailboxHasNone()
        Dim table As DataTable = NewTable("Shared Stock")
        Add(table, "Nut", 7, "C3")
        Dim data As New DataSet()
        data.Tables.Add(table)
        _client.SaveDataSet(_token, data, False, "", "", "")

        ' The mailbox has no Shared Stock folder, so the save and the load both go to the public
        ' folder of that name.
        Assert.Equal("Nut", Load("Shared Stock").Rows(0)("_Subject"))
    End Sub

    <Fact>
    Public Sub MissingFolderIsReported()
        ' A folder found in neither place fails with a message naming the folder and the mailbox;
        ' a token that is not Base64 fails with its own message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() Load("Nowhere"))
        Assert.Equal("Could not find folder ""Nowhere"" for: user@example.com", ex.Message)
        Assert.Equal("Could not decode SessionToken.", Assert.ThrowsAny(Of Exception)(Function() _client.LoadDataSet("not a token", "Stock", "_Subject", "", "", "", 0)).Message)
    End Sub

    <Fact>
    Public Sub ViewCreatedOnAFolderIsFoundWithItsColumnsAndSort()
        ' Running is read before and compared after, so every ExchangeViews call, the failing ones
        ' included, must leave the Outlook instance count as it found it.
        Dim running As Integer = NetOffice.OutlookApi.Application.Running
        Dim view As New ExchangeViews.Schema.View("Stock view")
        view.AddColumn("Qty", "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/Qty", "integer", "text-align:right", "")
        view.AddSortBy("Subject", "urn:schemas:httpmail:subject", "string", "desc")
        ' The group-bys are added with index 2 first and 1 second; Find returns them in index
        ' order, Category then Bin.
        view.AddGroupBy(2, "Bin", "Bin", "string", "asc")
        view.AddGroupBy(1, "Category", "Category", "string", "asc")

        ExchangeViews.Create("Default", "\\" & Mailbox & "\Stock", "Stock view", view)
        Dim found As ExchangeViews.Schema.View = ExchangeViews.Find("Default", "\\" & Mailbox & "\Stock", "Stock view")

        Assert.Equal("Stock view", found.Viewname)
        Assert.Contains("Qty", found.Column.Select(Function(c) c.Heading))
        Assert.Equal("desc", found.Orderby.Order.Sort)
        Assert.Equal({"Category", "Bin"}, found.Groupby.Order.Select(Function(o) o.Heading).ToArray())
        ' A second Create with the same view name throws rather than replacing the view.
        Dim again As Exception = Assert.ThrowsAny(Of Exception)(Sub() ExchangeViews.Create("Default", "\\" & Mailbox & "\Stock", "Stock view", view))
        Assert.Equal("Cannot create this view since it already exists: Stock view", again.Message)
        Assert.Equal("Could Not find folder: \\" & Mailbox & "\Nowhere", Assert.ThrowsAny(Of Exception)(Function() ExchangeViews.Find("Default", "\\" & Mailbox & "\Nowhere", "Stock view")).Message)
        ' Outlook quits after the failed calls too.
        Assert.Equal(running, NetOffice.OutlookApi.Application.Running)
    End Sub

    <Fact>
    Public Sub FolderPathWithoutLeadingBackslashesIsRefused()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() ExchangeViews.Create("Default", Mailbox & "\Stock", "V", New ExchangeViews.Schema.View("V")))
        Assert.StartsWith("Folder path must include both Location and Name", ex.Message)
        ' The refusal comes before anything is written: no view file exists anywhere in the
        ' Outlook store.
        Assert.False(Directory.EnumerateFiles(NetOffice.OutlookApi.Application.StoreFolder, "*.view.xml", SearchOption.AllDirectories).Any())
    End Sub
End Class
