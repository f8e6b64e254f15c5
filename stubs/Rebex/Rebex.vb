' Stand-in for the paid Rebex SFTP library, which is not served here: only the members that the
' program calls, handing on to SSH.NET.
Namespace Rebex
Public Class Licensing
    Public Shared Property Key As String
End Class
End Namespace

Namespace Rebex.IO
Public Enum TraversalMode
    MatchFilesShallow
End Enum

Public Enum TransferMethod
    Move
End Enum

Public Enum ActionOnExistingFiles
    SkipAll
End Enum
End Namespace

Namespace Rebex.Net
Public Class Ssh
End Class

Public Class SshTunnel
End Class

Public Class Sftp
    Private Host As String
    Private Port As Integer
    Private Client As Renci.SshNet.SftpClient

    ' SSH.NET opens the connection and signs in at once, so Login does both.
    Public Sub Connect(host As String, port As Integer)
        Me.Host = host
        Me.Port = port
    End Sub

    Public Sub Login(user As String, password As String)
        Client = New Renci.SshNet.SftpClient(Host, Port, user, password)
        Client.Connect()
    End Sub

    ''' <summary>
    ''' Fetches the files (not folders) of one remote folder that match the last segment of
    ''' remotePath, skipping those whose local copy exists, and deletes each fetched remote file (Move).
    ''' </summary>
    Public Sub Download(remotePath As String, localPath As String, traversal As Rebex.IO.TraversalMode, method As Rebex.IO.TransferMethod, existing As Rebex.IO.ActionOnExistingFiles)
        Dim folder As String = remotePath.Substring(0, remotePath.LastIndexOf("/"c))
        Dim mask As String = remotePath.Substring(folder.Length + 1)
        Dim entries = Client.ListDirectory(folder)
        Directory.CreateDirectory(localPath)
        For Each entry In entries
            Dim localFile As String = Path.Combine(localPath, entry.Name)
            If entry.IsRegularFile AndAlso entry.Name Like mask AndAlso Not File.Exists(localFile) Then
                Using output = File.Create(localFile)
                    Client.DownloadFile(entry.FullName, output)
                End Using
                Client.DeleteFile(entry.FullName)
            End If
        Next
    End Sub

    Public Sub PutFile(source As Stream, remotePath As String)
        Client.UploadFile(source, remotePath)
    End Sub
End Class
End Namespace
