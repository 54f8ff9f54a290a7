// Example: the IDO adapter against a running IDO request service (the stand-in by default):
// a filtered load, an insert, an update, a delete and a method call, printing each result.
// Usage: AdapterExample.exe [host:port] [user] [password] [configuration]
using System;
using System.Data;
using Integral.IDO;

namespace AdapterExample
{
	public static class Program
	{
		public static void Main(string[] args)
		{
			// Arguments left off fall back to the local service address and the demo user,
			// password and configuration.
			Adapter ido = new Adapter(args.Length > 0 ? args[0] : "127.0.0.1:8088", "", false,
				args.Length > 1 ? args[1] : "sa", args.Length > 2 ? args[2] : "demo", args.Length > 3 ? args[3] : "DEMO");

			DataTable items = ido.Load("SLItems", "Item,Description,UnitCost", "UnitCost > 1.99", "Item", 0);
			Print("Items costing more than 1.99", items);

			// Only the shape of this table is used: the new row below takes its three columns, and
			// Insert sends the table back by ref.
			DataTable whse = ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Item = 'NOT-THERE'");
			DataRow row = whse.NewRow();
			row["Item"] = "BOLT-10";
			row["Whse"] = "EAST";
			// Values are given as text, as in the Adapter's string columns; the update below does
			// the same with "7.5".
			row["QtyOnHand"] = "5";
			whse.Rows.Add(row);
			ido.Insert(ref whse);
			Print("Inserted", ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'"));

			// Reloaded so the edit, and later the delete, act on the rows now held for EAST.
			whse = ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'");
			whse.Rows[0]["QtyOnHand"] = "7.5";
			ido.Update(ref whse, "QtyOnHand");
			Print("Updated", ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'"));

			// The empty last entry is the slot the printout reads after Exec, which takes the
			// array by ref.
			string[] call = { "BOLT-10", "EAST", "2.5", "" };
			ido.Exec("SLItemwhses", "AddQtyOnHand", ref call);
			Console.WriteLine("AddQtyOnHand(BOLT-10, EAST, 2.5) gives NewQtyOnHand = " + call[3]);
			Console.WriteLine();

			whse = ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'");
			ido.Delete(ref whse);
			Print("After the delete", ido.Load("SLItemwhses", "Item,Whse,QtyOnHand", "Whse = 'EAST'"));
		}

		private static void Print(string title, DataTable table)
		{
			Console.WriteLine("{0} ({1} rows):", title, table.Rows.Count);
			foreach (DataRow row in table.Rows)
				Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
			Console.WriteLine();
		}
	}
}
