Namespace VelneTec
Partial Public Class FUpload

    Friend PathBox As TextBox
    Friend WithEvents UploadButton As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        PathBox = New TextBox With {.Dock = DockStyle.Top}
        UploadButton = New Button With {.Text = "Upload", .Dock = DockStyle.Top}
        UploadProgress = New ProgressBar With {.Dock = DockStyle.Bottom}
        Controls.AddRange({UploadButton, PathBox, UploadProgress})
        Text = "Upload"
        AddHandler Closing, AddressOf HandleFormClosing
        AddHandler Load, Sub(sender, e) SetupCredentials()
    End Sub

    Private Sub UploadButton_Click(sender As Object, e As EventArgs) Handles UploadButton.Click
        FullNodePath = PathBox.Text
        UploadFile()
    End Sub
End Class
End Namespace
