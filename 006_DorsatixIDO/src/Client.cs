using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Globalization;
using System.Diagnostics;

using Dorsatix.Core.Common;
using Dorsatix.IDO;
using Dorsatix.WinStudio.Enums;
using Dorsatix.IDO.Protocol;


namespace Dorsatix.IDO
{
  /// <summary>
  /// This is the primary class for communicating with the IDO Request Service.
  /// </summary>
  public class Client : IDOUpdateCommands, IIDOCommands, IDisposable, IFormsMetadata
  {
    public Client() : this(String.Empty, IDOProtocol.Ipc) { }
    public Client(string serverSpec, IDOProtocol protocol) : this(serverSpec, protocol, String.Empty) { }

    public Client(string serverSpec, IDOProtocol protocol, string applicationName)
    {
      UseDefaultCredentialsForHttp = true;
      PreAuthenticate = true;
      EnableHeartbeat = true;
      this.clientProtocol = protocol;
      this.serverSpec = serverSpec;
      //  Use the applicationName if it has been specified, otherwise default
      //  the application name to the entry assembly name, if it exists.
      if (String.IsNullOrEmpty(applicationName))
      {
        Assembly entryAssembly = Assembly.GetEntryAssembly();
        if (entryAssembly == null)
          this.applicationName = "Dorsatix";
        else
          this.applicationName = entryAssembly.GetName().Name;
      }
      else
        this.applicationName = applicationName;
    }

    /// <summary>
    /// The IDO Request Service session state is a serialized
    /// string containing information that is needed for the IDO Request
    /// Service client to be able to "reconstitute" itself in the event 
    /// the client is hosted in an application caching model, such as
    /// Internet Information Services.
    /// </summary>
    /// <param name="savedState"></param>
    /// <returns></returns>
    public static Client FromSavedState(string savedState)
    {
      Client client = new Client();
      client.SetSessionState(savedState);
      return client;
    }

    public override string ToString()
    {
      return GetSessionState();
    }
    
    /// <summary>
    /// Returns the URL of the IDO Service to which this client is connected or, if
    /// IPC is the protocol for this connection, returns empty string.
    /// </summary>
    public string Server
    {
      get { return serverSpec; }
    }

    public IDOProtocol Protocol
    {
      get { return clientProtocol; }
    }

    public string SessionID
    {
      get { return sessionID; }
      set { sessionID = value; }
    }

    /// <summary>
    /// If enabled the client will automatically send periodic heartbeat
    /// requests to the service to keep the session from terminating due 
    /// to inactivity by the client.
    /// </summary>
    public bool EnableHeartbeat { get; set; }
    
    /// <summary>
    /// Major version number that denotes the protocol version for the IDO Request Service
    /// to which the client is connected.  Protocol version numbers indicate compatibility
    /// level and are useful for code that needs to adapt itself depending on the protocol
    /// version of an IDO Service to which it is connected.
    /// </summary>
    public int ServerProtocolVersionMajor
    {
      get { return protocolVersionMajor; }
    }
    
    /// <summary>
    /// Minor (sub) version number that denotes the protocol version for the IDO Request Service
    /// to which the client is connected.  Protocol version numbers indicate compatibility
    /// level and are useful for code that needs to adapt itself depending on the protocol
    /// version of an IDO Service to which it is connected.
    /// </summary>
    public int ServerProtocolVersionMinor
    {
      get { return protocolVersionMinor; }
    }
    
    /// <summary>
    /// Gets the configurations from the default http configuration server.
    /// </summary>
    /// <returns></returns>
    public static ConfigurationInfoList GetConfigurations()
    {
      return GetConfigurations(string.Empty);
    }

    /// <summary>
    /// Gets the configurations from a specified http configuration server.
    /// </summary>
    /// <param name="configServerURL"></param>
    /// <returns></returns>
    public static ConfigurationInfoList GetConfigurations(string configServerURL)
    {
      return GetConfigurations(configServerURL, string.Empty);
    }

    public static string GetAppURL(string configServerURL, string configName)
    {
      ConfigurationInfoList configs = GetConfigurations(configServerURL);
      
      ConfigurationInfo config = configs.Where(cfg => cfg.Name == configName)
                                        .FirstOrDefault();
      if (config != null)
        return config.AppURL;

      return string.Empty;
    }

    /// <summary>
    /// Gets the configurations from the specified http server and configuration group.
    /// </summary>
    /// <param name="configServerURL"></param>
    /// <param name="configGroupName"></param>
    /// <returns></returns>
    public static ConfigurationInfoList GetConfigurations(string configServerURL, string configGroupName)
    {
      IDORequestEnvelope requestEnvelope = new IDORequestEnvelope();
      
      requestEnvelope.Requests.Add(RequestType.GetConfigurations);
      requestEnvelope.Requests[0].SetAdditionalAttribute("ConfigGroup", configGroupName);

      //  Default to IPC mode if no configuration server is specified.
      IDOProtocol protocol = IDOProtocol.Http;
      if (string.IsNullOrEmpty(configServerURL))
        protocol = IDOProtocol.Ipc;
      
      IDOResponseEnvelope response;
      using (Client idoClient = new Client(configServerURL, protocol))
        response = idoClient.GetResponse(requestEnvelope);

      ConfigurationInfoList configs = null;
      IDOResponse idoResponse = response.Responses[0];
      if (idoResponse != null)
      {
        GetConfigurationsResponseData configData = idoResponse.GetResponsePayload() as GetConfigurationsResponseData;
        if (configData != null)
          configs = configData.Configurations;
      }
      
      return configs;
    }

