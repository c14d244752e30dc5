' Wraps one file path to expose its name, extension, size text and timestamps. The name, extension
' and date properties read a FileInfo captured once by the path constructor, so they need that
' constructor. FileSize instead rereads the length from the current path each time it is read.
Imports System.IO


Public Class FileInformation

    Private file_path As String
    Private fi As FileInfo

    Public ReadOnly Property FileName As String
        Get
            Return fi.Name
        End Get
    End Property
    Public ReadOnly Property Extension As String
        Get
            Return fi.Extension
        End Get
    End Property
    Public Property path As String
        Get
            Return file_path
        End Get
        Set(ByVal value As String)
            file_path = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(path As String)
        fi = FileIO.FileSystem.GetFileInfo(path)
        Me.file_path = path
    End Sub

    Dim grootheden As String() = New String() {"B", "KB", "MB", "GB", "TB"}

    Public ReadOnly Property FileSize As String
        Get
            Dim length As Double = FileLen(file_path)
            Dim grootheid As Integer = 0
            ' Steps up one unit per division by 1000 while the whole part has three or more
            ' digits: 1,500,000 bytes gives 1500 KB, then 1.5 MB. Even 100 bytes become 0.1 KB.
            While Math.Floor(length).ToString().Length >= 3 And grootheid < grootheden.Count()
                grootheid += 1
                length /= 1000
            End While
            Return Math.Round(length, 2).ToString() + " " + grootheden(grootheid)
        End Get
    End Property
    Public ReadOnly Property LastModified As DateTime
        Get
            Return fi.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property Lastaccessed As DateTime
        Get
            Return fi.LastAccessTime
        End Get
    End Property

    Public ReadOnly Property CreationDate As DateTime
        Get
            Return fi.CreationTime
        End Get
    End Property


End Class
