// Stand-in for the currency web API that the add-in's SkyApiFunctions call: not the real API.
// An HttpListener on this machine serves
//   GET currencyrates?from=XXX&to=YYY  the rates of its data file (CurrencyRates.xml, a DataSet XML
//                                      with its schema), filtered by each code that is not empty,
//                                      as a DataSet XML with its schema;
//   GET demousercredentials            the demo user of the IDO service, from its settings:
//                                      <Credentials> RuntimeUrl, Username, Password, Config.
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace CurrencyApi
{
	public class CurrencyApiService : IDisposable
	{
		private readonly HttpListener listener = new HttpListener();
		private readonly DataTable rates;
		private readonly XElement credentials;

		public CurrencyApiService(string prefix, DataTable rates, string runtimeUrl, string username, string password, string config)
		{
			this.rates = rates;
			credentials = new XElement("Credentials", new XElement("RuntimeUrl", runtimeUrl), new XElement("Username", username),
				new XElement("Password", password), new XElement("Config", config));
			listener.Prefixes.Add(prefix);
		}

		public static DataTable LoadRates(string path)
		{
			DataSet data = new DataSet();
			data.ReadXml(path, XmlReadMode.ReadSchema);
			return data.Tables["CurrencyRates"];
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
			string path = context.Request.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
			if (path.EndsWith("/currencyrates"))
				Reply(context, 200, Rates(context.Request.QueryString["from"], context.Request.QueryString["to"]));
			else if (path.EndsWith("/demousercredentials"))
				Reply(context, 200, credentials.ToString());
			else
				Reply(context, 404, "<Error>Not found</Error>");
		}

		private string Rates(string from, string to)
		{
			DataSet answer = new DataSet("CurrencyRatesData");
			DataTable table = rates.Clone();
			answer.Tables.Add(table);
			foreach (DataRow row in rates.Rows.Cast<DataRow>().Where(r => Matches(r["FromCurrCode"], from) && Matches(r["ToCurrCode"], to)))
				table.ImportRow(row);
			using (StringWriter writer = new StringWriter())
			{
				answer.WriteXml(writer, XmlWriteMode.WriteSchema);
				return writer.ToString();
			}
		}

		private static bool Matches(object code, string wanted)
		{
			return string.IsNullOrEmpty(wanted) || string.Equals(Convert.ToString(code), wanted, StringComparison.OrdinalIgnoreCase);
		}

		private static void Reply(HttpListenerContext context, int status, string xml)
		{
			byte[] bytes = new UTF8Encoding(false).GetBytes(xml);
			context.Response.StatusCode = status;
			context.Response.ContentType = "text/xml";
			context.Response.ContentLength64 = bytes.Length;
			context.Response.OutputStream.Write(bytes, 0, bytes.Length);
			context.Response.Close();
		}
	}
}
