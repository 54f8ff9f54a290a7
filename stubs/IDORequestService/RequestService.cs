// Stand-in for the ERP's IDO request service: not the real service, only enough of it for this
// project's clients to run against. It listens on an HttpListener prefix of this machine and
// answers POSTs to idorequestservice/requestservice.aspx and idorequestservice/configserver.aspx,
// reading requests and writing responses with 005's own envelope classes.
//
// Its collections are the DataTables of a DataSet (IDOData.xml beside it, a DataSet XML with its
// schema): Users (UserName, Password) and Configurations (Name) check the logons, ExternalDataStores
// (AccessKey, Entry) holds the data store entries, and every other table is a collection. IDOCollections, IdoProperties and Columns are computed from those tables
// (a table's primary key gives its key properties). Changes are kept in memory while it runs.
//
// The IDO methods it carries out:
//   SLItemwhses.AddQtyOnHand(Item, Whse, Qty, NewQtyOnHand): adds Qty to the QtyOnHand of the
//   item in the warehouse and answers the new quantity in NewQtyOnHand (by reference).
//   ExternalDataStores.FetchDataStoreEntrySp(AccessKey, Entry, Infobar): answers the entry that
//   the ExternalDataStores table holds for the key in Entry (by reference); an unknown key
//   answers a message in Infobar and the return value 16.
// Any other method answers an error. The one custom load method:
//   SLItemwhses.LoadWhse(Whse, RowCount): loads the rows of the warehouse Whse (with the request's
//   own filter, order and cap besides) and answers their count in RowCount (by reference).
//
// Sessions: OpenSession with a user and password, or with a token for a trusted workstation
// (the hash of the request's fields and the session id that GetCryptLogonKey answered); the
// same for OpenServiceSession with its service token. Impersonate checks the user's password,
// which comes encrypted under a phrase built from that password and the user. A logon answers a
// heartbeat every minute (ClientRetryMinutes), and HeartbeatPulse is answered for open sessions.
//
// The form requests are answered from what the form saves kept (FormServer.cs).
//
// RequestService serves HTTP; Process(envelope, false, null) serves a caller in the same process.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using Dorsatix.IDO.Protocol;

namespace IDORequestService
{
	public partial class RequestService : IDisposable
	{
		private const string ItemIdColumn = "_ItemId";
		private const int ClientRetryMinutes = 1;
		private static readonly string[] NotCollections = { "Users", "Configurations", "ExternalDataStores" };
		private readonly HttpListener listener = new HttpListener();
		private readonly DataSet data;
		/// <summary>Open sessions: the user each acts as, by session id.</summary>
		private readonly Dictionary<string, string> sessions = new Dictionary<string, string>();
		private readonly Dictionary<string, string> logonUsers = new Dictionary<string, string>();
		/// <summary>The keys that GetCryptLogonKey handed out, by the session id its reply carried.</summary>
		private readonly Dictionary<string, string> logonKeys = new Dictionary<string, string>();

		public RequestService(string prefix, DataSet data) : this(data)
		{
			listener.Prefixes.Add(prefix);
		}

		public RequestService(DataSet data)
		{
			this.data = data;
			foreach (DataTable table in Collections())
			{
				if (!table.Columns.Contains(ItemIdColumn))
				{
					table.Columns.Add(ItemIdColumn, typeof(string));
					foreach (DataRow row in table.Rows)
						row[ItemIdColumn] = Guid.NewGuid().ToString();
				}
			}
			data.AcceptChanges();
		}

		public static DataSet LoadData(string path)
		{
			DataSet ds = new DataSet();
			ds.ReadXml(path, XmlReadMode.ReadSchema);
			return ds;
		}

		public void Start()
		{
			listener.Start();
			new Thread(() =>
			{
				while (listener.IsListening)
				{
					try
					{
						HttpListenerContext context = listener.GetContext();
						ThreadPool.QueueUserWorkItem(_ => Handle(context));
					}
					catch (Exception) { }
				}
			}) { IsBackground = true }.Start();
		}

		/// <summary>
		/// Stops first: under Mono, Close alone leaves IsListening true, and the listening thread
		/// would spin on the closed listener.
		/// </summary>
		public void Dispose()
		{
			listener.Stop();
			listener.Close();
		}

