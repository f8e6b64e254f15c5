Namespace VelneTec
''' <summary>
''' The main window. When it loads, the program is connected once per run; its button opens the
''' upload window, and closing it ends the program.
''' </summary>
Public Class VelneTecFMain
    Inherits Form

    Friend WithEvents OpenUploadButton As New Button With {.Text = "Upload a file", .Dock = DockStyle.Fill}

    Public Sub New()
        Text = Application.ProductName
        Controls.Add(OpenUploadButton)
    End Sub

    ''' <summary>
    ''' Opens DatabaseConnection and connects and logs in SftpClient from App.config, unless this
    ''' run already did.
    ''' </summary>
    Friend Shared Sub ConnectServices()
        If FileSync.FileSyncHelper.IsSftpConnected Then Exit Sub
        FileSync.FileSyncHelper.DatabaseConnection.ConnectionString = ConfigurationManager.ConnectionStrings("FileSync").ConnectionString
        FileSync.FileSyncHelper.DatabaseConnection.Open()
        FileSync.FileSyncHelper.SftpClient.Connect(ConfigurationManager.AppSettings("SftpHost"), CInt(ConfigurationManager.AppSettings("SftpPort")))
        FileSync.FileSyncHelper.SftpClient.Login(ConfigurationManager.AppSettings("SftpUser"), ConfigurationManager.AppSettings("SftpPassword"))
        FileSync.FileSyncHelper.IsSftpConnected = True
    End Sub

    Private Sub VelneTecFMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        ConnectServices()
    End Sub

    Private Sub OpenUploadButton_Click(sender As Object, e As EventArgs) Handles OpenUploadButton.Click
        Dim upload As New FUpload()
        upload.Show()
        Hide()
    End Sub

    Private Sub VelneTecFMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Application.Exit()
    End Sub
End Class
End Namespace
