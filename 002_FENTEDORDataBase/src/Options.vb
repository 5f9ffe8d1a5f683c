Public Module Options
    Public tblOptions_Scr As String = "CREATE TABLE tblOptions ([ID] Integer PRIMARY KEY AUTOINCREMENT NOT NULL UNIQUE, [Key] Text, [Value] Text)"

    'Check for options table
    Public Sub CheckOptionsTable()

        'if table not exists
        If Not IsTableExists("tblOptions") Then
            'create table
            OpenConnection()
            ExecuteCommand(tblOptions_Scr)
        End If

    End Sub

End Module
