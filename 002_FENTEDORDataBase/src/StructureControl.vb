Imports System.Data.SqlClient
Imports System.Data.SQLite
Public Module StructureControl

    ''' <summary>
    ''' Existence is proven by running a probe query that matches no real row: success returns True
    ''' and any exception returns False, so a table without an ID column also reads as missing.
    ''' </summary>
    Public Function IsTableExists(ByVal tbl As DataTable) As Boolean
        'Check if the table exists.

        Try
            ' The SQL Server connection wins when both are set; with neither set, no Return runs
            ' and the function yields the default False.
            If DB_Connection_SQL IsNot Nothing Then
                ' A fresh table replaces the parameter, so the caller's table is neither filled
                ' nor disposed; only its TableName is used.
                tbl = New DataTable With {.TableName = tbl.TableName}
                ' Transaction_SQL is passed so the probe can run while a transaction is open on
                ' the connection.
                Dim _dta As New SqlDataAdapter(New SqlCommand("Select * From " & tbl.TableName & " Where ID=-1", DB_Connection_SQL, Transaction_SQL))
                _dta.Fill(tbl)
                _dta.Dispose()
                tbl.Dispose()
                Return True
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    tbl = New DataTable With {.TableName = tbl.TableName}
                    Dim _dta As New SQLiteDataAdapter("Select * From " & tbl.TableName & " Where ID=-1", DB_Connection_SQLite)
                    _dta.Fill(tbl)
                    _dta.Dispose()
                    tbl.Dispose()
                    Return True
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same probe, taking the table name as text.
    ''' </summary>
    Public Function IsTableExists(ByVal tbl As String) As Boolean
        'Check if the table exists.

        Try
            If DB_Connection_SQL IsNot Nothing Then
                Dim sql = String.Format("Select * From {0} Where ID=-1", tbl)
                Dim _dta As New SqlDataAdapter(New SqlCommand(sql, DB_Connection_SQL, Transaction_SQL))
                Dim _tbl As New System.Data.DataTable
                _dta.Fill(_tbl)
                _dta.Dispose()
                _tbl.Dispose()
                Return True
            Else
                If DB_Connection_SQLite IsNot Nothing Then
                    Dim sql = String.Format("Select * From {0} Where ID=-1", tbl)
                    Dim _dta As New SQLiteDataAdapter(sql, DB_Connection_SQLite)
                    Dim _tbl As New System.Data.DataTable
                    _dta.Fill(_tbl)
                    _dta.Dispose()
                    _tbl.Dispose()
                    Return True
                End If
            End If
        Catch ex As Exception

            ' Any failure, including a broken connection, is reported as a missing table.
            Return False
        End Try
    End Function


End Module
