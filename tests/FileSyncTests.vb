Public Class FileSyncTests
    Private Const SharedStore As String = "/home/syncuser/SharedStore/"

    Private Shared ReadOnly DownloadJobs As New Dictionary(Of String, ParameterizedThreadStart) From {
        {"DownloadPendingFiles", AddressOf FileSyncHelper.DownloadPendingFiles},
        {"DownloadLinkedFiles", AddressOf FileSyncHelper.DownloadLinkedFiles},
        {"DownloadPendingItems", AddressOf FileSyncHelper.DownloadPendingItems},
        {"DownloadPendingEntries", AddressOf FileSyncHelper.DownloadPendingEntries}}
    Private Shared ReadOnly DownloadFlags As New Dictionary(Of String, Boolean()) From {
        {"DownloadPendingFiles", FileSyncHelper.ImportedFlags},
        {"DownloadLinkedFiles", FileSyncHelper.ExportedFlags},
        {"DownloadPendingItems", FileSyncHelper.ProcessedFlags},
        {"DownloadPendingEntries", FileSyncHelper.FailedFlags}}
    Private Shared ReadOnly UploadJobs As New Dictionary(Of String, Action(Of Object)) From {
        {"UploadStreamToSftp", AddressOf FileSyncHelper.UploadStreamToSftp},
        {"UploadLocalFile", AddressOf FileSyncHelper.UploadLocalFile},
        {"UploadArchiveFile", AddressOf FileSyncHelper.UploadArchiveFile},
        {"UploadReportFile", AddressOf FileSyncHelper.UploadReportFile}}

    Public Sub New()
        VelneTecFMain.ConnectServices()
        FileSyncHelper.IsCancelRequested = True
        FileSyncHelper.IsSilentErrors = False
        FileSyncHelper.TempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    End Sub

    Private Shared Sub Execute(sql As String, ParamArray values As Object())
        Using command As New SqlCommand(sql, FileSyncHelper.DatabaseConnection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Rows(sql As String) As List(Of Object())
        Dim result As New List(Of Object())
        Using command As New SqlCommand(sql, FileSyncHelper.DatabaseConnection), reader = command.ExecuteReader()
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                result.Add(row)
            End While
        End Using
        Return result
    End Function

    ' Each row names, by its own columns, the remote folder <folder>/<user_tree_id>/7/.
    <Theory>
    <InlineData("DownloadPendingFiles", 11, "relation_path", 7, Nothing, Nothing, Nothing)>
    <InlineData("DownloadLinkedFiles", 12, "through_users_tree_folder_name", Nothing, Nothing, "1000100110000", 7)>
    <InlineData("DownloadPendingItems", 13, "through_users_tree_folder_name", 7, Nothing, "1000100110000", Nothing)>
    <InlineData("DownloadPendingEntries", 14, "through_users_tree_folder_name", Nothing, 7, "1000100110100", Nothing)>
    Public Sub DownloadMovesRowFilesAndSetsFlagUntilCancelled(job As String, id As Integer, folderColumn As String, childId As Object, folderId As Object, logged As Object, linked As Object)
        Dim folder = job.ToLowerInvariant()
        Dim remote = SharedStore & folder & "/" & id & "/7/"
        Dim other = SharedStore & folder & "/99/7/"
        Directory.CreateDirectory(remote)
        Directory.CreateDirectory(other)
        File.WriteAllText(remote & "a.txt", job)
        File.WriteAllText(other & "b.txt", job)
        Execute("INSERT INTO users_tree (user_tree_id, " & folderColumn & ", folder_has_folder_child_desktop_id, through_users_tree_folder_id, through_users_tree_is_logged, linked_to_current_id, deleted) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0)", id, folder, childId, folderId, logged, linked)

        FileSyncHelper.IsSilentErrors = True
        Dim worker As New Thread(DownloadJobs(job))
        worker.Start(folder)
        SpinWait.SpinUntil(Function() DownloadFlags(job)(id) OrElse Not worker.IsAlive)
        Dim loopedOn = worker.IsAlive
        FileSyncHelper.IsCancelRequested = False
        worker.Join()

        Assert.True(DownloadFlags(job)(id))
        Assert.True(loopedOn)
        Assert.Equal(job, File.ReadAllText(FileSyncHelper.TempDirectory & "0/0/a.txt"))
        Assert.False(File.Exists(remote & "a.txt"))
        Assert.True(File.Exists(other & "b.txt"))
    End Sub

    <Fact>
    Public Sub DatabaseFailureStopsLoopsAndShowsMessageUnlessSilent()
        Execute("ALTER TABLE users_tree RENAME TO users_tree_away")
        Try
            FileSyncHelper.IsSilentErrors = True
            Assert.Empty(Dismissing(Sub() FileSyncHelper.DownloadPendingFiles("any")))
            Assert.False(FileSyncHelper.IsCancelRequested)
            FileSyncHelper.IsSilentErrors = False
            FileSyncHelper.IsCancelRequested = True
            Assert.Single(Dismissing(Sub() FileSyncHelper.DownloadPendingEntries("any")))
            Assert.False(FileSyncHelper.IsCancelRequested)
        Finally
            Execute("ALTER TABLE users_tree_away RENAME TO users_tree")
        End Try
    End Sub

    <Theory>
    <InlineData("UploadStreamToSftp", "remote.bin", 1)>
    <InlineData("UploadLocalFile", "local.bin", 2)>
    <InlineData("UploadArchiveFile", "archive.bin", 3)>
    <InlineData("UploadReportFile", "report.bin", 4)>
    Public Sub UploadPutsBytesAndMarksTargetTable(job As String, name As String, index As Integer)
        FileSyncHelper.RemoteFileNames(1) = "remote.bin"
        FileSyncHelper.LocalFileNames(2) = "local.bin"
        FileSyncHelper.ArchiveFileNames(3) = "archive.bin"
        FileSyncHelper.ReportFileNames(4) = "report.bin"
        FileSyncHelper.RemoteFileIndex = 1
        FileSyncHelper.LocalFileIndex = 2
        FileSyncHelper.ArchiveFileIndex = 3
        FileSyncHelper.ReportFileIndex = 4
        FileSyncHelper.BatchId = 42
        FileSyncHelper.TargetFolder = "upload_" & index
        Directory.CreateDirectory(SharedStore & FileSyncHelper.TargetFolder)
        Execute("CREATE TABLE " & FileSyncHelper.TargetFolder & " (modification_flag NVARCHAR(20), currently_syncing_files INT)")
        Execute("INSERT INTO " & FileSyncHelper.TargetFolder & " (modification_flag) VALUES (@p0)", "0")
        Dim bytes As Byte() = {1, 2, 3, 0, 255}

        UploadJobs(job)(New MemoryStream(bytes))

        Assert.Equal(bytes, File.ReadAllBytes(SharedStore & FileSyncHelper.TargetFolder & "/" & name))
        Dim row = Assert.Single(Rows("SELECT modification_flag, currently_syncing_files FROM " & FileSyncHelper.TargetFolder))
        Assert.Equal("42", row(0))
        Assert.Equal(index, Convert.ToInt32(row(1)))
    End Sub

    <Fact>
    Public Sub InsertFileRecordSetsBondIdOfNamedRow()
        Execute("CREATE TABLE bonded (users_tree_id INT, bond_id BIGINT)")
        Execute("INSERT INTO bonded (users_tree_id) VALUES (@p0)", 5)
        Execute("INSERT INTO bonded (users_tree_id) VALUES (@p0)", 6)
        FileSyncHelper.InsertFileRecord("bonded", 5, 77)
        Assert.Equal({"5:77", "6:"}, Rows("SELECT users_tree_id, bond_id FROM bonded ORDER BY users_tree_id").Select(Function(r) r(0) & ":" & r(1).ToString()))
    End Sub

    <Fact>
    Public Sub ExecuteInsertCommandWritesFileRowOnlyWhileRunningAndStopsOnFailure()
        Execute("CREATE TABLE stored_files (file_name NVARCHAR(200), date1 INT, date2 INT, date3 INT, date4 INT, file_data IMAGE, bond_id BIGINT)")
        Dim bytes = Enumerable.Range(0, 9000).Select(Function(i) CByte(i Mod 251)).ToArray()
        FileSyncHelper.ExecuteInsertCommand("stored_files", "a.bin", 1, 2, 3, 4, bytes, 9L)
        Dim row = Assert.Single(Rows("SELECT file_name, date1, date2, date3, date4, file_data, bond_id FROM stored_files"))
        Assert.Equal({"a.bin", "1", "2", "3", "4"}, row.Take(5).Select(Function(v) v.ToString()))
        Assert.Equal(bytes, row(5))
        Assert.Equal(9L, row(6))

        Assert.Single(Dismissing(Sub() FileSyncHelper.ExecuteInsertCommand("missing_table", "b.bin", 1, 2, 3, 4, bytes, 9L)))
        Assert.False(FileSyncHelper.IsCancelRequested)
        FileSyncHelper.ExecuteInsertCommand("stored_files", "c.bin", 1, 2, 3, 4, bytes, 9L)
        Assert.Single(Rows("SELECT file_name FROM stored_files"))
    End Sub

    <Fact>
    Public Sub ExecuteUpdateCommandWritesTwoDates()
        Execute("CREATE TABLE dated (date1 INT, date2 INT)")
        FileSyncHelper.ExecuteUpdateCommand("dated", 20260101, 20261216)
        Assert.Equal({20260101L, 20261216L}, Assert.Single(Rows("SELECT date1, date2 FROM dated")))
    End Sub

    <Fact>
    Public Sub ExecuteCommandTextEmptiesTable()
        Execute("CREATE TABLE emptied (n INT)")
        Execute("INSERT INTO emptied (n) VALUES (@p0)", 1)
        Execute("INSERT INTO emptied (n) VALUES (@p0)", 2)
        FileSyncHelper.ExecuteCommandText("emptied")
        Assert.Empty(Rows("SELECT n FROM emptied"))
    End Sub

    <Fact>
    Public Sub ReadFileBytesGivesBytesOrNothingWithMessage()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, {7, 0, 9})
        Assert.Equal(New Byte() {7, 0, 9}, FileSyncHelper.ReadFileBytes(file))
        Dim result As Byte() = {1}
        Assert.Single(Dismissing(Sub() result = FileSyncHelper.ReadFileBytes(file & ".missing")))
        Assert.Null(result)
    End Sub
End Class
