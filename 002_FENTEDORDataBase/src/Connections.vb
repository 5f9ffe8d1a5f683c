Imports System.Data.SqlClient
Imports System.Data.SQLite


Public Module Connections
    Public DB_Connection_SQLite As SQLiteConnection
    Public DB_Connection_SQL As SqlConnection
    Friend Transaction_SQLite As SQLiteTransaction
    Friend Transaction_SQL As SqlTransaction

    Public Sub SetDatabasePath(ByVal Path As String)
        'Check if the path is a server connection or file path
        If Path.ToLower.StartsWith("server") Then
            'Server connection
            DB_Connection_SQL = New SqlConnection(Path)
        Else
            'File path
            DB_Connection_SQL = Nothing
            If Not FileIO.FileSystem.FileExists(Path) Then SQLiteConnection.CreateFile(Path)
            DB_Connection_SQLite = New SQLiteConnection("Data Source=" & Path & ";Version=3")
        End If
    End Sub


    Public Sub OpenConnection()
        'Open the connection if it is not open
        Try
            'Open the SQL or SQLite connection
            If DB_Connection_SQL IsNot Nothing Then
                If DB_Connection_SQL.State <> ConnectionState.Open Then DB_Connection_SQL.Open()
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    If DB_Connection_SQLite.State <> ConnectionState.Open Then DB_Connection_SQLite.Open()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub CloseConnection()
        'close connection
        Try
            'Close the SQL or SQLite connection
            If DB_Connection_SQL IsNot Nothing Then
                If DB_Connection_SQL.State = ConnectionState.Open Then DB_Connection_SQL.Close()
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    If DB_Connection_SQLite.State = ConnectionState.Open Then DB_Connection_SQLite.Close()
                End If
            End If
        Catch ex As Exception


        End Try
    End Sub

    Public Function ExecuteCommand(cmd As String) As String
        'Execute any major command like create new table, ...
        Try
            'Execute the command
            If DB_Connection_SQL IsNot Nothing Then
                Dim _cmd As New SqlCommand(cmd, DB_Connection_SQL, Transaction_SQL)
                OpenConnection()
                _cmd.ExecuteNonQuery()
                _cmd.Dispose()
                Return ""
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    Dim _cmd As New SQLiteCommand(cmd, DB_Connection_SQLite)
                    OpenConnection()
                    _cmd.ExecuteNonQuery()
                    _cmd.Dispose()
                    Return ""
                End If
            End If
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Function DeleteTableRecords(tbl As String) As String
        'delete records from table
        Try
            'Delete records from the specified table name
            If DB_Connection_SQL IsNot Nothing Then
                Dim _cmd As New SqlCommand("Delete From " & tbl, DB_Connection_SQL, Transaction_SQL)
                OpenConnection()
                _cmd.ExecuteNonQuery()
                _cmd.Dispose()
                Return ""
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    Dim _cmd As New SQLiteCommand("Delete From " & tbl, DB_Connection_SQLite)
                    OpenConnection()
                    _cmd.ExecuteNonQuery()
                    _cmd.Dispose()
                    Return ""
                End If
            End If
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    Public Function DeleteTableRecords(tbl As DataTable) As Boolean
        'delete records from table
        Try
            'Delete records from the specified table name
            If DB_Connection_SQL IsNot Nothing Then
                Dim _cmd As New SqlCommand("Delete From " & tbl.TableName, DB_Connection_SQL, Transaction_SQL)
                OpenConnection()
                _cmd.ExecuteNonQuery()
                _cmd.Dispose()
                Return True
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    Dim _cmd As New SQLiteCommand("Delete From " & tbl.TableName, DB_Connection_SQLite)
                    OpenConnection()
                    _cmd.ExecuteNonQuery()
                    _cmd.Dispose()
                    Return True
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function LoadData(ByVal tbl As DataTable) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            tbl = New DataTable With {.TableName = tbl.TableName}
            'Load data from the SQL table name
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(tbl)
            _dta.Dispose()
            Return tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                tbl = New DataTable With {.TableName = tbl.TableName}
                'Load data from the SQLite table name
                Dim _dta As New SQLiteDataAdapter("Select * From " & tbl.TableName, DB_Connection_SQLite)
                _dta.Fill(tbl)
                _dta.Dispose()
                Return tbl
            End If
        End If
    End Function

    Public Function LoadData(ByVal tblName As String) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then

            Dim tbl As New DataTable With {.TableName = tblName}
            'Load data from the SQL table name
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(tbl)
            _dta.Dispose()
            Return tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                Dim tbl As New DataTable With {.TableName = tblName}
                'Load data from the SQLite table name
                Dim _dta As New SQLiteDataAdapter("Select * From " & tbl.TableName, DB_Connection_SQLite)
                _dta.Fill(tbl)
                _dta.Dispose()
                Return tbl
            End If
        End If
    End Function
    Public Function LoadData(ByVal tbl As DataTable, ByVal query As String) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            tbl = New DataTable With {.TableName = tbl.TableName}
            'Load data from the SQL table name
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName & " Where " & query, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(tbl)
            _dta.Dispose()
            Return tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                tbl = New DataTable With {.TableName = tbl.TableName}
                'Load data from the SQLite table name
                Dim _dta As New SQLiteDataAdapter("Select * From " & tbl.TableName & " Where " & query, DB_Connection_SQLite)
                _dta.Fill(tbl)
                _dta.Dispose()
                Return tbl
            End If
        End If
    End Function
    Public Function LoadData(ByVal tbl As String, ByVal query As String) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            Dim _tbl As New DataTable With {.TableName = tbl}
            'Load data from the SQL table name
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl & " Where " & query, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(_tbl)
            _dta.Dispose()
            Return _tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                Dim _tbl As New DataTable With {.TableName = tbl}
                'Load data from the SQLite table name
                Dim _dta As New SQLiteDataAdapter("Select * From " & tbl & " Where " & query, DB_Connection_SQLite)
                _dta.Fill(_tbl)
                _dta.Dispose()
                Return _tbl
            End If
        End If
    End Function


    Public Function LoadData(ByVal tbl As DataTable, ByVal query As String, ByVal columns As String) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            tbl = New DataTable With {.TableName = tbl.TableName}
            'Load data from the SQL table name where the specified columns and query conditions are met
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select " & columns & " From " & tbl.TableName & " Where " & query, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(tbl)
            _dta.Dispose()
            Return tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                tbl = New DataTable With {.TableName = tbl.TableName}
                'Load data from the SQLite table name where the specified columns and query conditions are met
                Dim _dta As New SQLiteDataAdapter("Select " & columns & " From " & tbl.TableName & " Where " & query, DB_Connection_SQLite)
                _dta.Fill(tbl)
                _dta.Dispose()
                Return tbl
            End If
        End If
    End Function


    Public Function LoadData(ByVal tbl As DataTable, ByVal query As String, ByVal columns As String, ByVal sortorder As String) As DataTable
        'Load data from the table
        'Check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            tbl = New DataTable With {.TableName = tbl.TableName}
            Dim _dta As New SqlDataAdapter(New SqlCommand("Select " & columns & " From " & tbl.TableName & " Where " & query & " Order By " & sortorder, DB_Connection_SQL, Transaction_SQL))
            _dta.Fill(tbl)
            _dta.Dispose()
            Return tbl
        Else
            'Check if the connection is SQLite
            If DB_Connection_SQLite IsNot Nothing Then
                tbl = New DataTable With {.TableName = tbl.TableName}
                'Load data from the SQLite table name where the specified columns and query conditions are met and sort them in the order specified by the sortorder variable
                Dim _dta As New SQLiteDataAdapter("Select " & columns & " From " & tbl.TableName & " Where " & query & " Order By " & sortorder, DB_Connection_SQLite)
                _dta.Fill(tbl)
                _dta.Dispose()
                Return tbl
            End If
        End If
    End Function


    'Load data from the table
    Public Function LoadData(ByVal tbl As DataTable, Optional ByVal query As String = "", Optional ByVal columns As String = "*", Optional ByVal SortOrder As String = "", Optional ByVal limit As String = "") As DataTable
        tbl = New DataTable With {.TableName = tbl.TableName}
        'check if the connection is SQL
        If DB_Connection_SQL IsNot Nothing Then
            'SQL connection is open, execute the SQL command and create a data adapter to fill the table with the result set
            Dim _DataAdapter As New SqlDataAdapter(New SqlCommand("Select " & IIf(limit <> "", " TOP " & limit & " ", "") & columns & " From " & tbl.TableName & IIf(query <> "", " Where " & query, "") & IIf(SortOrder <> "", " Order By " & SortOrder, ""), DB_Connection_SQL, Transaction_SQL))
            'fill the table with the result set
            _DataAdapter.Fill(tbl)
            _DataAdapter.Dispose()
            Return tbl
        ElseIf DB_Connection_SQLite IsNot Nothing Then
            'SQLite connection is open, execute the SQLite command and create a data adapter to fill the table with the result set
            Dim _DataAdapter As New SQLiteDataAdapter("Select " & columns & " From " & tbl.TableName & IIf(query <> "", " Where " & query, "") & IIf(SortOrder <> "", " Order By " & SortOrder, "") & IIf(limit <> "", " Limit " & limit, ""), DB_Connection_SQLite)
            'fill the table with the result set
            _DataAdapter.Fill(tbl)
            _DataAdapter.Dispose()
            Return tbl
        End If
    End Function


    'Load data from the table
    Public Function LoadData(ByVal tbl As String, Optional ByVal query As String = "", Optional ByVal columns As String = "*", Optional ByVal SortOrder As String = "", Optional ByVal limit As String = "") As DataTable
        Dim dt As New DataTable With {.TableName = tbl}
        'check if the SQL connection is open
        If DB_Connection_SQL IsNot Nothing Then
            'initialize SqlDataAdapter to fill the DataTable with data from the SQL database
            Dim _DataAdapter As New SqlDataAdapter(New SqlCommand("Select " & IIf(limit <> "", " TOP " & limit & " ", "") & columns & " From " & tbl & IIf(query <> "", " Where " & query, "") & IIf(SortOrder <> "", " Order By " & SortOrder, ""), DB_Connection_SQL, Transaction_SQL))
            'fill the DataTable with data
            _DataAdapter.Fill(dt)
            _DataAdapter.Dispose()
        ElseIf DB_Connection_SQLite IsNot Nothing Then
            'initialize SQLiteDataAdapter to fill the DataTable with data from the SQLite database
            Dim _DataAdapter As New SQLiteDataAdapter("Select " & columns & " From " & tbl & IIf(query <> "", " Where " & query, "") & IIf(SortOrder <> "", " Order By " & SortOrder, "") & IIf(limit <> "", " Limit " & limit, ""), DB_Connection_SQLite)
            'fill the DataTable with data
            _DataAdapter.Fill(dt)
            _DataAdapter.Dispose()
        End If
        'return the filled DataTable
        Return dt
    End Function

    Public Sub LoadData(ByRef tbl As DataTable, ByRef dta As SQLiteDataAdapter, ByVal ID As Integer)
        tbl = New DataTable With {.TableName = tbl.TableName}
        dta = New SQLiteDataAdapter("Select * From " & tbl.TableName & " Where ID=" & ID, DB_Connection_SQLite)
        dta.Fill(tbl)
    End Sub

    Public Sub LoadData(ByRef tbl As DataTable, ByRef dta As SqlDataAdapter, ByVal ID As Integer)
        tbl = New DataTable With {.TableName = tbl.TableName}
        dta = New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName & " Where ID=" & ID, DB_Connection_SQL, Transaction_SQL))
        dta.Fill(tbl)
    End Sub
End Module
