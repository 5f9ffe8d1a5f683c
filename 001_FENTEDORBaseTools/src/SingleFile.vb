' Stores one path with a change type and an optional earlier path, and checks the disk on each
' read of Type to report whether the path is a file, a directory or unreachable.
Imports System.IO

<Serializable()> Public Class SingleFile
  Private _FilePath As String
  Private _OldPath As String = ""
  Private _Change As Enumerations.ChangeTypes = Enumerations.ChangeTypes.None
  Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Chains to the parameterless constructor, then sets all three fields; the old path defaults to
  ''' an empty string.
  ''' </summary>
  Sub New(_File As String, _ChangeType As Enumerations.ChangeTypes, Optional _Old As String = "")
    Me.New
    _FilePath = _File
    _OldPath = _Old
    _Change = _ChangeType
  End Sub
  Public Property FilePath() As String
    Get
      Return _FilePath
    End Get
    Set(value As String)
      _FilePath = value
    End Set
  End Property
  Public ReadOnly Property Type() As Enumerations.PathType
    Get
      ' VB string equality treats Nothing as "", so an unset path also returns NoteFound without
      ' touching the disk.
      If _FilePath = "" Then Return Enumerations.PathType.NoteFound
      Try
        If File.GetAttributes(_FilePath).HasFlag(FileAttributes.Directory) Then
          Return Enumerations.PathType.Directory
        Else
          Return Enumerations.PathType.File
        End If
      Catch ex As Exception
        ' Any failure from GetAttributes, such as a missing path, bad characters or denied access,
        ' is reported as NoteFound instead of thrown.
        Return Enumerations.PathType.NoteFound
      End Try
    End Get
  End Property
  Public Property OldPath As String
    Get
      Return _OldPath
    End Get
    Set(value As String)
      _OldPath = value
    End Set
  End Property
  Public Property Change As Enumerations.ChangeTypes
    Get
      Return _Change
    End Get
    Set(value As Enumerations.ChangeTypes)
      _Change = value
    End Set
  End Property
End Class
