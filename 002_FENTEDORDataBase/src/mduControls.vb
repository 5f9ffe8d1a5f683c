Imports System.Data.SqlClient
Imports System.Data.SQLite

Public Module mduControls

    ' Function to check for duplicate values in a table
    Public Function CheckForDuplicateValue(ByVal tbl As String, ByVal column As String, ByVal value As String) As Boolean

        ' Load data from the table
        Dim _tbl As DataTable = LoadData(tbl, column & " LIKE '" & Replace(Replace(Replace(Replace(value, "'", "''"), "\", "\\"), "%", "\%"), "_", "\_") & "' ESCAPE '\'")

        ' Check if the duplicated data was found
        If _tbl.Rows.Count > 0 Then
            ' Duplicated data found, return true
            _tbl.Dispose()
            Return True
        Else
            ' Duplicated data not found, return false
            _tbl.Dispose()
            Return False
        End If

    End Function

    ' Function to check for duplicate values in a table
    Public Function CheckForDuplicateValue(ByVal tbl As String, ByVal column As String, ByVal value As Integer) As Boolean

        ' Load data from the table
        Dim _tbl As DataTable = LoadData(tbl, column & " = " & CStr(value))

        ' Check if the duplicated data was found
        If _tbl.Rows.Count > 0 Then
            ' Duplicated data found, return true
            _tbl.Dispose()
            Return True
        Else
            ' Duplicated data not found, return false
            _tbl.Dispose()
            Return False
        End If

    End Function

    ' Function to check for duplicate values in a table
    Public Function CheckForDuplicateValue(ByVal tbl As String, ByVal column As String, ByVal value As Double) As Boolean

        ' Load data from the table
        Dim _tbl As DataTable = LoadData(tbl, column & " = " & value.ToString(Globalization.CultureInfo.InvariantCulture))

        ' Check if the duplicated data was found
        If _tbl.Rows.Count > 0 Then
            ' Duplicated data found, return true
            _tbl.Dispose()
            Return True
        Else
            ' Duplicated data not found, return false
            _tbl.Dispose()
            Return False
        End If

    End Function


End Module
