using System;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using IDORequestService;

namespace CSharpTests
{
	/// <summary>
	/// The stand-in IDO request service on a free loopback port, with the sample data shipped
	/// beside it (or the data a test gives).
	/// </summary>
	public sealed class IDOService : IDisposable
	{
		private readonly RequestService service;

		public IDOService(DataSet data = null)
		{
			TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
			probe.Start();
			Port = ((IPEndPoint)probe.LocalEndpoint).Port;
			probe.Stop();
			service = new RequestService(string.Format("http://127.0.0.1:{0}/", Port),
				data ?? RequestService.LoadData(Path.Combine(Path.GetDirectoryName(typeof(IDOService).Assembly.Location), "IDOData.xml")));
			service.Start();
		}

		public int Port { get; private set; }

		public string Host { get { return "127.0.0.1:" + Port; } }

		public void Dispose()
		{
			service.Dispose();
		}
	}
}
