Public Class WindowTests
    <Fact>
    Public Sub StartShowsMainWindowAndRefusesWhileMutexHeld()
        Assert.IsType(Of VelneTecFMain)(Assert.Single(Dismissing(AddressOf FileSyncHelper.RunApplication)))
        Using held As New Mutex(True, Application.ProductName)
            Assert.Same(GetType(MessageBox), Assert.Single(Dismissing(AddressOf FileSyncHelper.RunApplication)).GetType().DeclaringType)
        End Using
    End Sub

    <Fact>
    Public Sub UploadRefusesEmptyPathAndFilesOver10MB()
        Dim upload As New FUpload()
        upload.Show()
        Assert.Single(Dismissing(AddressOf upload.UploadButton.PerformClick))
        Dim file = Path.GetTempFileName()
        upload.PathBox.Text = file
        Using stream As New FileStream(file, FileMode.Open)
            stream.SetLength(10485761)
        End Using
        Assert.Single(Dismissing(AddressOf upload.UploadButton.PerformClick))
        Using stream As New FileStream(file, FileMode.Open)
            stream.SetLength(10485760)
        End Using
        ' Past the size check the transfer stops at the hidden URL, as expected here.
        Assert.Throws(Of UriFormatException)(AddressOf upload.UploadButton.PerformClick)
        upload.Dispose()
    End Sub

    <Fact>
    Public Sub ClosingUploadShowsMainWindowUnlessFROpen()
        Dim mainWindows = Function() Application.OpenForms.OfType(Of VelneTecFMain)().Where(Function(f) f.Visible).ToList()
        FileSyncHelper.IsVerbose = True
        Dim upload As New FUpload()
        upload.Show()
        upload.Close()
        Assert.False(FileSyncHelper.IsVerbose)
        Dim shown = Assert.Single(mainWindows())
        shown.Dispose()
        Dim other As New VelneTecFR()
        other.Show()
        upload = New FUpload()
        upload.Show()
        upload.Close()
        Assert.Empty(mainWindows())
        other.Dispose()
    End Sub
End Class
