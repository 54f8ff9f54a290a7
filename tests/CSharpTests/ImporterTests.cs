/*
 * Tests the InventoryImporter IDOClient against an IDOService started per test. The constructor
 * logs in as sa on DEMO, and Dispose closes the client before stopping the service. Receipts
 * builds an all-string SLMatltrans table whose rows start in the Added state, so Save inserts
 * them. The tests cover how Save writes ids and accepted state back into the table passed by
 * reference, updates and deletes, Exec's by-reference output, error text and the need to log in
 * first.
 */
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using InventoryImporter;
using Xunit;

namespace CSharpTests
{
	public class ImporterTests : IDisposable
	{
		private readonly IDOService service = new IDOService();
		private readonly IDOClient client;

		public ImporterTests()
		{
			client = new IDOClient("http://" + service.Host + "/idorequestservice/requestservice.aspx");
			client.Login("DEMO", "sa", "demo");
		}

		public void Dispose()
		{
			client.Dispose();
			service.Dispose();
		}

		/// <summary>
		/// Every column is typed string, so values reach the client exactly as written, including
		/// differing date formats.
		/// </summary>
		private static DataTable Receipts(params object[][] rows)
		{
			DataTable table = new DataTable("SLMatltrans");
			foreach (string column in new[] { "TransNum", "Item", "Whse", "TransDate", "TransType", "Qty" })
				table.Columns.Add(column, typeof(string));
			foreach (object[] row in rows)
				table.Rows.Add(row);
			return table;
		}

		[Fact]
		public void SaveInsertsRowsAndWritesBackTheirIds()
		{
			DataTable receipts = Receipts(new object[] { "101", "BOLT-10", "MAIN", "2026-12-15 09:00:00", "R", "50" },
				new object[] { "102", "GEAR-20", "MAIN", "12/15/2026 09:05", "R", "4.5" });

			client.Save(ref receipts);

			DataTable saved = client.Load("SLMatltrans", "TransNum,Qty,TransDate", "TransNum >= 101", "TransNum");
			Assert.Equal(new[] { "101", "102" }, saved.Rows.Cast<DataRow>().Select(r => r["TransNum"]).ToArray());
			Assert.Equal(4.5m, decimal.Parse((string)saved.Rows[1]["Qty"], CultureInfo.InvariantCulture));
			Assert.Equal("20261215 09:05:00.000", saved.Rows[1]["TransDate"]);
			// Save copies each row's _ItemId from the service into the caller's table and accepts
			// the changes, leaving rows Unchanged.
			Assert.Equal(saved.Rows[0]["_ItemId"], receipts.Rows[0]["_ItemId"]);
			Assert.Equal("101", receipts.Rows[0]["TransNum"]);
			Assert.Equal(DataRowState.Unchanged, receipts.Rows[1].RowState);
		}

		[Fact]
		public void SaveUpdatesAModifiedRowAndDeletesADeletedOne()
		{
			DataTable trans = client.Load("SLMatltrans", "TransNum,Qty", "Item = 'BOLT-10'", "TransNum");
			trans.Rows[0]["Qty"] = "-125";
			// Three BOLT-10 rows load. Row 1, TransNum 2, is deleted, so after the save the stored
			// rows are 1 and 3 and the local table holds 2 rows.
			trans.Rows[1].Delete();

			client.Save(ref trans);

			DataTable after = client.Load("SLMatltrans", "TransNum,Qty", "Item = 'BOLT-10'", "TransNum");
			Assert.Equal(new[] { "1", "3" }, after.Rows.Cast<DataRow>().Select(r => r["TransNum"]).ToArray());
			Assert.Equal(-125m, decimal.Parse((string)after.Rows[0]["Qty"], CultureInfo.InvariantCulture));
			Assert.Equal(2, trans.Rows.Count);
		}

		[Fact]
		public void ExecReturnsByReferenceValues()
		{
			string[] args = { "BOLT-10", "MAIN", "25", "" };
			client.Exec("SLItemwhses", "AddQtyOnHand", ref args);
			// The last slot receives the resulting on-hand value by reference.
			Assert.Equal("425", args[3]);
		}

		[Fact]
		public void ErrorAnswerBecomesTheExceptionText()
		{
			// TransNum 1 already exists. The service's error text becomes the exception message,
			// and the row stays Added because nothing was accepted.
			DataTable receipts = Receipts(new object[] { "1", "BOLT-10", "MAIN", "2026-12-15 09:00:00", "R", "5" });
			Exception ex = Assert.ThrowsAny<Exception>(() => client.Save(ref receipts));
			Assert.Contains("'1' is already present", ex.Message);
			Assert.Equal(DataRowState.Added, receipts.Rows[0].RowState);
		}

		[Fact]
		public void SaveBeforeLoginIsRefused()
		{
			IDOClient stranger = new IDOClient("http://" + service.Host + "/idorequestservice/requestservice.aspx");
			DataTable receipts = Receipts(new object[] { "9", "BOLT-10", "MAIN", "2026-12-15 09:00:00", "R", "5" });
			// Without Login, Save fails before any request is sent. A bad password fails Login
			// with the open-session message.
			Assert.Equal("You must login first.", Assert.ThrowsAny<Exception>(() => stranger.Save(ref receipts)).Message);
			Assert.Equal("Unable to open session: InvalidCredentials", Assert.ThrowsAny<Exception>(() => stranger.Login("DEMO", "sa", "nope")).Message);
		}
	}
}
