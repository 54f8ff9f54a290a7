// Stand-in for the currency web API (see CurrencyApiService.cs). Starts it on the prefix given as
// the first argument, or the Prefix setting, and serves until it is stopped.
using System;
using System.Configuration;
using System.IO;
using System.Threading;

namespace CurrencyApi
{
	public static class Program
	{
		public static void Main(string[] args)
		{
			var settings = ConfigurationManager.AppSettings;
			string prefix = args.Length > 0 ? args[0] : settings["Prefix"];
			string dataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings["DataFile"]);
			using (CurrencyApiService service = new CurrencyApiService(prefix, CurrencyApiService.LoadRates(dataFile),
				settings["DemoRuntimeUrl"], settings["DemoUsername"], settings["DemoPassword"], settings["DemoConfig"]))
			{
				service.Start();
				Console.WriteLine("Currency API stand-in listening on {0} with {1}", prefix, dataFile);
				Thread.Sleep(Timeout.Infinite);
			}
		}
	}
}
