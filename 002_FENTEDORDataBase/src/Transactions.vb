' Stores and reads key/value rows in whichever database connection is open, checking the SQL
' Server connection before the SQLite one. SaveByKey and SaveOptions first look up the key with
' ReturnRowByKey. They then either append a new row or reload the existing row by its ID and
' change its Value. SaveData writes those changes back through a command builder. BeginTransaction
' and EndTransaction set and clear the shared Transaction_SQL and Transaction_SQLite fields, and
' IsDbLocked reports whether either is set.
Imports System.Data.SqlClient
Imports System.Data.SQLite

Public Module Transactions

    'this procedure will save a table just like the Loaddata routine, except it saves changes
    '**** Will not save if there is one row in the table without a unique ID
    Sub SaveData(ByVal tbl As DataTable, ByVal dta As SQLiteDataAdapter)
        Dim commandBuilder As SQLiteCommandBuilder
        'set commands
        commandBuilder = New SQLiteCommandBuilder(dta)
        dta.InsertCommand = commandBuilder.GetInsertCommand()
        dta.DeleteCommand = commandBuilder.GetDeleteCommand()
        dta.UpdateCommand = commandBuilder.GetUpdateCommand()
        'save changes
        dta.Update(tbl)
        ' The builder, the adapter and the table are all disposed here, so a caller must not reuse
        ' tbl or dta after saving.
        commandBuilder.Dispose()
        dta.Dispose()
        tbl.Dispose()
    End Sub
    ''' <summary>
    ''' Same steps as the SQLite overload, using the SQL Server builder and adapter.
    ''' </summary>
    Sub SaveData(ByVal tbl As DataTable, ByVal dta As SqlDataAdapter)
        Dim commandBuilder As SqlCommandBuilder
        'set commands
        commandBuilder = New SqlCommandBuilder(dta)
        dta.InsertCommand = commandBuilder.GetInsertCommand()
        dta.DeleteCommand = commandBuilder.GetDeleteCommand()
        dta.UpdateCommand = commandBuilder.GetUpdateCommand()
        'save changes
        dta.Update(tbl)
        commandBuilder.Dispose()
        dta.Dispose()
        tbl.Dispose()
    End Sub
    'starts the transaction
    Function BeginTransaction() As Boolean
        Try
            OpenConnection()
            ' SQL Server wins if both connections are set. If neither is set, the function ends
            ' without a Return and yields False.
            If DB_Connection_SQL IsNot Nothing Then 'SQLServer
                Transaction_SQL = DB_Connection_SQL.BeginTransaction
                Return True
            End If
            If DB_Connection_SQLite IsNot Nothing Then 'SQLite
                Transaction_SQLite = DB_Connection_SQLite.BeginTransaction
                Return True
            End If
        Catch ex As Exception
            ' Any failure, whether in OpenConnection or in starting the transaction, is reported
            ' as False instead of being thrown.
            Return False
        End Try

    End Function

    'ends the current transaction
    Function EndTransaction() As Boolean
        ' Only one pending transaction is committed per call, SQL Server first. With none pending
        ' the function returns False.
        Try
            If Transaction_SQL IsNot Nothing Then
                Transaction_SQL.Commit()
                Transaction_SQL.Dispose()
                Transaction_SQL = Nothing
                Return True
            End If
            If Transaction_SQLite IsNot Nothing Then
                Transaction_SQLite.Commit()
                Transaction_SQLite.Dispose()
                Transaction_SQLite = Nothing
                Return True
            End If
        Catch ex As Exception
            ' A failed commit is rolled back and the field is cleared, so IsDbLocked reads False
            ' afterwards. An exception from Rollback itself is not caught here.
            If Transaction_SQL IsNot Nothing Then
                Transaction_SQL.Rollback()
                Transaction_SQL.Dispose()
                Transaction_SQL = Nothing
                Return False
            End If
            If Transaction_SQLite IsNot Nothing Then
                Transaction_SQLite.Rollback()
                Transaction_SQLite.Dispose()
                Transaction_SQLite = Nothing
                Return False
            End If

        End Try
    End Function

    Public Sub SaveByKey(ByVal tbl As String, ByVal Key As String, ByVal Val As String)
        Try
            ' The table starts empty and only carries the name; ReturnRowByKey reads just that
            ' name and fills its own copy.
            Dim t As New DataTable With {.TableName = tbl}
            Dim r As DataRow = ReturnRowByKey(t, Key)
            If r Is Nothing Then 'This means the row does not exist
                If DB_Connection_SQL IsNot Nothing Then
                    Dim dta As New SqlClient.SqlDataAdapter
                    LoadData(t, dta, -1)
                    ' Values are added by position, so the loaded table's columns must be in the
                    ' order of an ID column followed by Key and Value. The ID is given as -1.
                    t.Rows.Add(-1, Key, Val)
                    SaveData(t, dta)
                ElseIf DB_Connection_SQLite IsNot Nothing Then
                    Dim dta As New SQLiteDataAdapter
                    LoadData(t, dta, -1)
                    t.Rows.Add(-1, Key, Val)
                    SaveData(t, dta)
                End If
            Else 'Row exists so load row, save the value by the key
                If DB_Connection_SQL IsNot Nothing Then
                    ' The first column of the found row is taken as the ID. For example, a key
                    ' stored with ID 7 reloads row 7, its Value is changed, and Update issues an
                    ' UPDATE rather than an INSERT.
                    Dim ID As Integer = ReturnRowByKey(t, Key).Item(0)
                    Dim dta As New SqlClient.SqlDataAdapter
                    LoadData(t, dta, ID)
                    ' This assumes the reload returned the row at index 0. If it did not, the
                    ' error is thrown to the caller.
                    t.Rows(0).Item("Value") = Val
                    SaveData(t, dta)
                ElseIf DB_Connection_SQLite IsNot Nothing Then
                    Dim ID As Integer = ReturnRowByKey(t, Key).Item(0)
                    Dim dta As New SQLiteDataAdapter
                    LoadData(t, dta, ID)
                    t.Rows(0).Item("Value") = Val
                    SaveData(t, dta)
                End If

            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as SaveByKey with the table fixed to tblOptions.
    ''' </summary>
    Sub SaveOptions(ByVal key As String, ByVal val As String)
        Try
            Dim t As New DataTable With {.TableName = "tblOptions"}
            Dim r As DataRow = ReturnRowByKey(t, key)
            If r Is Nothing Then 'This means the row does not exist
                If DB_Connection_SQL IsNot Nothing Then
                    Dim dta As New SqlClient.SqlDataAdapter
                    LoadData(t, dta, -1)
                    t.Rows.Add(-1, key, val)
                    SaveData(t, dta)
                ElseIf DB_Connection_SQLite IsNot Nothing Then
                    Dim dta As New SQLiteDataAdapter
                    LoadData(t, dta, -1)
                    t.Rows.Add(-1, key, val)
                    SaveData(t, dta)
                End If

            Else 'Row exists so load row, save the value by the key
                If DB_Connection_SQL IsNot Nothing Then
                    Dim ID As Integer = ReturnRowByKey(t, key).Item(0)
                    Dim dta As New SqlClient.SqlDataAdapter
                    LoadData(t, dta, ID)
                    t.Rows(0).Item("Value") = val
                    SaveData(t, dta)
                ElseIf DB_Connection_SQLite IsNot Nothing Then
                    Dim ID As Integer = ReturnRowByKey(t, key).Item(0)
                    Dim dta As New SQLiteDataAdapter
                    LoadData(t, dta, ID)
                    t.Rows(0).Item("Value") = val
                    SaveData(t, dta)
                End If

            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    'returns the first row of the table whose Key column holds the key, or Nothing when there is none
    Function ReturnRowByKey(ByVal tbl As DataTable, ByVal key As String) As DataRow
        ' Rows are filled into a new table, so a returned row belongs to it and not to tbl.
        Dim t As New DataTable With {.TableName = tbl.TableName}
        If DB_Connection_SQL IsNot Nothing Then
            ' Transaction_SQL is passed because a SQL Server command on a connection with a
            ' pending transaction must be enlisted in it. When it is Nothing, the query runs
            ' without one.
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName & " Where [Key]=@Key", DB_Connection_SQL, Transaction_SQL))
            _dta.SelectCommand.Parameters.AddWithValue("@Key", key)
            _dta.Fill(t)
            _dta.Dispose()
        ElseIf DB_Connection_SQLite IsNot Nothing Then
            ' The SQLite adapter is given only the text and connection, with the key still bound
            ' as a parameter.
            Dim _dta As New SQLiteDataAdapter("Select * From " & tbl.TableName & " Where [Key]=@Key", DB_Connection_SQLite)
            _dta.SelectCommand.Parameters.AddWithValue("@Key", key)
            _dta.Fill(t)
            _dta.Dispose()
        End If
        If t.Rows.Count > 0 Then Return t.Rows(0)
        Return Nothing
    End Function

    Function GetOptions(ByVal key As String) As String
        Dim t As New DataTable With {.TableName = "tblOptions"}
        ' Single quotes in the key are doubled for the filter, so O'Brien becomes 'O''Brien'.
        t = LoadData(t, "Key='" & Replace(key, "'", "''") & "'")
        If t.Rows.Count > 0 Then
            ' If several rows match, only the first row's Value is returned.
            Return t.Rows(0).Item("Value")
        Else
            Return Nothing
        End If
    End Function

    'Check to see if the application has a transaction in progress
    Function IsDbLocked() As Boolean
        ' The fields are cleared only by EndTransaction, on both its commit and rollback paths.
        If Transaction_SQL IsNot Nothing Then Return True
        If Transaction_SQLite IsNot Nothing Then Return True
        Return False
    End Function

End Module
