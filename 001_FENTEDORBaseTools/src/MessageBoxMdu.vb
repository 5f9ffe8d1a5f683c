' Wraps the Message dialog in one call. ShowMessage sets its buttons, owner, text and title,
' centres it on the owner and returns what Show reports.
Imports System.ComponentModel

<LicenseProvider(GetType(Zenrera.LicenseProviderTypeConverter))>
Public Module MessageBoxMdu

	Sub New()
		LicenseManager.Validate(GetType(MessageBoxMdu))
	End Sub

	Public Function ShowMessage(owner As IWin32Window, caption As String, message As String, Optional buttons As MessageBoxButtons = MessageBoxButtons.OK) As DialogResult
		With New Message
			.Buttons = buttons
			.ParentForm = owner
			.Text = message
			.Title = caption
			.WinLocation = FormStartPosition.CenterParent
			Return .Show()
		End With
	End Function
End Module
