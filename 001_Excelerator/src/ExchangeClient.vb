Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports System.Text

''' <summary>
''' Exposes Exchange folders through the WebServiceClientBase data interface: a folder acts as a
''' table and each PostItem in it acts as a row. A session token carries the endpoint URL, the
''' credentials and a root mailbox name. Every LoadDataSet and SaveDataSet call decodes the token
''' first, which rebuilds the ExchangeService and the fields that every later folder lookup and item
''' call reads, so the decode must come first. Loading finds the folder by display name, looking in
''' the mailbox root and then the public folder root. It pages through FindItems, binds the wanted
''' properties and maps them into a DataTable. Columns starting with "_" hold built-in item
''' properties, and plain columns hold named extended properties. Saving splits the table's changes
''' into inserts, updates and deletes, sends each in batches of 100, and writes the server ids back
''' into the caller's rows.
''' </summary>
Public Class ExchangeClient
    Inherits WebServiceClientBase
#Region "Fields"
    ''' <summary>
    ''' Stays Nothing until InternalDecodeSessionToken runs, and is replaced on every decode; every
    ''' FindFolders, FindItems, CreateItems, UpdateItems and DeleteItems call goes through it.
    ''' </summary>
    Private _exchange As ExchangeService = Nothing
    ''' <summary>
    ''' Starts as the constructor's endpoint so that CreateSessionToken can embed it; a decode then
    ''' overwrites it with the URL held in the token.
    ''' </summary>
    Private _exchangeUrl As String = ""
    ''' <summary>
    ''' Taken from the token and used only to build the WebCredentials of the rebuilt service.
    ''' </summary>
    Private _authUserName As String = ""
    Private _authPassword As String = ""
    ''' <summary>
    ''' Set from the token's fourth field (the strConfig given to CreateSessionToken); it names the
    ''' mailbox whose root and public folder root InternalFindFolder searches for folder names.
    ''' </summary>
    Private _rootUserName As String = ""
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Keeps the absolute URI of the endpoint address so that tokens made by this instance point at
    ''' the same server that later decodes will connect to.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
        Me._exchangeUrl = remoteAddress.Uri.AbsoluteUri
    End Sub
#End Region

#Region "Abstract implementations"
    ''' <summary>
    ''' Exchange has no notion of named configurations here, so any caller that lists them gets
    ''' NotSupportedException.
    ''' </summary>
    Public Overrides Function GetConfigurationNames() As String()
        Throw New NotSupportedException("Exchange does not support this functionality.")
    End Function

    ''' <summary>
    ''' Builds the token locally and does not contact the server, so wrong credentials or an unknown
    ''' mailbox only show up on the first LoadDataSet or SaveDataSet. Any encoding failure is
    ''' rewrapped with its message kept.
    ''' </summary>
    Public Overrides Function CreateSessionToken(strUserId As String, strPswd As String, strConfig As String) As String
        Try
            Return Me.InternalEncodeSessionToken(strUserId, strPswd, strConfig)
        Catch ex As Exception
            Throw New System.Exception("Could not connect to Exchange: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Calls into _exchange, so it works only after an earlier LoadDataSet or SaveDataSet on this
    ''' instance has decoded a token. Only direct children of the mailbox's message folder root are
    ''' searched.
    ''' </summary>
    Public Function GetFolderId(ByVal mailboxOrUsername As String, ByVal folderName As String) As String
        Return InternalGetFolderId(mailboxOrUsername, folderName)
    End Function

    ''' <summary>
    ''' Needs the same prior token decode as GetFolderId; it searches only the direct children of
    ''' the public folders root, opened for the given mailbox.
    ''' </summary>
    Public Function GetPublicFolderId(ByVal mailboxOrUsername As String, ByVal folderName As String) As String
        Return InternalGetPublicFolderId(mailboxOrUsername, folderName)
    End Function

    ''' <summary>
    ''' Returns a one-table DataSet for the folder whose display name is strIDOName.
    ''' strPropertyList, strFilter, strOrderBy and iRecordCap go unchanged to InternalLoadDataSet;
    ''' strConfig-style state comes only from the token.
    ''' </summary>
    Public Overrides Function LoadDataSet(strSessionToken As String, strIDOName As String, strPropertyList As String, strFilter As String, strOrderBy As String, strPostQueryMethod As String, iRecordCap As Integer) As System.Data.DataSet
        Try
            'Decode the session token, reset service object.
            Me.InternalDecodeSessionToken(strSessionToken)

            ' Finds the folder by its display name and throws if neither the mailbox folders nor
            ' the public folders contain it.
            Dim FolderUniqueId As String = Me.InternalFindFolder(strIDOName)

            'Call the internal function to retrieve values; the table keeps the folder's name, which SaveDataSet looks up.
            Dim loaded As DataSet = Me.InternalLoadDataSet(FolderUniqueId, strPropertyList, strFilter, strOrderBy, iRecordCap)
            ' InternalLoadDataSet names the table after the folder's unique id; renaming it to the
            ' display name lets the same DataSet be passed straight back to SaveDataSet.
            loaded.Tables(0).TableName = strIDOName
            Return loaded
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the DataSet's pending changes to the folder named by the first table's TableName. The
    ''' caller's DataSet is updated in place with new ids and accepted changes, and refreshAfterSave
    ''' and the custom command strings play no part in the shown save path.
    ''' </summary>
    Public Overrides Function SaveDataSet(strSessionToken As String, updateDataSet As System.Data.DataSet, refreshAfterSave As Boolean, strCustomInsert As String, strCustomUpdate As String, strCustomDelete As String) As System.Data.DataSet
        Try
            'Decode the session token, reset service object.
            Me.InternalDecodeSessionToken(strSessionToken)

            'Proccess all the dataset
            Me.InternalSaveDataSet(updateDataSet)
        Catch ex As Exception
            Throw ex
        End Try

        ' Every result of the save lives in the DataSet the caller passed in, so nothing is
        ' returned.
        Return Nothing
    End Function

    ''' <summary>
    ''' Exchange items have no callable methods in this adapter, so the call always raises
    ''' NotSupportedException.
    ''' </summary>
    Public Overrides Function CallMethod(strSessionToken As String, strIDOName As String, strMethodName As String, ByRef strMethodParameters As String) As Object
        Throw New NotSupportedException("Exchange does not support this functionality.")
    End Function
