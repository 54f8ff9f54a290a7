// Stand-in for the ERP's IDO request service (see RequestService.cs). Starts it on the prefix
// given as the first argument, or the Prefix setting, with the data file given as the second
// argument, or the DataFile setting, and serves until it is stopped.
using System;
using System.Configuration;
using System.IO;
using System.Threading;

namespace IDORequestService
{
	public static class Program
	{
		public static void Main(string[] args)
		{
			string prefix = args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Prefix"];
			string dataFile = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["DataFile"]);
			using (RequestService service = new RequestService(prefix, RequestService.LoadData(dataFile)))
			{
				service.Start();
				Console.WriteLine("IDO request service stand-in listening on {0}idorequestservice/ with {1}", prefix, dataFile);
				Thread.Sleep(Timeout.Infinite);
			}
		}
	}
}