    /// <summary>
    /// Provides support for fetching a datastore entry using the ExternalDataStores.FetchDataStoreEntry
    /// business object.  This routine can be called when the caller has the configuration name and an
    /// access key.  If it cannot connect using the configuration name locally then it will try to 
    /// resolve one by using an http configuration server that is hosted on the local machine.  If 
    /// the two attempts fail then it will throw an exception.
    /// </summary>
    /// <param name="configName"></param>
    /// <param name="accessKey"></param>
    /// <returns></returns>
    public static string FetchDataStoreEntry(string configName, string accessKey)
    {
      string dataStoreEntry = string.Empty;
      
      //  Attempt to fetch configurations from locally defined configurations.      
      string infobar = string.Empty;
      Client client = new Client();
      OpenServiceSessionResponseData serviceOpenData = null;
      Exception openException = null;
      try
      {
        serviceOpenData = client.OpenServiceSession(configName);
      }
      catch (Exception ex)
      {
        openException = ex;
        
        //  The attempt to connect locally failed, so release the client.
        client.Dispose();

        //  If we can, attempt to locate an app url associated with the locally defined
        //  http configurations server.
        try
        {
          string localApp = GetAppURL(
                DEFAULT_HTTP_CONFIG_SERVER, configName
            );
          
          //  If there's no app URL, throw the original exception.  Otherwise, create
          //  the client and attempt to connect with it.
          if (string.IsNullOrEmpty(localApp))
            throw openException;
          else
          {
            client = new Client(localApp, IDOProtocol.Http);
            serviceOpenData = client.OpenServiceSession(configName);
          }
        }
        catch
        {
          //  Ignore any (additional) errors, since we cannot connect, and just throw
          //  the original exception.
          throw openException;
        }
      }
      
      //  If we make it to here, we have our client connected with our config name.
      //  Call the underlying FetchDataStoreEntry API.
      try
      {
        if (serviceOpenData.LogonSucceeded)
          dataStoreEntry = FetchDataStoreEntry(client, accessKey, out infobar);
        else
          infobar = "FetchDataStoreEntry: failed to connect.";
      }
      finally
      {
        client.Dispose();
      }
      if (!string.IsNullOrEmpty(infobar))
        throw new MGException(infobar);
      
      return dataStoreEntry;
    }

    /// <summary>
    /// Allows the IDO Request Client to be extended in the future by overriding this method.
    /// </summary>
    /// <param name="requestEnvelope"></param>
    /// <returns></returns>
    protected virtual IDOResponseEnvelope GetResponseFromRequestProcessor(
      IDORequestEnvelope requestEnvelope)
    {
      IRequestProcessor processor = GetRequestProcessor();
      IDOResponseEnvelope responseEnvelope = processor.ProcessRequest(requestEnvelope);
      return responseEnvelope;
    }
    
    /// <summary>
    /// The workhouse method that handles all interaction between the client
    /// and the IDO Request Service.
    /// </summary>
    /// <param name="requestEnvelope"></param>
    /// <returns></returns>
    public IDOResponseEnvelope GetResponse(IDORequestEnvelope requestEnvelope)
    {
      IDOResponseEnvelope response = null;

      //  Place the current session id in our request envelope, but only if
      //  one has not been placed there already.
      if (string.IsNullOrEmpty(requestEnvelope.SessionID))
        requestEnvelope.SessionID = sessionID;
      
      //  Ensure that there is no more than one request sent at a time.

      try
      {
        lock (stateLock)
        {
          requestInProgress = true;
          if (clientProtocol == IDOProtocol.Http)
            response = HttpPost(requestEnvelope);
          else
            response = GetResponseFromRequestProcessor(requestEnvelope);
        }
      }
      catch (Exception ex)
      {
        StringBuilder protocolInfo = new StringBuilder();
        protocolInfo.AppendFormat("Protocol={0}", this.Protocol);
        if (this.Protocol == IDOProtocol.Http)
          protocolInfo.AppendFormat(", URL={0}", Server);
        MGException.Throw("Error processing an IDO request ({0}): {1}",
          protocolInfo, ex.Message);
      }
      finally
      {
        lock (stateLock)
        {
            requestInProgress = false;
        }
      }

      //  If the session id has changed then we want to update our copy.
      if (response.SessionID != sessionID)
        sessionID = response.SessionID;
      protocolVersionMajor = response.ProtocolMajorVersion();
      protocolVersionMinor = response.ProtocolMinorVersion();
        
      return response;
    }

    /// <summary>
    /// Convience function for accessing a single IDO Service request that
    /// doesn't require access to error handling/variable data, etc., that
    /// is normally within an envelope.  If multiple requests need to be
    /// in the same envelope then a IDORequestEnvelope needs to be created
    /// and a GetResponse(IDORequestEnvelope) method invoked.
    /// </summary>
    /// <param name="request"></param>
    /// <returns></returns>
    public IDOResponse GetResponse(IDORequest request)
    {
      IDORequestEnvelope requestEnvelope = new IDORequestEnvelope();
      IDOResponseEnvelope responseEnvelope = null;

      //  Append the passed request to the envelope and process it.
      requestEnvelope.Requests.Add(request);
      responseEnvelope = GetResponse(requestEnvelope);
      
      //  If this is an open session request, then see if it worked.  If so,
      //  and the heartbeat pulse time is set to > 0, then start the heartbeat
      //  timer.
      if (request.RequestType == RequestType.OpenSession)
      {
        //  Successfully opened a session, so start the heartbeat timer (if so configured).
        OpenSessionResponseData openSessionData = OpenSessionResponseData.FromResponseData(responseEnvelope.Responses[0].ResponseData);
        if (openSessionData.LogonSucceeded)
          StartHeartbeat(openSessionData.ClientRetryMinutes);
      }
      
      //  If this is a close session request, then stop the heartbeat timer
      //  since our session is effectively closed.
      if (request.RequestType == RequestType.CloseSession)
        StopHeartbeat();
      
      //  If we have a queued heartbeat request, process it after this request
      //  has fully completed processing (outside the lock on the requestInProgress object).
      lock (stateLock)
      {
        if (heartbeatQueued)
        {
          heartbeatQueued = false;
          HeartPulse();
        }
      }
      
      return responseEnvelope.Responses[0];
    }
    
    private void StartHeartbeat(int pulseMinutes)
    {
      if (EnableHeartbeat && pulseMinutes >= 1)
      {
        heartbeatTimer = new System.Timers.Timer(MILLISECONDS_IN_MINUTE*pulseMinutes);
        heartbeatTimer.Elapsed += new System.Timers.ElapsedEventHandler(HeartbeatTimerElapsed);
        HeartPulse();
        heartbeatTimer.Start();
      }
    }

