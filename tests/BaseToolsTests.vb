' The jobs of FENTEDOR.BaseTools; Windows Forms runs under Xvfb.
Public Class BaseToolsTests

    <Fact>
    Public Sub FontsAreBehindTheLicenceCheck()
        ' Codes' type initializer checks the licence with the stub provider, which grants none.
        ' The first touch of the type therefore fails with a TypeInitializationException that
        ' wraps the LicenseException.
        Dim ex = Assert.Throws(Of TypeInitializationException)(Sub() Codes.GetInstalledFonts())
        Assert.IsType(Of ComponentModel.LicenseException)(ex.InnerException)
        ' Once a type initializer has failed, .NET rethrows TypeInitializationException on every
        ' later use of that type, so the property throws as well.
        Assert.Throws(Of TypeInitializationException)(Function() Codes.InstalledFonts)
    End Sub

    <Fact>
    Public Sub ShowMessageIsBehindTheLicenceCheck()
        ' MessageBoxMdu is behind the same licence check, so it fails the same way as Codes before
        ' ShowMessage can run.
        Dim ex = Assert.Throws(Of TypeInitializationException)(Sub() MessageBoxMdu.ShowMessage(Nothing, "Title", "Text"))
        Assert.IsType(Of ComponentModel.LicenseException)(ex.InnerException)
    End Sub

    <Fact>
    Public Sub MessageShowsItsButtonsAndGivesTheClickedOne()
        Dim title As String = Nothing, texts As New List(Of String), buttonTexts As New List(Of String)
        ' ShowDialog blocks this thread inside a modal message loop. A Windows Forms timer ticks
        ' on that loop, so the handler can inspect the dialog and close it while Show is still
        ' waiting.
        Dim clicker As New Timer With {.Interval = 100}
        AddHandler clicker.Tick, Sub()
                                     ' The timer is stopped first so that the handler runs only
                                     ' once, even while the dialog is still open.
                                     clicker.Stop()
                                     ' The dialog is the form opened most recently, so it is the
                                     ' last entry in OpenForms.
                                     Dim shown = Application.OpenForms.Cast(Of Form).Last()
                                     title = shown.Text
                                     texts.AddRange(AllControls(shown).Select(Function(c) c.Text))
                                     Dim buttons = AllControls(shown).OfType(Of Button)
                                     buttonTexts.AddRange(buttons.Select(Function(b) b.Text))
                                     ' Clicking No ends ShowDialog with that button's
                                     ' DialogResult. Closing the form instead keeps the test from
                                     ' hanging if no No button exists, and the assertion below
                                     ' then fails.
                                     If buttons.Any(Function(b) b.Text = "No") Then buttons.First(Function(b) b.Text = "No").PerformClick() Else shown.Close()
                                 End Sub
        clicker.Start()
        Dim result = New FENTEDOR.BaseTools.Message With {.Buttons = MessageBoxButtons.YesNoCancel, .Title = "Save?", .Text = "Save the file?"}.Show()
        Assert.Equal(DialogResult.No, result)
        ' The button texts come from DialogResult.ToString, in the order that Message.Show lists
        ' the results for YesNoCancel.
        Assert.Equal({"Yes", "No", "Cancel"}, buttonTexts)
        Assert.Equal("Save?", title)
        Assert.Contains("Save the file?", texts)
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth first, each parent before its children. The label and
        ' the buttons sit inside nested FlowLayoutPanels, so Controls of the form alone would not
        ' reach them.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    <Fact>
    Public Sub HotkeysRegisterAndUnregisterOnAForm()
        Using form As New Form
            Dim control As New HotkeyControl With {.MainForm = form}
            Dim key As New Hotkey With {.Key = Keys.B, .Modifiers = Enumerations.ModifierKeys.Alt, .ID = 2}
            ' Record.Exception returns Nothing when the lambda throws nothing. Each of the four
            ' calls must therefore complete without an exception, in this order.
            Assert.Null(Record.Exception(Sub()
                                             control.RegisterHotKey(form, "a", Enumerations.KeyModifier.Control, 1)
                                             control.RegisterKey(key)
                                             control.Unregister(key)
                                             control.UnregisterHotkeys(form, 1)
                                         End Sub))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterKeyWithoutMainFormDoesNothing()
        Dim control As New HotkeyControl
        ' A Hotkey with no MainForm set must not throw.
        Assert.Null(Record.Exception(Sub() control.RegisterKey(New Hotkey With {.Key = Keys.C, .ID = 3})))
    End Sub

    <Fact>
    Public Sub GetWinModifierMapsBitByBit()
        Dim key As New Hotkey With {.Modifiers = Enumerations.ModifierKeys.Control Or Enumerations.ModifierKeys.Windows}
        ' Control plus Windows maps to Control Or Winkey, which
        ' CombinedKeyModifiersAreTheOrOfTheirParts shows equals WinkeyAndControl.
        Assert.Equal(Enumerations.KeyModifier.WinkeyAndControl, key.GetWinModifier())
        key.Modifiers = Enumerations.ModifierKeys.Shift Or Enumerations.ModifierKeys.Windows
        Assert.Equal(Enumerations.KeyModifier.WinkeyAndShift, key.GetWinModifier())
        key.Modifiers = Enumerations.ModifierKeys.Alt
        Assert.Equal(Enumerations.KeyModifier.Alt, key.GetWinModifier())
    End Sub

    <Fact>
    Public Sub CombinedKeyModifiersAreTheOrOfTheirParts()
        Assert.Equal(Enumerations.KeyModifier.Alt Or Enumerations.KeyModifier.Control, Enumerations.KeyModifier.AltAndControl)
        Assert.Equal(Enumerations.KeyModifier.Shift Or Enumerations.KeyModifier.Alt, Enumerations.KeyModifier.ShiftAndAlt)
        Assert.Equal(Enumerations.KeyModifier.Shift Or Enumerations.KeyModifier.Control, Enumerations.KeyModifier.ShiftAndControl)
        Assert.Equal(Enumerations.KeyModifier.Winkey Or Enumerations.KeyModifier.Alt, Enumerations.KeyModifier.WinkeyAndAlt)
        Assert.Equal(Enumerations.KeyModifier.Winkey Or Enumerations.KeyModifier.Control, Enumerations.KeyModifier.WinkeyAndControl)
        Assert.Equal(Enumerations.KeyModifier.Winkey Or Enumerations.KeyModifier.Shift, Enumerations.KeyModifier.WinkeyAndShift)
    End Sub

    <Fact>
    Public Sub ListViewItemOldReadsItsPath()
        ' A folder named by a new Guid keeps separate runs from sharing files.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        Dim file = IO.Path.Combine(folder, "notes.txt")
        IO.File.WriteAllText(file, "12345")
        ' Text is taken from the path alone, so this path does not need to exist on the test
        ' machine.
        Assert.Equal("notes.txt", New ListViewItemOld("C:\docs\notes.txt").Text)
        Dim item As New ListViewItemOld(file)
        Assert.True(item.IsValid())
        Assert.False(item.IsDirectory())
        ' WriteAllText writes "12345" as UTF-8 without a byte order mark, which gives 5 bytes.
        Assert.Equal(5, item.FileSize())
        Assert.Equal(".txt", item.Extension())
        Dim dir As New ListViewItemOld(folder)
        Assert.True(dir.IsDirectory())
        ' A folder reports a size of 0 and an empty extension; a missing file is not valid and
        ' also has an empty extension.
        Assert.Equal(0, dir.FileSize())
        Assert.Equal("", dir.Extension())
        Dim missing As New ListViewItemOld(IO.Path.Combine(folder, "gone.txt"))
        Assert.False(missing.IsValid())
        Assert.Equal("", missing.Extension())
    End Sub

    <Fact>
    Public Sub SingleFileTypeIsReadFromTheDisk()
        Dim file = IO.Path.GetTempFileName()
        Assert.Equal(Enumerations.PathType.File, New SingleFile(file, Enumerations.ChangeTypes.Created).Type)
        Assert.Equal(Enumerations.PathType.Directory, New SingleFile(IO.Path.GetTempPath(), Enumerations.ChangeTypes.Modified).Type)
        IO.File.Delete(file)
        ' Once the file is deleted, its type reads as NoteFound, the same as a SingleFile built
        ' with no path.
        Assert.Equal(Enumerations.PathType.NoteFound, New SingleFile(file, Enumerations.ChangeTypes.Deleted).Type)
        Assert.Equal(Enumerations.PathType.NoteFound, New SingleFile().Type)
    End Sub

End Class
