Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The settings of a run, kept in My.Settings, and the licence state. A copy without a valid
''' licence key runs as a trial of TrialRuns runs.
''' </summary>
Public Class Options
    ''' <summary>
    ''' The runs a copy without a valid licence key may make.
    ''' </summary>
    Public Const TrialRuns As Integer = 10

    ''' <summary>
    ''' The public half of the key that signs licence keys; its private half is not part of this
    ''' program.
    ''' </summary>
    Private Const LicensePublicKey As String = "<RSAKeyValue><Modulus>rhfNYs8VvTigLQUiR7Sq6Vfd4Ie/eRlCj2qdyoO5XAlCUWVONJCxnQUMLlOfTHJuWRhWNI2pgNq2wK2YjH1btyDKiD0XDTfvtXkmtEP45IcRAPrbujfxlTf6BEk8MCyBixATwRyfwSD4ch4aA+D3xW0PhRT7DiqewYxyg7Cf8vIzKmQRqeHctuJ6budEU0gQ0F032H3/gUeYm8Y2grCB92Mjb6q3gU5Kq+x8WNCQOujRiW18kTrYBoypeIdjFI6/hsOK/KHf8kGfRbD183vMvtiCSu0e8V0v8ntGQeogPIM1hNlaBW738PtQa44MGaL0yww2GVB3YWmEgxkl8kL0yQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Private _isApplicationActive As Boolean = True

    Public Property IdoServerName As String
        Get
            Return My.Settings.IdoServerName
        End Get
        Set(value As String)
            My.Settings.IdoServerName = value
        End Set
    End Property

    Public Property IdoServerConfig As String
        Get
            Return My.Settings.IdoServerConfig
        End Get
        Set(value As String)
            My.Settings.IdoServerConfig = value
        End Set
    End Property

    Public Property IsIdoServerHTTPS As Boolean
        Get
            Return My.Settings.IsIdoServerHTTPS
        End Get
        Set(value As Boolean)
            My.Settings.IsIdoServerHTTPS = value
        End Set
    End Property

    Public Property IdoUsername As String
        Get
            Return My.Settings.IdoUsername
        End Get
        Set(value As String)
            My.Settings.IdoUsername = value
        End Set
    End Property

    Public Property IdoPassword As String
        Get
            Return My.Settings.IdoPassword
        End Get
        Set(value As String)
            My.Settings.IdoPassword = value
        End Set
    End Property

    Public Property IdoConfig As String
        Get
            Return My.Settings.IdoConfig
        End Get
        Set(value As String)
            My.Settings.IdoConfig = value
        End Set
    End Property

    ''' <summary>
    ''' The most items a run takes; All is no cap.
    ''' </summary>
    Public Property ItemCount As RecordCountEnum
        Get
            Return My.Settings.ItemCount
        End Get
        Set(value As RecordCountEnum)
            My.Settings.ItemCount = value
        End Set
    End Property

    ''' <summary>
    ''' A service level such as "95%".
    ''' </summary>
    Public Property SimServiceLevel As String
        Get
            Return My.Settings.SimServiceLevel
        End Get
        Set(value As String)
            My.Settings.SimServiceLevel = value
        End Set
    End Property

    Public Property RunCount As Integer
        Get
            Return My.Settings.RunCount
        End Get
        Set(value As Integer)
            My.Settings.RunCount = value
        End Set
    End Property

    Public Property LicenseKey As String
        Get
            Return My.Settings.LicenseKey
        End Get
        Set(value As String)
            My.Settings.LicenseKey = value
        End Set
    End Property

    Public Property LicenseSite As String
        Get
            Return My.Settings.LicenseSite
        End Get
        Set(value As String)
            My.Settings.LicenseSite = value
        End Set
    End Property

    Public Property LicenseDatabase As String
        Get
            Return My.Settings.LicenseDatabase
        End Get
        Set(value As String)
            My.Settings.LicenseDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' The licence's last day, as yyyy-MM-dd.
    ''' </summary>
    Public Property LicenseExpDate As String
        Get
            Return My.Settings.LicenseExpDate
        End Get
        Set(value As String)
            My.Settings.LicenseExpDate = value
        End Set
    End Property

    Public Sub Save()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' True only for a licence key that is a valid signature over "site|database|expiry date" and
    ''' whose expiry date has not passed.
    ''' </summary>
    Public ReadOnly Property IsKeyValid As Boolean
        Get
            Dim expires As Date
            If String.IsNullOrEmpty(LicenseKey) OrElse Not Date.TryParseExact(LicenseExpDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, expires) OrElse expires < Date.Today Then Return False
            Try
                Using rsa As New RSACryptoServiceProvider()
                    rsa.FromXmlString(LicensePublicKey)
                    Dim signed() As Byte = Encoding.UTF8.GetBytes(LicenseSite & "|" & LicenseDatabase & "|" & LicenseExpDate)
                    Return rsa.VerifyData(signed, CryptoConfig.MapNameToOID("SHA256"), Convert.FromBase64String(LicenseKey))
                End Using
            Catch ex As FormatException
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' False once a copy without a valid key has used up its trial runs.
    ''' </summary>
    Public ReadOnly Property IsApplicationActive As Boolean
        Get
            Return _isApplicationActive
        End Get
    End Property

    Public Sub EnforceLimits()
        If Not IsKeyValid AndAlso RunCount > TrialRuns Then _isApplicationActive = False
    End Sub
End Class