    private void StopHeartbeat()
    {
      if (heartbeatTimer != null)
      {
        heartbeatTimer.Dispose();
        heartbeatTimer = null;
      }
    }

    public OpenSessionResponseData OpenSession(string configName)
    {
      string languageID = Thread.CurrentThread.CurrentCulture.Name;
      languageID = MGType.ToInternal(languageID);
      return OpenSession(configName, languageID);
    }
    
    public OpenSessionResponseData OpenSession(string configName, string languageID)
    {
      //  Create the open request.
      OpenSessionRequestData requestData = new OpenSessionRequestData();
      requestData.Workstation = string.Format(
        "{0}/{1}", 
        Environment.UserDomainName, 
        Environment.UserName
      );
      requestData.ConfigName = configName;
      requestData.LanguageID = languageID;
      requestData.TrustedClient = false;
      SetAuthenticationToken(requestData);
      
      IDORequest request = new IDORequest(RequestType.OpenSession, requestData);
      IDOResponse response = GetResponse(request);
      
      //  If request failed, throw exception message.
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      OpenSessionResponseData responseData = response.GetResponsePayload() as OpenSessionResponseData;
      return responseData;
    }

    public OpenSessionResponseData OpenSession(string userName, string password, string configName)
    {
      string languageID = Thread.CurrentThread.CurrentCulture.Name;
      return OpenSession(userName, password, configName, languageID);
    }

    public OpenSessionResponseData OpenSession(string userName, string password, string configName, string languageID)
    {
      //  Create the open request.
      IDORequest request = new IDORequest(RequestType.OpenSession);
      IDOResponse response;
      
      OpenSessionRequestData requestData = new OpenSessionRequestData();
      requestData.UserName = userName;
      requestData.Password.Value = password;
      requestData.ConfigName = configName;
      requestData.LanguageID = languageID;
      requestData.ApplicationName = applicationName;
      requestData.MachineName = Environment.MachineName;
      requestData.DomainUserName = Environment.UserName;
      request.SetRequestPayload(requestData);
      
      response = GetResponse(request);
      
      //  If request failed, throw exception message.
      if (response.ErrorInfo!=null)
        throw new MGException(response.ErrorInfo.Message);
      
      OpenSessionResponseData responseData = response.GetResponsePayload() as OpenSessionResponseData;
      return responseData;
    }

    public bool Impersonate(string userName, string password)
    {
      return Impersonate(userName, password, string.Empty);
    }

    public bool Impersonate(string userName, string password, string attachSessionID)
    {
      IDOResponse response;
      
      ImpersonateRequestData requestData = new ImpersonateRequestData();
      requestData.UserName = userName;
      
      //  Encrypt the password so that it doesn't get transmitted across
      //  as clear text.
      string cryptKeyPhrase = string.Format("Impersonate:{0}:{1}", password ?? string.Empty, userName.ToUpper());
      requestData.Password.Value = Crypto.EncryptWithPassword(
        password ?? string.Empty, cryptKeyPhrase);
      requestData.Password.Encrypted = true;
      
      requestData.AttachSessionID = attachSessionID;
      
      response = GetResponse(new IDORequest(RequestType.Impersonate, requestData));
      
      //  If request failed, throw exception message.
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      ImpersonateResponseData responseData = response.GetResponsePayload() as ImpersonateResponseData;
      return responseData.ImpersonateResult == OpenSessionResult.Success;
    }

    public void EndImpersonation()
    {
      GetResponse(new IDORequest(RequestType.EndImpersonation));
    }

    public OpenServiceSessionResponseData OpenServiceSession(string configName)
    {
      return OpenServiceSession(
        configName, Thread.CurrentThread.CurrentCulture, Assembly.GetCallingAssembly()
      );
    }
    
    public OpenServiceSessionResponseData OpenServiceSession(
      string configName, CultureInfo cultureInfo)
    {
      return OpenServiceSession(
        configName, cultureInfo, Assembly.GetCallingAssembly()
      );
    }

    public void CloseSession()
    {
      if (this.SessionID != string.Empty)
      {
        IDORequest request = new IDORequest(RequestType.CloseSession);
        GetResponse(request);
        StopHeartbeat();
        sessionID = string.Empty;
      }
    }
    
    public DataTable LoadDataTable(LoadCollectionRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.LoadCollection);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      LoadCollectionResponseData responseData = response.GetResponsePayload() as LoadCollectionResponseData;
      
      DataTable dataTable = CreateDataTable(requestData.IDOName, requestData.PropertyList);

      responseData.Fill(dataTable);
      return dataTable;
    }
    
    public DataTable CreateDataTable(string idoName, PropertyList propList)
    {
      GetPropertyInfoResponseData data = GetPropertyInfo(idoName);
      DataTable dataTable = new DataTable(idoName);
      for (int i = 0; i < propList.Count; i++)
      {
        Dorsatix.IDO.Protocol.PropertyInfo info = data.Properties[propList[i]];
        dataTable.Columns.Add(info.Name, info.ClrType);
      }
      return dataTable;
    }
    
    /// <summary>
    /// Saves a DataTable that has been created with this client and whose 
    /// attributes have been modified by the calling code.  The DataTable must
    /// have a minimum of meta data (AdditionalAttributes) set to indicate the
    /// properties of the DataTable that are the primary key columns for the
    /// underlying IDO record being updated.
    /// </summary>
    /// <param name="dataTable"></param>
    public void SaveDataTable(DataTable dataTable)
    {
      SaveDataTable(dataTable, false);
    }

    /// <summary>
    /// Saves a DataTable, just as SaveDataTable(dataTable), except that this
    /// variant allows the caller to specify that a DataTable should be refreshed
    /// after the Save has occurred.  
    /// </summary>
    /// <param name="dataTable"></param>
    /// <param name="refreshAfterSave">If true, then the save back will cause the client to request underying data
    /// so that the saved data table will reflect what is in the underlying IDO.</param>
    public void SaveDataTable(DataTable dataTable, bool refreshAfterSave)
    {
      SaveDataTable(dataTable, refreshAfterSave, true);
    }

