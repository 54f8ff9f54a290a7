/*
 * Checks the Adapter class against an IDOService built fresh for each test, because xUnit makes a
 * new class instance per test, so no test sees another's writes. The constructor points one
 * Adapter at that service with the sa/demo logon on the DEMO configuration, and Dispose stops the
 * service afterwards. The tests load DataTables with filters, ordering and caps, send row changes
 * back through Insert, Update, Save and Delete, save parent/child DataSets linked by a relation,
 * and call Exec, GetScalar and the metadata members.
 */
using System;
using System.Data;
using System.Linq;
using Integral.IDO;
using Xunit;

namespace CSharpTests
{
	public class AdapterTests : IDisposable
	{
		private readonly IDOService service = new IDOService();
		private readonly Adapter ido;

		public AdapterTests()
		{
			// Building the Adapter does not check the credentials. As the wrong-password test
			// shows, a bad logon only fails on the first call that opens a session.
			ido = new Adapter(service.Host, "", false, "sa", "demo", "DEMO");
		}

		public void Dispose()
		{
			service.Dispose();
		}

		/// <summary>
		/// Ordering by Item makes the row indexes below predictable: Rows[0] is BOLT-10 and Rows[1]
		/// is GEAR-20 once both are inserted.
		/// </summary>
		private DataTable East()
		{
			return ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'", "Item");
		}

		[Fact]
		public void LoadAppliesFilterOrderAndCap()
		{
			// The cap of 2 applies after the QtyUsedYtd DESC ordering, so the two expected items
			// are the highest users among the rows that pass the filter. Values come back as
			// strings, as the "14.75" check shows.
			DataTable items = ido.Load("SLItems", "Item, UnitCost", "UnitCost > '1.99' AND MatlType = 'M'", "QtyUsedYtd DESC", 2);

			Assert.Equal(new[] { "BOLT-10", "GEAR-20" }, items.Rows.Cast<DataRow>().Select(r => r["Item"]).ToArray());
			Assert.Equal("14.75", items.Rows[1]["UnitCost"]);
			// A cap of 0 returns every match, here three rows, and an empty order-by string is
			// accepted.
			Assert.Equal(3, ido.Load("SLItems", "Item", "UnitCost > 1.99", "", 0).Rows.Count);
			Assert.Equal(2, ido.Load("SLMatltrans", "Item", "TransDate >= '2026-11-01 00:00:00' AND TransType IN ('I','S') AND Item = 'BOLT-10'").Rows.Count);
		}

		[Fact]
		public void InsertUpdateAndDeleteRoundTrip()
		{
			DataTable whse = East();
			foreach (string item in new[] { "BOLT-10", "GEAR-20" })
			{
				DataRow row = whse.NewRow();
				row["Item"] = item;
				row["Whse"] = "EAST";
				row["QtyOnHand"] = "5";
				whse.Rows.Add(row);
			}
			// Insert writes back into the table passed by reference: the table still holds both
			// rows, and row 0 now carries a non-empty record id.
			ido.Insert(ref whse);
			Assert.Equal(2, whse.Rows.Count);
			Assert.NotEqual("", Tools.GetRecordId(whse.Rows[0], 0));

			// Each step reloads the table so its rows carry the ids and unchanged state of what is
			// stored, and only the edit that follows counts as a change.
			whse = East();
			whse.Rows[1]["QtyOnHand"] = "7.5";
			ido.Update(ref whse, "QtyOnHand");
			Assert.Equal(new[] { "5", "7.5" }, East().Rows.Cast<DataRow>().Select(r => r["QtyOnHand"]).ToArray());

			whse = East();
			// Save applies a row's Deleted state. Only GEAR-20 should remain in EAST.
			whse.Rows[0].Delete();
			ido.Save(ref whse);
			Assert.Equal("GEAR-20", East().Rows.Cast<DataRow>().Single()["Item"]);

			whse = East();
			// Delete on a freshly loaded, unchanged table removes every row it holds.
			ido.Delete(ref whse);
			Assert.Empty(East().Rows);
		}

		[Fact]
		public void SaveDataSetInsertsParentAndNestedChildren()
		{
			DataSet ds = new DataSet("SLItems");
			// Filtering on an item that does not exist yields empty tables that still have the
			// loaded columns, ready for new rows.
			DataTable items = ido.Load("SLItems", "Item,Description", "Item = 'NONE'");
			DataTable whses = ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Item = 'NONE'");
			ds.Tables.Add(items);
			ds.Tables.Add(whses);
			// The relation on Item lets Save send each SLItemwhses row as a nested insert under
			// its SLItems parent.
			ds.Relations.Add(items.Columns["Item"], whses.Columns["Item"]);
			items.Rows.Add("NUT-10", "Hex nut M10");
			whses.Rows.Add("NUT-10", "MAIN", "40");

			ido.Save(ref ds);

			Assert.Equal("Hex nut M10", ido.GetScalar("SLItems", "Description", "Item = 'NUT-10'"));
			Assert.Equal("40", ido.GetScalar("SLItemwhses", "QtyOnHand", "Item = 'NUT-10' AND Whse = 'MAIN'"));
			// After the save, the child row in the DataSet still holds its parent's key.
			Assert.Equal("NUT-10", ds.Tables["SLItemwhses"].Rows[0]["Item"]);
		}