#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Resolves a display name to a folder unique id. It tries the root mailbox's top-level folders
    ''' first and then the public folders, so a private folder wins when both have the same name.
    ''' </summary>
    Private Function InternalFindFolder(ByVal strIDOName As String) As String
        Dim FolderUniqueId As String = ""

        'Try private folders.
        Try
            ' Any exception from the private lookup is swallowed, which leaves FolderUniqueId
            ' empty and lets the public lookup run. The original error message is lost, and only
            ' the generic message below reaches the caller.
            FolderUniqueId = Me.InternalGetFolderId(Me._rootUserName, strIDOName)
        Catch : End Try

        'Try public folders.
        If FolderUniqueId = "" Then
            Try

                FolderUniqueId = Me.InternalGetPublicFolderId(Me._rootUserName, strIDOName)
            Catch : End Try
        End If

        ' Reached with an empty id only when both lookups threw or returned nothing.
        If FolderUniqueId = "" Then
            Throw New Exception("Could not find folder """ & strIDOName & """ for: " & Me._rootUserName)
        End If

        Return FolderUniqueId
    End Function

    ''' <summary>
    ''' Token layout before protection is url~~DRI~~user~~DRI~~password~~DRI~~config, so none of the
    ''' four values may contain the separator. For example, a password containing it would shift the
    ''' user and mailbox fields on decode. DataProtectionScope.CurrentUser binds the token to the
    ''' Windows account that created it, so only a process running as that same account can decode
    ''' it.
    ''' </summary>
    Private Function InternalEncodeSessionToken(ByVal strUserId As String, ByVal strPswd As String, ByVal strConfig As String) As String
        Dim strString As String = Me._exchangeUrl & "~~DRI~~" & strUserId & "~~DRI~~" & strPswd & "~~DRI~~" & strConfig
        'Protected for the current user, so the password can't be read from the token and a token can't be made by hand.
        Return Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(strString), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Restores the four token fields and builds a fresh ExchangeService from them. Any failure
    ''' (bad Base64, a token protected for another user, or too few fields) ends in the same "Could
    ''' not decode SessionToken." message, and the underlying cause is dropped.
    ''' </summary>
    Private Sub InternalDecodeSessionToken(ByVal token As String)
        Try
            Dim bytSessionToken() As Byte = System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(token), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Dim strString As String = System.Text.Encoding.UTF8.GetString(bytSessionToken)

            ' An empty or blank plaintext, or one without the separator, cannot hold four fields,
            ' so it is rejected before splitting.
            If String.IsNullOrEmpty(strString) OrElse strString.Trim() = "" OrElse Not strString.Contains("~~DRI~~") Then
                Throw New System.Exception("Invalid SessionToken.")
            End If

            ' StringSplitOptions.None keeps empty fields in place. For example, an empty password
            ' still leaves the mailbox name in slot 3.
            Dim parameters() As String = strString.Split(New String() {"~~DRI~~"}, StringSplitOptions.None)

            ' For example, "url~~DRI~~user" splits into 2 parts and is rejected. Parts beyond the
            ' fourth are ignored.
            If parameters Is Nothing OrElse parameters.Length < 4 Then Throw New System.Exception("Invalid SessionToken.")

            Me._exchangeUrl = parameters(0)
            Me._authUserName = parameters(1)
            Me._authPassword = parameters(2)
            Me._rootUserName = parameters(3)

            ' A new service object is built on every decode, so each public call runs with exactly
            ' the credentials and URL of the token it was given.
            Me._exchange = New ExchangeService(ExchangeVersion.Exchange2013_SP1) With {
                .Credentials = New WebCredentials(Me._authUserName, Me._authPassword),
                .Url = New System.Uri(Me._exchangeUrl)
            }
        Catch ex As Exception
            Throw New System.Exception("Could not decode SessionToken.")
        End Try
    End Sub

    ''' <summary>
    ''' Translates the comma-separated name lists that callers pass in. A name starting with "_"
    ''' that matches a SchemaProperties member maps to a built-in EWS item property, and every name
    ''' is also requested as a named extended property under PROPERTYID. The same rules drive both
    ''' the property sets sent to the server and the DataTable columns built for the results.
    ''' </summary>
    Private Class Schema
        ''' <summary>
        ''' Fixed property-set GUID under which every plain column is stored as a named extended
        ''' property. Load, insert and update all use this value, so changing it would hide every
        ''' value written earlier.
        ''' </summary>
        Public Shared ReadOnly Property PROPERTYID() As System.Guid
            Get
                Return New Guid("{00020329-0000-0000-C000-000000000046}")
            End Get
        End Property

        ''' <summary>
        ''' Adds, for each comma-separated name, the matching built-in definition (for "_Name"
        ''' forms), plus five extended definitions with the same name and the types Boolean, Double,
        ''' Integer, String and SystemTime. The column type is unknown at query time, so a value
        ''' stored under any of these types is asked for. Only the extended names are trimmed: in
        ''' "Amount, _Subject" the second entry is " _Subject", which does not start with "_", so
        ''' only extended properties are added for it.
        ''' </summary>
        Public Shared Sub AddCustomRange(ByRef sender As PropertySet, ByVal properties As String)
            If Not String.IsNullOrEmpty(properties.Trim()) Then
                Dim arr = properties.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each itm In arr
                    If itm.StartsWith("_") Then
                        Dim def As PropertyDefinition = Nothing
                        ' Scans every enum member for an exact name match after the underscore. A
                        ' name with no match, such as "_Foo", leaves def as Nothing, so only the
                        ' extended definitions are added.
                        For Each x As Schema.SchemaProperties In [Enum].GetValues(GetType(Schema.SchemaProperties))
                            If itm.Substring(1) = x.ToString Then
                                Select Case x
                                    Case Schema.SchemaProperties.AllowedResponseActions
                                        def = ItemSchema.AllowedResponseActions
                                    Case Schema.SchemaProperties.ArchiveTag
                                        def = ItemSchema.ArchiveTag
                                    Case Schema.SchemaProperties.Attachments
                                        def = ItemSchema.Attachments
                                    Case Schema.SchemaProperties.Body
                                        def = ItemSchema.Body
                                    Case Schema.SchemaProperties.Categories
                                        def = ItemSchema.Categories
                                    Case Schema.SchemaProperties.ConversationId
                                        def = ItemSchema.ConversationId
                                    Case Schema.SchemaProperties.ConversationIndex
                                        def = PostItemSchema.ConversationIndex
                                    Case Schema.SchemaProperties.ConversationTopic
                                        def = PostItemSchema.ConversationTopic
                                    Case Schema.SchemaProperties.Culture
                                        def = ItemSchema.Culture
                                    Case Schema.SchemaProperties.DateTimeCreated
                                        def = ItemSchema.DateTimeCreated
                                    Case Schema.SchemaProperties.DateTimeReceived
                                        def = ItemSchema.DateTimeReceived
                                    Case Schema.SchemaProperties.DateTimeSent
                                        def = ItemSchema.DateTimeSent
                                    Case Schema.SchemaProperties.DisplayCc
                                        def = ItemSchema.DisplayCc
                                    Case Schema.SchemaProperties.DisplayTo
                                        def = ItemSchema.DisplayTo
                                    Case Schema.SchemaProperties.EffectiveRights
                                        def = ItemSchema.EffectiveRights
                                    Case Schema.SchemaProperties.EntityExtractionResult
                                        def = ItemSchema.EntityExtractionResult
                                    Case Schema.SchemaProperties.Flag
                                        def = ItemSchema.Flag
                                    Case Schema.SchemaProperties.From
                                        def = PostItemSchema.From
                                    Case Schema.SchemaProperties.HasAttachments
                                        def = ItemSchema.HasAttachments
                                    Case Schema.SchemaProperties.IconIndex
                                        def = ItemSchema.IconIndex
                                    Case Schema.SchemaProperties.Id
                                        def = ItemSchema.Id
                                    Case Schema.SchemaProperties.Importance
                                        def = ItemSchema.Importance
                                    Case Schema.SchemaProperties.InReplyTo
                                        def = ItemSchema.InReplyTo
                                    Case Schema.SchemaProperties.InstanceKey
                                        def = ItemSchema.InstanceKey
                                    Case Schema.SchemaProperties.InternetMessageHeaders
                                        def = ItemSchema.InternetMessageHeaders
                                    Case Schema.SchemaProperties.InternetMessageId
                                        def = PostItemSchema.InternetMessageId
                                    Case Schema.SchemaProperties.IsAssociated
                                        def = ItemSchema.IsAssociated
                                    Case Schema.SchemaProperties.IsDraft
                                        def = ItemSchema.IsDraft
                                    Case Schema.SchemaProperties.IsFromMe
                                        def = ItemSchema.IsFromMe
                                    Case Schema.SchemaProperties.IsRead
                                        def = PostItemSchema.IsRead
                                    Case Schema.SchemaProperties.IsReminderSet
                                        def = ItemSchema.IsReminderSet
                                    Case Schema.SchemaProperties.IsResend
                                        def = ItemSchema.IsResend
                                    Case Schema.SchemaProperties.IsSubmitted
                                        def = ItemSchema.IsSubmitted
                                    Case Schema.SchemaProperties.IsUnmodified
                                        def = ItemSchema.IsUnmodified
                                    Case Schema.SchemaProperties.ItemClass
                                        def = ItemSchema.ItemClass
                                    Case Schema.SchemaProperties.LastModifiedName
                                        def = ItemSchema.LastModifiedName
                                    Case Schema.SchemaProperties.LastModifiedTime
                                        def = ItemSchema.LastModifiedTime
                                    Case Schema.SchemaProperties.MimeContent
                                        def = ItemSchema.MimeContent
                                    Case Schema.SchemaProperties.NormalizedBody
                                        def = ItemSchema.NormalizedBody
                                    Case Schema.SchemaProperties.ParentFolderId
                                        def = ItemSchema.ParentFolderId
                                    Case Schema.SchemaProperties.PolicyTag
                                        def = ItemSchema.PolicyTag
                                    Case Schema.SchemaProperties.PostedTime
                                        def = PostItemSchema.PostedTime
                                    Case Schema.SchemaProperties.Preview
                                        def = ItemSchema.Preview
                                    Case Schema.SchemaProperties.References
                                        def = PostItemSchema.References
                                    Case Schema.SchemaProperties.ReminderDueBy
                                        def = ItemSchema.ReminderDueBy
                                    Case Schema.SchemaProperties.ReminderMinutesBeforeStart
                                        def = ItemSchema.ReminderMinutesBeforeStart
                                    Case Schema.SchemaProperties.RetentionDate
                                        def = ItemSchema.RetentionDate
                                    Case Schema.SchemaProperties.Sender
                                        def = PostItemSchema.Sender
                                    Case Schema.SchemaProperties.Sensitivity
                                        def = ItemSchema.Sensitivity
                                    Case Schema.SchemaProperties.Size
                                        def = ItemSchema.Size
                                    Case Schema.SchemaProperties.StoreEntryId
                                        def = ItemSchema.StoreEntryId
                                    Case Schema.SchemaProperties.Subject
                                        def = ItemSchema.Subject
                                    Case Schema.SchemaProperties.TextBody
                                        def = ItemSchema.TextBody
                                    Case Schema.SchemaProperties.UniqueBody
                                        def = ItemSchema.UniqueBody
                                    Case Schema.SchemaProperties.WebClientEditFormQueryString
                                        def = ItemSchema.WebClientEditFormQueryString
                                    Case Schema.SchemaProperties.WebClientReadFormQueryString
                                        def = ItemSchema.WebClientReadFormQueryString
                                    Case Else
                                        'Do nothing
                                End Select
                            End If
                        Next

                        ' The Contains check keeps a definition from being added twice, for
                        ' example "_Subject", which BasicPropertySet already holds, or a name
                        ' repeated in the list.
                        If def IsNot Nothing AndAlso Not sender.Contains(def) Then
                            sender.Add(def)
                        End If
                    End If

                    ' These are built for underscore names too, so "_Subject" is also requested as
                    ' an extended property named "_Subject".
                    Dim exPropertyBoolean As New ExtendedPropertyDefinition(Schema.PROPERTYID, itm.Trim(), MapiPropertyType.Boolean)
                    Dim exPropertyReal As New ExtendedPropertyDefinition(Schema.PROPERTYID, itm.Trim(), MapiPropertyType.Double)
                    Dim exPropertyInt As New ExtendedPropertyDefinition(Schema.PROPERTYID, itm.Trim(), MapiPropertyType.Integer)
                    Dim exPropertyString As New ExtendedPropertyDefinition(Schema.PROPERTYID, itm.Trim(), MapiPropertyType.String)
                    Dim exPropertyDate As New ExtendedPropertyDefinition(Schema.PROPERTYID, itm.Trim(), MapiPropertyType.SystemTime)

                    If Not sender.Contains(exPropertyBoolean) Then sender.Add(exPropertyBoolean)
                    If Not sender.Contains(exPropertyReal) Then sender.Add(exPropertyReal)
                    If Not sender.Contains(exPropertyInt) Then sender.Add(exPropertyInt)
                    If Not sender.Contains(exPropertyString) Then sender.Add(exPropertyString)
                    If Not sender.Contains(exPropertyDate) Then sender.Add(exPropertyDate)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Creates typed columns only for recognized "_Name" entries, using the column name exactly
        ''' as given and the EWS definition's .NET type. Plain names get no column here: they appear
        ''' later from extended properties found on items, or from the metadata pass in
        ''' InternalLoadDataSet. A column that already exists keeps its type, so "_Subject" stays
        ''' String.
        ''' </summary>
        Public Shared Sub AddSchemaColumns(ByRef sender As DataTable, ByVal properties As String)
            If Not String.IsNullOrEmpty(properties.Trim()) Then
                Dim arr = properties.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each itm In arr
                    If itm.StartsWith("_") Then
                        Dim def As PropertyDefinition = Nothing
                        For Each x As Schema.SchemaProperties In [Enum].GetValues(GetType(Schema.SchemaProperties))
                            If itm.Substring(1) = x.ToString Then
                                Select Case x
                                    Case Schema.SchemaProperties.AllowedResponseActions
                                        def = ItemSchema.AllowedResponseActions
                                    Case Schema.SchemaProperties.ArchiveTag
                                        def = ItemSchema.ArchiveTag
                                    Case Schema.SchemaProperties.Attachments
                                        def = ItemSchema.Attachments
                                    Case Schema.SchemaProperties.Body
                                        def = ItemSchema.Body
                                    Case Schema.SchemaProperties.Categories
                                        def = ItemSchema.Categories
                                    Case Schema.SchemaProperties.ConversationId
                                        def = ItemSchema.ConversationId
                                    Case Schema.SchemaProperties.ConversationIndex
                                        def = PostItemSchema.ConversationIndex
                                    Case Schema.SchemaProperties.ConversationTopic
                                        def = PostItemSchema.ConversationTopic
                                    Case Schema.SchemaProperties.Culture
                                        def = ItemSchema.Culture
                                    Case Schema.SchemaProperties.DateTimeCreated
                                        def = ItemSchema.DateTimeCreated
                                    Case Schema.SchemaProperties.DateTimeReceived
                                        def = ItemSchema.DateTimeReceived
                                    Case Schema.SchemaProperties.DateTimeSent
                                        def = ItemSchema.DateTimeSent
                                    Case Schema.SchemaProperties.DisplayCc
                                        def = ItemSchema.DisplayCc
                                    Case Schema.SchemaProperties.DisplayTo
                                        def = ItemSchema.DisplayTo
                                    Case Schema.SchemaProperties.EffectiveRights
                                        def = ItemSchema.EffectiveRights
                                    Case Schema.SchemaProperties.EntityExtractionResult
                                        def = ItemSchema.EntityExtractionResult
                                    Case Schema.SchemaProperties.Flag
                                        def = ItemSchema.Flag
                                    Case Schema.SchemaProperties.From
                                        def = PostItemSchema.From
                                    Case Schema.SchemaProperties.HasAttachments
                                        def = ItemSchema.HasAttachments
                                    Case Schema.SchemaProperties.IconIndex
                                        def = ItemSchema.IconIndex
                                    Case Schema.SchemaProperties.Id
                                        def = ItemSchema.Id
                                    Case Schema.SchemaProperties.Importance
                                        def = ItemSchema.Importance
                                    Case Schema.SchemaProperties.InReplyTo
                                        def = ItemSchema.InReplyTo
                                    Case Schema.SchemaProperties.InstanceKey
                                        def = ItemSchema.InstanceKey
                                    Case Schema.SchemaProperties.InternetMessageHeaders
                                        def = ItemSchema.InternetMessageHeaders
                                    Case Schema.SchemaProperties.InternetMessageId
                                        def = PostItemSchema.InternetMessageId
                                    Case Schema.SchemaProperties.IsAssociated
                                        def = ItemSchema.IsAssociated
                                    Case Schema.SchemaProperties.IsDraft
                                        def = ItemSchema.IsDraft
                                    Case Schema.SchemaProperties.IsFromMe
                                        def = ItemSchema.IsFromMe
                                    Case Schema.SchemaProperties.IsRead
                                        def = PostItemSchema.IsRead
                                    Case Schema.SchemaProperties.IsReminderSet
                                        def = ItemSchema.IsReminderSet
                                    Case Schema.SchemaProperties.IsResend
                                        def = ItemSchema.IsResend
                                    Case Schema.SchemaProperties.IsSubmitted
                                        def = ItemSchema.IsSubmitted
                                    Case Schema.SchemaProperties.IsUnmodified
                                        def = ItemSchema.IsUnmodified
                                    Case Schema.SchemaProperties.ItemClass
                                        def = ItemSchema.ItemClass
                                    Case Schema.SchemaProperties.LastModifiedName
                                        def = ItemSchema.LastModifiedName
                                    Case Schema.SchemaProperties.LastModifiedTime
                                        def = ItemSchema.LastModifiedTime
                                    Case Schema.SchemaProperties.MimeContent
                                        def = ItemSchema.MimeContent
                                    Case Schema.SchemaProperties.NormalizedBody
                                        def = ItemSchema.NormalizedBody
                                    Case Schema.SchemaProperties.ParentFolderId
                                        def = ItemSchema.ParentFolderId
                                    Case Schema.SchemaProperties.PolicyTag
                                        def = ItemSchema.PolicyTag
                                    Case Schema.SchemaProperties.PostedTime
                                        def = PostItemSchema.PostedTime
                                    Case Schema.SchemaProperties.Preview
                                        def = ItemSchema.Preview
                                    Case Schema.SchemaProperties.References
                                        def = PostItemSchema.References
                                    Case Schema.SchemaProperties.ReminderDueBy
                                        def = ItemSchema.ReminderDueBy
                                    Case Schema.SchemaProperties.ReminderMinutesBeforeStart
                                        def = ItemSchema.ReminderMinutesBeforeStart
                                    Case Schema.SchemaProperties.RetentionDate
                                        def = ItemSchema.RetentionDate
                                    Case Schema.SchemaProperties.Sender
                                        def = PostItemSchema.Sender
                                    Case Schema.SchemaProperties.Sensitivity
                                        def = ItemSchema.Sensitivity
                                    Case Schema.SchemaProperties.Size
                                        def = ItemSchema.Size
                                    Case Schema.SchemaProperties.StoreEntryId
                                        def = ItemSchema.StoreEntryId
                                    Case Schema.SchemaProperties.Subject
                                        def = ItemSchema.Subject
                                    Case Schema.SchemaProperties.TextBody
                                        def = ItemSchema.TextBody
                                    Case Schema.SchemaProperties.UniqueBody
                                        def = ItemSchema.UniqueBody
                                    Case Schema.SchemaProperties.WebClientEditFormQueryString
                                        def = ItemSchema.WebClientEditFormQueryString
                                    Case Schema.SchemaProperties.WebClientReadFormQueryString
                                        def = ItemSchema.WebClientReadFormQueryString
                                    Case Else
                                        'Do nothing
                                End Select
                            End If
                        Next

                        If def IsNot Nothing AndAlso Not sender.Columns.Contains(itm) Then
                            ' def.Type can be a non-scalar EWS type (for example the attachment
                            ' collection for "_Attachments"), in which case the column holds the
                            ' object itself.
                            sender.Columns.Add(itm, def.Type)
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Fills every row column that has a matching item property. "_Class" is also filled from
        ''' ItemClass because the fixed load table names that column "_Class". Only columns created
        ''' from the same property list that was loaded exist in the table, so each property read
        ''' here is one that was requested for the item.
        ''' </summary>
        Public Shared Sub AddSchemaColumns(ByRef sender As DataRow, ByVal memo As PostItem)
            If sender.Table.Columns.Contains("_AllowedResponseActions") Then sender("_AllowedResponseActions") = memo.AllowedResponseActions
            If sender.Table.Columns.Contains("_ArchiveTag") Then sender("_ArchiveTag") = memo.ArchiveTag
            If sender.Table.Columns.Contains("_Attachments") Then sender("_Attachments") = memo.Attachments
            If sender.Table.Columns.Contains("_Body") Then sender("_Body") = memo.Body
            If sender.Table.Columns.Contains("_Categories") Then sender("_Categories") = memo.Categories
            If sender.Table.Columns.Contains("_ConversationId") Then sender("_ConversationId") = memo.ConversationId
            If sender.Table.Columns.Contains("_ConversationIndex") Then sender("_ConversationIndex") = memo.ConversationIndex
            If sender.Table.Columns.Contains("_ConversationTopic") Then sender("_ConversationTopic") = memo.ConversationTopic
            If sender.Table.Columns.Contains("_Culture") Then sender("_Culture") = memo.Culture
            If sender.Table.Columns.Contains("_DateTimeCreated") Then sender("_DateTimeCreated") = memo.DateTimeCreated
            If sender.Table.Columns.Contains("_DateTimeReceived") Then sender("_DateTimeReceived") = memo.DateTimeReceived
            If sender.Table.Columns.Contains("_DateTimeSent") Then sender("_DateTimeSent") = memo.DateTimeSent
            If sender.Table.Columns.Contains("_DisplayCc") Then sender("_DisplayCc") = memo.DisplayCc
            If sender.Table.Columns.Contains("_DisplayTo") Then sender("_DisplayTo") = memo.DisplayTo
            If sender.Table.Columns.Contains("_EffectiveRights") Then sender("_EffectiveRights") = memo.EffectiveRights
            If sender.Table.Columns.Contains("_EntityExtractionResult") Then sender("_EntityExtractionResult") = memo.EntityExtractionResult
            If sender.Table.Columns.Contains("_Flag") Then sender("_Flag") = memo.Flag
            If sender.Table.Columns.Contains("_From") Then sender("_From") = memo.From
            If sender.Table.Columns.Contains("_HasAttachments") Then sender("_HasAttachments") = memo.HasAttachments
            If sender.Table.Columns.Contains("_IconIndex") Then sender("_IconIndex") = memo.IconIndex
            If sender.Table.Columns.Contains("_Id") Then sender("_Id") = memo.Id
            If sender.Table.Columns.Contains("_Importance") Then sender("_Importance") = memo.Importance
            If sender.Table.Columns.Contains("_InReplyTo") Then sender("_InReplyTo") = memo.InReplyTo
            If sender.Table.Columns.Contains("_InstanceKey") Then sender("_InstanceKey") = memo.InstanceKey
            If sender.Table.Columns.Contains("_InternetMessageHeaders") Then sender("_InternetMessageHeaders") = memo.InternetMessageHeaders
            If sender.Table.Columns.Contains("_InternetMessageId") Then sender("_InternetMessageId") = memo.InternetMessageId
            If sender.Table.Columns.Contains("_IsAssociated") Then sender("_IsAssociated") = memo.IsAssociated
            If sender.Table.Columns.Contains("_IsDraft") Then sender("_IsDraft") = memo.IsDraft
            If sender.Table.Columns.Contains("_IsFromMe") Then sender("_IsFromMe") = memo.IsFromMe
            If sender.Table.Columns.Contains("_IsRead") Then sender("_IsRead") = memo.IsRead
            If sender.Table.Columns.Contains("_IsReminderSet") Then sender("_IsReminderSet") = memo.IsReminderSet
            If sender.Table.Columns.Contains("_IsResend") Then sender("_IsResend") = memo.IsResend
            If sender.Table.Columns.Contains("_IsSubmitted") Then sender("_IsSubmitted") = memo.IsSubmitted
            If sender.Table.Columns.Contains("_IsUnmodified") Then sender("_IsUnmodified") = memo.IsUnmodified
            If sender.Table.Columns.Contains("_ItemClass") Then sender("_ItemClass") = memo.ItemClass
            If sender.Table.Columns.Contains("_Class") Then sender("_Class") = memo.ItemClass
            If sender.Table.Columns.Contains("_LastModifiedName") Then sender("_LastModifiedName") = memo.LastModifiedName
            If sender.Table.Columns.Contains("_LastModifiedTime") Then sender("_LastModifiedTime") = memo.LastModifiedTime
            If sender.Table.Columns.Contains("_MimeContent") Then sender("_MimeContent") = memo.MimeContent
            If sender.Table.Columns.Contains("_NormalizedBody") Then sender("_NormalizedBody") = memo.NormalizedBody
            If sender.Table.Columns.Contains("_ParentFolderId") Then sender("_ParentFolderId") = memo.ParentFolderId
            If sender.Table.Columns.Contains("_PolicyTag") Then sender("_PolicyTag") = memo.PolicyTag
            If sender.Table.Columns.Contains("_PostedTime") Then sender("_PostedTime") = memo.PostedTime
            If sender.Table.Columns.Contains("_Preview") Then sender("_Preview") = memo.Preview
            If sender.Table.Columns.Contains("_References") Then sender("_References") = memo.References
            If sender.Table.Columns.Contains("_ReminderDueBy") Then sender("_ReminderDueBy") = memo.ReminderDueBy
            If sender.Table.Columns.Contains("_ReminderMinutesBeforeStart") Then sender("_ReminderMinutesBeforeStart") = memo.ReminderMinutesBeforeStart
            If sender.Table.Columns.Contains("_RetentionDate") Then sender("_RetentionDate") = memo.RetentionDate
            If sender.Table.Columns.Contains("_Sender") Then sender("_Sender") = memo.Sender
            If sender.Table.Columns.Contains("_Sensitivity") Then sender("_Sensitivity") = memo.Sensitivity
            If sender.Table.Columns.Contains("_Size") Then sender("_Size") = memo.Size
            If sender.Table.Columns.Contains("_StoreEntryId") Then sender("_StoreEntryId") = memo.StoreEntryId
            If sender.Table.Columns.Contains("_Subject") Then sender("_Subject") = memo.Subject
            If sender.Table.Columns.Contains("_TextBody") Then sender("_TextBody") = memo.TextBody
            If sender.Table.Columns.Contains("_UniqueBody") Then sender("_UniqueBody") = memo.UniqueBody
            If sender.Table.Columns.Contains("_WebClientEditFormQueryString") Then sender("_WebClientEditFormQueryString") = memo.WebClientEditFormQueryString
            If sender.Table.Columns.Contains("_WebClientReadFormQueryString") Then sender("_WebClientReadFormQueryString") = memo.WebClientReadFormQueryString
        End Sub

        ''' <summary>
        ''' Maps each mapped property name, without the underscore, to the .NET type of its EWS
        ''' definition. It is an instance member, and a new dictionary is built on every read.
        ''' </summary>
        Public ReadOnly Property SchemaDataTypes() As Dictionary(Of String, System.Type)
            Get
                Return New Dictionary(Of String, System.Type) From {
                    {"AllowedResponseActions", ItemSchema.AllowedResponseActions.Type},
                    {"ArchiveTag", ItemSchema.ArchiveTag.Type},
                    {"Attachments", ItemSchema.Attachments.Type},
                    {"Body", ItemSchema.Body.Type},
                    {"Categories", ItemSchema.Categories.Type},
                    {"ConversationId", ItemSchema.ConversationId.Type},
                    {"ConversationIndex", PostItemSchema.ConversationIndex.Type},
                    {"ConversationTopic", PostItemSchema.ConversationTopic.Type},
                    {"Culture", ItemSchema.Culture.Type},
                    {"DateTimeCreated", ItemSchema.DateTimeCreated.Type},
                    {"DateTimeReceived", ItemSchema.DateTimeReceived.Type},
                    {"DateTimeSent", ItemSchema.DateTimeSent.Type},
                    {"DisplayCc", ItemSchema.DisplayCc.Type},
                    {"DisplayTo", ItemSchema.DisplayTo.Type},
                    {"EffectiveRights", ItemSchema.EffectiveRights.Type},
                    {"EntityExtractionResult", ItemSchema.EntityExtractionResult.Type},
                    {"Flag", ItemSchema.Flag.Type},
                    {"From", PostItemSchema.From.Type},
                    {"HasAttachments", ItemSchema.HasAttachments.Type},
                    {"IconIndex", ItemSchema.IconIndex.Type},
                    {"Id", ItemSchema.Id.Type},
                    {"Importance", ItemSchema.Importance.Type},
                    {"InReplyTo", ItemSchema.InReplyTo.Type},
                    {"InstanceKey", ItemSchema.InstanceKey.Type},
                    {"InternetMessageHeaders", ItemSchema.InternetMessageHeaders.Type},
                    {"InternetMessageId", PostItemSchema.InternetMessageId.Type},
                    {"IsAssociated", ItemSchema.IsAssociated.Type},
                    {"IsDraft", ItemSchema.IsDraft.Type},
                    {"IsFromMe", ItemSchema.IsFromMe.Type},
                    {"IsRead", PostItemSchema.IsRead.Type},
                    {"IsReminderSet", ItemSchema.IsReminderSet.Type},
                    {"IsResend", ItemSchema.IsResend.Type},
                    {"IsSubmitted", ItemSchema.IsSubmitted.Type},
                    {"IsUnmodified", ItemSchema.IsUnmodified.Type},
                    {"ItemClass", ItemSchema.ItemClass.Type},
                    {"LastModifiedName", ItemSchema.LastModifiedName.Type},
                    {"LastModifiedTime", ItemSchema.LastModifiedTime.Type},
                    {"MimeContent", ItemSchema.MimeContent.Type},
                    {"NormalizedBody", ItemSchema.NormalizedBody.Type},
                    {"ParentFolderId", ItemSchema.ParentFolderId.Type},
                    {"PolicyTag", ItemSchema.PolicyTag.Type},
                    {"PostedTime", PostItemSchema.PostedTime.Type},
                    {"Preview", ItemSchema.Preview.Type},
                    {"References", PostItemSchema.References.Type},
                    {"ReminderDueBy", ItemSchema.ReminderDueBy.Type},
                    {"ReminderMinutesBeforeStart", ItemSchema.ReminderMinutesBeforeStart.Type},
                    {"RetentionDate", ItemSchema.RetentionDate.Type},
                    {"Sender", PostItemSchema.Sender.Type},
                    {"Sensitivity", ItemSchema.Sensitivity.Type},
                    {"Size", ItemSchema.Size.Type},
                    {"StoreEntryId", ItemSchema.StoreEntryId.Type},
                    {"Subject", ItemSchema.Subject.Type},
                    {"TextBody", ItemSchema.TextBody.Type},
                    {"UniqueBody", ItemSchema.UniqueBody.Type},
                    {"WebClientEditFormQueryString", ItemSchema.WebClientEditFormQueryString.Type},
                    {"WebClientReadFormQueryString", ItemSchema.WebClientReadFormQueryString.Type}
                }
            End Get
        End Property

        ''' <summary>
        ''' Returns a new set on each read, so callers can add to it without affecting other
        ''' callers. It holds exactly the built-in properties that back the fixed columns (_Id
        ''' through _Body) that InternalLoadDataSet and AddSchemaColumns(DataRow) always read.
        ''' </summary>
        Public Shared ReadOnly Property BasicPropertySet() As PropertySet
            Get
                Return New Microsoft.Exchange.WebServices.Data.PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.IdOnly, New Microsoft.Exchange.WebServices.Data.PropertyDefinitionBase() {Microsoft.Exchange.WebServices.Data.ItemSchema.Subject, Microsoft.Exchange.WebServices.Data.ItemSchema.Categories, Microsoft.Exchange.WebServices.Data.ItemSchema.ItemClass, Microsoft.Exchange.WebServices.Data.ItemSchema.LastModifiedTime, Microsoft.Exchange.WebServices.Data.ItemSchema.Body})
            End Get
        End Property

        ''' <summary>
        ''' Same as BasicPropertySet but without Body. It is used for the FindItems view, and the
        ''' body is loaded afterwards through LoadPropertiesForItems, because the EWS FindItem
        ''' operation does not return item bodies.
        ''' </summary>
        Public Shared ReadOnly Property BasicPreQueryPropertySet() As PropertySet
            Get
                Return New Microsoft.Exchange.WebServices.Data.PropertySet(Microsoft.Exchange.WebServices.Data.BasePropertySet.IdOnly, New Microsoft.Exchange.WebServices.Data.PropertyDefinitionBase() {Microsoft.Exchange.WebServices.Data.ItemSchema.Subject, Microsoft.Exchange.WebServices.Data.ItemSchema.Categories, Microsoft.Exchange.WebServices.Data.ItemSchema.ItemClass, Microsoft.Exchange.WebServices.Data.ItemSchema.LastModifiedTime})
            End Get
        End Property

        ''' <summary>
        ''' Member names must equal the EWS property names and the column names after the
        ''' underscore. A new member also needs a Case in both Select blocks of AddCustomRange and
        ''' AddSchemaColumns(DataTable) and an assignment in AddSchemaColumns(DataRow), or it never
        ''' produces a column or a value.
        ''' </summary>
        Public Enum SchemaProperties
            AllowedResponseActions
            ArchiveTag
            Attachments
            Body
            Categories
            ConversationId
            ConversationIndex
            ConversationTopic
            Culture
            DateTimeCreated
            DateTimeReceived
            DateTimeSent
            DisplayCc
            DisplayTo
            EffectiveRights
            EntityExtractionResult
            Flag
            From
            HasAttachments
            IconIndex
            Id
            Importance
            InReplyTo
            InstanceKey
            InternetMessageHeaders
            InternetMessageId
            IsAssociated
            IsDraft
            IsFromMe
            IsRead
            IsReminderSet
            IsResend
            IsSubmitted
            IsUnmodified
            ItemClass
            LastModifiedName
            LastModifiedTime
            MimeContent
            NormalizedBody
            ParentFolderId
            PolicyTag
            PostedTime
            Preview
            References
            ReminderDueBy
            ReminderMinutesBeforeStart
            RetentionDate
            Sender
            Sensitivity
            Size
            StoreEntryId
            Subject
            TextBody
            UniqueBody
            WebClientEditFormQueryString
            WebClientReadFormQueryString
        End Enum
    End Class

    ''' <summary>
    ''' Pages through the folder's items and builds a table with one row per PostItem. It first
    ''' defines the properties to fetch, then the fixed and requested columns, then loops over
    ''' pages, adding columns for newly seen extended properties and filling rows, and finally trims
    ''' to the cap and adds empty columns for requested names that no item had. Any failure is
    ''' rewrapped as "Could not load records".
    ''' </summary>
    Private Overloads Function InternalLoadDataSet(ByVal folderUniqueId As String, ByVal strPropertyList As String, ByVal strFilter As String, ByVal strOrderBy As String, ByVal iRecordCap As Integer) As DataSet
        Try
            ' Requires a non-empty property list, because it decides which columns beyond the
            ' fixed ones the table gets.
            If String.IsNullOrEmpty(strPropertyList.Trim()) Then Throw New System.Exception("[properties] At least one Schema property name or ExtendedProperty name must be supplied.")

            Dim parentFolderId As New FolderId(folderUniqueId)

            ' A negative cap becomes 200, and zero means no limit, because every cap check below
            ' requires iRecordCap > 0.
            If iRecordCap < 0 Then iRecordCap = 200

            ' Page size of each FindItems call; iOffset moves forward by whole pages as the server
            ' reports them.
            Dim iRecordSet As Integer = 1000
            Dim iOffset As Integer = 0

            ' Loop flag; it stays True only while the server says more items exist and the cap has
            ' not been passed.
            Dim bRecurse As Boolean = True
            Dim oView As ItemView = New ItemView(iRecordSet, iOffset, OffsetBasePoint.Beginning)
            ' Shallow traversal returns only the items directly in the folder.
            oView.Traversal = ItemTraversal.Shallow
            ' oProperties is the light set for FindItems, and oItemProperties is the full set
            ' loaded onto each page of results. Both are fresh instances, so the additions below
            ' do not leak into other calls.
            Dim oProperties As PropertySet = Schema.BasicPreQueryPropertySet
            Dim oItemProperties As PropertySet = Schema.BasicPropertySet

            'Add SchemaProperties to the property set(s).
            Schema.AddCustomRange(oItemProperties, strPropertyList)

            'Do we need any extended properties.
            Dim eProperties As New PropertySet()

            'Check the orderBy columns for extended properties.
            If Not String.IsNullOrEmpty(strOrderBy.Trim()) Then

                ' Names in strOrderBy only add properties to fetch; they go into both sets so that
                ' they are present on every item. No sort order is placed on the view.
                Schema.AddCustomRange(eProperties, strOrderBy)

                'Copy extended properties to the oProperties variable.
                For Each propertyItm As PropertyDefinitionBase In eProperties
                    If Not oProperties.Contains(propertyItm) Then oProperties.Add(propertyItm)
                    If Not oItemProperties.Contains(propertyItm) Then oItemProperties.Add(propertyItm)
                Next
            End If

            Dim filterStr As String = ""

            ' A non-blank filter is passed to FindItems as its query-string argument; a blank one
            ' leaves filterStr empty.
            If Not String.IsNullOrEmpty(strFilter.Trim()) Then
                filterStr = strFilter
            End If

            'Add SchemaProperties to the property set(s).
            oView.PropertySet = oProperties

            ' The fixed columns below always exist, whatever the property list, so the save path
            ' can read _Id, _Subject, _Categories, _Class, _Body and _IsBodyHtml from a loaded
            ' table without checks.
            Dim newDataTable As New DataTable

            newDataTable.Columns.Add("_Id", GetType(String))
            newDataTable.Columns.Add("_Subject", GetType(String))
            newDataTable.Columns.Add("_Categories", GetType(String))
            newDataTable.Columns.Add("_Class", GetType(String))
            newDataTable.Columns.Add("_LastModifiedTime", GetType(DateTime))
            newDataTable.Columns.Add("_Body", GetType(String))
            newDataTable.Columns.Add("_IsBodyHtml", GetType(Boolean))

            ' Adds typed columns for recognized "_Name" entries that are not already among the
            ' fixed columns.
            Schema.AddSchemaColumns(newDataTable, strPropertyList)

            While bRecurse

                'Exit if we have collected 
                If iRecordCap > 0 And newDataTable.Rows.Count > iRecordCap Then
                    bRecurse = False
                    Exit While
                End If

                ' Each call reads one page, starting at oView.Offset, with only the pre-query
                ' properties.
                Dim oResults As FindItemsResults(Of Item) = _exchange.FindItems(parentFolderId, filterStr, oView)

                ' An empty page ends the paging, even if earlier pages were full.
                If oResults.Items Is Nothing OrElse oResults.Items.Count = 0 Then
                    'Exit the querying.
                    bRecurse = False
                    Exit While
                End If

                'Bind to all the items to raise performance.
                _exchange.LoadPropertiesForItems(oResults, oItemProperties)

                ' The next offset is read before any rows are built, so the following iteration
                ' continues from where the server says this page ended.
                bRecurse = oResults.MoreAvailable 'Continue collecting
                If oResults.NextPageOffset.HasValue Then
                    iOffset = oResults.NextPageOffset.Value
                End If
                oView.Offset = iOffset 'increase the index.

                ' First pass over the page: it adds a column for every extended property found,
                ' typed by its MAPI type. All five typed definitions of one name share one column
                ' name, so the column takes the type of the first value seen. For example,
                ' "Amount" stored as a Double gives a Double column.
                For Each foundItem As Item In oResults.Items
                    If foundItem.ExtendedProperties IsNot Nothing AndAlso foundItem.ExtendedProperties.Count > 0 Then
                        For Each exProperty As ExtendedProperty In foundItem.ExtendedProperties
                            If Not newDataTable.Columns.Contains(exProperty.PropertyDefinition.Name) Then
                                ' MapiType.ToString yields the enum member name, which is why the
                                ' cases compare against "Boolean", "Double", "Integer" and
                                ' "SystemTime".
                                Select Case exProperty.PropertyDefinition.MapiType.ToString
                                    Case "Boolean"
                                        newDataTable.Columns.Add(exProperty.PropertyDefinition.Name, GetType(Boolean))

                                    Case "Double"
                                        newDataTable.Columns.Add(exProperty.PropertyDefinition.Name, GetType(Double))

                                    Case "Integer"
                                        newDataTable.Columns.Add(exProperty.PropertyDefinition.Name, GetType(Integer))

                                    Case "SystemTime"
                                        newDataTable.Columns.Add(exProperty.PropertyDefinition.Name, GetType(Date))

                                    Case Else
                                        newDataTable.Columns.Add(exProperty.PropertyDefinition.Name, GetType(String))
                                End Select
                            End If
                        Next
                    End If
                Next

                ' Only PostItems become rows. Other item types in the folder can still add columns
                ' in the pass above, but produce no row.
                For Each foundPost As PostItem In oResults.Items.OfType(Of PostItem)()

                    Dim newDataRow As DataRow = newDataTable.NewRow()

                    Schema.AddSchemaColumns(newDataRow, foundPost)

                    ' _IsBodyHtml records the loaded body's format so that the save path can write
                    ' the body back in the same format.
                    newDataRow("_IsBodyHtml") = foundPost.Body.BodyType = BodyType.HTML

                    'Add the extended property
                    If foundPost.ExtendedProperties IsNot Nothing AndAlso foundPost.ExtendedProperties.Count > 0 Then
                        For Each exProperty As ExtendedProperty In foundPost.ExtendedProperties
                            ' A null value leaves the cell as DBNull.
                            If exProperty.Value IsNot Nothing Then
                                Select Case exProperty.PropertyDefinition.MapiType.ToString
                                    Case "Boolean"
                                        newDataRow(exProperty.PropertyDefinition.Name) = CBool(exProperty.Value)

                                    Case "Double"
                                        ' A non-numeric or non-date value for a typed property is
                                        ' skipped, which also leaves DBNull.
                                        If IsNumeric(exProperty.Value) Then
                                            newDataRow(exProperty.PropertyDefinition.Name) = CDbl(exProperty.Value)
                                        End If

                                    Case "Integer"
                                        If IsNumeric(exProperty.Value) Then
                                            newDataRow(exProperty.PropertyDefinition.Name) = CInt(exProperty.Value)
                                        End If

                                    Case "SystemTime"
                                        If IsDate(exProperty.Value) Then
                                            newDataRow(exProperty.PropertyDefinition.Name) = CDate(exProperty.Value)
                                        End If

                                    Case Else
                                        newDataRow(exProperty.PropertyDefinition.Name) = exProperty.Value.ToString()
                                End Select
                            End If
                        Next
                    End If

                    newDataTable.Rows.Add(newDataRow)

                Next
            End While

            'limit.
            If iRecordCap > 0 And newDataTable.Rows.Count > iRecordCap Then
                ' Keeps only the first iRecordCap rows in load order. For example, cap 200 with
                ' 1000 collected rows keeps rows 0 to 199, and CopyToDataTable keeps the column
                ' layout.
                newDataTable = (From t In newDataTable Select t).Take(iRecordCap).CopyToDataTable
            End If

            'MetaData
            For Each itm As PropertyDefinitionBase In oItemProperties
                If TypeOf itm Is Microsoft.Exchange.WebServices.Data.PropertyDefinition Then
                    If Not newDataTable.Columns.Contains(DirectCast(itm, PropertyDefinition).Name) AndAlso Not newDataTable.Columns.Contains("_" & DirectCast(itm, PropertyDefinition).Name) Then
                        newDataTable.Columns.Add(DirectCast(itm, PropertyDefinition).Name, GetType(String))
                    End If
                ElseIf TypeOf itm Is Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition Then
                    If Not newDataTable.Columns.Contains(DirectCast(itm, ExtendedPropertyDefinition).Name) AndAlso Not newDataTable.Columns.Contains("_" & DirectCast(itm, ExtendedPropertyDefinition).Name) Then
                        newDataTable.Columns.Add(DirectCast(itm, ExtendedPropertyDefinition).Name, GetType(String))
                    End If
                End If
            Next

            ' The table is named by folder unique id here; LoadDataSet replaces this with the
            ' display name.
            newDataTable.TableName = parentFolderId.UniqueId
            ' Marks every row Unchanged, so that a later SaveDataSet only sees the caller's own
            ' edits as changes.
            newDataTable.AcceptChanges()

            Dim newDataSet As New DataSet(parentFolderId.UniqueId)
            newDataSet.Tables.Add(newDataTable)

            Return newDataSet
        Catch ex As Exception
            Throw New System.Exception("Could not load records: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves the first table of the DataSet to the folder named by its TableName. Added, modified
    ''' and deleted rows go to InternalInsert, InternalUpdate and InternalDelete, and any further
    ''' tables are ignored.
    ''' </summary>
    Private Sub InternalSaveDataSet(ByVal ido As DataSet)
        Try
            'Make sure the data is ok.
            If ido Is Nothing Then Exit Sub
            If ido.Tables.Count = 0 Then Exit Sub
            If ido.Tables(0).Rows.Count = 0 Then Exit Sub
            ' The TableName is looked up as a folder display name, as LoadDataSet sets it, so a
            ' blank name is rejected before any lookup.
            If ido.Tables(0).TableName.Trim() = "" Then Throw New Exception("DataTable.TableName must be the folder's name")

            ' Folder lookup happens before any change is sent, so an unknown folder fails the
            ' whole save with nothing written.
            Dim folderUniqueId As String = Me.InternalFindFolder(ido.Tables(0).TableName)

            Dim addedChanges As DataTable
            Dim deletedChanges As DataTable
            Dim modifiedChanges As DataTable

            ' GetChanges returns detached copies holding only rows in the given state, or Nothing
            ' when there are none.
            addedChanges = ido.Tables(0).GetChanges(DataRowState.Added)
            deletedChanges = ido.Tables(0).GetChanges(DataRowState.Deleted)
            modifiedChanges = ido.Tables(0).GetChanges(DataRowState.Modified)
            ' The three copies are named by folder unique id because InternalInsert,
            ' InternalUpdate and InternalDelete each build their FolderId from TableName.
            For Each changes As DataTable In {addedChanges, deletedChanges, modifiedChanges}
                If changes IsNot Nothing Then changes.TableName = folderUniqueId
            Next

            If addedChanges IsNot Nothing AndAlso addedChanges.Rows.Count > 0 Then
                ' The caller's added rows are captured before the insert, while they are still in
                ' the Added state. The copy-back below pairs them by index with addedChanges, so
                ' both must hold the added rows in the same order.
                Dim addedRows() As DataRow = ido.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState = DataRowState.Added).ToArray()
                Me.InternalInsert(addedChanges)

                'The new ids go back into the caller's rows, so they can be updated or deleted later.
                For Each col As String In {"_Id", "_LastModifiedTime"}
                    ' InternalInsert adds _Id and _LastModifiedTime to the copy when they are
                    ' missing, so the caller's table gets the same columns with the copy's types
                    ' before the values are copied across.
                    If Not ido.Tables(0).Columns.Contains(col) Then ido.Tables(0).Columns.Add(col, addedChanges.Columns(col).DataType)
                    For i = 0 To addedRows.Length - 1
                        addedRows(i)(col) = addedChanges.Rows(i)(col)
                    Next
                Next
            End If

            ' Changes are applied in the order insert, update, delete.
            If modifiedChanges IsNot Nothing AndAlso modifiedChanges.Rows.Count > 0 Then
                Me.InternalUpdate(modifiedChanges)
            End If

            If deletedChanges IsNot Nothing AndAlso deletedChanges.Rows.Count > 0 Then
                Me.InternalDelete(deletedChanges)
            End If

            ' Accepting here removes deleted rows and marks all rows Unchanged, so the same
            ' DataSet can be edited and saved again without resending earlier changes.
            ido.AcceptChanges()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates one PostItem for each row of the Added-rows copy. Plain columns become extended
    ''' properties, and the fixed underscore columns set categories, item class, subject and body.
    ''' Items are created in batches of 100, and each row then receives the server's id and
    ''' last-modified time.
    ''' </summary>
    Private Sub InternalInsert(ByRef table As DataTable)
        Try

            ' TableName holds the folder unique id set by InternalSaveDataSet.
            Dim parentFolderId As New FolderId(table.TableName)

            ' The fixed columns are added if missing, so that the reads of _Categories, _Class,
            ' _Subject, _Body and _IsBodyHtml below never hit an absent column.
            If Not table.Columns.Contains("_Id") Then table.Columns.Add("_Id", GetType(String))
            If Not table.Columns.Contains("_Subject") Then table.Columns.Add("_Subject", GetType(String))
            If Not table.Columns.Contains("_Categories") Then table.Columns.Add("_Categories", GetType(String))
            If Not table.Columns.Contains("_Class") Then table.Columns.Add("_Class", GetType(String))
            If Not table.Columns.Contains("_LastModifiedTime") Then table.Columns.Add("_LastModifiedTime", GetType(DateTime))
            If Not table.Columns.Contains("_Body") Then table.Columns.Add("_Body", GetType(String))
            If Not table.Columns.Contains("_IsBodyHtml") Then table.Columns.Add("_IsBodyHtml", GetType(Boolean))

            ''********************************************************************************************
            Dim ExtendedProperties As PropertySet = Schema.BasicPropertySet

            For Each sCol As DataColumn In table.Columns

                If sCol.ColumnName.StartsWith("_") Then
                    Continue For
                End If

                Select Case sCol.DataType.Name
                    Case "Boolean"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Boolean))

                    Case "Double"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Double))

                    Case "Integer", "Int32"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Integer))

                    Case "Date", "DateTime"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.SystemTime))

                    Case Else
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.String))

                End Select
            Next


            ''********************************************************************************************
            table.AcceptChanges()

            Dim listOfMessages As New List(Of PostItem)
            Dim saveIndex As Integer = 0

            ' Each row is turned into a new item bound to the current service; nothing is sent
            ' until its batch is full.
            For i = 0 To table.Rows.Count - 1

                Dim thatRow As DataRow = table.Rows(i)
                Dim memo As PostItem = New PostItem(_exchange)

                For Each thatColumn As DataColumn In table.Columns

                    ' Underscore columns and null or empty cells are skipped, so an empty cell
                    ' creates no extended property at all.
                    If thatColumn.ColumnName.StartsWith("_") OrElse thatRow.IsNull(thatColumn) Then
                        Continue For
                    ElseIf String.IsNullOrEmpty(thatRow(thatColumn).ToString()) Then
                        Continue For
                    End If

                    ' The MAPI type comes from the column's CLR type name: Boolean, Double, Int32
                    ' and DateTime map directly, and every other type is stored as a string. For
                    ' example, a Decimal value 12.5 is stored as the String "12.5".
                    Select Case thatColumn.DataType.Name
                        Case "Boolean"
                            memo.SetExtendedProperty(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, thatColumn.ColumnName, MapiPropertyType.Boolean), CBool(thatRow(thatColumn)))

                        Case "Double"
                            memo.SetExtendedProperty(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, thatColumn.ColumnName, MapiPropertyType.Double), CDbl(thatRow(thatColumn)))

                        Case "Integer", "Int32"
                            memo.SetExtendedProperty(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, thatColumn.ColumnName, MapiPropertyType.Integer), CInt(thatRow(thatColumn)))

                        Case "Date", "DateTime"
                            memo.SetExtendedProperty(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, thatColumn.ColumnName, MapiPropertyType.SystemTime), CDate(thatRow(thatColumn)))

                        Case Else
                            memo.SetExtendedProperty(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, thatColumn.ColumnName, MapiPropertyType.String), thatRow(thatColumn).ToString())

                    End Select
                Next

                ' Categories are split on commas with empty entries dropped, so "A,,B" gives A and
                ' B. Spaces are kept, so "A, B" gives "A" and " B".
                Dim categoriesVal As String = thatRow("_Categories").ToString

                If categoriesVal.Trim <> "" Then
                    For Each cat As String In categoriesVal.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                        memo.Categories.Add(cat)
                    Next
                End If

                ' Blank _Class, _Subject or _Body cells leave the new item's default values in
                ' place.
                If thatRow("_Class").ToString.Trim <> "" Then
                    memo.ItemClass = thatRow("_Class").ToString()
                End If

                If thatRow("_Subject").ToString.Trim <> "" Then
                    memo.Subject = thatRow("_Subject").ToString()
                End If

                If thatRow("_Body").ToString.Trim <> "" Then
                    ' The body is stored as HTML unless _IsBodyHtml is explicitly False, so a null
                    ' flag means HTML.
                    If Not thatRow.IsNull("_IsBodyHtml") AndAlso Not CBool(thatRow("_IsBodyHtml")) Then
                        memo.Body = New MessageBody(BodyType.Text, thatRow("_Body").ToString())
                    Else
                        memo.Body = New MessageBody(BodyType.HTML, thatRow("_Body").ToString())
                    End If
                End If

                listOfMessages.Add(memo)

                ''Save
                If (listOfMessages.Count = 100) Or (listOfMessages.Count > 0 And i = table.Rows.Count - 1) Then
                    ' SaveOnly stores the items in the folder without sending anything. After the
                    ' call each item object carries its new server id.
                    _exchange.CreateItems(listOfMessages, parentFolderId, MessageDisposition.SaveOnly, SendInvitationsMode.SendToNone)

                    Dim listOfMessageIds As New List(Of ItemId)

                    For j = 0 To listOfMessages.Count - 1
                        listOfMessageIds.Add(listOfMessages(j).Id)
                    Next

                    ' Binds the new ids again to read the server-assigned LastModifiedTime, which
                    ' the created item objects do not hold yet.
                    Dim results As ServiceResponseCollection(Of GetItemResponse) = _exchange.BindToItems(listOfMessageIds, New PropertySet(ItemSchema.Id, ItemSchema.LastModifiedTime))

                    For k = 0 To results.Count - 1
                        ' Results are written back to rows starting at saveIndex, which relies on
                        ' the responses following the order of the ids sent. saveIndex moves by
                        ' 100, so it must change together with the batch size.
                        table.Rows(saveIndex + k)("_Id") = results(k).Item.Id.UniqueId
                        table.Rows(saveIndex + k)("_LastModifiedTime") = results(k).Item.LastModifiedTime
                    Next

                    listOfMessages.Clear()
                    saveIndex += 100
                End If

            Next
            ' Accepts the written ids so the copy reads as unchanged; InternalSaveDataSet then
            ' copies _Id and _LastModifiedTime into the caller's rows.
            table.AcceptChanges()
        Catch ex As Exception
            Throw New System.Exception("Could not save records: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the server items whose _Id appears in the Deleted-rows copy, in batches of 100, and
    ''' then empties the copy. Without an _Id column no item can be addressed, so the method fails
    ''' at once.
    ''' </summary>
    Private Sub InternalDelete(ByRef table As DataTable)
        Try
            If Not table.Columns.Contains("_Id") Then Throw New System.Exception("Table is missing ""_Id"" (MessageId) column")

            ' Built from the folder id in TableName, although deletion is addressed by item id
            ' alone.
            Dim parentFolderId As New FolderId(table.TableName)

            Dim listOfMessages As New List(Of ItemId)

            'Because datatable.AcceptChanges() always follow an delete action.
            '  Means that the changes always have to be revereted.
            table.RejectChanges()

            For i = 0 To table.Rows.Count - 1
                listOfMessages.Add(New ItemId(table.Rows(i)("_Id").ToString()))

                ' Batches of 100 ids; for example, 130 deleted rows give calls of 100 and 30.
                If (listOfMessages.Count = 100) Or (listOfMessages.Count > 0 And i = table.Rows.Count - 1) Then
                    ' HardDelete removes the items permanently instead of moving them to Deleted
                    ' Items, and SendToNone sends no cancellations.
                    _exchange.DeleteItems(listOfMessages, DeleteMode.HardDelete, SendCancellationsMode.SendToNone, AffectedTaskOccurrence.AllOccurrences)
                    listOfMessages.Clear()
                End If
            Next

            'Clear the table
            table.Clear()
            ' Leaves the copy empty and unchanged; the caller's own table drops its deleted rows
            ' when InternalSaveDataSet accepts changes.
            table.AcceptChanges()
        Catch ex As Exception
            Throw New System.Exception("Could not save records: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites existing server items from the Modified-rows copy in batches of 100. Each batch
    ''' binds the items by _Id with the table's extended properties, sets, converts or removes each
    ''' extended value from the row, replaces categories, and overwrites item class, subject and
    ''' body when those cells are not blank. It then writes the items back and copies their ids and
    ''' times into the rows.
    ''' </summary>
    Private Sub InternalUpdate(ByRef table As DataTable)
        Try
            If Not table.Columns.Contains("_Id") Then Throw New System.Exception("Table is missing ""_Id"" (MessageId) column")

            Dim parentFolderId As New FolderId(table.TableName)

            ' Missing fixed columns are added as empty columns, so that the reads below return
            ' blank values instead of throwing, and blank values leave those properties untouched.
            If Not table.Columns.Contains("_Subject") Then table.Columns.Add("_Subject", GetType(String))
            If Not table.Columns.Contains("_Categories") Then table.Columns.Add("_Categories", GetType(String))
            If Not table.Columns.Contains("_Class") Then table.Columns.Add("_Class", GetType(String))
            If Not table.Columns.Contains("_LastModifiedTime") Then table.Columns.Add("_LastModifiedTime", GetType(DateTime))
            If Not table.Columns.Contains("_Body") Then table.Columns.Add("_Body", GetType(String))
            If Not table.Columns.Contains("_IsBodyHtml") Then table.Columns.Add("_IsBodyHtml", GetType(Boolean))

            ''********************************************************************************************
            Dim ExtendedProperties As PropertySet = Schema.BasicPropertySet

            For Each sCol As DataColumn In table.Columns

                If sCol.ColumnName.StartsWith("_") Then
                    Continue For
                End If

                Select Case sCol.DataType.Name
                    Case "Boolean"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Boolean))

                    Case "Double"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Double))

                    Case "Integer", "Int32"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.Integer))

                    Case "Date", "DateTime"
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.SystemTime))

                    Case Else
                        ExtendedProperties.Add(New Microsoft.Exchange.WebServices.Data.ExtendedPropertyDefinition(Schema.PROPERTYID, sCol.ColumnName, MapiPropertyType.String))

                End Select
            Next


            ''********************************************************************************************
            Dim listOfMessageIds As New List(Of ItemId)
            Dim saveIndex As Integer = 0

            ' Rows keep their edited values after being accepted; accepting only clears their
            ' Modified state, so the copy is clean once the loop ends.
            table.AcceptChanges()

            For i = 0 To table.Rows.Count - 1

                Dim thatRow As DataRow = table.Rows(i)
                ' Ids are collected row by row; a batch is bound and saved when 100 are gathered
                ' or the last row is reached.
                listOfMessageIds.Add(New ItemId(thatRow("_Id").ToString))

                If (listOfMessageIds.Count = 100) Or (listOfMessageIds.Count > 0 And i = table.Rows.Count - 1) Then
                    ' Binding fetches the current server values, including any extended properties
                    ' that already exist for the table's columns.
                    Dim results As ServiceResponseCollection(Of GetItemResponse) = _exchange.BindToItems(listOfMessageIds, ExtendedProperties)
                    Dim listOfMessages As New List(Of Item)

                    For j = 0 To results.Count - 1

                        ' Result j belongs to row saveIndex + j, which relies on responses coming
                        ' back in the order of the ids sent.
                        thatRow = table.Rows(saveIndex + j)
                        Dim memo As Item = results(j).Item

                        'A column the item has no property for yet gets one, so the loop below saves its value too.
                        For Each propertyItm As PropertyDefinitionBase In ExtendedProperties
                            Dim exDefinition As ExtendedPropertyDefinition = TryCast(propertyItm, ExtendedPropertyDefinition)
                            ' The property is added only when the cell has a value and the item
                            ' lacks a property of that name, so existing typed properties are
                            ' converted by the loop below rather than duplicated.
                            If exDefinition IsNot Nothing AndAlso Not thatRow.IsNull(exDefinition.Name) AndAlso Not memo.ExtendedProperties.Any(Function(p) p.PropertyDefinition.Name = exDefinition.Name) Then
                                memo.SetExtendedProperty(exDefinition, thatRow(exDefinition.Name))
                            End If
                        Next

                        If memo.ExtendedProperties IsNot Nothing AndAlso memo.ExtendedProperties.Count > 0 Then
                            ' Runs backwards because RemoveExtendedProperty shrinks the
                            ' collection; a forward index would skip the entry that follows each
                            ' removal. Every name here comes from a table column, so the cell
                            ' lookups cannot miss.
                            For n = memo.ExtendedProperties.Count - 1 To 0 Step -1

                                Dim extPropertyName As String = memo.ExtendedProperties(n).PropertyDefinition.Name

                                ' An empty or null cell removes the property from the server item,
                                ' which is how a value is cleared.
                                If thatRow.IsNull(extPropertyName) OrElse String.IsNullOrEmpty(thatRow(extPropertyName).ToString()) Then
                                    memo.RemoveExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition)
                                Else
                                    Select Case memo.ExtendedProperties(n).PropertyDefinition.MapiType.ToString
                                        Case "Boolean"
                                            ' A numeric cell counts as True when non-zero, so "0"
                                            ' gives False and "2" gives True. Any other text
                                            ' counts as True only when it equals "true" after
                                            ' trimming and lowercasing, so "Yes" gives False.
                                            If IsNumeric(thatRow(extPropertyName)) Then
                                                memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, CInt(thatRow(extPropertyName)) <> 0)
                                            Else
                                                memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, thatRow(extPropertyName).ToString().Trim().ToLower = "true")
                                            End If

                                        Case "Double"
                                            ' A cell that fails the numeric or date check leaves
                                            ' the item's existing value in place.
                                            If IsNumeric(thatRow(extPropertyName)) Then
                                                memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, CDbl(thatRow(extPropertyName)))
                                            End If

                                        Case "Integer"
                                            If IsNumeric(thatRow(extPropertyName)) Then
                                                memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, CInt(thatRow(extPropertyName)))
                                            End If

                                        Case "SystemTime"
                                            If IsDate(thatRow(extPropertyName)) Then
                                                memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, CDate(thatRow(extPropertyName)))
                                            End If

                                        Case Else
                                            memo.SetExtendedProperty(memo.ExtendedProperties(n).PropertyDefinition, thatRow(extPropertyName).ToString())
                                    End Select
                                End If
                            Next
                        End If

                        ''- Update categories.
                        memo.Categories.Clear()

                        Dim categoriesVal As String = thatRow("_Categories").ToString

                        If categoriesVal.Trim <> "" Then
                            For Each cat As String In categoriesVal.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                                memo.Categories.Add(cat)
                            Next
                        End If

                        ' A blank _Class, _Subject or _Body cell leaves the server value as it
                        ' was, unlike categories and extended properties, which a blank cell
                        ' clears.
                        If thatRow("_Class").ToString.Trim <> "" Then
                            memo.ItemClass = thatRow("_Class").ToString()
                        End If

                        If thatRow("_Subject").ToString.Trim <> "" Then
                            memo.Subject = thatRow("_Subject").ToString()
                        End If

                        If thatRow("_Body").ToString.Trim <> "" Then
                            If Not thatRow.IsNull("_IsBodyHtml") AndAlso Not CBool(thatRow("_IsBodyHtml")) Then
                                memo.Body = New MessageBody(BodyType.Text, thatRow("_Body").ToString())
                            Else
                                memo.Body = New MessageBody(BodyType.HTML, thatRow("_Body").ToString())
                            End If
                        End If

                        listOfMessages.Add(memo)
                    Next

                    ' AlwaysOverwrite writes the values even if the item changed on the server
                    ' since it was bound, and SaveOnly sends nothing.
                    _exchange.UpdateItems(listOfMessages, parentFolderId, ConflictResolutionMode.AlwaysOverwrite, MessageDisposition.SaveOnly, SendInvitationsOrCancellationsMode.SendToNone)

                    ' Copies back the Id and LastModifiedTime that each item object holds after
                    ' the update.
                    For k = 0 To listOfMessages.Count - 1
                        table.Rows(saveIndex + k)("_Id") = listOfMessages(k).Id.UniqueId
                        table.Rows(saveIndex + k)("_LastModifiedTime") = listOfMessages(k).LastModifiedTime
                    Next

                    listOfMessageIds.Clear()
                    ' Advances by the batch size, which keeps row indexes aligned with the next
                    ' batch's results.
                    saveIndex += 100
                End If

            Next
            ' Accepts the written ids and times so that the copy ends with no pending changes.
            table.AcceptChanges()
        Catch ex As Exception
            Throw New System.Exception("Could not save records: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the unique id of the first direct child of the mailbox's message folder root whose
    ''' display name equals folderName exactly. Only the first 100 child folders are examined,
    ''' because the view is not paged, and a missing name raises an exception rather than returning
    ''' empty.
    ''' </summary>
    Private Function InternalGetFolderId(ByVal mailboxOrUsername As String, ByVal folderName As String) As String
        Try
            'Check if username or folderName are null or empty
            If String.IsNullOrEmpty(mailboxOrUsername) Then Throw New Exception("Mailbox Or Username must be provided!")
            If String.IsNullOrEmpty(folderName) Then Throw New Exception("Folder Name must be provided!")

            'Define the parent folder.
            Dim rootFolderId As FolderId = New FolderId(WellKnownFolderName.MsgFolderRoot, mailboxOrUsername)

            'Populate the properties we want to get for the folders.
            Dim view As FolderView = New FolderView(100)
            ' Only the id and display name are fetched, which is all the name match needs.
            view.PropertySet = New PropertySet(BasePropertySet.IdOnly, {FolderSchema.DisplayName})
            view.Traversal = FolderTraversal.Shallow

            Dim findFolders As FindFoldersResults = _exchange.FindFolders(rootFolderId, view)

            For Each childFolder As Folder In findFolders
                If childFolder.DisplayName = folderName Then
                    Return childFolder.Id.UniqueId
                End If
            Next

            'If we reach this point then the folder has not been found.
            Throw New Exception("Could not find folder """ & folderName & """ for: " & mailboxOrUsername)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same search as InternalGetFolderId, but under the public folders root opened for the given
    ''' mailbox, with the same 100-folder limit and exact display-name match.
    ''' </summary>
    Private Function InternalGetPublicFolderId(ByVal mailboxOrUsername As String, ByVal folderName As String) As String
        Try
            'Check if username or folderName are null or empty
            If String.IsNullOrEmpty(mailboxOrUsername) Then Throw New System.Exception("Mailbox Or Username must be provided!")
            If String.IsNullOrEmpty(folderName) Then Throw New System.Exception("Folder Name must be provided!")

            'Define the parent folder.
            Dim rootFolderId As FolderId = New FolderId(WellKnownFolderName.PublicFoldersRoot, mailboxOrUsername)

            'Populate the properties we want to get for the folders.
            Dim view As FolderView = New FolderView(100)
            view.PropertySet = New PropertySet(BasePropertySet.IdOnly, {FolderSchema.DisplayName})
            view.Traversal = FolderTraversal.Shallow

            Dim findFolders As FindFoldersResults = _exchange.FindFolders(rootFolderId, view)

            For Each childFolder As Folder In findFolders
                If childFolder.DisplayName = folderName Then
                    Return childFolder.Id.UniqueId
                End If
            Next

            'If we reach this point then the folder has not been found.
            Throw New System.Exception("Could not find folder """ & folderName & """ for: " & mailboxOrUsername)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Names the three kinds of change that InternalSaveDataSet handles; the shown save path
    ''' chooses the operation from DataRowState, not from these values.
    ''' </summary>
    Public Enum SaveAction
        Insert
        Delete
        Update
    End Enum
End Class
