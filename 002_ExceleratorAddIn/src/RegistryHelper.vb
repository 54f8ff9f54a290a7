Imports Microsoft.Win32

Public Class RegistryHelper
    ''' <summary>
    ''' The add-in's key under the current user.
    ''' </summary>
    Public Const KeyPath As String = "Software\GALTAVEX\Excelerator"

    ''' <summary>
    ''' The licence key stored for the current user, or "" when there is none.
    ''' </summary>
    Public Shared Function GetLicenseKey() As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
            If key Is Nothing Then Return ""
            Return CStr(key.GetValue("LicenseKey", ""))
        End Using
    End Function
End Class
