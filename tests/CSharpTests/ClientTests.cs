using System;
using System.Data;
using System.Linq;
using Dorsatix.Core.Common;
using Dorsatix.IDO;
using Dorsatix.IDO.Protocol;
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
				Assert.Contains("SLItems", client.GetIDONames());
				Assert.DoesNotContain("Users", client.GetIDONames());
				LoadCollectionRequestData load = new LoadCollectionRequestData { IDOName = "SLItems", PropertyList = new PropertyList("Item,UnitCost,LeadTime"), Filter = "Item = 'GEAR-20'" };
				DataTable items = client.LoadDataTable(load);
				Assert.Equal(new[] { typeof(string), typeof(decimal), typeof(int) }, items.Columns.Cast<DataColumn>().Select(c => c.DataType));

				items.Rows[0]["UnitCost"] = 15.5m;
				client.SaveDataTable(items);

				Assert.Equal(15.5m, client.LoadDataTable(load).Rows[0]["UnitCost"]);
			}
		}

		[Fact]
		public void ImpersonationNeedsTheUsersPassword()
		{
			using (Client client = Open())
			{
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
				Assert.Equal(OpenSessionResult.Success, client.OpenSession("DEMO").Result);
				Assert.Equal(OpenSessionResult.TokenAuthenticationFailed, client.OpenServiceSession("DEMO").Result);
			}
			using (Client client = NewClient())
			{
				Assert.Equal(OpenSessionResult.InvalidConfiguration, client.OpenSession("OTHER").Result);
				client.GetResponse(new IDORequest(RequestType.GetCryptLogonKey));
				OpenSessionRequestData tampered = new OpenSessionRequestData { ConfigName = "DEMO", Workstation = "x/y", AuthenticationToken = Crypto.GenerateMD5Hash("X/Y") };
				OpenSessionResponseData refused = (OpenSessionResponseData)client.GetResponse(new IDORequest(RequestType.OpenSession, tampered)).GetResponsePayload();
				Assert.Equal(OpenSessionResult.TokenAuthenticationFailed, refused.Result);
			}
		}

		[Fact]
		public void FetchDataStoreEntryFindsTheKeyOrFailsWithTheInfobar()
		{
			Assert.Equal("Server=reports;Database=Reporting", Client.FetchDataStoreEntry("DEMO", "REPORTS"));
			MGException ex = Assert.Throws<MGException>(() => Client.FetchDataStoreEntry("DEMO", "PAYROLL"));
			Assert.Contains("PAYROLL", ex.Message);
		}

		[Fact]
		public void IpcClientServesConfigurationsAndSessions()
		{
			Assert.Equal(new[] { "DEMO" }, Client.GetConfigurations().Select(c => c.Name));
			using (Client client = new Client())
			{
				Assert.True(client.OpenSession("sa", "demo", "DEMO").LogonSucceeded);
				Assert.Equal(4, client.LoadCollection("SLItems", "Item", "", "Item", 0).Items.Count);
			}
		}
	}
}
