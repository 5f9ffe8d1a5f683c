' Wraps the Win32 RegisterHotKey and UnregisterHotKey calls as a designer component, so
' system-wide hotkeys are bound to a form's window handle. RegisterKey and Unregister pass Hotkey
' objects through MainForm, which must be set first. Windows then posts WM_HOTKEY to that form.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

<ToolboxBitmap(GetType(HotkeyControl), "Return_16x.png")>
Public Class HotkeyControl
    Inherits Component

    Private Declare Function RegisterHotKey Lib "user32" Alias _
    "RegisterHotKey" (ByVal hwnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Integer

    Private Declare Function UnregisterHotKey Lib "user32" Alias _
    "UnregisterHotKey" (ByVal hwnd As IntPtr, ByVal id As Integer) As Integer

    Private _MainForm As Form
    ''' <summary>
    ''' While this is Nothing, RegisterKey and Unregister silently do nothing.
    ''' </summary>
    Public Property MainForm As Form
        Get
            Return Me._MainForm
        End Get
        Set(ByVal value As Form)
            Me._MainForm = value
        End Set
    End Property

    Public Sub RegisterHotKey(ByRef sourceForm As Form, triggerKey As String, modifier As Enumerations.KeyModifier, id As Integer)
        ' Asc of the uppercased string's first character serves as the virtual-key code, e.g. "a"
        ' becomes "A", giving 65.
        RegisterHotKey(sourceForm.Handle, id, modifier, Asc(triggerKey.ToUpper))
        System.Threading.Thread.Sleep(50)
    End Sub

    Public Sub UnregisterHotkeys(ByRef sourceForm As Form, ByVal id As Integer)
        UnregisterHotKey(sourceForm.Handle, id)
    End Sub


    Public Sub RegisterKey(Key As Hotkey)
        If Me.MainForm IsNot Nothing Then
            RegisterHotKey(Me.MainForm, Key.Key.ToString, Key.GetWinModifier, Key.ID)
        End If
    End Sub

    ''' <summary>
    ''' The ID must match the one used at registration.
    ''' </summary>
    Public Sub Unregister(Key As Hotkey)
        If Me.MainForm IsNot Nothing Then
            Try
                UnregisterHotKey(Me.MainForm.Handle, Key.ID)
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' The form's WndProc can compare messages to this value to react to a pressed hotkey.
    ''' </summary>
    Public Const WM_HOTKEY As Integer = &H312

End Class
