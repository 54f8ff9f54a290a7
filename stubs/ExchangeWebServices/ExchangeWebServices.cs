// Stand-in for the mail server's managed API (Microsoft.Exchange.WebServices.Data): not the mail
// server, only the members that 001's ExchangeClient calls, over a store kept in a folder of this
// machine: the ExchangeStoreFolder setting of the program's .config, else ExchangeStore under the
// user's local application data (ExchangeService.StoreFolder changes it while the program runs).
// A mailbox's folders are the directories <store>/<mailbox>/<folder name>, public folders are
// <store>/Public Folders/<folder name>, and each post item is one XML file in its folder.
// Credentials are kept, not checked. A FindItems query is a list of words, each of which must
// appear in an item's subject, body or categories.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
	/// <summary>
	/// Every item is stored as a PostItem written to XML: CreateItems and UpdateItems save through
	/// Item.ToXml, and FindItems and BindToItems read back through Item.FromXml, which parses each
	/// extended property value by its MAPI type. Item.Show narrows an item's visible extended
	/// properties to the requested property set, and Store maps folder and item ids back to paths
	/// under ExchangeService.StoreFolder.
	/// </summary>
	public enum ExchangeVersion { Exchange2013_SP1 }
	public enum WellKnownFolderName { MsgFolderRoot, PublicFoldersRoot }
	public enum BasePropertySet { IdOnly, FirstClassProperties }
	public enum FolderTraversal { Shallow, Deep }
	public enum ItemTraversal { Shallow, SoftDeleted, Associated }
	public enum OffsetBasePoint { Beginning, End }
	public enum MapiPropertyType { Boolean, Double, Integer, String, SystemTime }
	public enum BodyType { HTML, Text }
	public enum MessageDisposition { SaveOnly, SendOnly, SendAndSaveCopy }
	public enum SendInvitationsMode { SendToNone, SendOnlyToAll, SendToAllAndSaveCopy }
	public enum SendInvitationsOrCancellationsMode { SendToNone, SendOnlyToAll, SendToAllAndSaveCopy }
	public enum SendCancellationsMode { SendToNone, SendOnlyToAll, SendToAllAndSaveCopy }
	public enum ConflictResolutionMode { NeverOverwrite, AutoResolve, AlwaysOverwrite }
	public enum DeleteMode { HardDelete, SoftDelete, MoveToDeletedItems }
	public enum AffectedTaskOccurrence { AllOccurrences, SpecifiedOccurrenceOnly }

	public class WebCredentials
	{
		public WebCredentials(string username, string password) { Username = username; Password = password; }
		public string Username { get; private set; }
		public string Password { get; private set; }
	}

	public abstract class PropertyDefinitionBase
	{
	}

	public class PropertyDefinition : PropertyDefinitionBase
	{
		internal PropertyDefinition(string name, Type type) { Name = name; Type = type; }
		public string Name { get; private set; }
		public Type Type { get; private set; }
	}

	/// <summary>
	/// A named property of a property set; equal definitions have the same set, name and type.
	/// </summary>
	public class ExtendedPropertyDefinition : PropertyDefinitionBase
	{
		public ExtendedPropertyDefinition(Guid propertySetId, string name, MapiPropertyType mapiType)
		{
			PropertySetId = propertySetId;
			Name = name;
			MapiType = mapiType;
		}

		public Guid PropertySetId { get; private set; }
		public string Name { get; private set; }
		public MapiPropertyType MapiType { get; private set; }

		public override bool Equals(object obj)
		{
			ExtendedPropertyDefinition other = obj as ExtendedPropertyDefinition;
			return other != null && other.PropertySetId == PropertySetId && other.Name == Name && other.MapiType == MapiType;
		}

		public override int GetHashCode() { return (PropertySetId + Name + MapiType).GetHashCode(); }
	}

	public class PropertySet : IEnumerable<PropertyDefinitionBase>
	{
		private readonly List<PropertyDefinitionBase> properties = new List<PropertyDefinitionBase>();

		public PropertySet() { }
		public PropertySet(params PropertyDefinitionBase[] properties) { this.properties.AddRange(properties); }
		/// <summary>
		/// The base property set is ignored, so only the listed properties are requested; in the
		/// managed API, FirstClassProperties also brings in the item's first-class properties.
		/// </summary>
		public PropertySet(BasePropertySet basePropertySet, params PropertyDefinitionBase[] properties) : this(properties) { }

		public void Add(PropertyDefinitionBase property) { properties.Add(property); }
		public bool Contains(PropertyDefinitionBase property) { return properties.Contains(property); }
		public IEnumerator<PropertyDefinitionBase> GetEnumerator() { return properties.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return properties.GetEnumerator(); }
	}

	public static class ItemSchema
	{
		public static readonly PropertyDefinition AllowedResponseActions = new PropertyDefinition("AllowedResponseActions", typeof(string));
		public static readonly PropertyDefinition ArchiveTag = new PropertyDefinition("ArchiveTag", typeof(string));
		public static readonly PropertyDefinition Attachments = new PropertyDefinition("Attachments", typeof(string));
		public static readonly PropertyDefinition Body = new PropertyDefinition("Body", typeof(MessageBody));
		public static readonly PropertyDefinition Categories = new PropertyDefinition("Categories", typeof(StringList));
		public static readonly PropertyDefinition ConversationId = new PropertyDefinition("ConversationId", typeof(string));
		public static readonly PropertyDefinition Culture = new PropertyDefinition("Culture", typeof(string));
		public static readonly PropertyDefinition DateTimeCreated = new PropertyDefinition("DateTimeCreated", typeof(DateTime));
		public static readonly PropertyDefinition DateTimeReceived = new PropertyDefinition("DateTimeReceived", typeof(DateTime));
		public static readonly PropertyDefinition DateTimeSent = new PropertyDefinition("DateTimeSent", typeof(DateTime));
		public static readonly PropertyDefinition DisplayCc = new PropertyDefinition("DisplayCc", typeof(string));
		public static readonly PropertyDefinition DisplayTo = new PropertyDefinition("DisplayTo", typeof(string));
		public static readonly PropertyDefinition EffectiveRights = new PropertyDefinition("EffectiveRights", typeof(string));
		public static readonly PropertyDefinition EntityExtractionResult = new PropertyDefinition("EntityExtractionResult", typeof(string));
		public static readonly PropertyDefinition Flag = new PropertyDefinition("Flag", typeof(string));
		public static readonly PropertyDefinition HasAttachments = new PropertyDefinition("HasAttachments", typeof(bool));
		public static readonly PropertyDefinition IconIndex = new PropertyDefinition("IconIndex", typeof(string));
		public static readonly PropertyDefinition Id = new PropertyDefinition("Id", typeof(ItemId));
		public static readonly PropertyDefinition Importance = new PropertyDefinition("Importance", typeof(string));
		public static readonly PropertyDefinition InReplyTo = new PropertyDefinition("InReplyTo", typeof(string));
		public static readonly PropertyDefinition InstanceKey = new PropertyDefinition("InstanceKey", typeof(string));
		public static readonly PropertyDefinition InternetMessageHeaders = new PropertyDefinition("InternetMessageHeaders", typeof(string));
		public static readonly PropertyDefinition IsAssociated = new PropertyDefinition("IsAssociated", typeof(bool));
		public static readonly PropertyDefinition IsDraft = new PropertyDefinition("IsDraft", typeof(bool));
		public static readonly PropertyDefinition IsFromMe = new PropertyDefinition("IsFromMe", typeof(bool));
		public static readonly PropertyDefinition IsReminderSet = new PropertyDefinition("IsReminderSet", typeof(bool));
		public static readonly PropertyDefinition IsResend = new PropertyDefinition("IsResend", typeof(bool));
		public static readonly PropertyDefinition IsSubmitted = new PropertyDefinition("IsSubmitted", typeof(bool));
		public static readonly PropertyDefinition IsUnmodified = new PropertyDefinition("IsUnmodified", typeof(bool));
		public static readonly PropertyDefinition ItemClass = new PropertyDefinition("ItemClass", typeof(string));
		public static readonly PropertyDefinition LastModifiedName = new PropertyDefinition("LastModifiedName", typeof(string));
		public static readonly PropertyDefinition LastModifiedTime = new PropertyDefinition("LastModifiedTime", typeof(DateTime));
		public static readonly PropertyDefinition MimeContent = new PropertyDefinition("MimeContent", typeof(string));
		public static readonly PropertyDefinition NormalizedBody = new PropertyDefinition("NormalizedBody", typeof(string));
		public static readonly PropertyDefinition ParentFolderId = new PropertyDefinition("ParentFolderId", typeof(string));
		public static readonly PropertyDefinition PolicyTag = new PropertyDefinition("PolicyTag", typeof(string));
		public static readonly PropertyDefinition Preview = new PropertyDefinition("Preview", typeof(string));
		public static readonly PropertyDefinition ReminderDueBy = new PropertyDefinition("ReminderDueBy", typeof(DateTime));
		public static readonly PropertyDefinition ReminderMinutesBeforeStart = new PropertyDefinition("ReminderMinutesBeforeStart", typeof(int));
		public static readonly PropertyDefinition RetentionDate = new PropertyDefinition("RetentionDate", typeof(DateTime));
		public static readonly PropertyDefinition Sensitivity = new PropertyDefinition("Sensitivity", typeof(string));
		public static readonly PropertyDefinition Size = new PropertyDefinition("Size", typeof(int));
		public static readonly PropertyDefinition StoreEntryId = new PropertyDefinition("StoreEntryId", typeof(string));
		public static readonly PropertyDefinition Subject = new PropertyDefinition("Subject", typeof(string));
		public static readonly PropertyDefinition TextBody = new PropertyDefinition("TextBody", typeof(string));
		public static readonly PropertyDefinition UniqueBody = new PropertyDefinition("UniqueBody", typeof(string));
		public static readonly PropertyDefinition WebClientEditFormQueryString = new PropertyDefinition("WebClientEditFormQueryString", typeof(string));
		public static readonly PropertyDefinition WebClientReadFormQueryString = new PropertyDefinition("WebClientReadFormQueryString", typeof(string));
	}

	public static class PostItemSchema
	{
		public static readonly PropertyDefinition ConversationIndex = new PropertyDefinition("ConversationIndex", typeof(string));
		public static readonly PropertyDefinition ConversationTopic = new PropertyDefinition("ConversationTopic", typeof(string));
		public static readonly PropertyDefinition From = new PropertyDefinition("From", typeof(string));
		public static readonly PropertyDefinition InternetMessageId = new PropertyDefinition("InternetMessageId", typeof(string));
		public static readonly PropertyDefinition IsRead = new PropertyDefinition("IsRead", typeof(bool));
		public static readonly PropertyDefinition PostedTime = new PropertyDefinition("PostedTime", typeof(DateTime));
		public static readonly PropertyDefinition References = new PropertyDefinition("References", typeof(string));
		public static readonly PropertyDefinition Sender = new PropertyDefinition("Sender", typeof(string));
	}

	public static class FolderSchema
	{
		public static readonly PropertyDefinition DisplayName = new PropertyDefinition("DisplayName", typeof(string));
	}

	public class FolderId
	{
		public FolderId(string uniqueId) { UniqueId = uniqueId; }

		/// <summary>
		/// A well-known root: a mailbox's folder root, or the public folders.
		/// </summary>
		public FolderId(WellKnownFolderName folderName, string mailbox)
			: this(Store.Id(folderName == WellKnownFolderName.PublicFoldersRoot ? "Public Folders" : mailbox)) { }

		public string UniqueId { get; private set; }
	}

	public class ItemId
	{
		public ItemId(string uniqueId) { UniqueId = uniqueId; }
		public string UniqueId { get; private set; }
		public override string ToString() { return UniqueId; }
	}

	public class StringList : List<string>
	{
		public override string ToString() { return string.Join(",", this); }
	}

	public class MessageBody
	{
		public MessageBody(BodyType bodyType, string text) { BodyType = bodyType; Text = text ?? ""; }
		public BodyType BodyType { get; private set; }
		public string Text { get; private set; }
		public override string ToString() { return Text; }
	}

	public class FolderView
	{
		public FolderView(int pageSize) { PageSize = pageSize; }
		public int PageSize { get; private set; }
		public PropertySet PropertySet { get; set; }
		public FolderTraversal Traversal { get; set; }
	}

	public class ItemView
	{
		/// <summary>
		/// The offset base point is dropped, so the offset always counts from the start; the
		/// managed API counts it from the end of the results when OffsetBasePoint.End is given.
		/// </summary>
		public ItemView(int pageSize, int offset, OffsetBasePoint offsetBasePoint) { PageSize = pageSize; Offset = offset; }
		public int PageSize { get; private set; }
		public int Offset { get; set; }
		public PropertySet PropertySet { get; set; }
		public ItemTraversal Traversal { get; set; }
	}

	public class Folder
	{
		internal Folder(FolderId id, string displayName) { Id = id; DisplayName = displayName; }
		public FolderId Id { get; private set; }
		public string DisplayName { get; private set; }
	}

	public class FindFoldersResults : IEnumerable<Folder>
	{
		private readonly List<Folder> folders;
		internal FindFoldersResults(List<Folder> folders) { this.folders = folders; }
		public IEnumerator<Folder> GetEnumerator() { return folders.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return folders.GetEnumerator(); }
	}

	public class FindItemsResults<TItem> : IEnumerable<TItem> where TItem : Item
	{
		internal FindItemsResults(List<TItem> items, bool moreAvailable, int? nextPageOffset)
		{
			Items = new Collection<TItem>(items);
			MoreAvailable = moreAvailable;
			NextPageOffset = nextPageOffset;
		}

		public Collection<TItem> Items { get; private set; }
		public bool MoreAvailable { get; private set; }
		public int? NextPageOffset { get; private set; }
		public IEnumerator<TItem> GetEnumerator() { return Items.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return Items.GetEnumerator(); }
	}

	public class ServiceResponse { }

	public class GetItemResponse : ServiceResponse
	{
		internal GetItemResponse(Item item) { Item = item; }
		public Item Item { get; private set; }
	}

	public class ServiceResponseCollection<TResponse> : IEnumerable<TResponse> where TResponse : ServiceResponse
	{
		private readonly List<TResponse> responses;
		internal ServiceResponseCollection(List<TResponse> responses) { this.responses = responses; }
		public int Count { get { return responses.Count; } }
		public TResponse this[int index] { get { return responses[index]; } }
		public IEnumerator<TResponse> GetEnumerator() { return responses.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return responses.GetEnumerator(); }
	}

	public class ExtendedProperty
	{
		internal ExtendedProperty(ExtendedPropertyDefinition definition, object value) { PropertyDefinition = definition; Value = value; }
		public ExtendedPropertyDefinition PropertyDefinition { get; private set; }
		public object Value { get; internal set; }
	}

	public class ExtendedPropertyCollection : IEnumerable<ExtendedProperty>
	{
		internal readonly List<ExtendedProperty> Properties = new List<ExtendedProperty>();
		public int Count { get { return Properties.Count; } }
		public ExtendedProperty this[int index] { get { return Properties[index]; } }
		public IEnumerator<ExtendedProperty> GetEnumerator() { return Properties.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return Properties.GetEnumerator(); }
	}

	/// <summary>
	/// An item of a folder: subject, class, categories, body, its extended properties, and the
	/// schema's other properties as a stored post has them.
	/// </summary>
	public class Item
	{
		private DateTime created = DateTime.Now;
		internal List<ExtendedProperty> AllExtended = new List<ExtendedProperty>();
		internal ExchangeService Service;

		public Item(ExchangeService service)
		{
			Service = service;
			Categories = new StringList();
			ItemClass = "IPM.Post";
			LastModifiedTime = created;
			ExtendedProperties = new ExtendedPropertyCollection();
		}

		public ItemId Id { get; internal set; }
		public string Subject { get; set; }
		public string ItemClass { get; set; }
		public StringList Categories { get; private set; }
		public MessageBody Body { get; set; }
		public DateTime LastModifiedTime { get; internal set; }

		/// <summary>
		/// The extended properties that were asked for when the item was loaded or bound, and
		/// those set since.
		/// </summary>
		public ExtendedPropertyCollection ExtendedProperties { get; private set; }

		/// <summary>
		/// These getters give fixed or body-derived values rather than the stored item's own, and
		/// do not check whether they were loaded; the managed API reads them from the server and
		/// throws if a property was not loaded.
		/// </summary>
		public string AllowedResponseActions { get { return ""; } }
		public string ArchiveTag { get { return ""; } }
		public string Attachments { get { return ""; } }
		public string ConversationId { get { return ""; } }
		public string ConversationIndex { get { return ""; } }
		public string ConversationTopic { get { return Subject ?? ""; } }
		public string Culture { get { return "en-US"; } }
		public DateTime DateTimeCreated { get { return created; } }
		public DateTime DateTimeReceived { get { return created; } }
		public DateTime DateTimeSent { get { return created; } }
		public string DisplayCc { get { return ""; } }
		public string DisplayTo { get { return ""; } }
		public string EffectiveRights { get { return "CreateContents, Delete, Modify, Read"; } }
		public string EntityExtractionResult { get { return ""; } }
		public string Flag { get { return "NotFlagged"; } }
		public string From { get { return ""; } }
		public bool HasAttachments { get { return false; } }
		public string IconIndex { get { return "PostItem"; } }
		public string Importance { get { return "Normal"; } }
		public string InReplyTo { get { return ""; } }
		public string InstanceKey { get { return Id == null ? "" : Id.UniqueId; } }
		public string InternetMessageHeaders { get { return ""; } }
		public string InternetMessageId { get { return ""; } }
		public bool IsAssociated { get { return false; } }
		public bool IsDraft { get { return false; } }
		public bool IsFromMe { get { return false; } }
		public bool IsRead { get { return true; } }
		public bool IsReminderSet { get { return false; } }
		public bool IsResend { get { return false; } }
		public bool IsSubmitted { get { return false; } }
		public bool IsUnmodified { get { return LastModifiedTime == created; } }
		public string LastModifiedName { get { return ""; } }
		public string MimeContent { get { return ""; } }
		public string NormalizedBody { get { return Body == null ? "" : Body.Text; } }
		public string ParentFolderId { get { return Id == null ? "" : Id.UniqueId.Split('.')[0]; } }
		public string PolicyTag { get { return ""; } }
		public DateTime PostedTime { get { return created; } }
		public string Preview { get { return Body == null ? "" : Body.Text.Substring(0, Math.Min(255, Body.Text.Length)); } }
		public string References { get { return ""; } }
		public DateTime ReminderDueBy { get { return created; } }
		public int ReminderMinutesBeforeStart { get { return 0; } }
		public DateTime RetentionDate { get { return DateTime.MaxValue; } }
		public string Sender { get { return ""; } }
		public string Sensitivity { get { return "Normal"; } }
		public int Size { get { return Body == null ? 0 : Body.Text.Length; } }
		public string StoreEntryId { get { return ""; } }
		public string TextBody { get { return Body == null ? "" : Body.Text; } }
		public string UniqueBody { get { return Body == null ? "" : Body.Text; } }
		public string WebClientEditFormQueryString { get { return ""; } }
		public string WebClientReadFormQueryString { get { return ""; } }

		public void SetExtendedProperty(ExtendedPropertyDefinition definition, object value)
		{
			RemoveExtendedProperty(definition);
			ExtendedProperty property = new ExtendedProperty(definition, value);
			AllExtended.Add(property);
			ExtendedProperties.Properties.Add(property);
		}

		public bool RemoveExtendedProperty(ExtendedPropertyDefinition definition)
		{
			ExtendedProperties.Properties.RemoveAll(p => p.PropertyDefinition.Equals(definition));
			return AllExtended.RemoveAll(p => p.PropertyDefinition.Equals(definition)) > 0;
		}

		internal void Show(PropertySet properties)
		{
			ExtendedProperties.Properties.Clear();
			ExtendedProperties.Properties.AddRange(AllExtended.Where(p => properties != null && properties.Contains(p.PropertyDefinition)));
		}

		internal XElement ToXml()
		{
			return new XElement("Item", new XAttribute("Created", created.ToString("o")), new XAttribute("LastModified", LastModifiedTime.ToString("o")),
				new XElement("Subject", Subject), new XElement("ItemClass", ItemClass), new XElement("Categories", Categories.ToString()),
				Body == null ? null : new XElement("Body", new XAttribute("Type", Body.BodyType), Body.Text),
				AllExtended.Select(p => new XElement("Extended", new XAttribute("Set", p.PropertyDefinition.PropertySetId), new XAttribute("Name", p.PropertyDefinition.Name),
					new XAttribute("Type", p.PropertyDefinition.MapiType), Convert.ToString(p.Value is DateTime ? ((DateTime)p.Value).ToString("o") : p.Value, CultureInfo.InvariantCulture))));
		}

		internal static Item FromXml(ExchangeService service, ItemId id, XElement xml)
		{
			// Every stored item comes back as a PostItem, whatever its ItemClass; the managed API
			// returns the item type that matches the item's class.
			PostItem item = new PostItem(service) { Id = id, Subject = (string)xml.Element("Subject"), ItemClass = (string)xml.Element("ItemClass") };
			item.created = DateTime.Parse((string)xml.Attribute("Created"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
			item.LastModifiedTime = DateTime.Parse((string)xml.Attribute("LastModified"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
			item.Categories.AddRange(((string)xml.Element("Categories") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
			XElement body = xml.Element("Body");
			item.Body = body == null ? new MessageBody(BodyType.HTML, "") : new MessageBody((BodyType)Enum.Parse(typeof(BodyType), (string)body.Attribute("Type")), body.Value);
			foreach (XElement extended in xml.Elements("Extended"))
			{
				MapiPropertyType type = (MapiPropertyType)Enum.Parse(typeof(MapiPropertyType), (string)extended.Attribute("Type"));
				string text = extended.Value;
				object value = type == MapiPropertyType.Boolean ? bool.Parse(text) : type == MapiPropertyType.Double ? double.Parse(text, CultureInfo.InvariantCulture)
					: type == MapiPropertyType.Integer ? int.Parse(text, CultureInfo.InvariantCulture)
					: type == MapiPropertyType.SystemTime ? DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind) : (object)text;
				item.AllExtended.Add(new ExtendedProperty(new ExtendedPropertyDefinition(new Guid((string)extended.Attribute("Set")), (string)extended.Attribute("Name"), type), value));
			}
			return item;
		}
	}

	public class PostItem : Item
	{
		public PostItem(ExchangeService service) : base(service) { }
	}

	/// <summary>
	/// Folder ids are the Base64 of the folder's path in the store; item ids are "folder id.item".
	/// </summary>
	internal static class Store
	{
		public static string Id(string relativePath)
		{
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(relativePath)).Replace('/', '_').Replace('+', '-');
		}

		public static string RelativePath(string folderId)
		{
			return Encoding.UTF8.GetString(Convert.FromBase64String(folderId.Replace('_', '/').Replace('-', '+')));
		}

		public static string Folder(string folderId)
		{
			return Path.Combine(ExchangeService.StoreFolder, RelativePath(folderId));
		}

		public static string File(string itemId)
		{
			string[] parts = itemId.Split('.');
			if (parts.Length != 2)
				throw new ArgumentException("Invalid item id: " + itemId);
			return Path.Combine(Folder(parts[0]), parts[1] + ".xml");
		}
	}

	public class ExchangeService
	{
		public static string StoreFolder = ConfigurationManager.AppSettings["ExchangeStoreFolder"]
			?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ExchangeStore");

		public ExchangeService(ExchangeVersion requestedServerVersion) { RequestedServerVersion = requestedServerVersion; }

		public ExchangeVersion RequestedServerVersion { get; private set; }
		public WebCredentials Credentials { get; set; }
		public Uri Url { get; set; }

		/// <summary>
		/// The view's Traversal is ignored, so only direct subfolders are listed even for
		/// FolderTraversal.Deep, which in the managed API returns all descendant folders.
		/// </summary>
		public FindFoldersResults FindFolders(FolderId parentFolderId, FolderView view)
		{
			string parent = Store.Folder(parentFolderId.UniqueId);
			if (!Directory.Exists(parent))
				throw new DirectoryNotFoundException("The folder does not exist.");
			string relativeParent = Store.RelativePath(parentFolderId.UniqueId);
			return new FindFoldersResults(Directory.GetDirectories(parent).OrderBy(d => d).Take(view.PageSize)
				.Select(d => new Folder(new FolderId(Store.Id(Path.Combine(relativeParent, Path.GetFileName(d)))), Path.GetFileName(d))).ToList());
		}

		/// <summary>
		/// The view's Traversal is ignored, so soft-deleted and associated traversals give the same
		/// items as a shallow one, unlike the managed API.
		/// </summary>
		public FindItemsResults<Item> FindItems(FolderId parentFolderId, string queryString, ItemView view)
		{
			string folder = Store.Folder(parentFolderId.UniqueId);
			if (!Directory.Exists(folder))
				throw new DirectoryNotFoundException("The folder does not exist.");
			string[] words = (queryString ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			List<Item> all = Directory.GetFiles(folder, "*.xml").OrderBy(f => f)
				.Select(f => Item.FromXml(this, new ItemId(parentFolderId.UniqueId + "." + Path.GetFileNameWithoutExtension(f)), XElement.Load(f)))
				.Where(i => words.All(w => (i.Subject + " " + i.Body + " " + i.Categories).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0))
				.OrderBy(i => i.DateTimeCreated).ToList();
			List<Item> page = all.Skip(view.Offset).Take(view.PageSize).ToList();
			foreach (Item item in page)
				item.Show(view.PropertySet);
			bool more = view.Offset + page.Count < all.Count;
			return new FindItemsResults<Item>(page, more, more ? view.Offset + page.Count : (int?)null);
		}

		public ServiceResponseCollection<ServiceResponse> LoadPropertiesForItems(IEnumerable<Item> items, PropertySet propertySet)
		{
			// Nothing is reread from the store: the item's existing extended properties are only
			// narrowed to propertySet, whereas the managed API fetches the properties from the
			// server.
			foreach (Item item in items)
				item.Show(propertySet);
			return new ServiceResponseCollection<ServiceResponse>(items.Select(i => new ServiceResponse()).ToList());
		}

		public ServiceResponseCollection<GetItemResponse> BindToItems(IEnumerable<ItemId> itemIds, PropertySet propertySet)
		{
			return new ServiceResponseCollection<GetItemResponse>(itemIds.Select(id =>
			{
				// A missing item throws from XElement.Load, while the managed API reports an error
				// in that item's response instead of throwing.
				Item item = Item.FromXml(this, id, XElement.Load(Store.File(id.UniqueId)));
				item.Show(propertySet);
				return new GetItemResponse(item);
			}).ToList());
		}

		public ServiceResponseCollection<ServiceResponse> CreateItems(IEnumerable<Item> items, FolderId parentFolderId, MessageDisposition? messageDisposition, SendInvitationsMode? sendInvitationsMode)
		{
			if (!Directory.Exists(Store.Folder(parentFolderId.UniqueId)))
				throw new DirectoryNotFoundException("The folder does not exist.");
			foreach (Item item in items)
			{
				// The message disposition and invitation mode are ignored, so items are only saved
				// and never sent, as with MessageDisposition.SaveOnly in the managed API.
				item.Id = new ItemId(parentFolderId.UniqueId + "." + Guid.NewGuid().ToString("N"));
				item.ToXml().Save(Store.File(item.Id.UniqueId));
			}
			return new ServiceResponseCollection<ServiceResponse>(items.Select(i => new ServiceResponse()).ToList());
		}

		public ServiceResponseCollection<ServiceResponse> UpdateItems(IEnumerable<Item> items, FolderId savedItemsDestinationFolderId, ConflictResolutionMode conflictResolution,
			MessageDisposition? messageDisposition, SendInvitationsOrCancellationsMode? sendInvitationsOrCancellationsMode)
		{
			foreach (Item item in items)
			{
				// The conflict resolution mode is ignored and the stored file is always
				// overwritten, and a missing item throws instead of giving an error response as
				// the managed API does.
				if (!File.Exists(Store.File(item.Id.UniqueId)))
					throw new FileNotFoundException("The item does not exist: " + item.Id.UniqueId);
				item.LastModifiedTime = DateTime.Now;
				item.ToXml().Save(Store.File(item.Id.UniqueId));
			}
			return new ServiceResponseCollection<ServiceResponse>(items.Select(i => new ServiceResponse()).ToList());
		}

		public ServiceResponseCollection<ServiceResponse> DeleteItems(IEnumerable<ItemId> itemIds, DeleteMode deleteMode, SendCancellationsMode? sendCancellationsMode, AffectedTaskOccurrence? affectedTaskOccurrences)
		{
			foreach (ItemId id in itemIds)
				File.Delete(Store.File(id.UniqueId));
			return new ServiceResponseCollection<ServiceResponse>(itemIds.Select(i => new ServiceResponse()).ToList());
		}
	}
}