    /// <summary>
    /// This variant of SaveDataTable allows the caller to control the use of optimistic
    /// locking during the save.  When the useOptimisticLocking parameter is false,
    /// the special "@check" parameters on the Update and Delete methods are turned off.
    /// </summary>
    /// <param name="dataTable"></param>
    /// <param name="refreshAfterSave"></param>
    /// <param name="useOptimisticLocking"></param>
    public void SaveDataTable(DataTable dataTable, bool refreshAfterSave, bool useOptimisticLocking)
    {
      base.SaveDataTable(dataTable, refreshAfterSave, useOptimisticLocking, "", "", "");
    }
  
    /// <summary>
    /// Set the culture info that will be used by the IDO Request service
    /// to help determine what language resources will be used by the server.
    /// </summary>
    /// <param name="cultureInfo"></param>
    public void SetCultureInfo(CultureInfo cultureInfo)
    {
      this.cultureInfo = cultureInfo;
    }
    
    /// <summary>
    /// Exposes the API's for sending IDO Service requests that fetch forms
    /// and other metadata, as appropriate for Winstudio.
    /// </summary>
    public IFormsMetadata FormsMetadata
    {
      get { return this; }
    }
    
    /// <summary>
    /// Determines whether gzip compression is enabled when the client connects via 
    /// http protocol.  Compression is enabled by default, and should normally only be
    /// disabled if needed to diagnose communications errors.
    /// </summary>
    public bool EnableCompression
    {
      get { return enableCompression; }
      set { enableCompression = value; }
    }
    
    /// <summary>
    /// Determines whether the default windows credentials should be used when the client
    /// communicates with an http IDO service.  The default value for this is 'true'.
    /// </summary>
    public bool UseDefaultCredentialsForHttp { get; set; }

    /// <summary>
    /// Determines whether we should preauthenticate the connection to the IDO service, i.e. whether
    /// we send authentication credentials with the first request, or wait for a 401 from the server.
    /// Preauthentication can improve performance by avoiding a separate request for each IDO invocation,
    /// but may interfere with classic asp applications.  
    ///
    /// The default is to preauthenticate first, and if the server indicates that it cannot support
    /// preauthentication, then the client will go back to using the 401 response for authenticating,
    /// and will not use preauthentication for the rest of the client processing.
    /// </summary>
    public bool PreAuthenticate { get; set; }

    /// <summary>
    /// Retrieves property information describing a business object.
    /// </summary>
    /// <param name="idoName"></param>
    /// <returns></returns>
    public GetPropertyInfoResponseData GetPropertyInfo(string idoName)
    {
      return GetPropertyInfo(idoName, false);
    }
      