		private void Handle(HttpListenerContext context)
		{
			string path = context.Request.Url.AbsolutePath.ToLowerInvariant();
			bool configServer = path.EndsWith("/idorequestservice/configserver.aspx");
			if (!configServer && !path.EndsWith("/idorequestservice/requestservice.aspx"))
			{
				Reply(context, 404, "text/plain", "Not found: " + path);
				return;
			}
			IDOResponseEnvelope answer;
			try
			{
				answer = Process(IDORequestEnvelope.FromXml(context.Request.InputStream), configServer, context.Request.Url);
			}
			catch (Exception ex)
			{
				Reply(context, 400, "text/plain", "Bad request: " + MGException.ExtractMessages(ex));
				return;
			}
			Reply(context, 200, "text/xml", answer.ToXml());
		}

		/// <summary>
		/// Answers each request of the envelope in turn; url is null for a caller in this process,
		/// which is served both kinds of request.
		/// </summary>
		public IDOResponseEnvelope Process(IDORequestEnvelope envelope, bool configServer, Uri url)
		{
			IDOResponseEnvelope answer = new IDOResponseEnvelope();
			string sessionID = configServer ? string.Empty : envelope.SessionID ?? string.Empty;
			foreach (IDORequest request in envelope.Requests)
			{
				IDOResponse response;
				try
				{
					lock (data)
						response = Process(request, configServer, ref sessionID, url);
				}
				catch (Exception ex)
				{
					response = new IDOResponse(request.RequestType) { ErrorInfo = new IDOResponseErrorInfo(ex.Message) };
				}
				answer.Responses.Add(response);
			}
			answer.SessionID = sessionID;
			return answer;
		}

		private static void Reply(HttpListenerContext context, int status, string contentType, string text)
		{
			byte[] bytes = new UTF8Encoding(false).GetBytes(text);
			context.Response.StatusCode = status;
			context.Response.ContentType = contentType;
			context.Response.ContentLength64 = bytes.Length;
			context.Response.OutputStream.Write(bytes, 0, bytes.Length);
			context.Response.Close();
		}

