' Shared enumerations for keys, file icon sizes, timers, file changes, path kinds and scrolling.
' Loading the module first runs a license check.
Imports System.ComponentModel

<LicenseProvider(GetType(Zenrera.LicenseProviderTypeConverter))>
Public Module Enumerations

	Sub New()
		LicenseManager.Validate(GetType(Enumerations))
	End Sub

	Public Enum KeyState
		Up
		Down
	End Enum

	Public Enum FileIconSizes
		Large
		Small
		ExtraLarge
		''' <summary>
		''' Large, Small and ExtraLarge take 0, 1 and 2, so no member has the value 3.
		''' </summary>
		Jumbo = 4
	End Enum

	Public Enum TimerModes
		Countdown
		Chronometer
	End Enum

	Public Enum TimerStatus
		Running
		Paused
		Stopped
	End Enum

	Public Enum ChangeTypes

		None
		Created
		Modified
		Renamed
		Deleted

	End Enum

	Public Enum PathType

		NoteFound
		Directory
		File

	End Enum

	<Flags>
	Public Enum ModifierKeys
		None = 0
		Control = 1
		Shift = 2
		Alt = 4
		Windows = 8
	End Enum


	<Flags>
	Public Enum KeyModifier
		''' <summary>
		''' Alt and Control use bits 1 and 2 here but 4 and 1 in ModifierKeys, so values can't be
		''' cast between the two. The combined members are bit sums, e.g. ShiftAndControl = 4 + 2 =
		''' 6.
		''' </summary>
		None = 0
		Alt = 1
		Control = 2
		AltAndControl = 3
		Shift = 4
		ShiftAndAlt = 5
		ShiftAndControl = 6
		Winkey = 8
		WinkeyAndAlt = 9
		WinkeyAndControl = 10
		WinkeyAndShift = 12
	End Enum

	Public Enum ScrollDirection
		None
		Vertical
		Horizontal
	End Enum
End Module
