' Holds a project's name, folder path, and thumbnail as both a file path and an ImageSource.
Imports System.Windows.Media

Public Class ProjectInfo
    Property ProjectName As String
    Property ProjectFolderPath As String
    Property ThumbnailPath As String
    Property Thumbnail As ImageSource

End Class