		private IDOResponse Process(IDORequest request, bool configServer, ref string sessionID, Uri url)
		{
			RequestType type = request.RequestType;
			if (url != null && configServer != (type == RequestType.GetConfigurations))
				throw new Exception(string.Format("{0} is not served at {1}.", type, url.AbsolutePath));
			switch (type)
			{
				case RequestType.GetConfigurations:
					return new IDOResponse(type, GetConfigurations(url));
				case RequestType.GetCryptLogonKey:
					if (string.IsNullOrEmpty(sessionID))
						sessionID = Guid.NewGuid().ToString();
					IDOResponse keyResponse = new IDOResponse(type);
					keyResponse.ResponseData.Value = logonKeys[sessionID] = Guid.NewGuid().ToString("N");
					return keyResponse;
				case RequestType.OpenSession:
					OpenSessionRequestData logon = OpenSessionRequestData.FromRequestData(request.RequestData);
					OpenSessionResponseData opened = new OpenSessionResponseData { Result = OpenSession(logon, sessionID) };
					return new IDOResponse(type, Opened(opened, ref sessionID, logon.UserName));
				case RequestType.OpenServiceSession:
					OpenServiceSessionRequestData service = OpenServiceSessionRequestData.FromRequestData(request.RequestData);
					string key;
					OpenServiceSessionResponseData serviceOpened = new OpenServiceSessionResponseData
					{
						Result = !IsConfiguration(service.ConfigName) ? OpenSessionResult.InvalidConfiguration
							: logonKeys.TryGetValue(sessionID, out key) && service.AuthenticationToken == Crypto.GenerateMD5Hash(string.Format("{0}|{1}|Service", service.ConfigName, key).ToUpperInvariant())
							? OpenSessionResult.Success : OpenSessionResult.TokenAuthenticationFailed
					};
					return new IDOResponse(type, Opened(serviceOpened, ref sessionID, service.UserName));
			}
			if (!sessions.ContainsKey(sessionID))
				throw new Exception("The session is not valid; open a session first.");
			switch (type)
			{
				case RequestType.CloseSession:
					sessions.Remove(sessionID);
					logonUsers.Remove(sessionID);
					sessionID = string.Empty;
					return new IDOResponse(type);
				case RequestType.HeartbeatPulse:
					string pulsed = HeartbeatPulseRequestData.FromRequestData(request.RequestData).SessionID;
					if (!sessions.ContainsKey(pulsed))
						throw new Exception(string.Format("Session {0} is not open.", pulsed));
					return new IDOResponse(type, new HeartbeatPulseResponseData { SessionID = pulsed });
				case RequestType.Impersonate:
					ImpersonateRequestData impersonate = ImpersonateRequestData.FromRequestData(request.RequestData);
					ImpersonateResponseData impersonated = new ImpersonateResponseData { ImpersonateResult = Impersonate(impersonate) };
					if (impersonated.ImpersonateResult == OpenSessionResult.Success)
						sessions[sessionID] = impersonate.UserName;
					return new IDOResponse(type, impersonated);
				case RequestType.EndImpersonation:
					sessions[sessionID] = logonUsers[sessionID];
					return new IDOResponse(type);
				case RequestType.GetRegisteredIDONames:
					return new IDOResponse(type, new GetIDONamesResponseData { IDONames = Collections().Select(t => t.TableName).ToArray() });
				case RequestType.GetPropertyInfo:
					return new IDOResponse(type, GetPropertyInfo(GetPropertyInfoRequestData.FromRequestData(request.RequestData).IDOName));
				case RequestType.SaveForm:
					return new IDOResponse(type, SaveForm(SaveFormRequestData.FromRequestData(request.RequestData)));
				case RequestType.LoadForm:
					return new IDOResponse(type, LoadForm(LoadFormRequestData.FromRequestData(request.RequestData)));
				case RequestType.GetFormHierarchy:
					return new IDOResponse(type, GetFormHierarchy(GetFormHierarchyRequestData.FromRequestData(request.RequestData)));
				case RequestType.GetFormHierarchyDetails:
					return new IDOResponse(type, GetFormHierarchyDetails(GetFormHierarchyDetailsRequestData.FromRequestData(request.RequestData)));
				case RequestType.SaveGlobalObjects:
					return new IDOResponse(type, SaveGlobalObjects(SaveGlobalObjectsRequestData.FromRequestData(request.RequestData)));
				case RequestType.LoadGlobalObjects:
					return new IDOResponse(type, LoadGlobalObjects(LoadGlobalObjectsRequestData.FromRequestData(request.RequestData)));
				case RequestType.SaveExplorer:
					SaveExplorerRequestData explorer = SaveExplorerRequestData.FromRequestData(request.RequestData);
					explorers[explorer.UserName] = explorer.Nodes;
					return new IDOResponse(type, new SaveExplorerResponseData { Nodes = explorer.Nodes });
				case RequestType.LoadExplorer:
					List<ExplorerNodeDef> nodes;
					explorers.TryGetValue(LoadExplorerRequestData.FromRequestData(request.RequestData).UserName, out nodes);
					return new IDOResponse(type, new LoadExplorerResponseData { Nodes = nodes, Success = true });
				case RequestType.SaveRuntimeFormChange:
					return new IDOResponse(type, SaveRuntimeFormChange(SaveRuntimeFormChangeRequestData.FromRequestData(request.RequestData)));
				case RequestType.LoadCollection:
					return new IDOResponse(type, Load(LoadCollectionRequestData.FromRequestData(request.RequestData)));
				case RequestType.UpdateCollection:
					try
					{
						UpdateCollectionResponseData updated = Update(UpdateCollectionRequestData.FromRequestData(request.RequestData), null);
						data.AcceptChanges();
						return new IDOResponse(type, updated);
					}
					catch
					{
						data.RejectChanges();
						throw;
					}
				case RequestType.Invoke:
					return new IDOResponse(type, Invoke(InvokeRequestData.FromRequestData(request.RequestData)));
				default:
					throw new Exception(string.Format("Request type {0} is not supported by this service.", type));
			}
		}

		/// <summary>
		/// The configurations; in this process their application URL is empty.
		/// </summary>
		private GetConfigurationsResponseData GetConfigurations(Uri url)
		{
			GetConfigurationsResponseData configurations = new GetConfigurationsResponseData();
			foreach (DataRow row in data.Tables["Configurations"].Rows)
			{
				configurations.Configurations.Add(new ConfigurationInfo
				{
					Name = row["Name"].ToString(),
					AppURL = url == null ? string.Empty : url.GetLeftPart(UriPartial.Authority) + "/idorequestservice/requestservice.aspx"
				});
			}
			return configurations;
		}

