/*
 * Drives the Dorsatix Client against a local IDOService created per test instance and stopped in
 * Dispose. NewClient aims an HTTP client at the service's requestservice.aspx path. Open also logs
 * on and asserts success, so a later failure in a test cannot be a logon failure. The tests cover
 * typed DataTable loads and saves, IDODataSet change tracking, impersonation, trusted-workstation
 * and token logons, data store lookups, the parameterless client, and the FormsMetadata calls for
 * forms, strings, validators, explorer nodes and runtime changes. Every client is disposed through
 * using, so its session ends before the service is disposed.
 */
using System;
using System.Data;
using System.Linq;
using Dorsatix.Core.Common;
using Dorsatix.FormServer.Protocol;
using Dorsatix.IDO;
using Dorsatix.IDO.Protocol;
using Dorsatix.WinStudio.Enums;
using Xunit;

namespace CSharpTests
{
	public class ClientTests : IDisposable
	{
		private readonly IDOService service = new IDOService();

		public void Dispose()
		{
			service.Dispose();
		}

		private Client NewClient()
		{
			return new Client("http://" + service.Host + "/idorequestservice/requestservice.aspx", IDOProtocol.Http);
		}

		private Client Open()
		{
			Client client = NewClient();
			Assert.True(client.OpenSession("sa", "demo", "DEMO").LogonSucceeded);
			return client;
		}

		[Fact]
		public void PropertyInfoTypesTheDataTableAndASavedChangeReadsBack()
		{
			using (Client client = Open())
			{
				// GetIDONames lists the collections the session can use; Users is not among them.
				Assert.Contains("SLItems", client.GetIDONames());
				Assert.DoesNotContain("Users", client.GetIDONames());
				LoadCollectionRequestData load = new LoadCollectionRequestData { IDOName = "SLItems", PropertyList = new PropertyList("Item,UnitCost,LeadTime"), Filter = "Item = 'GEAR-20'" };
				DataTable items = client.LoadDataTable(load);
				// The column types come from the service's property info: string, decimal and int
				// for Item, UnitCost and LeadTime.
				Assert.Equal(new[] { typeof(string), typeof(decimal), typeof(int) }, items.Columns.Cast<DataColumn>().Select(c => c.DataType));

				items.Rows[0]["UnitCost"] = 15.5m;
				// SaveDataTable sends only the modified row, and reloading with the same request
				// reads the stored decimal back.
				client.SaveDataTable(items);

				Assert.Equal(15.5m, client.LoadDataTable(load).Rows[0]["UnitCost"]);
			}
		}

