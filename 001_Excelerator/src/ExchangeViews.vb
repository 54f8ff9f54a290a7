' Creates a table view on an Outlook folder from a serializable view description, or reads an
' existing view back into that description, by driving Outlook through NetOffice. Create and Find
' follow the same sequence: validate the arguments, refuse to run while matching Outlook or Skype
' processes are active, split the folder path into names, log on to the given profile, then walk
' the folder tree one name at a time. Create serializes a Schema.View to XML and assigns it to a
' new view, while Find parses a named view's XML back into a Schema.View. Both quit and dispose
' the Outlook application in a Finally block, so each call opens and closes its own session. The
' nested Schema classes map the view XML elements to properties through XmlSerializer attributes.
Imports System.Xml.Serialization
Imports System.Xml
Imports NetOffice
Imports System.Reflection
Imports System.Diagnostics

Public Class ExchangeViews
    ''' <summary>
    ''' Argument and process problems raise a plain Exception, while failures after Outlook starts
    ''' raise ExchangeException, so callers can tell the two apart. The view XML is built before
    ''' Outlook is started, so a schema that cannot serialize never opens a session.
    ''' </summary>
    Public Shared Sub Create(ByVal profileName As String, ByVal folderPath As String, ByVal viewName As String, ByVal viewSchema As Schema.View)
        Try

            'check mandatory fields
            If profileName Is Nothing OrElse profileName.Trim = "" Then Throw New Exception("Mail Profile Name is required!")
            If folderPath Is Nothing OrElse folderPath.Trim = "" Then Throw New Exception("Outlook Folder Path (\\Location\Name) is required!")
            If viewName Is Nothing OrElse viewName.Trim = "" Then Throw New Exception("View Name is required!")
            If viewSchema Is Nothing Then Throw New Exception("View Schema is required!")
            ' Runs after the argument checks, so bad input is reported before the process scan.
            CheckProcesses()

            Dim profileFolderElements() As String = Nothing
            Dim viewXmlString As String = ""

            'dissect folder path
            If folderPath.StartsWith("\\") = False Then Throw New Exception("Folder path must include both Location and Name from Outlook Folder Properties and must start with ""\\"", (Example: \\Location\Name).")
            ' Example: \\Store\Inbox\Sub splits into Store, Inbox and Sub. RemoveEmptyEntries
            ' drops the empty strings produced by the leading double backslash and by any doubled
            ' or trailing separator. A path of only \\ yields zero elements and is rejected on the
            ' next line.
            profileFolderElements = folderPath.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
            If profileFolderElements Is Nothing OrElse profileFolderElements.Length = 0 Then Throw New Exception("Invalid Outlook Folder Path!")

            'create viewXmlString (XML String from XDocument)
            Dim vXdoc As XDocument = Nothing
            Dim vXserializer As XmlSerializer = Nothing
            Try
                vXdoc = New XDocument
                vXserializer = New XmlSerializer(GetType(Schema.View))
                ' The writer is disposed before the document is read, so the serialized content is
                ' complete in vXdoc when ToString runs.
                Using writer As XmlWriter = vXdoc.CreateWriter
                    vXserializer.Serialize(writer, viewSchema)
                End Using
                viewXmlString = vXdoc.ToString
            Catch
                Throw New Exception("Invalid view settings")
            Finally
                vXserializer = Nothing
                vXdoc = Nothing
            End Try

            'connect outlook
            Using oLookApp As New NetOffice.OutlookApi.Application
                Try
                    Dim [nameSpace] As NetOffice.OutlookApi._NameSpace = Nothing
                    Try
                        [nameSpace] = oLookApp.GetNamespace("mapi")
                        ' Logs on with the profile name, no password, no profile dialog, and a new
                        ' session.
                        [nameSpace].Logon(profileName, Missing.Value, False, True)
                    Catch
                        Throw New ExchangeException("Could not connect to Outlook profile:  " & profileName)
                    End Try

                    'find folder
                    Dim mapiFolder As NetOffice.OutlookApi.MAPIFolder = Nothing
                    Try
                        ' The first name is looked up among the namespace's top-level folders, and
                        ' each later name among the previous folder's subfolders. Any failure
                        ' during the walk is reported with the whole path rather than the segment
                        ' that failed.
                        For i As Integer = 0 To profileFolderElements.GetUpperBound(0)
                            If i = 0 Then
                                mapiFolder = [nameSpace].Folders(profileFolderElements(i))
                            Else
                                mapiFolder = mapiFolder.Folders(profileFolderElements(i))
                            End If
                        Next
                    Catch
                        Throw New ExchangeException("Could Not find folder: " & folderPath)
                    End Try

                    'see whether view already exists
                    Dim view As NetOffice.OutlookApi.TableView
                    ' The name comparison is exact and case-sensitive, so a name that differs only
                    ' in case is not treated as a duplicate.
                    For Each view In mapiFolder.Views.Cast(Of OutlookApi.TableView)
                        If viewName = view.Name Then
                            Throw New ExchangeException("Cannot create this view since it already exists: " & viewName)
                        End If
                    Next

                    'create view
                    Dim this_view As NetOffice.OutlookApi.View
                    Try
                        ' Creates the view as a table view. The XML is then assigned and Save is
                        ' called, so the stored layout replaces Outlook's default for the new
                        ' view.
                        this_view = mapiFolder.Views.Add(viewName, NetOffice.OutlookApi.Enums.OlViewType.olTableView, 0)
                        this_view.XML = viewXmlString
                        this_view.Save()
                    Catch
                        Throw New ExchangeException("Could not create view: " & viewName)
                    End Try
                Finally
                    'cleanup outlook, also when a step above failed
                    oLookApp.Quit()
                    oLookApp.Dispose()
                End Try
            End Using

        Catch exch As ExchangeException
            ' ExchangeException is caught first because it derives from Exception. Both handlers
            ' rethrow the same exception object, so callers see the original type and message.
            Throw exch
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns the named view's settings as a Schema.View. A matching view whose XML cannot be
    ''' parsed or deserialized is skipped silently, leaving thisView Nothing, which then surfaces as
    ''' a "Could Not find view" ExchangeException.
    ''' </summary>
    Public Shared Function Find(ByVal profileName As String, ByVal folderPath As String, ByVal viewName As String) As ExchangeViews.Schema.View
        Try

            'check mandatory fields
            If profileName Is Nothing OrElse profileName.Trim = "" Then Throw New Exception("Mail Profile Name is required!")
            If folderPath Is Nothing OrElse folderPath.Trim = "" Then Throw New Exception("Outlook Folder Path (\\Location\Name) is required!")
            If viewName Is Nothing OrElse viewName.Trim = "" Then Throw New Exception("View Name is required!")
            CheckProcesses()

            Dim profileFolderElements() As String = Nothing

            'dissect folder path
            If folderPath.StartsWith("\\") = False Then Throw New Exception("Folder path must include both Location and Name from Outlook Folder Properties and must start with ""\\"", (Example: \\Location\Name).")
            profileFolderElements = folderPath.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
            If profileFolderElements Is Nothing OrElse profileFolderElements.Length = 0 Then Throw New Exception("Invalid Outlook Folder Path!")

            'connect outlook
            Dim thisView As Schema.View = Nothing
            Using oLookApp As New NetOffice.OutlookApi.Application
                Try
                    Dim [nameSpace] As NetOffice.OutlookApi._NameSpace = Nothing
                    Try
                        [nameSpace] = oLookApp.GetNamespace("mapi")
                        [nameSpace].Logon(profileName, Missing.Value, False, True)
                    Catch
                        Throw New ExchangeException("Could not connect to Outlook profile: " & profileName)
                    End Try

                    'find folder
                    Dim mapiFolder As NetOffice.OutlookApi.MAPIFolder = Nothing
                    Try
                        For i As Integer = 0 To profileFolderElements.GetUpperBound(0)
                            If i = 0 Then
                                mapiFolder = [nameSpace].Folders(profileFolderElements(i))
                            Else
                                mapiFolder = mapiFolder.Folders(profileFolderElements(i))
                            End If
                        Next
                    Catch
                        Throw New ExchangeException("Could Not find folder: " & folderPath)
                    End Try

                    'find view
                    Dim view As NetOffice.OutlookApi.TableView
                    Try
                        ' The loop does not stop at a match: each view with exactly this name is
                        ' deserialized in turn, and thisView holds the last one.
                        For Each view In mapiFolder.Views.Cast(Of OutlookApi.TableView)
                            If viewName = view.Name Then
                                'deserialize view Xml
                                Dim vXserializer As XmlSerializer = Nothing
                                Try
                                    ' The stored XML must have a view root element, matching the
                                    ' XmlRoot on Schema.View, or the Catch below leaves thisView
                                    ' unchanged.
                                    Dim viewXdoc As XDocument = XDocument.Parse(view.XML)
                                    vXserializer = New XmlSerializer(GetType(Schema.View))
                                    Using reader As XmlReader = viewXdoc.CreateReader()
                                        thisView = CType(vXserializer.Deserialize(reader), Schema.View)
                                    End Using
                                Catch
                                Finally
                                    vXserializer = Nothing
                                End Try
                            End If
                        Next
                    Catch
                        Throw New ExchangeException("Could Not find view: " & viewName)
                    End Try

                    ' Covers both a name that matched no view and a match whose XML could not be
                    ' read.
                    If thisView Is Nothing Then
                        Throw New ExchangeException("Could Not find view: " & viewName)
                    End If
                Finally
                    'cleanup outlook, also when a step above failed
                    oLookApp.Quit()
                    oLookApp.Dispose()
                End Try
            End Using

            'return view schema
            Return thisView
        Catch exch As ExchangeException
            Throw exch
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Scans every running process. Any process whose upper-cased name contains OUTLOOK or SKYPE
    ''' blocks the call, unless its first thread reports a Suspended wait reason. Because matching
    ''' is by substring, a name such as SkypeHelper also counts.
    ''' </summary>
    Private Shared Sub CheckProcesses()
        'get all processes
        Dim processList As List(Of Process) = Process.GetProcesses().ToList()

        'check for Outlook and Skype processes (mandatory for exchangeActions)
        For Each thisProcess As Process In processList
            ' Or evaluates both name checks for each process. A process matching either one goes
            ' on to the thread check.
            If thisProcess.ProcessName.ToUpper.Contains("OUTLOOK") Or
                    thisProcess.ProcessName.ToUpper.Contains("SKYPE") Then
                If thisProcess.Threads(0).WaitReason <> ThreadWaitReason.Suspended Then
                    Throw New Exception("Outlook and Skype must both be closed before Excelerator can access view information.")
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Marks failures that occur once Outlook is running, such as logon, folder lookup, duplicate
    ''' view, view creation or view lookup. Input and process checks use plain Exception instead.
    ''' </summary>
    Public Class ExchangeException
        Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Element and attribute names are lower-case to match Outlook's view XML. Every scalar value
    ''' is a string, so numbers and flags pass through as text without validation.
    ''' </summary>
    Public Class Schema
        <XmlRoot(ElementName:="arrangement")>
        Public Class Arrangement
            <XmlElement(ElementName:="autogroup")>
            Public Property Autogroup As String
            <XmlElement(ElementName:="persistgroups")>
            Public Property Persistgroups As String
            <XmlElement(ElementName:="enablexfc")>
            Public Property Enablexfc As String
            <XmlElement(ElementName:="collapseclient")>
            Public Property Collapseclient As String
            <XmlElement(ElementName:="collapseconv")>
            Public Property Collapseconv As String
            <XmlElement(ElementName:="upgradetoconvchangenum")>
            Public Property Upgradetoconvchangenum As String
        End Class
        <XmlRoot(ElementName:="column")>
        Public Class Column
            <XmlElement(ElementName:="prop")>
            Public Property Prop As String
            <XmlElement(ElementName:="heading")>
            Public Property Heading As String
            <XmlElement(ElementName:="type")>
            Public Property Type As String
            <XmlElement(ElementName:="width")>
            Public Property Width As String
            <XmlElement(ElementName:="style")>
            Public Property Style As String
            <XmlElement(ElementName:="userheading")>
            Public Property Userheading As String
            <XmlElement(ElementName:="format")>
            Public Property Format As String
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Width starts at 150, and Userheading copies heading. A style of left, right or
            ''' center in any case expands to an alignment style that keeps the caller's casing. For
            ''' example, Right gives padding-left:3px;;text-align:Right. Any other style is stored
            ''' as given, and a Nothing style throws at ToLower.
            ''' </summary>
            Public Sub New(ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal style As String, ByVal format As String)
                Me.Prop = prop
                Me.Heading = heading
                Me.Type = type
                Me.Width = "150"
                Select Case style.ToLower
                    Case "left", "right", "center"
                        Me.Style = "padding-left:3px;;text-align:" & style
                    Case Else
                        Me.Style = style
                End Select
                Me.Userheading = heading
                Me.Format = format
            End Sub
        End Class
        <XmlRoot(ElementName:="order")>
        Public Class Order
            <XmlElement(ElementName:="heading")>
            Public Property Heading As String
            <XmlElement(ElementName:="prop")>
            Public Property Prop As String
            <XmlElement(ElementName:="type")>
            Public Property Type As String
            <XmlElement(ElementName:="sort")>
            Public Property Sort As String
            <XmlElement(ElementName:="userheading")>
            Public Property Userheading As String
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Userheading mirrors heading, so the heading shown to the user matches the one
            ''' supplied.
            ''' </summary>
            Public Sub New(ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal sort As String)
                Me.Heading = heading
                Me.Prop = prop
                Me.Type = type
                Me.Sort = sort
                Me.Userheading = heading
            End Sub
        End Class
        <XmlRoot(ElementName:="groupby")>
        Public Class Groupby
            ''' <summary>
            ''' Entries come out in ascending index order whatever order Add was called in. The
            ''' serializer reads the entries of a stored view back into this same list.
            ''' </summary>
            <XmlElement(ElementName:="order")>
            Public ReadOnly Property Order As New List(Of Schema.Order)
            <XmlIgnore>
            Private ReadOnly _OrderList As SortedList(Of Integer, Schema.Order)
            Public Sub New()
                _OrderList = New SortedList(Of Integer, Schema.Order)
            End Sub
            Public Sub Add(ByVal index As Integer, ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal sort As String)
                Dim entry As New Schema.Order(heading:=heading, prop:=prop, type:=type, sort:=sort)
                _OrderList.Add(index, entry)
                ' Example: Add(5, ...) puts its entry at position 0. A later Add(2, ...) sorts key
                ' 2 before 5, so IndexOfKey returns 0, and the new entry is inserted at 0, giving
                ' the order 2, 5.
                Me.Order.Insert(_OrderList.IndexOfKey(index), entry)
            End Sub
        End Class
        ''' <summary>
        ''' Holds a single sort entry, and Outlook's orderby element wraps that one order element.
        ''' </summary>
        <XmlRoot(ElementName:="orderby")>
        Public Class Orderby
            <XmlElement(ElementName:="order")>
            Public Property Order As Schema.Order
            Public Sub New()
            End Sub
            Public Sub New(ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal sort As String)
                Me.Order = New Schema.Order(heading, prop, type, sort)
            End Sub
        End Class
        <XmlRoot(ElementName:="previewpane")>
        Public Class Previewpane
            <XmlElement(ElementName:="markasread")>
            Public Property Markasread As String
        End Class
        ''' <summary>
        ''' Root of the view XML. Type is written as an attribute on the view element rather than as
        ''' a child element.
        ''' </summary>
        <XmlRoot(ElementName:="view")>
        Public Class View
            <XmlElement(ElementName:="viewname")>
            Public Property Viewname As String
            <XmlElement(ElementName:="viewstyle")>
            Public Property Viewstyle As String
            <XmlElement(ElementName:="viewtime")>
            Public Property Viewtime As String
            <XmlElement(ElementName:="linecolor")>
            Public Property Linecolor As String
            <XmlElement(ElementName:="linestyle")>
            Public Property Linestyle As String
            <XmlElement(ElementName:="previewlines")>
            Public Property Previewlines As String
            <XmlElement(ElementName:="previewlineschangenum")>
            Public Property Previewlineschangenum As String
            <XmlElement(ElementName:="groupbywell")>
            Public Property Groupbywell As String
            <XmlElement(ElementName:="ensuredcategoriesfield")>
            Public Property Ensuredcategoriesfield As String
            <XmlElement(ElementName:="atme")>
            Public Property Atme As String
            <XmlElement(ElementName:="collapsestate")>
            Public Property Collapsestate As String
            <XmlElement(ElementName:="rowstyle")>
            Public Property Rowstyle As String
            <XmlElement(ElementName:="headerstyle")>
            Public Property Headerstyle As String
            <XmlElement(ElementName:="previewstyle")>
            Public Property Previewstyle As String
            <XmlElement(ElementName:="arrangement")>
            Public Property Arrangement As Schema.Arrangement
            <XmlElement(ElementName:="column")>
            Public Property Column As List(Of Schema.Column)
            <XmlElement(ElementName:="groupby")>
            Public Property Groupby As Schema.Groupby
            <XmlElement(ElementName:="orderby")>
            Public Property Orderby As Schema.Orderby
            <XmlElement(ElementName:="groupbydefault")>
            Public Property Groupbydefault As String
            <XmlElement(ElementName:="previewpane")>
            Public Property Previewpane As Schema.Previewpane
            <XmlAttribute(AttributeName:="type")>
            Public Property Type As String
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Fills in defaults for a new table view: fixed style strings, flag values stored as
            ''' text, an empty column list and group-by, and no sort order. The parameterless
            ''' constructor leaves all of these Nothing, which the serializer needs when reading a
            ''' stored view.
            ''' </summary>
            Public Sub New(name As String)
                Me.Viewname = name
                Me.Viewstyle = "table-layout:fixed;width:100%;font-family:Segoe UI;font-style:normal;font-weight:normal;font-size:8pt;color:Black;font-charset:0"
                Me.Viewtime = "220184274"
                Me.Linecolor = "8421504"
                Me.Linestyle = "3"
                Me.Previewlines = "0"
                Me.Previewlineschangenum = "5"
                Me.Groupbywell = "1"
                Me.Ensuredcategoriesfield = "1"
                Me.Atme = "0"
                Me.Collapsestate = "000000000000000064FB2000FFFF0102020066007F2357BE0500000003000000030000004000F384010000001F00FE84000000001F00F2840000000005007A85000000004000060E01000000"
                Me.Rowstyle = "background-color:White;color:Black"
                Me.Headerstyle = "background-color:#D3D3D3"
                ' Properties left Nothing here, such as Previewstyle, Orderby, Collapseclient and
                ' Collapseconv, are omitted from the serialized XML rather than written as empty
                ' elements.
                Me.Previewstyle = Nothing
                Me.Arrangement = New Schema.Arrangement With {.Autogroup = "0", .Persistgroups = "1", .Enablexfc = "1", .Collapseclient = Nothing, .Collapseconv = Nothing, .Upgradetoconvchangenum = "1"}
                Me.Column = New List(Of Schema.Column)
                Me.Groupby = New Schema.Groupby
                Me.Orderby = Nothing
                Me.Groupbydefault = "2"
                Me.Previewpane = New Schema.Previewpane With {.Markasread = "0"}
                Me.Type = "table"
            End Sub
            ''' <summary>
            ''' Callers pass a bare property name, and a fixed schema prefix is prepended before the
            ''' column is stored. This requires an instance built with New(name), since the
            ''' parameterless constructor leaves Column Nothing.
            ''' </summary>
            Public Sub AddColumn(ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal style As String, ByVal format As String)
                prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/" & prop
                Me.Column.Add(New Schema.Column(heading, prop, type, style, format))
            End Sub
            ''' <summary>
            ''' The Category column already uses a full property identifier, so it bypasses the
            ''' prefix that AddColumn applies. Its left style expands through the Column
            ''' constructor.
            ''' </summary>
            Public Sub AddSystemColumns()
                Me.Column.Add(New Schema.Column(heading:="Category", prop:="urn:schemas-microsoft-com:office:office#Category", type:="string", style:="left", format:=""))
            End Sub
            ''' <summary>
            ''' The index sets the group's position among all group-by entries, independent of call
            ''' order. Reusing an index throws in Groupby.Add, and the same prefix as AddColumn is
            ''' prepended to prop.
            ''' </summary>
            Public Sub AddGroupBy(ByVal index As Integer, ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal sort As String)
                prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/" & prop
                Me.Groupby.Add(index, heading, prop, type, sort)
            End Sub
            ''' <summary>
            ''' Only one sort key is kept: each call replaces any earlier Orderby, and the prop
            ''' receives the same prefix as columns.
            ''' </summary>
            Public Sub AddSortBy(ByVal heading As String, ByVal prop As String, ByVal type As String, ByVal sort As String)
                prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/" & prop
                Me.Orderby = New Schema.Orderby(heading:=heading, prop:=prop, type:=type, sort:=sort)
            End Sub
        End Class

    End Class

End Class