		/// <summary>
		/// Builds the same parent/child DataSet as the insert test, but for an existing item. The
		/// item text is joined directly into both filters.
		/// </summary>
		private DataSet ItemWithWhses(string item)
		{
			DataSet ds = new DataSet("SLItems");
			ds.Tables.Add(ido.Load("SLItems", "Item,Description", "Item = '" + item + "'"));
			ds.Tables.Add(ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Item = '" + item + "'"));
			ds.Relations.Add(ds.Tables["SLItems"].Columns["Item"], ds.Tables["SLItemwhses"].Columns["Item"]);
			return ds;
		}

		[Fact]
		public void SaveDataSetDeletesAChildUnderAnUnchangedParentAndAParentWithItsChildren()
		{
			DataSet gear = ItemWithWhses("GEAR-20");
			// Only the child is deleted, and the unchanged parent must survive the save.
			gear.Tables["SLItemwhses"].Rows[0].Delete();
			ido.Save(ref gear);
			Assert.Equal("", ido.GetScalar("SLItemwhses", "Whse", "Item = 'GEAR-20'"));
			Assert.Equal("Spur gear 20T", ido.GetScalar("SLItems", "Description", "Item = 'GEAR-20'"));

			DataSet pump = ItemWithWhses("PUMP-1");
			pump.Tables["SLItems"].Rows[0].Delete();
			// The relation adds a foreign-key constraint whose default delete rule cascades, so
			// deleting the parent row also marks its child Deleted before Save runs.
			Assert.Equal(DataRowState.Deleted, pump.Tables["SLItemwhses"].Rows[0].RowState);
			ido.Save(ref pump);
			Assert.Equal("", ido.GetScalar("SLItems", "Item", "Item = 'PUMP-1'"));
			Assert.Equal("", ido.GetScalar("SLItemwhses", "Whse", "Item = 'PUMP-1'"));
		}

		[Fact]
		public void ExecReturnsByReferenceValuesAndRefusesOtherMethods()
		{
			// Argument order is item, warehouse, quantity, then an empty slot that the call fills
			// by reference with the resulting on-hand value.
			string[] call = { "GEAR-20", "MAIN", "3", "" };
			ido.Exec("SLItemwhses", "AddQtyOnHand", ref call);
			Assert.Equal("15", call[3]);
			Assert.Equal("15", ido.GetScalar("SLItemwhses", "QtyOnHand", "Item = 'GEAR-20'"));

			string[] none = { "x" };
			// A method the service does not support throws, and the message names the collection
			// and the method.
			Exception ex = Assert.ThrowsAny<Exception>(() => ido.Exec("SLItems", "Explode", ref none));
			Assert.Contains("SLItems.Explode is not supported", ex.Message);
		}

		[Fact]
		public void CustomLoadMethodHandsBackItsByReferenceArguments()
		{
			string[] args = { "MAIN", "" };
			// This overload runs the custom load method LoadWhse with a cap of 2 and hands the
			// by-reference arguments back. Here args[1] comes back as "2", matching the two rows
			// returned.
			DataTable main = ido.Load("SLItemwhses", "Item,Whse", "Item <> 'PUMP-1'", "Item", "LoadWhse", ref args, 2);

			Assert.Equal(new[] { "BOLT-10", "GEAR-20" }, main.Rows.Cast<DataRow>().Select(r => r["Item"]).ToArray());
			Assert.Equal("2", args[1]);
		}

		[Fact]
		public void WrongPasswordEndsInTheOpenSessionError()
		{
			Adapter intruder = new Adapter(service.Host, "", false, "sa", "wrong", "DEMO");

			Exception ex = Assert.ThrowsAny<Exception>(() => intruder.Load("SLItems", "Item"));
			Assert.Equal("Unable to open session: InvalidCredentials", ex.Message);
		}

		[Fact]
		public void GetScalarOfNothingIsEmpty()
		{
			Assert.Equal("", ido.GetScalar("SLItems", "Description", "Item = 'NOT-THERE'"));
			// With an empty filter and order, GetScalar returns the value from the first row of
			// SLInvParms.
			Assert.Equal("MAIN", ido.GetScalar("SLInvParms", "DefWhse", "", ""));
		}

		[Fact]
		public void PropertyListComesFromTheServiceMetadata()
		{
			// Only the properties bound to columns are listed, alphabetically and comma-joined
			// without spaces.
			Assert.Equal("Item,QtyOnHand,QtyOrdered,QtyTrans,QtyWip,Whse", ido.GetPropertyList("SLItemwhses", Adapter.IDOPropertyType.BoundToColumn));
			Assert.Contains("SLCurrates", ido.AvailableIDOs.Rows.Cast<DataRow>().Select(r => r["CollectionName"].ToString()));
		}
	}
}
