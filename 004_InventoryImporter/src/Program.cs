/*
 * Imports a CSV file as receipts: the header row supplies the column names and every later line
 * becomes a row of strings in a table named after the configured collection. It then logs in with
 * the Url, Config, User and Password settings, saves the table and prints each row it holds
 * afterwards. The exit code is 1 for wrong arguments, 2 when the login or save throws, and 0 on
 * success.
 */
using System;
using System.Configuration;
using System.Data;
using Microsoft.VisualBasic.FileIO;

namespace InventoryImporter
{
    /// <summary>
    /// Loads inventory through miscellaneous receipts: the rows of a CSV file, whose header row
    /// names the properties, are saved into the receipt collection of the program's .config.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.WriteLine("Usage: InventoryImporter.exe <receipts.csv>");
                return 1;
            }
            var settings = ConfigurationManager.AppSettings;
            var receipts = new DataTable(settings["Collection"]);
            // File and CSV errors are raised here, before the try, so they aren't turned into exit
            // code 2.
            using (var csv = new TextFieldParser(args[0]) { TextFieldType = FieldType.Delimited, Delimiters = new[] { "," } })
            {
                foreach (string name in csv.ReadFields())
                    receipts.Columns.Add(name.Trim(), typeof(string));
                while (!csv.EndOfData)
                    receipts.Rows.Add(csv.ReadFields());
            }
            try
            {
                using (var client = new IDOClient(settings["Url"]))
                {
                    client.Login(settings["Config"], settings["User"], settings["Password"]);
                    // The table is passed by reference, so the rows printed below are those of
                    // whatever table the call leaves in receipts.
                    client.Save(ref receipts);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("The receipts were not saved: " + ex.Message);
                return 2;
            }
            Console.WriteLine("Saved {0} receipts into {1}:", receipts.Rows.Count, receipts.TableName);
            foreach (DataRow row in receipts.Rows)
                Console.WriteLine("  " + string.Join(" | ", row.ItemArray));
            return 0;
        }
    }
}
