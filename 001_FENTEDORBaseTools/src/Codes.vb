' Enumerates the fonts installed on the machine and keeps their family names in InstalledFonts,
' filled once when the module initialises, after a license check.
Imports System.ComponentModel
Imports System.Drawing.Text

<LicenseProvider(GetType(Zenrera.LicenseProviderTypeConverter))>
Public Module Codes

#Region " Fields "
	Public InstalledFonts
#End Region

#Region " Constructors "
	Sub New()
		LicenseManager.Validate(GetType(Codes))
		' Validate runs first, so if it throws, the font list is never built.
		InstalledFonts = GetInstalledFonts()
	End Sub
#End Region

#Region " Methods "
#Disable Warning IDE0060 ' Remove unused parameter
	Friend Function IsRegistered() As Boolean
		Return True
	End Function

	Public Function GetInstalledFonts() As Collections.ObjectModel.Collection(Of String)
		Dim fontCollection As New InstalledFontCollection
		Dim result As New ObjectModel.Collection(Of String)
		For Each fontFamily As FontFamily In fontCollection.Families
			result.Add(fontFamily.Name)
		Next

		Return result
	End Function
#End Region

End Module
