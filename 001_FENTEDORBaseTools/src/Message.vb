''' <summary>
''' The dialog that MessageBoxMdu.ShowMessage fills and shows: the title, the message and one button
''' for each that Buttons names, placed by WinLocation and shown modally over ParentForm.
''' </summary>
Public Class Message
    Public Property Buttons As MessageBoxButtons = MessageBoxButtons.OK
    Public Property ParentForm As IWin32Window
    Public Property Text As String = ""
    Public Property Title As String = ""
    Public Property WinLocation As FormStartPosition = FormStartPosition.CenterParent

    ''' <summary>
    ''' Builds and shows the dialog; returns the DialogResult of the button that was clicked.
    ''' </summary>
    Public Function Show() As DialogResult
        Dim results As DialogResult()
        Select Case Buttons
            Case MessageBoxButtons.OKCancel : results = {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.AbortRetryIgnore : results = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case MessageBoxButtons.YesNoCancel : results = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo : results = {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.RetryCancel : results = {DialogResult.Retry, DialogResult.Cancel}
            Case Else : results = {DialogResult.OK}
        End Select

        Using dialog As New Form With {.Text = Title, .StartPosition = WinLocation, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                       .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
                                       .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
            layout.Controls.Add(New Label With {.Text = Text, .AutoSize = True, .MaximumSize = New Size(400, 0)})
            Dim buttonRow As New FlowLayoutPanel With {.AutoSize = True}
            For Each result As DialogResult In results
                buttonRow.Controls.Add(New Button With {.Text = result.ToString, .DialogResult = result})
            Next
            layout.Controls.Add(buttonRow)
            dialog.Controls.Add(layout)
            dialog.AcceptButton = CType(buttonRow.Controls(0), Button)
            Return dialog.ShowDialog(ParentForm)
        End Using
    End Function
End Class
