''' <summary>
''' A shortcut for HotkeyControl.RegisterKey and Unregister: the trigger key, the modifiers held with
''' it and the id it is registered under.
''' </summary>
Public Class Hotkey
    Public Property Key As Keys
    Public Property Modifiers As Enumerations.ModifierKeys
    Public Property ID As Integer

    ''' <summary>
    ''' Maps Modifiers bit by bit to the KeyModifier values that RegisterHotKey takes.
    ''' </summary>
    Public Function GetWinModifier() As Enumerations.KeyModifier
        Dim result As Enumerations.KeyModifier = Enumerations.KeyModifier.None
        If Modifiers.HasFlag(Enumerations.ModifierKeys.Alt) Then result = result Or Enumerations.KeyModifier.Alt
        If Modifiers.HasFlag(Enumerations.ModifierKeys.Control) Then result = result Or Enumerations.KeyModifier.Control
        If Modifiers.HasFlag(Enumerations.ModifierKeys.Shift) Then result = result Or Enumerations.KeyModifier.Shift
        If Modifiers.HasFlag(Enumerations.ModifierKeys.Windows) Then result = result Or Enumerations.KeyModifier.Winkey
        Return result
    End Function
End Class
