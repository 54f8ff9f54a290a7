/*
 * Talks to the IDO request service over HTTP. Each call wraps a request body in an IDORequest
 * envelope, posts it as UTF-8 text/xml and reads the reply as a raw XElement or through
 * XmlSerializer. Login stores the session ID the service returns, and every later envelope carries
 * it. So Login must succeed before Load, and before GetPropertyList, which goes through Load; Load
 * refuses to run without a session. Dispose sends CloseSession and clears the ID, so a second
 * Dispose posts nothing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace InventoryImporter
{
    /// <summary>
    /// The IDOClient's session and transport: it posts text/xml to the service's
    /// requestservice.aspx and reads the answer.
    /// </summary>
    public partial class IDOClient
    {
        private readonly string _url;
        /// <summary>
        /// Empty means no open session; Request copies whatever value is here into each envelope,
        /// so the OpenSession request itself goes out with an empty SessionID.
        /// </summary>
        private string _sessionID = "";
        private readonly string _protocolVersion = "5.02";

        /// <param name="url">The service URL, for example http://host/idorequestservice/requestservice.aspx.</param>
        public IDOClient(string url)
        {
            _url = url;
        }

        /// <summary>
        /// Opens a session; the service's failure (a wrong password, say) becomes the exception.
        /// </summary>
        public void Login(string config, string user, string password)
        {
            // The reply's LoadResult text is compared without regard to case, so "SUCCESS" passes
            // too; a missing element gives "" and so an exception whose text ends after the colon.
            var reply = GetWebResponse<XElement>(_url, Request("OpenSession",
                new XElement("UserID", user), new XElement("Password", new XAttribute("Encrypted", "N"), password), new XElement("ConfigName", config)));
            string result = (string)reply.Descendants("LoginResult").FirstOrDefault() ?? "";
            if (!string.Equals(result, "Success", StringComparison.OrdinalIgnoreCase))
                throw new Exception("Unable to open session: " + result);
            // The session ID is taken from the root element's attribute, and only once the result
            // check has passed; a failed login leaves any earlier ID in place.
            _sessionID = (string)reply.Attribute("SessionID") ?? "";
        }

        /// <summary>
        /// The data objects go inside RequestData in the order given, and the Type attribute names
        /// the operation, for example "LoadCollection" or "CloseSession".
        /// </summary>
        private XDocument Request(string type, params object[] data)
        {
            return new XDocument(new XElement("IDORequest", new XAttribute("ProtocolVersion", _protocolVersion), new XAttribute("SessionID", _sessionID),
                new XElement("RequestHeader", new XAttribute("Type", type), new XElement("RequestData", data))));
        }

        /// <summary>
        /// Posts the request and reads the answer as TResponse; null when nothing came back.
        /// </summary>
        TResponse GetWebResponse<TResponse>(string url, XDocument request) where TResponse : class
        {
            var http = (HttpWebRequest)WebRequest.Create(url);
            http.Method = "POST";
            http.ContentType = "text/xml";
            // UTF8Encoding(false) writes no byte-order mark, and DisableFormatting sends the XML
            // on one line; XDocument.ToString also leaves out any XML declaration.
            byte[] body = new UTF8Encoding(false).GetBytes(request.ToString(SaveOptions.DisableFormatting));
            using (var stream = http.GetRequestStream())
                stream.Write(body, 0, body.Length);
            using (var response = (HttpWebResponse)http.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                string text = reader.ReadToEnd();
                if (string.IsNullOrWhiteSpace(text))
                    return null;
                // An XElement is parsed directly; any other TResponse goes through XmlSerializer,
                // so it must be a public type with a parameterless constructor and a root that
                // matches the reply.
                if (typeof(TResponse) == typeof(XElement))
                    return XElement.Parse(text) as TResponse;
                using (var xml = new StringReader(text))
                    return (TResponse)new XmlSerializer(typeof(TResponse)).Deserialize(xml);
            }
        }

        TResponse GetWebResponse<TRequest, TResponse>(string url, TRequest request) where TResponse : class
        {
            using (var stream = new MemoryStream())
            {
                new XmlSerializer(typeof(TRequest)).Serialize(stream, request);
                // XmlSerializer leaves the stream at its end, so it is rewound before
                // XDocument.Load reads it back.
                stream.Seek(0L, SeekOrigin.Begin);
                return GetWebResponse<TResponse>(url, XDocument.Load(stream));
            }
        }

        /// <summary>
        /// The collection's properties, their data types and keys, from the service's IdoProperties.
        /// </summary>
        public IEnumerable<PropertyInfo> GetPropertyList(string collection)
        {
            // Single quotes are doubled inside the filter literal: a collection named O'Neil
            // becomes CollectionName = 'O''Neil'.
            var dt = Load("IdoProperties", "PropertyName,EffectiveDataType,IsKey", "CollectionName = '" + collection.Replace("'", "''") + "'", "PropertyName");
            // Columns are read by position, in the order of the property list passed to Load;
            // IsKey is true only for the exact text "1".
            return dt.Rows.Cast<DataRow>().Select(r => new PropertyInfo { Name = r[0].ToString(), DataType = r[1].ToString(), IsKey = r[2].ToString() == "1" }).ToList();
        }

        /// <summary>
        /// Loads a collection into a table of string columns named after the properties, with the
        /// service's item id in _ItemId.
        /// </summary>
        public DataTable Load(string collection, string properties, string filter, string orderBy)
        {
            if (string.IsNullOrEmpty(_sessionID))
                throw new Exception("You must login first.");
            // Names are trimmed, so "A, B" asks for A and B; the same names become both the
            // PropertyList elements and the table's column names.
            string[] names = properties.Split(',').Select(p => p.Trim()).ToArray();
            var reply = GetWebResponse<XElement>(_url, Request("LoadCollection", new XElement("LoadCollection", new XAttribute("Name", collection),
                new XElement("PropertyList", names.Select(n => new XElement(n))), new XElement("RecordCap", 0), new XElement("Filter", filter), new XElement("OrderBy", orderBy))));
            // An ErrorMessage anywhere in the reply is raised as the exception text; an empty one
            // counts as no error.
            string error = (string)reply.Descendants("ErrorMessage").FirstOrDefault();
            if (!string.IsNullOrEmpty(error))
                throw new Exception(error);
            var table = new DataTable(collection);
            foreach (string name in names)
                table.Columns.Add(name, typeof(string));
            table.Columns.Add("_ItemId", typeof(string));
            foreach (var item in reply.Descendants("Item"))
                table.Rows.Add(item.Elements("P").Select(p => (object)p.Value).Concat(new object[] { (string)item.Attribute("ID") }).ToArray());
            // AcceptChanges marks every row Unchanged, so later edits to the table show up as
            // changes against the loaded values.
            table.AcceptChanges();
            return table;
        }

        IDODataType GetDorsatixDataTypeInternal(string dataType)
        {
            // The name is trimmed and upper-cased first, so " datetime " maps to Date; any name
            // not listed, BOOLEAN among them, comes back as String.
            switch ((dataType ?? "").Trim().ToUpperInvariant())
            {
                case "DATE":
                case "DATETIME": return IDODataType.Date;
                case "DECIMAL":
                case "NUMERIC":
                case "FLOAT": return IDODataType.Decimal;
                case "INTEGER":
                case "INT":
                case "LONG":
                case "SHORT":
                case "BYTE": return IDODataType.Integer;
                case "GUID": return IDODataType.Guid;
                case "BINARY": return IDODataType.Object;
                default: return IDODataType.String;
            }
        }

        /// <summary>
        /// Closes the session, if one is open.
        /// </summary>
        public void Dispose()
        {
            if (!string.IsNullOrEmpty(_sessionID))
            {
                // Only a WebException is swallowed here, and the ID is cleared even then, so a
                // failed close still leaves the client marked as logged out.
                try { GetWebResponse<XElement>(_url, Request("CloseSession")); }
                catch (WebException) { }
                _sessionID = "";
            }
        }
    }
}
