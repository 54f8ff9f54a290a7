// Example: the IDO client (006) against a running IDO request service (the stand-in by default)
// over HTTP, and over IPC through the in-process request processor beside it: collection names,
// property info, a data table loaded, changed, saved and read back, impersonation, a trusted
// open by configuration, data store entries and the configurations.
// Usage: ClientExample.exe [service URL] [user] [password] [configuration]
using System;
using System.Data;
using System.Linq;
using Dorsatix.IDO;
using Dorsatix.IDO.Protocol;

namespace ClientExample
{
	public static class Program
	{
		public static void Main(string[] args)
		{
			string url = args.Length > 0 ? args[0] : "http://127.0.0.1:8088/idorequestservice/requestservice.aspx";
			string user = args.Length > 1 ? args[1] : "sa", password = args.Length > 2 ? args[2] : "demo", config = args.Length > 3 ? args[3] : "DEMO";

			using (Client client = new Client(url, IDOProtocol.Http))
			{
				Console.WriteLine("OpenSession({0}, {1}): {2}", user, config, client.OpenSession(user, password, config).Result);
				Console.WriteLine("Collections: " + string.Join(", ", client.GetIDONames()));

				Console.WriteLine("Properties of SLItemwhses:");
				foreach (PropertyInfo property in client.GetPropertyInfo("SLItemwhses").Properties)
					Console.WriteLine("  {0}: {1}{2}{3}", property.Name, property.DataType, property.Key > 0 ? ", key" : "", property.Required ? ", required" : "");

				LoadCollectionRequestData load = new LoadCollectionRequestData { IDOName = "SLItemwhses", PropertyList = new PropertyList("Item,Whse,QtyOnHand"), Filter = "Whse = 'MAIN'", OrderBy = "Item" };
				DataTable whse = client.LoadDataTable(load);
				Print("Loaded", whse);
				whse.Rows[0]["QtyOnHand"] = (decimal)whse.Rows[0]["QtyOnHand"] + 1m;
				client.SaveDataTable(whse);
				Print("Saved QtyOnHand + 1 on " + whse.Rows[0]["Item"] + ", read back", client.LoadDataTable(load));

				Console.WriteLine("Impersonate(clerk, count): " + client.Impersonate("clerk", "count"));
				client.EndImpersonation();
				Console.WriteLine("Impersonate(clerk, wrong): " + client.Impersonate("clerk", "wrong"));
				Console.WriteLine("OpenServiceSession({0}) from this example: {1}", config, client.OpenServiceSession(config).Result);
			}

			using (Client trusted = new Client(url, IDOProtocol.Http))
				Console.WriteLine("OpenSession({0}) from this workstation: {1}", config, trusted.OpenSession(config).Result);

			Console.WriteLine("FetchDataStoreEntry({0}, REPORTS): {1}", config, Client.FetchDataStoreEntry(config, "REPORTS"));
			try
			{
				Client.FetchDataStoreEntry(config, "PAYROLL");
			}
			catch (Exception ex)
			{
				Console.WriteLine("FetchDataStoreEntry({0}, PAYROLL) fails: {1}", config, ex.Message);
			}
			Console.WriteLine("Configurations over IPC: " + string.Join(", ", Client.GetConfigurations().Select(c => c.Name)));
		}

		private static void Print(string title, DataTable table)
		{
			Console.WriteLine(title + ":");
			foreach (DataRow row in table.Rows)
				Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
		}
	}
}
