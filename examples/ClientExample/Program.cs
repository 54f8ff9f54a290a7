// Example: the IDO client (006) against a running IDO request service (the stand-in by default)
// over HTTP, and over IPC through the in-process request processor beside it: collection names,
// property info, a data table loaded, changed, saved and read back, an IDODataSet's changes saved
// and read back, impersonation, forms, strings, validators and explorer nodes saved and read back,
// a trusted open by configuration, data store entries and the configurations. It changes the
// stand-in's data: start the stand-in afresh before running it again.
// Usage: ClientExample.exe [service URL] [user] [password] [configuration]
using System;
using System.Data;
using System.Linq;
using Dorsatix.FormServer.Protocol;
using Dorsatix.IDO;
using Dorsatix.IDO.Protocol;
using Dorsatix.WinStudio.Enums;

namespace ClientExample
{
	public static class Program
	{
		public static void Main(string[] args)
		{
			string url = args.Length > 0 ? args[0] : "http://127.0.0.1:8088/idorequestservice/requestservice.aspx";
			// Each argument left off falls back to a default; the user is also reused below for
			// the explorer nodes.
			string user = args.Length > 1 ? args[1] : "sa", password = args.Length > 2 ? args[2] : "demo", config = args.Length > 3 ? args[3] : "DEMO";

			// This client is disposed before the second one, which opens without user or password,
			// is made.
			using (Client client = new Client(url, IDOProtocol.Http))
			{
				Console.WriteLine("OpenSession({0}, {1}): {2}", user, config, client.OpenSession(user, password, config).Result);
				Console.WriteLine("Collections: " + string.Join(", ", client.GetIDONames()));

				Console.WriteLine("Properties of SLItemwhses:");
				// A property is shown as a key when its Key value is above zero.
				foreach (PropertyInfo property in client.GetPropertyInfo("SLItemwhses").Properties)
					Console.WriteLine("  {0}: {1}{2}{3}", property.Name, property.DataType, property.Key > 0 ? ", key" : "", property.Required ? ", required" : "");

				// The same request serves for the load and for the read-back after the save.
				LoadCollectionRequestData load = new LoadCollectionRequestData { IDOName = "SLItemwhses", PropertyList = new PropertyList("Item,Whse,QtyOnHand"), Filter = "Whse = 'MAIN'", OrderBy = "Item" };
				DataTable whse = client.LoadDataTable(load);
				Print("Loaded", whse);
				// This table is read as typed: QtyOnHand is cast to decimal here, where the
				// Adapter example handles text.
				whse.Rows[0]["QtyOnHand"] = (decimal)whse.Rows[0]["QtyOnHand"] + 1m;
				client.SaveDataTable(whse);
				Print("Saved QtyOnHand + 1 on " + whse.Rows[0]["Item"] + ", read back", client.LoadDataTable(load));

				IDODataSet whses = new IDODataSet(client);
				whses.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'MAIN'", "Item");
				// The items at positions 1 and 2 are taken before any change, so the printout can
				// name them.
				string changed = whses.GetProperty(1, "Item"), deleted = whses.GetProperty(2, "Item");
				whses.SetProperty(1, "QtyOnHand", whses.GetProperty<decimal>(1, "QtyOnHand") + 1m);
				whses.MarkDeleted(2);
				foreach (string item in new[] { "BOLT-10", "GEAR-20" })
				{
					int added = whses.AddNew();
					whses.SetProperty(added, "Item", item);
					whses.SetProperty(added, "Whse", "WEST");
					whses.SetProperty(added, "QtyOnHand", 5m);
				}
				// Count - 1 is the last row added, GEAR-20, so it is marked deleted before it was
				// ever saved.
				whses.MarkDeleted(whses.Count - 1);
				// Every change made above goes out in this one call.
				whses.SaveChanges();
				// The read-back has no filter and orders by warehouse, so both MAIN and WEST rows
				// appear.
				Print("IDODataSet: " + changed + " MAIN + 1, " + deleted + " MAIN deleted, BOLT-10 WEST added, GEAR-20 WEST added and deleted; saved and read back",
					client.LoadDataTable(new LoadCollectionRequestData { IDOName = "SLItemwhses", PropertyList = new PropertyList("Item,Whse,QtyOnHand"), OrderBy = "Whse, Item" }));

				// The impersonation is ended before the same user is tried again with another
				// password.
				Console.WriteLine("Impersonate(clerk, count): " + client.Impersonate("clerk", "count"));
				client.EndImpersonation();
				Console.WriteLine("Impersonate(clerk, wrong): " + client.Impersonate("clerk", "wrong"));
				Console.WriteLine("OpenServiceSession({0}) from this example: {1}", config, client.OpenServiceSession(config).Result);

				IFormsMetadata forms = client.FormsMetadata;
				Console.WriteLine("SaveForm(Items): " + forms.SaveForm(new SaveFormRequestData { TheForm = new FormDef { Name = "Items", Caption = "Items on hand" } }).Success);
				foreach (FormDef held in forms.GetFormHierarchyDetails(new GetFormHierarchyDetailsRequestData()).HierarchyDetails.Forms)
					Console.WriteLine("  held at the default scope: {0} ({1})", held.Name, held.Caption);
				// The form saved just above is read back at the vendor default scope; the three
				// strings are passed empty.
				FormDef form = forms.LoadForm("Items", ScopeTypes.VENDOR_DEFAULT, "", "", "", FormLoadOptions.None).Form;
				Console.WriteLine("LoadForm(Items): {0} ({1})", form.Name, form.Caption);

				SaveGlobalObjectsRequestData globals = new SaveGlobalObjectsRequestData { StringTableName = "Default" };
				globals.Strings.Add(new StringDef { Name = "sItems", Value = "Items on hand" });
				globals.Validators.Add(new ValidatorDef { Name = "ItemExists" });
				forms.SaveGlobalObjects(globals);
				// The string table name matches the one given to SaveGlobalObjects, so sItems is
				// looked up where it was saved.
				Console.WriteLine("LoadString(sItems): " + forms.LoadString("sItems", ScopeTypes.VENDOR_DEFAULT, "", "", "Default").Value);
				Console.WriteLine("LoadValidator(ItemExists): " + forms.LoadValidator("ItemExists", ScopeTypes.VENDOR_DEFAULT, "", "").Name);
				// sNone was never saved, and the printout checks that LoadString gives null for
				// it.
				Console.WriteLine("LoadString(sNone) is null: " + (forms.LoadString("sNone", ScopeTypes.VENDOR_DEFAULT, "", "", "Default") == null));

				SaveExplorerRequestData explorer = new SaveExplorerRequestData { UserName = user };
				explorer.Nodes.Add(new ExplorerNodeDef { Name = "Inventory" });
				explorer.Nodes.Add(new ExplorerNodeDef { Name = "Purchasing" });
				forms.SaveExplorer(explorer);
				Console.WriteLine("LoadExplorer({0}): {1}", user, string.Join(", ", forms.LoadExplorer(new LoadExplorerRequestData { UserName = user }).Nodes.Select(n => n.Name)));
			}

			// Only the configuration is passed here, with no user or password.
			using (Client trusted = new Client(url, IDOProtocol.Http))
				Console.WriteLine("OpenSession({0}) from this workstation: {1}", config, trusted.OpenSession(config).Result);

			Console.WriteLine("FetchDataStoreEntry({0}, REPORTS): {1}", config, Client.FetchDataStoreEntry(config, "REPORTS"));
			// The PAYROLL entry is expected to fail: the exception is caught and its message
			// printed, so the run goes on.
			try
			{
				Client.FetchDataStoreEntry(config, "PAYROLL");
			}
			catch (Exception ex)
			{
				Console.WriteLine("FetchDataStoreEntry({0}, PAYROLL) fails: {1}", config, ex.Message);
			}
			// GetConfigurations is called on the class, like FetchDataStoreEntry, with no client
			// open.
			Console.WriteLine("Configurations over IPC: " + string.Join(", ", Client.GetConfigurations().Select(c => c.Name)));
		}

		/// <summary>
		/// Unlike the Adapter example's Print, this one writes no row count and no blank line
		/// after.
		/// </summary>
		private static void Print(string title, DataTable table)
		{
			Console.WriteLine(title + ":");
			foreach (DataRow row in table.Rows)
				Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
		}
	}
}
