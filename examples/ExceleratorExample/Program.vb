Imports System.ServiceModel
Imports Excelerator
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Example of the mail-folder library (001) over the mail-server and Outlook stand-ins, with
''' their stores in a new folder: a session token, a load of a folder that holds two posts, a
''' save that adds one post and changes one, the reload, then a view created on the folder and
''' read back.
''' Usage: ExceleratorExample.exe [store folder]
''' </summary>
Public Module Program
    Private Const Mailbox As String = "user@example.com"
    Private Const FolderName As String = "Excelerator Data"

    Public Sub Main(args() As String)
        ' The store folder defaults to ExampleStore under the working directory, and an argument
        ' replaces it; GetFullPath makes either one absolute before any store path is built from
        ' it.
        Dim store As String = Path.GetFullPath(If(args.Length > 0, args(0), "ExampleStore"))
        ' Both StoreFolder properties are set through the type names, so they are shared; setting
        ' them first points the server, the client and ExchangeViews below at the one store tree.
        ExchangeService.StoreFolder = Path.Combine(store, "Exchange")
        NetOffice.OutlookApi.Application.StoreFolder = Path.Combine(store, "Outlook")
        ' The folder is made as a directory in both stores up front; the FindFolders lookup and
        ' the later loads and views by FolderName rely on it being there.
        Directory.CreateDirectory(Path.Combine(ExchangeService.StoreFolder, Mailbox, FolderName))
        ' The Outlook store has an extra "Default" level, the same name passed as the first
        ' argument to ExchangeViews.Create and Find below.
        Directory.CreateDirectory(Path.Combine(NetOffice.OutlookApi.Application.StoreFolder, "Default", Mailbox, FolderName))

        ' The mail server already holds two posts.
        Dim server As New ExchangeService(ExchangeVersion.Exchange2013_SP1)
        ' FolderView(10) asks for at most ten folders, and First throws InvalidOperationException
        ' if none of them has the display name FolderName.
        Dim folder As Folder = server.FindFolders(New FolderId(WellKnownFolderName.MsgFolderRoot, Mailbox), New FolderView(10)).First(Function(f) f.DisplayName = FolderName)
        Dim posts As New List(Of Item)
        For Each post In {Tuple.Create("Bolt", 12), Tuple.Create("Gear", 3)}
            Dim item As New PostItem(server) With {.Subject = post.Item1}
            ' Qty goes into a named extended property; the view column added below uses the same
            ' set GUID and name in its schema string, and LoadDataSet asks for a field of that
            ' name.
            item.SetExtendedProperty(New ExtendedPropertyDefinition(New Guid("{00020329-0000-0000-C000-000000000046}"), "Qty", MapiPropertyType.Integer), post.Item2)
            posts.Add(item)
        Next
        ' SaveOnly stores the posts without sending them, and SendToNone sends no invitations.
        server.CreateItems(posts, folder.Id, MessageDisposition.SaveOnly, SendInvitationsMode.SendToNone)

        Dim client As New ExchangeClient(New BasicHttpBinding(), New EndpointAddress("https://localhost/EWS/Exchange.asmx"))
        ' The printed token is what every later LoadDataSet and SaveDataSet call takes in place of
        ' the mailbox and password.
        Dim token As String = client.CreateSessionToken(Mailbox, "secret", Mailbox)
        Console.WriteLine("Session token: " & token)

        ' Only _Subject and Qty are asked for, yet Print also reads _Class and _Id, so the loaded
        ' table carries those columns as well; the remaining string arguments are empty and the
        ' last is 0.
        Dim data As DataSet = client.LoadDataSet(token, FolderName, "_Subject,Qty", "", "", "", 0)
        Print("Loaded", data.Tables(0))

        Dim table As DataTable = data.Tables(0)
        ' One loaded row is edited and one new row is added, so the single save that follows both
        ' changes a post and creates one; the reload should list three posts, one of them with Qty
        ' 20.
        table.Rows(0)("Qty") = 20
        Dim added As DataRow = table.NewRow()
        added("_Subject") = "Washer"
        added("Qty") = 100
        table.Rows.Add(added)
        client.SaveDataSet(token, data, False, "", "", "")
        ' The reload goes back to the server, so what prints is what SaveDataSet stored, not the
        ' edited table held in memory.
        Print("Reloaded after the save", client.LoadDataSet(token, FolderName, "_Subject,Qty", "", "", "", 0).Tables(0))

        Dim view As New ExchangeViews.Schema.View("Excelerator")
        view.AddSystemColumns()
        view.AddColumn("Qty", "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/Qty", "integer", "padding-left:3px;text-align:right", "")
        view.AddSortBy("Subject", "urn:schemas:httpmail:subject", "string", "asc")
        ' The folder path must begin with two backslashes before the mailbox; ExchangeViews
        ' refuses a path without them, as FolderPathWithoutLeadingBackslashesIsRefused shows.
        ExchangeViews.Create("Default", "\\" & Mailbox & "\" & FolderName, "Excelerator", view)
        ' The view is read back by the same profile, folder path and view name used to create it.
        Dim found As ExchangeViews.Schema.View = ExchangeViews.Find("Default", "\\" & Mailbox & "\" & FolderName, "Excelerator")
        Console.WriteLine("View " & found.Viewname & " read back: columns " & String.Join(", ", found.Column.Select(Function(c) c.Heading)) &
                          "; sorted by " & found.Orderby.Order.Heading & " " & found.Orderby.Order.Sort)
    End Sub

    ''' <summary>
    ''' Print reads _Subject, Qty, _Class and _Id by name, and the DataRow indexer throws
    ''' ArgumentException if the table lacks any of them.
    ''' </summary>
    Private Sub Print(title As String, table As DataTable)
        Console.WriteLine(title & " (" & table.TableName & ", " & table.Rows.Count & " posts):")
        For Each row As DataRow In table.Rows
            Console.WriteLine("  " & row("_Subject").ToString() & " | Qty " & row("Qty").ToString() & " | " & row("_Class").ToString() & " | " & row("_Id").ToString())
        Next
    End Sub
End Module
