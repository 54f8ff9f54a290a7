// Stand-in for the in-process IDO request processor (IDORequestProcessor.dll), not the real one:
// the 006 Client loads it from beside Dorsatix.IDO.dll for its IPC protocol. It answers each
// envelope with the IDO request service stand-in's own request handling (stubs/IDORequestService),
// over the data file that the host's IDORequestProcessorDataFile setting names (relative to this
// assembly's folder), or IDOData.xml beside it. Changes are kept in memory while the process runs.
using System;
using System.Configuration;
using System.IO;
using Dorsatix.IDO.Protocol;
using IDORequestService;

namespace Dorsatix.IDORequestProcessor
{
	public class RequestClient : IRequestProcessor
	{
		private static readonly Lazy<RequestClient> instance = new Lazy<RequestClient>(() => new RequestClient());
		private readonly RequestService service;

		private RequestClient()
		{
			string folder = Path.GetDirectoryName(typeof(RequestClient).Assembly.Location);
			service = new RequestService(RequestService.LoadData(Path.Combine(folder, ConfigurationManager.AppSettings["IDORequestProcessorDataFile"] ?? "IDOData.xml")));
		}

		public static RequestClient Instance
		{
			get { return instance.Value; }
		}

		/// <summary>
		/// The envelope goes through its XML both ways, as it would between processes, so that
		/// neither side shares objects with the other.
		/// </summary>
		public IDOResponseEnvelope ProcessRequest(IDORequestEnvelope requestEnv)
		{
			return IDOResponseEnvelope.FromXml(service.Process(IDORequestEnvelope.FromXml(requestEnv.ToXml()), false, null).ToXml());
		}

		public void ProcessRequest(string iisSessionID, Stream requestStream, Stream responseStream)
		{
			service.Process(IDORequestEnvelope.FromXml(requestStream), false, null).ToXml(responseStream);
		}
	}
}
