''' <summary>
''' The base of the web-service clients: a client of a service at an endpoint, reached through a
''' binding, that opens sessions, loads and saves data sets and calls methods.
''' </summary>
Public MustInherit Class WebServiceClientBase
    Protected ReadOnly _binding As System.ServiceModel.Channels.Binding
    Protected ReadOnly _remoteAddress As System.ServiceModel.EndpointAddress

    Protected Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        _binding = binding
        _remoteAddress = remoteAddress
    End Sub

    Public MustOverride Function GetConfigurationNames() As String()

    Public MustOverride Function CreateSessionToken(strUserId As String, strPswd As String, strConfig As String) As String

    Public MustOverride Function LoadDataSet(strSessionToken As String, strIDOName As String, strPropertyList As String, strFilter As String, strOrderBy As String, strPostQueryMethod As String, iRecordCap As Integer) As DataSet

    Public MustOverride Function SaveDataSet(strSessionToken As String, updateDataSet As DataSet, refreshAfterSave As Boolean, strCustomInsert As String, strCustomUpdate As String, strCustomDelete As String) As DataSet

    Public MustOverride Function CallMethod(strSessionToken As String, strIDOName As String, strMethodName As String, ByRef strMethodParameters As String) As Object
End Class
