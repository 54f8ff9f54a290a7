Imports System.IO
Imports System.Net
Imports System.Xml.Linq

''' <summary>
''' Calls to the currency web API, whose base address is the SkyApiBaseUrl setting.
''' </summary>
Public Class SkyApiFunctions
    ''' <summary>
    ''' A demo user of the IDO service; ToString gives its runtime URL.
    ''' </summary>
    Public Class Credentials
        Public Property RuntimeUrl As String
        Public Property Username As String
        Public Property Password As String
        Public Property Config As String

        Public Overrides Function ToString() As String
            Return RuntimeUrl
        End Function
    End Class

    Private Shared Async Function GetAsync(path As String) As Task(Of String)
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            Return Await client.DownloadStringTaskAsync(New Uri(New Uri(My.Settings.SkyApiBaseUrl), path))
        End Using
    End Function

    ''' <summary>
    ''' The current rates, filtered by the currency codes that are not empty: FromCurrCode and
    ''' ToCurrCode (String), BuyRate and SellRate (Decimal), EffDate (DateTime), UserCode (String).
    ''' </summary>
    Public Shared Async Function GetCurrencyRates(fromCurrency As String, toCurrency As String) As Task(Of DataTable)
        Dim xml As String = Await GetAsync("currencyrates?from=" & Uri.EscapeDataString(fromCurrency) & "&to=" & Uri.EscapeDataString(toCurrency))
        Dim rates As New DataSet()
        rates.ReadXml(New StringReader(xml), XmlReadMode.ReadSchema)
        Return rates.Tables("CurrencyRates")
    End Function

    Public Shared Async Function GetDemoUserCredentials() As Task(Of Credentials)
        Dim credentials As XElement = XElement.Parse(Await GetAsync("demousercredentials"))
        Return New Credentials With {.RuntimeUrl = credentials.<RuntimeUrl>.Value, .Username = credentials.<Username>.Value,
                                     .Password = credentials.<Password>.Value, .Config = credentials.<Config>.Value}
    End Function
End Class
