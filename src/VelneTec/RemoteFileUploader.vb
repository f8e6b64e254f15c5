' Declares a class whose only member is a private file path string.
Namespace VelneTec
Public Class RemoteFileUploader
    Private FilePath As String
End Class
End Namespace
