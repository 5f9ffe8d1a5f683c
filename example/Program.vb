' Saves an option in a database (a file path, or a connection string that starts with "Server=")
' and prints it back with all the options; for a file, also what the file list tools see in it.
' Usage: Example.exe <database> <key> <value>
Module Program
    Sub Main(args As String())
        SetDatabasePath(args(0))
        CheckOptionsTable()
        FENTEDOR.DataBase.Transactions.SaveOptions(args(1), args(2))
        Console.WriteLine(args(1) & " = " & GetOptions(args(1)))
        For Each row As DataRow In LoadData("tblOptions").Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
        CloseConnection()

        If Not args(0).ToLower.StartsWith("server") Then
            Dim file As New SingleFile(args(0), Enumerations.ChangeTypes.Modified)
            Dim item As New ListViewItemOld(args(0))
            Console.WriteLine("Type: " & file.Type.ToString & ", Text: " & item.Text & ", FileSize: " & item.FileSize() & ", Extension: " & item.Extension())
        End If
    End Sub
End Module
