Imports System.Data.SqlClient
Imports System.Threading
Imports System.IO
Imports Rebex.IO
Imports Rebex.Net

Namespace FileSync
''' <summary>
''' Holds the shared state and routines for syncing files between a SQL Server database and an SFTP
''' share, kept as module-level fields that every routine reads and writes. RunApplication allows a
''' single instance and starts the UI message loop. The four Download routines take a folder path as
''' Object, matching a ParameterizedThreadStart, and repeatedly look up a users_tree row for that
''' folder. When the ids found are positive, they move the remote files into the temp directory and
''' mark the row id in a flag array. The Upload routines push a MemoryStream to the share under
''' TargetFolder, then write BatchId and the name index into the table of that same name.
''' IsCancelRequested ties them together: it starts True, keeps the download loops and the insert
''' routines going, and any caught failure sets it False.
''' </summary>
Module FileSyncHelper
    Public LocalBasePath As String = ""
    Public RemoteBasePath As String = ""
    Public ArchiveFolder As String = ""
    Public TargetFolder As String = ""
    ''' <summary>
    ''' Base of every download destination; the downloads append FileSize twice, so with FileSize at
    ''' 0 files land in TempDirectory &amp; "0/0".
    ''' </summary>
    Public TempDirectory As String = Path.GetTempPath()
    Public StatusMessage As String = ""
    Public ErrorText As String = ""
    Public LastMessage As String = ""
    Public OutputText As String = ""
    Public RetryMultiplier As Double = 1.0
    Public IsRunning As Boolean = True
    Public ReadCount As Integer
    Public WriteCount As Integer
    Public IsEnabled As Boolean = False
    Public IsVerbose As Boolean = False
    Public IsCompleted As Boolean = False
    ''' <summary>
    ''' Starts True and works as a run gate, not a cancel request: the download loops spin while it
    ''' is True, and the insert routines do nothing while it is False; every Catch in this module
    ''' that clears it halts both.
    ''' </summary>
    Public IsCancelRequested As Boolean = True
    Public ProcessedTotal As Integer
    Public MaxRetries As Integer
    Public FailureCount As Integer
    Public BatchSize As Integer
    Public ScanIntervalTicks As Long = 1
    Public ChunkSize As Long = 1
    Public DatabaseConnection As New SqlConnection
    Public IsSftpConnected As Boolean = False
    Public SftpClient As New Sftp
    ''' <summary>
    ''' Neither host field is read by the routines here; every transfer builds its remote path from
    ''' its own literal.
    ''' </summary>
    Public ServerHost As String = "/home/syncuser/SharedStore/"
    Public BackupHost As String = "/home/syncuser/SharedStore/"
    Public IsDebugMode As Boolean = False
    Public IsSilent As Boolean = False
    Public IsLocked As Boolean = False
    Public IsReadOnly As Boolean = False
    Public MinimumBytes As Long = 1
    Public BatchId As Long = 1
    Public ByteCount As Long = 0
    Public StartOffset As Long = 0
    Public ElapsedTicks As Long = 0
    ''' <summary>
    ''' Stays 0 unless set elsewhere, and is used only to build the local download folder and file
    ''' name.
    ''' </summary>
    Public FileSize As Long = 0
    Public QueryFilter As String = ""
    Public ExportDirectory As String = ""
    Public SshClient As Ssh
    Public SshTunnelClient As SshTunnel
    ''' <summary>
    ''' Each flag array has 1,000,000 slots (0 to 999999), indexed by user_tree_id; a larger id
    ''' throws IndexOutOfRangeException inside the download loop, which its Catch turns into a stop.
    ''' </summary>
    Public ImportedFlags(999999) As Boolean
    Public ExportedFlags(999999) As Boolean
    Public ProcessedFlags(999999) As Boolean
    Public FailedFlags(999999) As Boolean
    ''' <summary>
    ''' Thirty-slot name tables; each upload picks its remote file name with the matching *FileIndex
    ''' field, so an index outside 0 to 29 throws before any transfer.
    ''' </summary>
    Public RemoteFileNames(29) As String
    Public LocalFileNames(29) As String
    Public ArchiveFileNames(29) As String
    Public ReportFileNames(29) As String
    Public RemoteFileIndex As Integer = 0
    Public LocalFileIndex As Integer = 0
    Public ArchiveFileIndex As Integer = 0
    Public ReportFileIndex As Integer = 0
    Public IsSilentErrors As Boolean = False
    ''' <summary>
    ''' Two-dimensional table of 1,000,000 rows by 30 columns, matching the sizes of the flag and
    ''' name arrays.
    ''' </summary>
    Public FileTable(999999, 29) As String

    ''' <summary>
    ''' Win32 call that stops Windows from bitmap-scaling the windows on high-DPI screens; it exists
    ''' only from Windows Vista (major version 6) on, hence the version check below.
    ''' </summary>
    Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    Public Sub RunApplication()

        Dim createdNew As Boolean = False
        ' The mutex is named after the product, so createdNew is True only in the first process
        ' that creates it; any later launch takes the Else branch and exits after the message.
        Dim appMutex As Threading.Mutex = New Threading.Mutex(True, Application.ProductName, createdNew)
        If createdNew Then
            If Environment.OSVersion.Version.Major >= 6 Then
                SetProcessDPIAware()
            End If
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Dim mainForm As VelneTec.VelneTecFMain
            mainForm = New VelneTec.VelneTecFMain()
            mainForm.Show()
            ' Run without a form keeps the message loop alive after the main form closes, until
            ' Application.Exit or ExitThread is called; the mutex is released and the license key
            ' assigned only after that.
            Application.Run()
            appMutex.ReleaseMutex()
            Rebex.Licensing.Key = "YOUR-REBEX-LICENSE-KEY"
        Else
            MessageBox.Show(Application.ProductName & "-process is already running... Stopping..")
        End If

    End Sub


    ''' <summary>
    ''' Each download routine owns one folder/file id pair here; since they are module fields,
    ''' starting the same routine on two threads at once would share one pair.
    ''' </summary>
    Private pendingFolderId As Integer
    Private pendingFileId As Integer
    Private linkedFolderId As Integer
    Private linkedFileId As Integer
    Private itemFolderId As Integer
    Private itemFileId As Integer
    Private entryFolderId As Integer
    Private entryFileId As Integer

    ''' <summary>
    ''' Loops while IsCancelRequested is True, each pass querying the row whose relation_path equals
    ''' the folder and reading its folder and tree ids. The ids are reset only before the loop, so a
    ''' pass with no row reuses the previous pass's ids. A Nothing argument is sent as an empty
    ''' string.
    ''' </summary>
    Public Sub DownloadPendingFiles(o As Object)
        Try
            Dim Folderpath As String = TryCast(o, String)

            Dim rowCommand As SqlCommand
            Dim rowReader As SqlDataReader
            Dim hasRow As Boolean
            Dim recordCommand As SqlCommand
            Dim recordReader As SqlDataReader

            pendingFolderId = 0
            pendingFileId = 0

            While IsCancelRequested
                rowCommand = New SqlCommand("SELECT * FROM users_tree WHERE relation_path = @folder", DatabaseConnection)
                rowCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                rowReader = rowCommand.ExecuteReader()
                hasRow = rowReader.Read()

                If hasRow Then
                    pendingFolderId = Convert.ToInt32(rowReader("folder_has_folder_child_desktop_id"))
                    pendingFileId = Convert.ToInt32(rowReader("user_tree_id"))
                End If
                rowReader.Close()

                ' Both ids must be positive; with the zero reset above, nothing is transferred
                ' until a row has been found.
                If pendingFolderId > 0 AndAlso pendingFileId > 0 Then
                    ' MatchFilesShallow takes only files directly in the remote folder, Move
                    ' deletes each remote file after its transfer, and SkipAll leaves any file
                    ' already present locally untouched.
                    SftpClient.Download("/home/syncuser/SharedStore/" & Folderpath & "/" & pendingFileId.ToString & "/" & pendingFolderId.ToString & "/*", TempDirectory + FileSize.ToString & "/" & FileSize.ToString, TraversalMode.MatchFilesShallow, TransferMethod.Move, ActionOnExistingFiles.SkipAll)
                    ' This query is executed and its reader closed without reading a row, so its
                    ' only effect is any SQL error it raises, which ends the loop through the
                    ' Catch.
                    recordCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND folder_has_folder_child_desktop_id = " & pendingFileId & " AND through_users_tree_folder_id = " & pendingFolderId & " AND through_users_tree_is_logged = '1000100110100' AND deleted = 0", DatabaseConnection)
                    recordCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                    recordReader = recordCommand.ExecuteReader()
                    recordReader.Close()
                    ImportedFlags(pendingFileId) = True
                End If
            End While
        Catch
            ' Clearing the flag stops this loop and every other loop and insert gated on it, not
            ' only this one.
            IsCancelRequested = False
            If IsSilentErrors = False Then
                MessageBox.Show("Could not retrieve tree's folders from the database")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same loop as DownloadPendingFiles, but it selects by folder name and the '1000100110000'
    ''' logged value, and takes the folder id from linked_to_current_id; transferred rows are marked
    ''' in ExportedFlags.
    ''' </summary>
    Public Sub DownloadLinkedFiles(o As Object)
        Try

            Dim Folderpath As String = TryCast(o, String)
            Dim rowCommand As SqlCommand
            Dim rowReader As SqlDataReader
            Dim hasRow As Boolean
            Dim recordCommand As SqlCommand
            Dim recordReader As SqlDataReader

            linkedFolderId = 0
            linkedFileId = 0

            While IsCancelRequested
                rowCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND through_users_tree_is_logged = '1000100110000' AND deleted = 0", DatabaseConnection)
                rowCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                rowReader = rowCommand.ExecuteReader()
                hasRow = rowReader.Read()

                If hasRow Then
                    linkedFolderId = Convert.ToInt32(rowReader("linked_to_current_id"))
                    linkedFileId = Convert.ToInt32(rowReader("user_tree_id"))
                End If
                rowReader.Close()

                If linkedFolderId > 0 AndAlso linkedFileId > 0 Then
                    SftpClient.Download("/home/syncuser/SharedStore/" & Folderpath & "/" & linkedFileId.ToString & "/" & linkedFolderId.ToString & "/*", TempDirectory + FileSize.ToString & "/" & FileSize.ToString, TraversalMode.MatchFilesShallow, TransferMethod.Move, ActionOnExistingFiles.SkipAll)
                    recordCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND folder_has_folder_child_desktop_id = " & linkedFileId & " AND through_users_tree_folder_id = " & linkedFolderId & " AND through_users_tree_is_logged = '1000100110100' AND deleted = 0", DatabaseConnection)
                    recordCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                    recordReader = recordCommand.ExecuteReader()
                    recordReader.Close()
                    ExportedFlags(linkedFileId) = True
                End If
            End While
        Catch
            IsCancelRequested = False
            If IsSilentErrors = False Then
                MessageBox.Show("Could not retrieve files like tree from the database")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same loop again, selecting rows with the '1000100110000' value and no link. AND binds
    ''' tighter than OR in SQL, so a row whose linked_to_current_id is '-1' matches whatever its
    ''' logged value. Transferred rows are marked in ProcessedFlags.
    ''' </summary>
    Public Sub DownloadPendingItems(o As Object)
        Try

            Dim Folderpath As String = TryCast(o, String)

            Dim rowCommand As SqlCommand
            Dim rowReader As SqlDataReader
            Dim hasRow As Boolean
            Dim recordCommand As SqlCommand
            Dim recordReader As SqlDataReader

            itemFolderId = 0
            itemFileId = 0

            While IsCancelRequested
                rowCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND (through_users_tree_is_logged = '1000100110000' AND linked_to_current_id  IS NULL OR linked_to_current_id = '-1') AND deleted = 0", DatabaseConnection)
                rowCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                rowReader = rowCommand.ExecuteReader()
                hasRow = rowReader.Read()

                If hasRow Then
                    itemFolderId = Convert.ToInt32(rowReader("folder_has_folder_child_desktop_id"))
                    itemFileId = Convert.ToInt32(rowReader("user_tree_id"))
                End If
                rowReader.Close()

                If itemFolderId > 0 AndAlso itemFileId > 0 Then
                    SftpClient.Download("/home/syncuser/SharedStore/" & Folderpath & "/" & itemFileId.ToString & "/" & itemFolderId.ToString & "/*", TempDirectory + FileSize.ToString & "/" & FileSize.ToString, TraversalMode.MatchFilesShallow, TransferMethod.Move, ActionOnExistingFiles.SkipAll)
                    recordCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND folder_has_folder_child_desktop_id = " & itemFileId & " AND through_users_tree_folder_id = " & itemFolderId & " AND through_users_tree_is_logged = '1000100110100' AND deleted = 0", DatabaseConnection)
                    recordCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                    recordReader = recordCommand.ExecuteReader()
                    recordReader.Close()
                    ProcessedFlags(itemFileId) = True
                End If
            End While

        Catch
            IsCancelRequested = False
            If IsSilentErrors = False Then
                MessageBox.Show("Could not retrieve files like tree from the database")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same loop, selecting rows already carrying the '1000100110100' value and taking the folder
    ''' id from through_users_tree_folder_id; transferred rows are marked in FailedFlags.
    ''' </summary>
    Public Sub DownloadPendingEntries(o As Object)
        Try

            Dim Folderpath As String = TryCast(o, String)
            Dim rowCommand As SqlCommand
            Dim rowReader As SqlDataReader
            Dim hasRow As Boolean
            Dim recordCommand As SqlCommand
            Dim recordReader As SqlDataReader

            entryFolderId = 0
            entryFileId = 0

            While IsCancelRequested
                rowCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND through_users_tree_is_logged = '1000100110100' AND deleted = 0", DatabaseConnection)
                rowCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                rowReader = rowCommand.ExecuteReader()
                hasRow = rowReader.Read()

                If hasRow Then
                    entryFolderId = Convert.ToInt32(rowReader("through_users_tree_folder_id"))
                    entryFileId = Convert.ToInt32(rowReader("user_tree_id"))
                End If
                rowReader.Close()

                If entryFolderId > 0 AndAlso entryFileId > 0 Then
                    SftpClient.Download("/home/syncuser/SharedStore/" & Folderpath & "/" & entryFileId.ToString & "/" & entryFolderId.ToString & "/*", TempDirectory + FileSize.ToString & "/" & FileSize.ToString, TraversalMode.MatchFilesShallow, TransferMethod.Move, ActionOnExistingFiles.SkipAll)
                    recordCommand = New SqlCommand("SELECT * FROM users_tree WHERE through_users_tree_folder_name = @folder AND folder_has_folder_child_desktop_id = " & entryFileId & " AND through_users_tree_folder_id = " & entryFolderId & " AND through_users_tree_is_logged = '1000100110100' AND deleted = 0", DatabaseConnection)
                    recordCommand.Parameters.AddWithValue("@folder", If(Folderpath, String.Empty))
                    recordReader = recordCommand.ExecuteReader()
                    recordReader.Close()
                    FailedFlags(entryFileId) = True
                End If
            End While

        Catch
            IsCancelRequested = False
            If IsSilentErrors = False Then
                MessageBox.Show("Could not retrieve files like tree from the database")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The argument must be a MemoryStream; any other object gives Nothing and Seek throws, with no
    ''' Catch here. Rewinding first makes PutFile send the whole buffer even when the caller left
    ''' the position at the end after writing.
    ''' </summary>
    Public Sub UploadStreamToSftp(o As Object)

        Dim Repofilestream As MemoryStream
        Repofilestream = TryCast(o, MemoryStream)
        Repofilestream.Seek(0, SeekOrigin.Begin)
        SftpClient.PutFile(Repofilestream, "/home/syncuser/SharedStore/" + TargetFolder + "/" + RemoteFileNames(RemoteFileIndex))

        Dim updateCommand As SqlCommand
        ' TargetFolder serves both as the remote subfolder and as the table name. The update has
        ' no WHERE clause, so every row of that table gets the batch id and the current name
        ' index, e.g. BatchId 1 and index 3 set modification_flag '1' and currently_syncing_files
        ' 3.
        updateCommand = New SqlCommand("set ansi_nulls on  set quoted_identifier on  update " & TargetFolder & "  set modification_flag = '" & BatchId & "' , currently_syncing_files = " & RemoteFileIndex & "", DatabaseConnection)

        updateCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Same steps as UploadStreamToSftp, but it names the remote file from LocalFileNames and
    ''' records LocalFileIndex.
    ''' </summary>
    Public Sub UploadLocalFile(o As Object)

        Dim Repofilestream As MemoryStream
        Repofilestream = TryCast(o, MemoryStream)
        Repofilestream.Seek(0, SeekOrigin.Begin)
        SftpClient.PutFile(Repofilestream, "/home/syncuser/SharedStore/" + TargetFolder + "/" + LocalFileNames(LocalFileIndex))

        Dim updateCommand As SqlCommand
        updateCommand = New SqlCommand("set ansi_nulls on  set quoted_identifier on  update " & TargetFolder & "  set modification_flag = '" & BatchId & "' , currently_syncing_files = " & LocalFileIndex & "", DatabaseConnection)
        updateCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Same steps, naming the file from ArchiveFileNames and recording ArchiveFileIndex.
    ''' </summary>
    Public Sub UploadArchiveFile(o As Object)

        Dim Repofilestream As MemoryStream
        Repofilestream = TryCast(o, MemoryStream)
        Repofilestream.Seek(0, SeekOrigin.Begin)
        SftpClient.PutFile(Repofilestream, "/home/syncuser/SharedStore/" + TargetFolder + "/" + ArchiveFileNames(ArchiveFileIndex))
        Dim updateCommand As SqlCommand

        updateCommand = New SqlCommand("set ansi_nulls on  set quoted_identifier on  update " & TargetFolder & "  set modification_flag = '" & BatchId & "' , currently_syncing_files = " & ArchiveFileIndex & "", DatabaseConnection)
        updateCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Same steps, naming the file from ReportFileNames and recording ReportFileIndex.
    ''' </summary>
    Public Sub UploadReportFile(ByVal o As Object)

        Dim Repofilestream As MemoryStream

        Repofilestream = TryCast(o, MemoryStream)
        Dim updateCommand As SqlCommand

        Repofilestream.Seek(0, SeekOrigin.Begin)
        SftpClient.PutFile(Repofilestream, "/home/syncuser/SharedStore/" + TargetFolder + "/" + ReportFileNames(ReportFileIndex))


        updateCommand = New SqlCommand("set ansi_nulls on  set quoted_identifier on  update " & TargetFolder & "  set modification_flag = '" & BatchId & "' , currently_syncing_files = " & ReportFileIndex & "", DatabaseConnection)
        updateCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Sets bond_id on the rows of the given table whose users_tree_id equals value. The table name
    ''' is concatenated into the text, while value goes in as a parameter whose SQL type is inferred
    ''' from its runtime type.
    ''' </summary>
    Public Sub InsertFileRecord(ByVal table As Object, ByVal value As Object, ByVal bondId As Long)
        Dim updateCommand As New SqlCommand("set ansi_nulls on  set quoted_identifier on  update " & table & " set bond_id = " & bondId & " where users_tree_id = @value", DatabaseConnection)
        updateCommand.Parameters.AddWithValue("@value", value)
        updateCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts one file row only while IsCancelRequested is True; otherwise it returns without
    ''' touching the database. A failure shows a message and clears the flag, so later inserts and
    ''' the download loops also stop.
    ''' </summary>
    Public Sub ExecuteInsertCommand(ByVal tableName As Object, ByVal fileName As Object, ByVal date1 As Integer, ByVal date2 As Integer, ByVal date3 As Integer, ByVal date4 As Integer, ByVal fileData As Object, ByVal bondId As Long)
        Dim cmd As SqlCommand
        Try

            If IsCancelRequested = False Then

            Else
                Dim script As String

                script = "INSERT INTO " & CStr(tableName) & "(file_name,date1,date2,date3,date4,file_data,bond_id) VALUES(@name , @fd1 , @fd2 , @fd3 , @scale , @file , @bond)"
                cmd = New SqlCommand(script, DatabaseConnection)
                cmd.Parameters.Add(New SqlParameter("@name", fileName))
                cmd.Parameters.Add(New SqlParameter("@fd1", date1))
                cmd.Parameters.Add(New SqlParameter("@fd2", date2))
                cmd.Parameters.Add(New SqlParameter("@fd3", date3))
                ' The fourth integer goes into the date4 column through the parameter named
                ' @scale; the names differ but the positions in the column and VALUES lists line
                ' up.
                cmd.Parameters.Add(New SqlParameter("@scale", date4))
                cmd.Parameters.Add(New SqlParameter("@file", fileData))
                cmd.Parameters.Add(New SqlParameter("@bond", bondId))
                cmd.ExecuteNonQuery()
            End If

        Catch
            IsCancelRequested = False
            MessageBox.Show("Insertion process to database failed")
        End Try

    End Sub

    ''' <summary>
    ''' Despite its name, this inserts a new row holding only date1 and date2; it is gated and fails
    ''' the same way as ExecuteInsertCommand.
    ''' </summary>
    Public Sub ExecuteUpdateCommand(ByVal tableName As Object, ByVal date1 As Integer, ByVal date2 As Integer)
        Dim cmd As SqlCommand
        Try

            If IsCancelRequested = False Then

            Else
                cmd = New SqlCommand("INSERT INTO " & CStr(tableName) & "(date1,date2) VALUES(@fd1 , @fd2)", DatabaseConnection)
                cmd.Parameters.Add(New SqlParameter("@fd1", date1))
                cmd.Parameters.Add(New SqlParameter("@fd2", date2))

                cmd.ExecuteNonQuery()

            End If

        Catch
            IsCancelRequested = False
            MessageBox.Show("Insertion process to database failed")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the whole file as bytes, or Nothing after showing a message on any failure, so
    ''' callers must handle Nothing.
    ''' </summary>
    Public Function ReadFileBytes(ByVal filePath As Object) As Byte()
        Try
            Dim filebytescontainer() As Byte
            Dim fileinformationobject As System.IO.FileInfo = New System.IO.FileInfo(CStr(filePath))
            Dim fileLength As Long = fileinformationobject.Length
            Using fileStream = New System.IO.FileStream(CStr(filePath), System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Using binaryReader = New System.IO.BinaryReader(fileStream)
                    ' The length comes from FileInfo before the read; CInt throws
                    ' OverflowException for files over Integer.MaxValue bytes, which the Catch
                    ' turns into Nothing. ReadBytes returns fewer bytes if the file shrank in
                    ' between.
                    filebytescontainer = binaryReader.ReadBytes(CInt(fileLength))
                    Return filebytescontainer
                End Using
            End Using

        Catch
            MessageBox.Show("Problem while reading the file")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of the named table, with no condition and no Catch, so any SQL error
    ''' reaches the caller.
    ''' </summary>
    Public Sub ExecuteCommandText(ByVal tableName As Object)
        Dim cm As SqlCommand
        cm = DatabaseConnection.CreateCommand
        cm.CommandText = "DELETE FROM " + CStr(tableName) + ""
        cm.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Empty body, so calling it has no effect.
    ''' </summary>
    Public Sub ReportProgress(ByVal t As Long)
    End Sub

    ''' <summary>
    ''' Empty body, so calling it has no effect.
    ''' </summary>
    Public Sub ReportElapsed(ByVal h As Long)
    End Sub

End Module
End Namespace
