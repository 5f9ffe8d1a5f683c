''' <summary>
''' A list view row bound to a file system path, with an optional thumbnail image. Its caption is
''' the last backslash-separated part of the path. Each check queries the file system again on every
''' call, and any exception becomes false, 0 or an empty string.
''' </summary>
Public Class ListViewItemOld
    Inherits System.Windows.Forms.ListViewItem

    Private _Thumbnail As Image = Nothing
    Private _Path As String = ""

    ''' <summary>
    ''' Path stays empty here, so GetAttributes throws and the checks below return their fallback
    ''' values.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(path As String)
        MyBase.New()
        _Path = path
        ' For example, "C:\Photos\cat.jpg " gives "cat.jpg"; a path ending in a backslash gives an
        ' empty caption.
        Text = path.Split("\"c).Last.Trim()
    End Sub

    Public Property Thumbnail As Image
        Get
            Return _Thumbnail
        End Get
        Set(value As Image)
            _Thumbnail = value
        End Set
    End Property

    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property

    Public Function IsValid() As Boolean
        Try
            ' This succeeds for directories as well as files, so an existing folder also counts as
            ' valid.
            IO.File.GetAttributes(_Path)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FileSize() As Integer
        Try
            Dim fi As New System.IO.FileInfo(Path)
            ' Files over Integer.MaxValue bytes make CInt overflow, and directory paths make
            ' Length throw; both return 0.
            Return CInt(fi.Length)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function IsDirectory() As Boolean
        Try
            Dim attr As IO.FileAttributes = IO.File.GetAttributes(_Path)
            Return attr.HasFlag(IO.FileAttributes.Directory)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Extension() As String
        Try
            Dim attr As IO.FileAttributes = IO.File.GetAttributes(_Path)
            Dim isDir As Boolean = attr.HasFlag(IO.FileAttributes.Directory)
            If isDir Then Return ""
            ' The extension keeps its leading dot, such as ".jpg", and is empty when the name has
            ' none.
            Return IO.Path.GetExtension(_Path)
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
