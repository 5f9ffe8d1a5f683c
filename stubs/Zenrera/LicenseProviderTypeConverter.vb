' Stand-in for the outside licence provider that Codes, Enumerations and MessageBoxMdu name in
' their LicenseProvider attribute. The real licence server can't be had here, so this one always
' refuses: it grants no licence, and LicenseManager.Validate throws a LicenseException.
Imports System.ComponentModel

Public Class LicenseProviderTypeConverter
    Inherits LicenseProvider

    Public Overrides Function GetLicense(context As LicenseContext, type As Type, instance As Object, allowExceptions As Boolean) As License
        Return Nothing
    End Function
End Class