    /// <summary>
    /// Public overload that allows the caller to indicate whether the result is to include business object descriptions.
    /// </summary>
    /// <param name="idoName"></param>
    /// <param name="includeClassNotesFlag"></param>
    /// <returns></returns>
    public GetPropertyInfoResponseData GetPropertyInfo(string idoName, bool includeClassNotesFlag)
    {
      IDORequest request = new IDORequest(RequestType.GetPropertyInfo);
      GetPropertyInfoRequestData requestData = new GetPropertyInfoRequestData();
      requestData.IDOName = idoName;
      requestData.IncludeClassNotesFlag = includeClassNotesFlag;
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);
      
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      GetPropertyInfoResponseData responseData = response.GetResponsePayload() as GetPropertyInfoResponseData;
      return responseData;
    }
    
    /// <summary>
    /// Retrieves data that corresponds to the properties in the
    /// property list of the request.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    public LoadCollectionResponseData LoadCollection(LoadCollectionRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.LoadCollection);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      LoadCollectionResponseData responseData = response.GetResponsePayload() as LoadCollectionResponseData;
      return responseData;
    }

    /// <summary>
    /// Accepts an UpdateCollectionRequestData object with a list of updates to make to
    /// the underlying IDO service.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    public override UpdateCollectionResponseData UpdateCollection(UpdateCollectionRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.UpdateCollection);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);
      if (response.ErrorInfo != null)
        throw new IDOResponseException(response.ErrorInfo);
      
      UpdateCollectionResponseData responseData = response.GetResponsePayload() as UpdateCollectionResponseData;
      return responseData;
    }
    
    /// <summary>
    /// Invokes a method on the target IDO business object.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    public InvokeResponseData Invoke(InvokeRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.Invoke);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);
      
      InvokeResponseData responseData = response.GetResponsePayload() as InvokeResponseData;
      return responseData;
    }
    
    /// <summary>
    /// Returns an array of strings with all the IDO names defined in the ido repository.
    /// </summary>
    /// <returns></returns>
    public string[] GetIDONames()
    {
      IDORequest request = new IDORequest(RequestType.GetRegisteredIDONames);
      IDOResponse response = GetResponse(request);
      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      GetIDONamesResponseData responseData = response.GetResponsePayload() as GetIDONamesResponseData;
      return responseData.IDONames;
    }

    /// <summary>
    /// A friendlier, strongly typed wrapper of the same API that operates against a RequestData object.
    /// </summary>
    /// <param name="idoName"></param>
    /// <param name="propertyList"></param>
    /// <param name="filter"></param>
    /// <param name="orderBy"></param>
    /// <param name="recordCap"></param>
    /// <returns></returns>
    public LoadCollectionResponseData LoadCollection(
      string idoName, string propertyList, string filter, string orderBy, int recordCap)
    {
      return LoadCollection(idoName, new PropertyList(propertyList), filter, orderBy, recordCap);
    }
    
    public LoadCollectionResponseData LoadCollection(
      string idoName, PropertyList propertyList, string filter, string orderBy, int recordCap)
    {
      LoadCollectionRequestData requestData = new LoadCollectionRequestData();
      requestData.IDOName = idoName;
      requestData.PropertyList = propertyList;
      requestData.Filter = filter;
      requestData.OrderBy = orderBy;
      requestData.RecordCap = recordCap;
      
      return LoadCollection(requestData);
    }
    
    /// <summary>
    /// A friendlier, strongly typed variant of the same API that operates agains a RequestData object.
    /// </summary>
    /// <param name="idoName"></param>
    /// <param name="methodName"></param>
    /// <param name="parameters"></param>
    /// <returns></returns>
    public InvokeResponseData Invoke(string idoName, string methodName,
      params Object[] parameters)
    {
      InvokeRequestData requestData = new InvokeRequestData();
      requestData.IDOName = idoName;
      requestData.MethodName = methodName;
      for (int i = 0; i < parameters.Length; i++)
      {
        requestData.Parameters.Add(parameters[i]);
      }
      
      return Invoke(requestData);
    }
    
    public void Dispose()
    {
      CloseSession();
      StopHeartbeat();
    }

    /// <summary>
    /// Load a form definition and return it to the caller.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    LoadFormResponseData IFormsMetadata.LoadForm(LoadFormRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.LoadForm);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      LoadFormResponseData responseData = response.GetResponsePayload() as LoadFormResponseData;
      return responseData;

    }

    /// <summary>
    /// Load a form definition and return it to the caller.
    /// </summary>
    /// <returns></returns>
    LoadFormResponseData IFormsMetadata.LoadForm(string formName, ScopeTypes scopeType, string groupName, string userName, string stringTableName, FormLoadOptions options)
    {
      LoadFormRequestData requestData = new LoadFormRequestData();
      requestData.FormName = formName;
      requestData.ScopeInfo.ScopeType = scopeType;
      requestData.ScopeInfo.GroupName = groupName;
      requestData.ScopeInfo.UserName = userName;
      requestData.StringTableName = stringTableName;
      requestData.Options = options;
      return FormsMetadata.LoadForm(requestData);
    }

    /// <summary>
    /// Returns form hierarchy information for the given scope and scope-specifier.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    GetFormHierarchyResponseData IFormsMetadata.GetFormHierarchy(GetFormHierarchyRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.GetFormHierarchy);
      IDOResponse response = null;

      request.SetRequestPayload(requestData);
      response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      GetFormHierarchyResponseData responseData = response.GetResponsePayload() as GetFormHierarchyResponseData;
      return responseData;
    }

    /// <summary>
    /// Returns details about the forms contained in a hierarchy, such as name, title, and format information.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    GetFormHierarchyDetailsResponseData IFormsMetadata.GetFormHierarchyDetails(GetFormHierarchyDetailsRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.GetFormHierarchyDetails);
      IDOResponse response = null;

      request.SetRequestPayload(requestData);
      response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      GetFormHierarchyDetailsResponseData responseData = response.GetResponsePayload() as GetFormHierarchyDetailsResponseData;
      return responseData;
    }

    /// <summary>
    /// Allows the caller to save one or more forms definitions within a particular scope.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    SaveFormResponseData IFormsMetadata.SaveForm(SaveFormRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.SaveForm);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      SaveFormResponseData responseData = response.GetResponsePayload() as SaveFormResponseData;
      return responseData;
    }
    
    /// <summary>
    /// Load global form objects, such as validators and string tables.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    LoadGlobalObjectsResponseData IFormsMetadata.LoadGlobalObjects(LoadGlobalObjectsRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.LoadGlobalObjects);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      LoadGlobalObjectsResponseData responseData = response.GetResponsePayload() as LoadGlobalObjectsResponseData;
      return responseData;
    }

    /// <summary>
    /// Save global form objects, which can include validators and string tables.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    SaveGlobalObjectsResponseData IFormsMetadata.SaveGlobalObjects(SaveGlobalObjectsRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.SaveGlobalObjects);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      SaveGlobalObjectsResponseData responseData = response.GetResponsePayload() as SaveGlobalObjectsResponseData;
      return responseData;
    }

    /// <summary>
    /// Retrieve a specific string definition.
    /// </summary>
    /// <param name="stringName"></param>
    /// <param name="scopeType"></param>
    /// <param name="groupName"></param>
    /// <param name="userName"></param>
    /// <param name="stringTableName"></param>
    /// <returns></returns>
    FormServer.Protocol.StringDef IFormsMetadata.LoadString(string stringName, ScopeTypes scopeType, string groupName, string userName, string stringTableName)
    {
      List<string> names = new List<string>();
      names.Add(stringName);
      List<FormServer.Protocol.StringDef> strings = FormsMetadata.LoadStrings(names, scopeType, groupName, userName, stringTableName);
      
      FormServer.Protocol.StringDef result = null;
      if (strings.Count > 0)
        result = strings[0];

      return result;
    }

    /// <summary>
    /// Retrieve some or all string definitions.
    /// </summary>
    /// <param name="stringNames"></param>
    /// <param name="scopeType"></param>
    /// <param name="groupName"></param>
    /// <param name="userName"></param>
    /// <param name="stringTableName"></param>
    /// <returns></returns>
    List<FormServer.Protocol.StringDef> IFormsMetadata.LoadStrings(List<string> stringNames, ScopeTypes scopeType, string groupName, string userName, string stringTableName)
    {
      LoadGlobalObjectsRequestData requestData = new LoadGlobalObjectsRequestData();
      requestData.Strings = stringNames;
      requestData.ScopeInfo.ScopeType = scopeType;
      requestData.ScopeInfo.GroupName = groupName;
      requestData.ScopeInfo.UserName = userName;
      requestData.StringTableName = stringTableName;
      
      LoadGlobalObjectsResponseData response = FormsMetadata.LoadGlobalObjects(requestData);
      return response.Strings;
    }

    /// <summary>
    /// Load a particular validator, if it exists.
    /// </summary>
    /// <param name="validatorName"></param>
    /// <param name="scopeType"></param>
    /// <param name="groupName"></param>
    /// <param name="userName"></param>
    /// <returns></returns>
    FormServer.Protocol.ValidatorDef IFormsMetadata.LoadValidator(string validatorName, ScopeTypes scopeType, string groupName, string userName)
    {
      List<string> validatorNames = new List<string>();
      validatorNames.Add(validatorName);
      List<FormServer.Protocol.ValidatorDef> validators = FormsMetadata.LoadValidators(validatorNames, scopeType, groupName, userName);

      FormServer.Protocol.ValidatorDef result = null;
      if (validators.Count > 0)
        result = validators[0];

      return result;
    }

    /// <summary>
    /// Load some or all validators.
    /// </summary>
    /// <param name="validatorNames"></param>
    /// <param name="scopeType"></param>
    /// <param name="groupName"></param>
    /// <param name="userName"></param>
    /// <returns></returns>
    List<FormServer.Protocol.ValidatorDef> IFormsMetadata.LoadValidators(List<string> validatorNames, ScopeTypes scopeType, string groupName, string userName)
    {
      LoadGlobalObjectsRequestData requestData = new LoadGlobalObjectsRequestData();
      requestData.Validators = validatorNames;
      requestData.ScopeInfo.ScopeType = scopeType;
      requestData.ScopeInfo.GroupName = groupName;
      requestData.ScopeInfo.UserName = userName;

      LoadGlobalObjectsResponseData response = FormsMetadata.LoadGlobalObjects(requestData);
      return response.Validators;
    }
    
    /// <summary>
    /// Load an explorer definition and return it to the caller.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    LoadExplorerResponseData IFormsMetadata.LoadExplorer(LoadExplorerRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.LoadExplorer);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      LoadExplorerResponseData responseData = response.GetResponsePayload() as LoadExplorerResponseData;
      return responseData;
    }

    /// <summary>
    /// Save both a main explorer document and a personalization document.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    SaveExplorerResponseData IFormsMetadata.SaveExplorer(SaveExplorerRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.SaveExplorer);
      request.SetRequestPayload(requestData);
      IDOResponse response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      SaveExplorerResponseData responseData = response.GetResponsePayload() as SaveExplorerResponseData;
      return responseData;
    }

    /// <summary>
    /// Save user's runtime-defined changes to a form.
    /// </summary>
    /// <param name="requestData"></param>
    /// <returns></returns>
    SaveRuntimeFormChangeResponseData IFormsMetadata.SaveRuntimeFormChanges(SaveRuntimeFormChangeRequestData requestData)
    {
      IDORequest request = new IDORequest(RequestType.SaveRuntimeFormChange);
      IDOResponse response = null;
      request.SetRequestPayload(requestData);
      response = GetResponse(request);

      if (response.ErrorInfo != null)
        throw new MGException(response.ErrorInfo.Message);

      SaveRuntimeFormChangeResponseData responseData = response.GetResponsePayload() as SaveRuntimeFormChangeResponseData;
      return responseData;
    }

    private IDOResponseEnvelope HttpPost(IDORequestEnvelope requestEnv)
    {
      if (cookieContainer == null)
        cookieContainer = new CookieContainer();
      
      return HttpPost(serverSpec, cookieContainer, requestEnv);
    }


    private IDOResponseEnvelope HttpPost(string serverURL, CookieContainer cookies, IDORequestEnvelope requestEnv)
    {
      HttpWebResponse response = null;
      string responseString = String.Empty;
      byte[] stringBytes = System.Text.Encoding.UTF8.GetBytes(requestEnv.ToXml());

      HttpWebRequest request = (HttpWebRequest) WebRequest.Create(serverURL);
      
      if (cookies != null)
        request.CookieContainer = cookies;
      
      //  Initialize the request.
      request.Method = "POST";
      request.ContentType = "text/xml";
      request.ContentLength = stringBytes.Length;
      request.UserAgent = "IDOClient";
      request.Timeout = -1;
      request.UseDefaultCredentials = this.UseDefaultCredentialsForHttp;
      request.PreAuthenticate = this.PreAuthenticate;
      if (enableCompression)
        request.AutomaticDecompression = DecompressionMethods.GZip;

      //  Write the request stream.
      using (Stream requestStream = request.GetRequestStream())
      {
        requestStream.Write(stringBytes, 0, stringBytes.Length);        
      }
      //  Read the response from the server.
      using (response = (HttpWebResponse) request.GetResponse())
      {
        using (StreamReader sr = new StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8))
        {
          if (response.ContentType == "text/xml")
            responseString = sr.ReadToEnd();
          else
          {
            //  If the HTTP post returned any thing besides an ok or xml response, then
            //  assume that there is an error.
            string http_content = sr.ReadToEnd();
            MGException.Throw("Invalid xml returned from HttpPost\n\n{0}", http_content);
          }

          sr.Close();
        }

        if (response.Headers.Count > 0)
        {
          string noPreAuth = response.Headers["MG-noPreAuth"];
          if (!string.IsNullOrEmpty(noPreAuth))
            if (string.Compare(noPreAuth, "true", true) == 0)
              PreAuthenticate = false;
        }
      }
      
      return IDOResponseEnvelope.FromXml(responseString);
    }
    
    [Conditional("DEBUG")]
    private void DumpHttpResponseHeaders(HttpWebResponse response)
    {
      if (response.Headers.Count > 0)
      {
        StringBuilder sb = new StringBuilder();
        sb.AppendLine("HTTP response headers:");
        for (int i=0; i < response.Headers.Count; i++)
        {
          sb.AppendLine(response.Headers.GetKey(i) + ": " + response.Headers.Get(i));
        }

        if (response.Cookies.Count > 0)
        {
          foreach (Cookie cookie in response.Cookies)
          {
            sb.AppendLine(cookie.Name + " (cookie): " + cookie.Value);
          }
        }
        
        MGLog.LogMessage("IDOClient", LogMessageTypes.Debug, sb.ToString());
      }
    }
    
    [Conditional("DEBUG")]
    private void DumpHttpSessionInfo()
    {
      MGLog.LogMessage("IDOClient", LogMessageTypes.Debug, ToString());
    }

    static private IRequestProcessor GetRequestProcessor()
    {
      if (requestProcessor == null)
      {
        lock (requestProcessorLock)
        {
          if (requestProcessor == null)
          {
            try
            {
              //  Assemble the path to where we should expect to find the
              //  IDORequestProcessor.dll assembly.
              Assembly assembly = FindAndLoadAssembly("IDORequestProcessor.dll");

              if (assembly != null)
              {
                //  Access the RequestClient class via reflection so that it's
                //  not necessary to add a conditional assembly reference to
                //  the client.
                Type type = assembly.GetType("Dorsatix.IDORequestProcessor.RequestClient");
                requestProcessor = type.InvokeMember("Instance", BindingFlags.GetProperty | BindingFlags.Public | BindingFlags.Static, null, null, null) as IRequestProcessor;
              }
              else
                MGException.Throw("The IDO request client IPC protocol is not installed.");
            }
            catch (Exception ex)
            {
              MGException.Throw("Unable to access Dorsatix.IDORequestProcessor assembly: {0}", (ex.Message == null) ? ex.GetType().Name : ex.Message);
            }
          }
        }
      }

        return requestProcessor;
    }

    //  The caller specifies the name of the assembly it wants to find and load at runtime.
    static private Assembly FindAndLoadAssembly(string assemblyFileName)
    {
      AssemblyName assemblyName = null;
      Assembly assembly = null;
      //  First, try to locate the assembly beside this executing assembly.
      try
      {
        string filePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), assemblyFileName);
        if (File.Exists(filePath))
          assemblyName = AssemblyName.GetAssemblyName(filePath);
      }
      catch (FileNotFoundException) { }

      //  If we didn't find it there, then try to use AppDomain's private bin path.
      if (assemblyName == null)
      {
        string probePath = string.Empty;
        bool assemblyFound = false;

        //  First, try to locate and load assembly on using the AppDomain's private "bin" path.
        if (AppDomain.CurrentDomain.SetupInformation.PrivateBinPath != null)
        {
          probePath = Path.Combine(AppDomain.CurrentDomain.SetupInformation.PrivateBinPath, assemblyFileName);
          assemblyFound = File.Exists(probePath);
        }

        //  If we didn't find an assembly with that file name, then try to get the Entry
        //  assembly, and use it's location (or the executing assembly if there is none).
        if (!assemblyFound)
        {
          Assembly executingAssembly = Assembly.GetEntryAssembly();
          if (executingAssembly == null)
            executingAssembly = Assembly.GetExecutingAssembly();

          if (executingAssembly != null)
          {
            //  We try one last time, by checking against the directory from which the relevant executing assembly has been loaded.
            probePath = Path.Combine(Path.GetDirectoryName(executingAssembly.Location), assemblyFileName);
            assemblyFound = File.Exists(probePath);
          }
        }

        //  Finally, if we've found the assembly, set up the assemblyName.
        if (assemblyFound)
          assemblyName = AssemblyName.GetAssemblyName(probePath);
      }

      //  If we've found an assemblyName via any of the above methods, load
      //  it into the appDomain.
      if (assemblyName != null)
      {
        assembly = AppDomain.CurrentDomain.Load(assemblyName);
        MGLog.LogMessage("IDORequestClient", LogMessageTypes.Debug,
                 "IDO Request Client: Loaded IDORequestProcessor.dll from {0}", assembly.Location);
      }
      return assembly;
    }
    
    private OpenServiceSessionResponseData OpenServiceSession(string configName, System.Globalization.CultureInfo cultureInfo, System.Reflection.Assembly callingAssembly)
    {
      //  Create a request envelope that has the open session request in it.
      IDORequest request = new IDORequest(RequestType.OpenServiceSession);
      OpenServiceSessionRequestData requestData = new OpenServiceSessionRequestData();
      IDOResponse response;
      
      OpenServiceSessionResponseData responseData;
      
      //  Determine if the calling assembly is trusted.
      if (!SecurityUtil.IsTrustedAssembly(callingAssembly))
      {
        responseData = new OpenServiceSessionResponseData();
        responseData.Result = OpenSessionResult.TokenAuthenticationFailed;
      }
      else
      {
          
        //  Generate the authentication token.
        requestData.AuthenticationToken = CreateServiceAuthenticationToken(configName);
        requestData.ConfigName = configName;
        requestData.LanguageID = cultureInfo.Name;
        requestData.ApplicationName = applicationName;
        requestData.MachineName = Environment.MachineName;
        requestData.DomainUserName = Environment.UserName;
        request.SetRequestPayload(requestData);
        
        response = GetResponse(request);
        
        //  If request failed, throw exception message.
        if (response.ErrorInfo != null)
          throw new MGException(response.ErrorInfo.Message);
        
        responseData = response.GetResponsePayload() as OpenServiceSessionResponseData;
      }
      if (responseData.LogonSucceeded)
        StartHeartbeat(responseData.ClientRetryMinutes);

      return responseData;
    }
    
    //  Builds the authentication token for a service session from the configuration
    //  name and the sign-on token value returned by the server.
    private string CreateServiceAuthenticationToken(string configName)
    {
      IDOResponse response = GetResponse(new IDORequest(RequestType.GetCryptLogonKey));
      string authArgs = string.Format("{0}|{1}|Service", configName, response.ResponseData.Value);
      return Crypto.GenerateMD5Hash(authArgs.ToUpper(CultureInfo.InvariantCulture));
    }

    private void SetAuthenticationToken(OpenSessionRequestData requestData)
    {
      //  Ask the server for a sign-on token.
      IDOResponse response = GetResponse(new IDORequest(RequestType.GetCryptLogonKey));

      //  Authenticate using a hash of the user name, workstation, configuration,
      //  trusted client flag and current session id.
      string encodeString = string.Format("{0}|{1}|{2}|{3}|{4}|MGClient",
        requestData.UserName, requestData.Workstation, requestData.ConfigName,
        requestData.TrustedClient, MGType.ToInternal(sessionID));
      requestData.AuthenticationToken = Crypto.GenerateMD5Hash(encodeString.ToUpper(CultureInfo.InvariantCulture));
    }

    private string GetSessionState()
    {
      XmlDocument doc = new XmlDocument();
      doc.LoadXml("<session appName='' ID='' culture=''><server compress='' pulse=''>ipc</server><cookies/></session>");
      
      if (!String.IsNullOrEmpty(applicationName))
        doc.SelectSingleNode("/session/@appName").Value = applicationName;
      doc.SelectSingleNode("/session/@ID").Value = sessionID;
      doc.SelectSingleNode("/session/server/@compress").Value = enableCompression ? "1" : "0";
      doc.SelectSingleNode("/session/server/@pulse").Value = EnableHeartbeat ? "1" : "0";
      if (clientProtocol == IDOProtocol.Http)
        doc.SelectSingleNode("/session/server/text()").Value = serverSpec;
      if (cultureInfo != null)
        doc.SelectSingleNode("/session/@culture").Value = cultureInfo.Name;
      
      //  Save cookie information if we are HTTP
      if (cookieContainer != null && clientProtocol == IDOProtocol.Http)
      {
        CookieCollection cookieCollection = cookieContainer.GetCookies(new Uri(serverSpec));
        XmlNode cookiesNode = doc.SelectSingleNode("/session/cookies");
        
        foreach (Cookie cookie in cookieCollection)
        {
          XmlElement cookieElement = doc.CreateElement("cookie");
          cookieElement.SetAttribute("name", cookie.Name);
          cookieElement.SetAttribute("value", cookie.Value);
          cookieElement.SetAttribute("path", cookie.Path);
          cookieElement.SetAttribute("domain", cookie.Domain);
          cookiesNode.AppendChild(cookieElement);
        }
      }

      return doc.OuterXml;
    }
    
    protected void SetSessionState(string savedState)
    {
      XmlDocument doc = new XmlDocument();
      try
      {
        doc.LoadXml(savedState);
        applicationName = doc.SelectSingleNode("/session/@appName").Value;
        sessionID = doc.SelectSingleNode("/session/@ID").Value;
        enableCompression = doc.SelectSingleNode("/session/server/@compress").Value == "1";
        EnableHeartbeat = doc.SelectSingleNode("/session/server/@pulse").Value == "1";
                
        //  Determine if HTTP or IPC protocol
        string specURL = doc.SelectSingleNode("/session/server/text()").Value;
        if (specURL != "ipc")
        {
          serverSpec = specURL;
          clientProtocol = IDOProtocol.Http;
          cookieContainer = new CookieContainer();
          XmlNodeList nodes = doc.SelectNodes("/session/cookies/cookie");
          foreach (XmlElement node in nodes)
          {
            Cookie cookie = new Cookie(
              node.GetAttribute("name"),
              node.GetAttribute("value"),
              node.GetAttribute("path"),
              node.GetAttribute("domain")
            );
            cookieContainer.Add(cookie);
          }
        }
        else
        {
          clientProtocol = IDOProtocol.Ipc;
          serverSpec = String.Empty;
        }

        // Handle culture info, if present
        XmlNode cultureNode = doc.SelectSingleNode("/session/@culture");
        if (!String.IsNullOrEmpty(cultureNode.Value))
          cultureInfo = CultureInfo.GetCultureInfo(cultureNode.Value);
      }
      catch (Exception ex)
      {
        MGException.Throw("Error restoring IDO client session state: {0}", MGException.ExtractMessages(ex));
      }
    }
    
    private void HeartbeatTimerElapsed(object sender, System.EventArgs e)
    {
      bool heartbeatRequestQueued = false;
      lock (stateLock)
      {
        if (requestInProgress)
        {
          heartbeatQueued = true;
          heartbeatRequestQueued = true;
        }
      }
      if (!heartbeatRequestQueued)
        HeartPulse();
    }
    
    private void HeartPulse()
    {
      //  Lock the pulse object to detect whether a heartbeat is
      //  already in progress on another thread.
      bool lockedHeartbeat = false;
      try
      {
        lockedHeartbeat = Monitor.TryEnter(pulseLock, 0);
        if (!lockedHeartbeat)
          return;

        HeartbeatPulseRequestData hbData = new HeartbeatPulseRequestData(SessionID);
        //  We create a heartbeat requestData and pass it off to the server out of band.
        IDORequest request = new IDORequest(RequestType.HeartbeatPulse);
        request.SetRequestPayload(hbData);
        IDOResponse response = GetResponse(request);

        if (response.ErrorInfo != null)
          throw new MGException(response.ErrorInfo.Message);
      }
      finally
      {
        if (lockedHeartbeat)
          Monitor.Exit(pulseLock);
      }
    }

    //  The DataStore.FetchDataStoreEntry API is a special API because
    //  it is a static, outer application method that is used to access
    //  in a safe manner the transactional parts of the platform's
    //  datastore content.  This encapsulates an available API for an
    //  InvokeRequest if it is known that the target is the ExternalDataStore
    //  business object.
    public static string FetchDataStoreEntry(Client client, string accessKey, out string infobar)
    {
      string dataStoreEntry = string.Empty;
      InvokeResponseData response = client.Invoke(
        "ExternalDataStores", 
        "FetchDataStoreEntrySp",
        accessKey, IDONull.Value, IDONull.Value);
      
      infobar = string.Empty;
      if (response.IsReturnValueStdError())
        infobar = ((IDOValueType) response.Parameters[2]).GetValue("FetchDataStoreEntry: unknown failure.");
      else
        dataStoreEntry = ((IDOValueType)response.Parameters[1]).GetValue(string.Empty);

      return dataStoreEntry;
    }
    
    private string serverSpec = string.Empty;
    private IDOProtocol clientProtocol = IDOProtocol.Ipc;
    private string sessionID = string.Empty;
    private bool enableCompression = true;
    private System.Timers.Timer heartbeatTimer;
    private string applicationName;
    private CookieContainer cookieContainer;
    private CultureInfo cultureInfo;
    
    private bool requestInProgress = false;
    private bool heartbeatQueued = false;
    
    readonly private object stateLock = new object();
    readonly private object pulseLock = new object();
    private int protocolVersionMajor = 0;
    private int protocolVersionMinor = 0;

    static private IRequestProcessor requestProcessor = null;
    static readonly private object requestProcessorLock = new object();
    
    private const int MILLISECONDS_IN_MINUTE = 60000;
    private const string DEFAULT_HTTP_CONFIG_SERVER = "http://localhost/IDORequestService/ConfigServer.aspx";
  }
}
