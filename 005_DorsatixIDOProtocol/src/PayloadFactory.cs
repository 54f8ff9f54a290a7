namespace Dorsatix.IDO.Protocol
{
	/// <summary>
	/// Class that generates response and request payload objects, based on the specified request type.
	/// </summary>
	public class PayloadFactory
	{
		/// <summary>
		/// private ctor here prevents instantiation of this class
		/// </summary>
		private PayloadFactory()
		{
		}

		/// <summary>
		/// Creates a specialized Payload object implementation based on the given RequestData.
		/// </summary>
		/// <param name="requestData">The RequestData that contains the data used to 
		/// build the Payload object implementation.
		/// </param>
		/// <param name="requestType">The RequestType of the Payload object.</param>
		/// <returns>A specialized Payload object implementation based on the given 
		/// request type.
		/// </returns>
		public static PayloadBase CreateRequestPayload(RequestType requestType, RequestData requestData)
		{
			// Any request type without a case here, such as HeartbeatPulse or GetConfigurations,
			// yields null rather than throwing, so callers must check the result.
			switch (requestType)
			{
				case RequestType.OpenSession:
					return OpenSessionRequestData.FromRequestData(requestData);
				case RequestType.OpenServiceSession:
					return OpenServiceSessionRequestData.FromRequestData(requestData);
				case RequestType.Impersonate:
					return ImpersonateRequestData.FromRequestData(requestData);
				case RequestType.GetPropertyInfo:
					return GetPropertyInfoRequestData.FromRequestData(requestData);
				case RequestType.LoadCollection:
					return LoadCollectionRequestData.FromRequestData(requestData);
				case RequestType.UpdateCollection:
					return UpdateCollectionRequestData.FromRequestData(requestData);	
				case RequestType.Invoke:
					return InvokeRequestData.FromRequestData(requestData);
				case RequestType.SaveGlobalObjects:
					return SaveGlobalObjectsRequestData.FromRequestData(requestData);
				case RequestType.LoadGlobalObjects:
					return LoadGlobalObjectsRequestData.FromRequestData(requestData);
				case RequestType.LoadForm:
					return LoadFormRequestData.FromRequestData(requestData);
				case RequestType.SaveForm:
					return SaveFormRequestData.FromRequestData(requestData);
				case RequestType.SaveRuntimeFormChange:
					return SaveRuntimeFormChangeRequestData.FromRequestData(requestData);
				case RequestType.SaveExplorer:
					return SaveExplorerRequestData.FromRequestData(requestData);
				case RequestType.LoadExplorer:
					return LoadExplorerRequestData.FromRequestData(requestData);
				case RequestType.GetFormHierarchy:
					return GetFormHierarchyRequestData.FromRequestData(requestData);
				case RequestType.GetFormHierarchyDetails:
					return GetFormHierarchyDetailsRequestData.FromRequestData(requestData);

				// A new RequestType needs its own case, or its request payload silently comes back
				// as null.
				default:
					return null;
			}
		}

		/// <summary>
		/// Creates a specialized Payload object implementation based on the given ResponseData.
		/// </summary>
		/// <param name="requestType">The request to which the response is associated.</param>
		/// <param name="responseData">The ResponseData that contains the data used to 
		/// build the Payload object implementation.
		/// </param>
		/// <returns>A specialized Payload object implementation based on the given 
		/// request type.
		/// </returns>
		public static PayloadBase CreateResponsePayload(RequestType requestType, ResponseData responseData)
		{
			// The response table covers more request types than the request table: HeartbeatPulse,
			// GetConfigurations and GetRegisteredIDONames have response payloads only.
			switch (requestType)
			{
				case RequestType.HeartbeatPulse:
					return HeartbeatPulseResponseData.FromResponseData(responseData);
				case RequestType.GetConfigurations:
					return GetConfigurationsResponseData.FromResponseData(responseData);
				case RequestType.OpenSession:
					return OpenSessionResponseData.FromResponseData(responseData);
				case RequestType.OpenServiceSession:
					return OpenServiceSessionResponseData.FromResponseData(responseData);
				case RequestType.Impersonate:
					return ImpersonateResponseData.FromResponseData(responseData);
				// GetRegisteredIDONames maps to a class named GetIDONamesResponseData; the names
				// differ, but this pairing is the one that is used.
				case RequestType.GetRegisteredIDONames:
					return GetIDONamesResponseData.FromResponseData(responseData);
				case RequestType.GetPropertyInfo:
					return GetPropertyInfoResponseData.FromResponseData(responseData);
				case RequestType.LoadCollection:
					return LoadCollectionResponseData.FromResponseData(responseData);
				case RequestType.UpdateCollection:
					return UpdateCollectionResponseData.FromResponseData(responseData);	
				case RequestType.Invoke:
					return InvokeResponseData.FromResponseData(responseData);
				case RequestType.LoadForm:
					return LoadFormResponseData.FromResponseData(responseData);
				case RequestType.LoadGlobalObjects:
					return LoadGlobalObjectsResponseData.FromResponseData(responseData);
				case RequestType.SaveForm:
					return SaveFormResponseData.FromResponseData(responseData);
				case RequestType.SaveGlobalObjects:
					return SaveGlobalObjectsResponseData.FromResponseData(responseData);
				case RequestType.LoadExplorer:
					return LoadExplorerResponseData.FromResponseData(responseData);
				case RequestType.SaveExplorer:
					return SaveExplorerResponseData.FromResponseData(responseData);	
				case RequestType.GetFormHierarchy:
					return GetFormHierarchyResponseData.FromResponseData(responseData);
				case RequestType.GetFormHierarchyDetails:
					return GetFormHierarchyDetailsResponseData.FromResponseData(responseData);	
				case RequestType.SaveRuntimeFormChange:
					return SaveRuntimeFormChangeResponseData.FromResponseData(responseData);
				// Unlisted request types return null, matching the request factory's convention.
				default:
					return null;
			}
		}
	}
}