		[Fact]
		public void IDODataSetSavesExactlyItsChangesThroughTheClient()
		{
			using (Client client = Open())
			{
				IDODataSet whses = new IDODataSet(client);
				// Load returns the row count, here the four MAIN rows. The Item ordering fixes
				// which rows indexes 1 and 3 refer to.
				Assert.Equal(4, whses.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'MAIN'", "Item"));
				whses.SetProperty(1, "QtyOnHand", 13m);
				whses.MarkDeleted(3);
				int added = whses.AddNew();
				whses.SetProperty(added, "Item", "BOLT-10");
				whses.SetProperty(added, "Whse", "EAST");
				whses.SetProperty(added, "QtyOnHand", 5m);
				// A row added and then deleted before saving produces no request item. The
				// expected actions are therefore only Update for row 1, Delete for row 3 and
				// Insert for the added row.
				int dropped = whses.AddNew();
				whses.SetProperty(dropped, "Item", "GEAR-20");
				whses.SetProperty(dropped, "Whse", "EAST");
				whses.MarkDeleted(dropped);
				Assert.Equal(new[] { UpdateAction.Update, UpdateAction.Delete, UpdateAction.Insert }, whses.CreateUpdateRequest().Items.Select(i => i.Action).ToArray());

				whses.SaveChanges();

				// 4 loaded rows, minus 1 deleted, plus 1 kept insert, gives 4. The dropped row is
				// gone from the set after SaveChanges.
				Assert.Equal(4, whses.Count);
				DataTable read = client.LoadDataTable(new LoadCollectionRequestData { IDOName = "SLItemwhses", PropertyList = new PropertyList("Item,Whse,QtyOnHand"), OrderBy = "Whse, Item" });
				// Reading ordered by Whse then Item shows the inserted EAST row and the 13 written
				// to GEAR-20 through index 1.
				Assert.Equal(new[] { "BOLT-10 EAST 5", "BOLT-10 MAIN 400", "GEAR-20 MAIN 13", "PUMP-1 MAIN 3" }, read.Rows.Cast<DataRow>().Select(r => string.Join(" ", r.ItemArray)));
			}
		}

		[Fact]
		public void ImpersonationNeedsTheUsersPassword()
		{
			using (Client client = Open())
			{
				// EndImpersonation must run between attempts. The later attempts fail for a wrong
				// password and for an unknown user.
				Assert.True(client.Impersonate("clerk", "count"));
				client.EndImpersonation();
				Assert.False(client.Impersonate("clerk", "wrong"));
				Assert.False(client.Impersonate("nobody", "count"));
			}
		}

		[Fact]
		public void TrustedWorkstationOpensByConfigurationAndATamperedTokenIsRefused()
		{
			using (Client client = NewClient())
			{
				// Giving only the configuration name opens a trusted-workstation session.
				// OpenServiceSession on the same client is then refused with
				// TokenAuthenticationFailed.
				Assert.Equal(OpenSessionResult.Success, client.OpenSession("DEMO").Result);
				Assert.Equal(OpenSessionResult.TokenAuthenticationFailed, client.OpenServiceSession("DEMO").Result);
			}
			using (Client client = NewClient())
			{
				// An unknown configuration fails with InvalidConfiguration, but the client can
				// still send raw requests afterwards.
				Assert.Equal(OpenSessionResult.InvalidConfiguration, client.OpenSession("OTHER").Result);
				// The logon key is requested first, so the hand-built OpenSession request below
				// reaches the token check.
				client.GetResponse(new IDORequest(RequestType.GetCryptLogonKey));
				// The token hashes a text that differs in case from Workstation, and the service
				// answers TokenAuthenticationFailed.
				OpenSessionRequestData tampered = new OpenSessionRequestData { ConfigName = "DEMO", Workstation = "x/y", AuthenticationToken = Crypto.GenerateMD5Hash("X/Y") };
				OpenSessionResponseData refused = (OpenSessionResponseData)client.GetResponse(new IDORequest(RequestType.OpenSession, tampered)).GetResponsePayload();
				Assert.Equal(OpenSessionResult.TokenAuthenticationFailed, refused.Result);
			}
		}

		[Fact]
		public void FetchDataStoreEntryFindsTheKeyOrFailsWithTheInfobar()
		{
			// FetchDataStoreEntry is static and needs no session. An absent key throws an
			// MGException whose message names that key.
			Assert.Equal("Server=reports;Database=Reporting", Client.FetchDataStoreEntry("DEMO", "REPORTS"));
			MGException ex = Assert.Throws<MGException>(() => Client.FetchDataStoreEntry("DEMO", "PAYROLL"));
			Assert.Contains("PAYROLL", ex.Message);
		}

		[Fact]
		public void IpcClientServesConfigurationsAndSessions()
		{
			// DEMO is the only configuration offered.
			Assert.Equal(new[] { "DEMO" }, Client.GetConfigurations().Select(c => c.Name));
			// A Client built without a URL still opens a session and loads all four SLItems rows
			// with cap 0.
			using (Client client = new Client())
			{
				Assert.True(client.OpenSession("sa", "demo", "DEMO").LogonSucceeded);
				Assert.Equal(4, client.LoadCollection("SLItems", "Item", "", "Item", 0).Items.Count);
			}
		}

		[Fact]
		public void FormsLoadAtTheirScopeOrTheDefaultAndAFormNotHeldIsRefused()
		{
			using (Client client = Open())
			{
				IFormsMetadata forms = client.FormsMetadata;
				// This version of Items is saved at USER scope for sa. The two later saves set no
				// scope.
				SaveFormRequestData mine = new SaveFormRequestData { TheForm = new FormDef { Name = "Items", Caption = "Mine" } };
				mine.ScopeInfo.ScopeType = ScopeTypes.USER;
				mine.ScopeInfo.UserName = "sa";
				Assert.Equal("Items", forms.SaveForm(mine).FormName);
				forms.SaveForm(new SaveFormRequestData { TheForm = new FormDef { Name = "Items", Caption = "Everyone's" } });
				forms.SaveForm(new SaveFormRequestData { TheForm = new FormDef { Name = "Orders" } });

				// sa gets the user-scoped caption, while clerk, who has no USER version, falls
				// back to the unscoped one.
				Assert.Equal("Mine", forms.LoadForm("Items", ScopeTypes.USER, "", "sa", "", FormLoadOptions.None).Form.Caption);
				Assert.Equal("Everyone's", forms.LoadForm("Items", ScopeTypes.USER, "", "clerk", "", FormLoadOptions.None).Form.Caption);
				// Orders exists only at the unscoped level, so an ExactScopeMatch load at USER
				// scope throws.
				Assert.Throws<MGException>(() => forms.LoadForm("Orders", ScopeTypes.USER, "", "sa", "", FormLoadOptions.ExactScopeMatch));
				// The Items hierarchy lists USER and VENDOR_DEFAULT, which places the unscoped
				// save at VENDOR_DEFAULT.
				Assert.Equal(new[] { "USER", "VENDOR_DEFAULT" }, forms.GetFormHierarchy(new GetFormHierarchyRequestData { FormName = "Items" }).HierarchyMap.Scopes.Select(x => x.ScopeType.ToString()));
				Assert.Equal(new[] { "Items", "Orders" }, forms.GetFormHierarchyDetails(new GetFormHierarchyDetailsRequestData()).HierarchyDetails.Forms.Select(f => f.Name));

				// Delete = true removes the form. A later load throws with the form name in the
				// message.
				forms.SaveForm(new SaveFormRequestData { TheForm = new FormDef { Name = "Orders" }, Delete = true });
				Assert.Contains("Orders", Assert.Throws<MGException>(() => forms.LoadForm("Orders", ScopeTypes.VENDOR_DEFAULT, "", "", "", FormLoadOptions.None)).Message);
			}
		}

		[Fact]
		public void StringsAndValidatorsLoadByNameAndMissingStringsAreListed()
		{
			using (Client client = Open())
			{
				IFormsMetadata forms = client.FormsMetadata;
				SaveGlobalObjectsRequestData globals = new SaveGlobalObjectsRequestData { StringTableName = "Default" };
				globals.Strings.Add(new StringDef { Name = "sItems", Value = "Items" });
				globals.Validators.Add(new ValidatorDef { Name = "ItemExists" });
				// The string and the validator are stored together under the string table named
				// Default.
				forms.SaveGlobalObjects(globals);

				Assert.Equal("Items", forms.LoadString("sItems", ScopeTypes.VENDOR_DEFAULT, "", "", "Default").Value);
				// A string is found only in its own table; asking in Other returns null instead of
				// throwing.
				Assert.Null(forms.LoadString("sItems", ScopeTypes.VENDOR_DEFAULT, "", "", "Other"));
				Assert.Equal("ItemExists", forms.LoadValidator("ItemExists", ScopeTypes.VENDOR_DEFAULT, "", "").Name);
				// A validator saved at VENDOR_DEFAULT is not returned when the lookup asks for
				// GROUP scope.
				Assert.Null(forms.LoadValidator("ItemExists", ScopeTypes.GROUP, "Buyers", ""));
				LoadGlobalObjectsRequestData load = new LoadGlobalObjectsRequestData { StringTableName = "Default", Strings = { "sItems", "sNone" } };
				// LoadGlobalObjects reports the requested string names that do not exist, here
				// just sNone.
				Assert.Equal(new[] { "sNone" }, forms.LoadGlobalObjects(load).NoExistStringNames);
			}
		}

		[Fact]
		public void ExplorerNodesRoundTripPerUserAndRuntimeChangesDeleteOnce()
		{
			using (Client client = Open())
			{
				IFormsMetadata forms = client.FormsMetadata;
				SaveExplorerRequestData explorer = new SaveExplorerRequestData { UserName = "sa", Nodes = { new ExplorerNodeDef { Name = "Inventory" }, new ExplorerNodeDef { Name = "Purchasing" } } };
				// Explorer nodes are stored per user name. They read back in saved order for sa
				// and come back empty for clerk.
				forms.SaveExplorer(explorer);
				LoadExplorerResponseData loaded = forms.LoadExplorer(new LoadExplorerRequestData { UserName = "sa" });
				Assert.True(loaded.Success);
				Assert.Equal(new[] { "Inventory", "Purchasing" }, loaded.Nodes.Select(n => n.Name));
				Assert.Empty(forms.LoadExplorer(new LoadExplorerRequestData { UserName = "clerk" }).Nodes);

				RuntimeFormChange change = new RuntimeFormChange { FormName = "Items" };
				Assert.True(forms.SaveRuntimeFormChanges(new SaveRuntimeFormChangeRequestData { RuntimeChange = change }).Success);
				// The first delete of the stored runtime change succeeds. A second delete reports
				// failure through Success and an ErrorMessage naming the form, and does not throw.
				Assert.True(forms.SaveRuntimeFormChanges(new SaveRuntimeFormChangeRequestData { RuntimeChange = change, DeleteChange = true }).Success);
				SaveRuntimeFormChangeResponseData again = forms.SaveRuntimeFormChanges(new SaveRuntimeFormChangeRequestData { RuntimeChange = change, DeleteChange = true });
				Assert.False(again.Success);
				Assert.Contains("Items", again.ErrorMessage);
			}
		}
	}
}