		private bool IsConfiguration(string name)
		{
			return data.Tables["Configurations"].Rows.Cast<DataRow>().Any(r => string.Equals(r["Name"].ToString(), name, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>
		/// The password this service holds for the user, or null for an unknown user.
		/// </summary>
		private string Password(string user)
		{
			DataRow row = data.Tables["Users"].Rows.Cast<DataRow>().FirstOrDefault(r => string.Equals(r["UserName"].ToString(), user, StringComparison.OrdinalIgnoreCase));
			return row == null ? null : row["Password"].ToString();
		}

		/// <summary>
		/// A request with a token comes from a trusted workstation: the token must be the hash of
		/// its fields and of the session id that GetCryptLogonKey answered. Otherwise the user's
		/// password is checked.
		/// </summary>
		private OpenSessionResult OpenSession(OpenSessionRequestData request, string sessionID)
		{
			if (!IsConfiguration(request.ConfigName))
				return OpenSessionResult.InvalidConfiguration;
			if (string.IsNullOrEmpty(request.AuthenticationToken))
				return request.Password.Value == Password(request.UserName) ? OpenSessionResult.Success : OpenSessionResult.InvalidCredentials;
			string token = string.Format("{0}|{1}|{2}|{3}|{4}|MGClient", request.UserName, request.Workstation, request.ConfigName, request.TrustedClient, MGType.ToInternal(sessionID));
			return logonKeys.ContainsKey(sessionID) && request.AuthenticationToken == Crypto.GenerateMD5Hash(token.ToUpperInvariant())
				? OpenSessionResult.Success : OpenSessionResult.TokenAuthenticationFailed;
		}

		/// <summary>
		/// Opens a session for a logon that succeeded, under a new id.
		/// </summary>
		private OpenServiceSessionResponseData Opened(OpenServiceSessionResponseData opened, ref string sessionID, string user)
		{
			logonKeys.Remove(sessionID);
			if (opened.LogonSucceeded)
			{
				sessionID = Guid.NewGuid().ToString();
				sessions[sessionID] = logonUsers[sessionID] = user;
				opened.ClientRetryMinutes = ClientRetryMinutes;
			}
			return opened;
		}

		/// <summary>
		/// The password comes encrypted (Crypto.EncryptWithPassword) under the phrase that the
		/// client builds from the password and the user; it is decrypted with the phrase built from
		/// the password held for the user.
		/// </summary>
		private OpenSessionResult Impersonate(ImpersonateRequestData request)
		{
			string password = Password(request.UserName);
			if (password == null)
				return OpenSessionResult.InvalidCredentials;
			string given = request.Password.Value;
			if (request.Password.Encrypted)
			{
				try
				{
					given = Decrypt(given, string.Format("Impersonate:{0}:{1}", password, request.UserName.ToUpper()));
				}
				catch (Exception)
				{
					return OpenSessionResult.InvalidCredentials;
				}
			}
			return given == password ? OpenSessionResult.Success : OpenSessionResult.InvalidCredentials;
		}

		/// <summary>
		/// Undoes Crypto.EncryptWithPassword: salt (16 bytes) and IV (16 bytes) lead the cipher text.
		/// </summary>
		private static string Decrypt(string text, string password)
		{
			byte[] all = Convert.FromBase64String(text);
			using (Rfc2898DeriveBytes key = new Rfc2898DeriveBytes(password, all.Take(16).ToArray(), 10000))
			using (Aes aes = Aes.Create())
			{
				aes.Key = key.GetBytes(32);
				aes.IV = all.Skip(16).Take(16).ToArray();
				return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 32, all.Length - 32));
			}
		}

		private IEnumerable<DataTable> Collections()
		{
			return data.Tables.Cast<DataTable>().Where(t => !NotCollections.Contains(t.TableName));
		}

		private DataTable Collection(string name)
		{
			DataTable table = Collections().FirstOrDefault(t => string.Equals(t.TableName, TextUtil.TrimIDOPrefix(name), StringComparison.OrdinalIgnoreCase));
			if (table == null)
				throw new Exception(string.Format("Collection {0} does not exist.", name));
			return table;
		}

		private static IEnumerable<DataColumn> Properties(DataTable table)
		{
			return table.Columns.Cast<DataColumn>().Where(c => c.ColumnName != ItemIdColumn);
		}

		private static string DataType(Type type)
		{
			return type == typeof(decimal) || type == typeof(double) ? "Decimal"
				: type == typeof(int) || type == typeof(long) || type == typeof(short) ? "Integer"
				: type == typeof(DateTime) ? "Date" : type == typeof(Guid) ? "GUID" : "String";
		}

		/// <summary>
		/// The metadata collections, built from the data's own tables.
		/// </summary>
		private DataTable MetadataCollection(string name)
		{
			DataTable table = new DataTable(name);
			switch (TextUtil.TrimIDOPrefix(name).ToUpperInvariant())
			{
				case "IDOCOLLECTIONS":
					table.Columns.Add("CollectionName");
					table.Columns.Add("CollectionDesc");
					table.Columns.Add("RevisionNo", typeof(int));
					table.Columns.Add("RevisionDate", typeof(DateTime));
					table.Columns.Add("DevelopmentFlag", typeof(int));
					table.Columns.Add("RowPointer", typeof(Guid));
					foreach (DataTable collection in Collections())
						table.Rows.Add(collection.TableName, collection.TableName, 1, new DateTime(2000, 1, 1), 0, Guid.NewGuid());
					return table;
				case "IDOPROPERTIES":
					table.Columns.Add("CollectionName");
					table.Columns.Add("PropertyName");
					table.Columns.Add("PropertyType", typeof(int));
					table.Columns.Add("ColumnName");
					table.Columns.Add("EffectiveDataType");
					table.Columns.Add("EffectiveDataLength", typeof(int));
					table.Columns.Add("EffectiveDataDecimalPos", typeof(int));
					table.Columns.Add("EffectiveIsReadOnly", typeof(int));
					table.Columns.Add("EffectiveDefaultValue");
					table.Columns.Add("EffectiveIsRequired", typeof(int));
					table.Columns.Add("DevelopmentFlag", typeof(int));
					table.Columns.Add("RowPointer", typeof(Guid));
					table.Columns.Add("IsKey", typeof(int));
					foreach (DataTable collection in Collections())
					{
						foreach (DataColumn column in Properties(collection))
						{
							int key = collection.PrimaryKey.Contains(column) ? 1 : 0;
							table.Rows.Add(collection.TableName, column.ColumnName, 0, column.ColumnName, DataType(column.DataType), column.MaxLength > 0 ? column.MaxLength : 0,
								column.DataType == typeof(decimal) ? 8 : 0, 0, column.DefaultValue is DBNull ? "" : MGType.ToInternal(column.DefaultValue), key, 0, Guid.NewGuid(), key);
						}
					}
					return table;
				case "COLUMNS":
					table.Columns.Add("TableName");
					table.Columns.Add("ColumnName");
					table.Columns.Add("BaseType");
					table.Columns.Add("ColumnPrecision", typeof(int));
					table.Columns.Add("ColumnScale", typeof(int));
					foreach (DataTable collection in Collections())
					{
						foreach (DataColumn column in Properties(collection))
							table.Rows.Add(collection.TableName, column.ColumnName, DataType(column.DataType).ToLowerInvariant(), column.DataType == typeof(decimal) ? 19 : 0, column.DataType == typeof(decimal) ? 8 : 0);
					}
					return table;
				default:
					return null;
			}
		}

		/// <summary>
		/// The collection's properties, with the facts of its IdoProperties rows.
		/// </summary>
		private GetPropertyInfoResponseData GetPropertyInfo(string name)
		{
			GetPropertyInfoResponseData response = new GetPropertyInfoResponseData { IDOName = name };
			string collection = Collection(name).TableName;
			foreach (DataRow row in MetadataCollection("IdoProperties").Rows)
			{
				if (row["CollectionName"].ToString() != collection)
					continue;
				PropertyInfo property = new PropertyInfo { Name = row["PropertyName"].ToString(), Key = (int)row["IsKey"] };
				property.Metadata.SetItem(PropertyMDItem.DataType, row["EffectiveDataType"].ToString());
				if ((int)row["EffectiveIsReadOnly"] != 0)
					property.Metadata.SetItem(PropertyMDItem.ReadOnly, null);
				if ((int)row["EffectiveIsRequired"] != 0)
					property.Metadata.SetItem(PropertyMDItem.Required, null);
				if (row["EffectiveDefaultValue"].ToString() != string.Empty)
					property.Metadata.SetItem(PropertyMDItem.DefaultValue, row["EffectiveDefaultValue"].ToString());
				response.Properties.Add(property);
			}
			return response;
		}

		private LoadCollectionResponseData Load(LoadCollectionRequestData request)
		{
			DataTable table = MetadataCollection(request.IDOName) ?? Collection(request.IDOName);
			string[] properties = request.PropertyList.GetArray();
			foreach (string property in properties)
			{
				if (!table.Columns.Contains(property) || property == ItemIdColumn)
					throw new Exception(string.Format("Property {0} does not exist in collection {1}.", property, request.IDOName));
			}
			IEnumerable<DataRow> rows = table.Select(request.Filter ?? string.Empty, request.OrderBy ?? string.Empty);
			LoadCollectionResponseData response = new LoadCollectionResponseData(request);
			CustomLoadMethod method = request.HasCustomLoadMethod && !string.IsNullOrEmpty(request.CustomLoadMethod.Name) ? request.CustomLoadMethod : null;
			if (method != null)
			{
				if (table.TableName != "SLItemwhses" || !string.Equals(method.Name, "LoadWhse", StringComparison.OrdinalIgnoreCase))
					throw new Exception(string.Format("Custom load method {0} is not supported by this service.", method.Name));
				if (method.Parameters.Count != 2)
					throw new Exception("LoadWhse takes Whse and RowCount.");
				rows = rows.Where(r => r["Whse"].ToString() == method.Parameters[0].Value);
			}
			List<DataRow> loaded = (request.RecordCap > 0 ? rows.Take(request.RecordCap) : rows).ToList();
			if (method != null)
			{
				method.Parameters[1].Value = MGType.ToInternal(loaded.Count);
				response.CustomLoadMethod = method;
			}
			foreach (DataRow row in loaded)
			{
				response.AddNewItem(properties.Select(p => (object)MGType.ToInternal(row[p])).ToArray());
				response.Items[response.Items.Count - 1].ItemID = table.Columns.Contains(ItemIdColumn) ? row[ItemIdColumn].ToString() : string.Empty;
			}
			return response;
		}

		private class RowAccessor : IIDOItemPropertyAccessor
		{
			private readonly DataRow row;
			public RowAccessor(DataRow row) { this.row = row; }
			public string GetPropertyValue(string name) { return MGType.ToInternal(row[name, row.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current]); }
		}

		/// <summary>
		/// Inserts, updates and deletes the items in order, then their nested updates with the
		/// LinkBy values of their row; answers each item with its ID and every property.
		/// </summary>
		private UpdateCollectionResponseData Update(UpdateCollectionRequestData request, DataRow parent)
		{
			if (parent != null)
				request.UpdateLinkByPropertiesFromParent(new RowAccessor(parent));
			DataTable table = Collection(request.IDOName);
			UpdateCollectionResponseData response = new UpdateCollectionResponseData(request);
			foreach (IDOUpdateItem item in request.Items)
			{
				DataRow row;
				if (item.Action == UpdateAction.Insert)
				{
					row = table.NewRow();
					row[ItemIdColumn] = Guid.NewGuid().ToString();
					SetValues(row, item, false);
					table.Rows.Add(row);
				}
				else
				{
					row = Find(table, item);
					if (item.Action == UpdateAction.Update)
						SetValues(row, item, true);
				}
				IDOUpdateItem answer = new IDOUpdateItem { Action = item.Action, ItemID = row[ItemIdColumn].ToString(), UseOptimisticLocking = item.UseOptimisticLocking };
				if (item.HasItemNumber)
					answer.ItemNumber = item.ItemNumber;
				foreach (DataColumn column in Properties(table))
					answer.Properties.Add(column.ColumnName, MGType.ToInternal(row[column]), false);
				foreach (UpdateCollectionDataBase nested in item.NestedUpdates)
					answer.AddNestedUpdate(Update((UpdateCollectionRequestData)nested, row));
				if (item.Action == UpdateAction.Delete)
					row.Delete();
				response.Items.Add(answer);
			}
			return response;
		}

		private static DataRow Find(DataTable table, IDOUpdateItem item)
		{
			DataRow row = null;
			if (item.UseOptimisticLocking && !string.IsNullOrEmpty(item.ItemID))
				row = table.Rows.Cast<DataRow>().FirstOrDefault(r => r.RowState != DataRowState.Deleted && r[ItemIdColumn].ToString() == item.ItemID);
			else if (table.PrimaryKey.Length > 0)
				row = table.Rows.Find(table.PrimaryKey.Select(c => ParseValue(c, PropertyValue(item, c.ColumnName))).ToArray());
			if (row == null || row.RowState == DataRowState.Deleted)
				throw new Exception(string.Format("{0}: the record to {1} was not found.", table.TableName, item.Action.ToString().ToLowerInvariant()));
			return row;
		}

		private static string PropertyValue(IDOUpdateItem item, string name)
		{
			IDOUpdateProperty property = item.Properties[name];
			if (property == null)
				throw new Exception(string.Format("Key property {0} is missing.", name));
			return property.Value;
		}

		private static void SetValues(DataRow row, IDOUpdateItem item, bool modifiedOnly)
		{
			foreach (IDOUpdateProperty property in item.Properties)
			{
				DataColumn column = row.Table.Columns[property.Name];
				if (column == null || column.ColumnName == ItemIdColumn)
					throw new Exception(string.Format("Property {0} does not exist in collection {1}.", property.Name, row.Table.TableName));
				if (property.Modified || !modifiedOnly)
					row[column] = ParseValue(column, property.Value);
			}
		}

		private static object ParseValue(DataColumn column, string text)
		{
			object value;
			if (column.DataType != typeof(string) && MGType.IsNull(text))
				return DBNull.Value;
			if (!TextUtil.ParseNormalizedString(text, column.DataType, out value))
				throw new Exception(string.Format("Property {0}: '{1}' is not a valid {2}.", column.ColumnName, text, DataType(column.DataType)));
			return value;
		}

		private InvokeResponseData Invoke(InvokeRequestData request)
		{
			string method = request.IDOName + "." + request.MethodName;
			if (string.Equals(method, "ExternalDataStores.FetchDataStoreEntrySp", StringComparison.OrdinalIgnoreCase))
				return FetchDataStoreEntry(request);
			if (!string.Equals(method, "SLItemwhses.AddQtyOnHand", StringComparison.OrdinalIgnoreCase))
				throw new Exception(string.Format("Method {0} is not supported by this service.", method));
			if (request.Parameters.Count != 4)
				throw new Exception("AddQtyOnHand takes Item, Whse, Qty and NewQtyOnHand.");
			DataTable table = Collection("SLItemwhses");
			string item = request.Parameters[0].Value, whse = request.Parameters[1].Value;
			DataRow row = table.Rows.Cast<DataRow>().FirstOrDefault(r => r["Item"].ToString() == item && r["Whse"].ToString() == whse);
			if (row == null)
				throw new Exception(string.Format("Item {0} is not stocked in warehouse {1}.", item, whse));
			row["QtyOnHand"] = (row["QtyOnHand"] is DBNull ? 0m : (decimal)row["QtyOnHand"]) + (decimal)ParseValue(table.Columns["QtyOnHand"], request.Parameters[2].Value);
			data.AcceptChanges();
			InvokeResponseData response = new InvokeResponseData(request) { ReturnValue = "0" };
			response.Parameters[3].Value = MGType.ToInternal(row["QtyOnHand"]);
			return response;
		}

		private InvokeResponseData FetchDataStoreEntry(InvokeRequestData request)
		{
			if (request.Parameters.Count != 3)
				throw new Exception("FetchDataStoreEntrySp takes AccessKey, Entry and Infobar.");
			string accessKey = request.Parameters[0].Value;
			DataRow row = data.Tables["ExternalDataStores"].Rows.Cast<DataRow>().FirstOrDefault(r => r["AccessKey"].ToString() == accessKey);
			InvokeResponseData response = new InvokeResponseData(request) { ReturnValue = row == null ? "16" : "0" };
			if (row == null)
				response.Parameters[2].Value = string.Format("No data store entry is held for access key {0}.", accessKey);
			else
				response.Parameters[1].Value = row["Entry"].ToString();
			return response;
		}
	}
}
