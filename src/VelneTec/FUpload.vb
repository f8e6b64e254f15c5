' Uploads one local file of at most 10 MiB to an HTTP address built from string-table text and
' FileSync.FileSyncHelper.StatusMessage, then runs a database command through
' FileSync.FileSyncHelper.DatabaseConnection. FullNodePath and UploadProgress must be set before
' the upload starts. The file is streamed in 1 KiB blocks, and the progress bar advances per
' block. Only a complete body answered with 201 Created leads to the database step; every other
' outcome ends in a message box.
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace VelneTec
Partial Public Class FUpload
    Inherits System.Windows.Forms.Form

    Friend UploadProgress As System.Windows.Forms.ProgressBar
    Private FullNodePath As String

    Public Sub UploadFile()

        Dim localFilePath As String
        Dim fileSize As Long
        Dim remoteFile As String
        Dim port As String
        Dim request As HttpWebRequest
        Dim uploadStream As Stream
        Dim fileStream As FileStream
        Dim bufferSize As Integer
        Dim buffer As Byte()
        Dim bytesRead As Integer
        Dim totalTransferred As Long
        Dim remoteFileUri As Uri
        Dim host As String
        Dim response As HttpWebResponse
        Dim statusCode As HttpStatusCode
        Dim command As SqlCommand

        If String.IsNullOrEmpty(FullNodePath) Then
            MessageBox.Show(Resources2.StringTable.UjdQch7JJp(24272))
            Exit Sub
        End If

        localFilePath = FullNodePath

        fileSize = New FileInfo(localFilePath).Length

        ' 10485760 is 10 × 1024 × 1024 bytes, so a file of exactly that size is still accepted.
        If fileSize > 10485760L Then
            MessageBox.Show(Resources2.StringTable.UjdQch7JJp(25842))
            Exit Sub
        End If

        remoteFile = Resources2.StringTable.UjdQch7JJp(25922) & FileSync.FileSyncHelper.StatusMessage

        port = Resources2.StringTable.UjdQch7JJp(15212)

        ' An empty port leaves the URL as built. Otherwise the port goes right after the host
        ' text of the address, and the same text in the path stays as it is.
        If Not String.IsNullOrEmpty(port) Then
            remoteFileUri = New Uri(remoteFile)
            host = remoteFileUri.Host
            ' Example: with scheme http the search starts at index 4, past the scheme, so the
            ' first match is the host in the authority.
            remoteFile = New Regex(Regex.Escape(host)).Replace(remoteFile, host & Resources2.StringTable.UjdQch7JJp(2126) & port, 1, remoteFileUri.Scheme.Length)
        End If

        remoteFile = remoteFile.TrimEnd("/"c) & Resources2.StringTable.UjdQch7JJp(15206) & Path.GetFileName(FileSync.FileSyncHelper.LocalBasePath)

        request = CType(WebRequest.Create(remoteFile), HttpWebRequest)

        request.Credentials = New NetworkCredential(Resources2.StringTable.UjdQch7JJp(15220), Resources2.StringTable.UjdQch7JJp(15238))

        request.Method = Resources2.StringTable.UjdQch7JJp(25940)

        request.ContentLength = fileSize

        request.SendChunked = True

        request.Headers.Add(Resources2.StringTable.UjdQch7JJp(15272))

        request.AllowWriteStreamBuffering = True

        uploadStream = Nothing

        ' A failure here returns with a message before the file is opened, so nothing needs
        ' releasing.
        Try
            uploadStream = request.GetRequestStream()
        Catch
            MessageBox.Show("Cannot initiate upload process")
            Exit Sub
        End Try

        fileStream = New FileStream(localFilePath, FileMode.Open, FileAccess.Read)

        bufferSize = 1024

        buffer = New Byte(bufferSize - 1) {}

        bytesRead = 0

        totalTransferred = 0

        UploadProgress.Minimum = 0
        ' Progress counts whole 1024-byte blocks. A 2500-byte file gets Maximum 2 and Values 1, 2,
        ' 2 after its three reads, and a file under 1024 bytes gets Maximum 0.
        UploadProgress.Maximum = CInt(fileSize \ bufferSize)
        UploadProgress.Value = 0

        ' The inner Finally closes the upload stream, ending the request body, before the outer
        ' one closes the file. With no Catch, a read or write error leaves the method after both
        ' are closed.
        Try
            Try
                Do
                    bytesRead = fileStream.Read(buffer, 0, buffer.Length)

                    If bytesRead > 0 Then
                        totalTransferred += bytesRead

                        uploadStream.Write(buffer, 0, bytesRead)

                        UploadProgress.Value = CInt(totalTransferred \ bufferSize)

                        ' Messages are pumped only when Value is a multiple of 500, so the form
                        ' repaints about every 500 blocks.
                        If UploadProgress.Value Mod 500 = 0 Then
                            Application.DoEvents()
                        End If
                    End If
                Loop While bytesRead > 0
            Finally
                uploadStream.Close()
                uploadStream.Dispose()
                uploadStream = Nothing
            End Try
        Finally
            fileStream.Close()
            fileStream.Dispose()
            fileStream = Nothing
        End Try

        response = Nothing

        Try
            ' The response is requested only after the body stream is closed. Error statuses make
            ' HttpWebRequest throw a WebException, which the Catch below reports.
            response = CType(request.GetResponse(), HttpWebResponse)

            statusCode = response.StatusCode

            response.Close()

            response = Nothing

            ' Both conditions must hold, so statuses such as 200 or 204 still take the failure
            ' branch.
            If totalTransferred = fileSize AndAlso statusCode = HttpStatusCode.Created Then
                ' LocalBasePath (Nothing becomes empty) and the file name have single quotes
                ' doubled so each stays inside its SQL string literal. The shared connection is
                ' used as it is and must already be open.
                command = New SqlCommand(Resources2.StringTable.UjdQch7JJp(9100) & If(FileSync.FileSyncHelper.LocalBasePath, String.Empty).Replace("'", "''") & Resources2.StringTable.UjdQch7JJp(25990) & Path.GetFileName(FullNodePath).Replace("'", "''") & Resources2.StringTable.UjdQch7JJp(19074), FileSync.FileSyncHelper.DatabaseConnection)

                command.ExecuteNonQuery()

                MessageBox.Show(Resources2.StringTable.UjdQch7JJp(26024), Resources2.StringTable.UjdQch7JJp(26098), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Else
                MessageBox.Show(Resources2.StringTable.UjdQch7JJp(26134), Resources2.StringTable.UjdQch7JJp(26212), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch
            MessageBox.Show(Resources2.StringTable.UjdQch7JJp(26242))
        End Try

    End Sub

    ''' <summary>
    ''' Sends one request with Basic credentials registered for that exact URI. Every exception,
    ''' including one from a malformed URI, is swallowed, so the outcome is never reported.
    ''' </summary>
    Private Sub SetupCredentials()

        Dim request As HttpWebRequest = Nothing

        Dim response As HttpWebResponse = Nothing

        Dim credentials As CredentialCache = Nothing

        Dim password As String = Nothing

        Dim username As String = Nothing

        Dim remoteFile As String = Nothing

        Try

            username = "desktop"

            password = Resources2.StringTable.UjdQch7JJp(15238)

            remoteFile = Resources2.StringTable.UjdQch7JJp(15188) & FileSync.FileSyncHelper.StatusMessage & Resources2.StringTable.UjdQch7JJp(15206) & FileSync.FileSyncHelper.LocalBasePath

            credentials = New CredentialCache()

            credentials.Add(New Uri(remoteFile), "Basic", New NetworkCredential(username, password))

            request = CType(WebRequest.Create(remoteFile), HttpWebRequest)

            request.Credentials = credentials

            request.Method = Resources2.StringTable.UjdQch7JJp(26298)

            response = CType(request.GetResponse(), HttpWebResponse)

            response.Close()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Clears IsVerbose, then shows a new VelneTecFMain only if no VelneTecFR is still open. The
    ''' close is never cancelled.
    ''' </summary>
    Private Sub HandleFormClosing(ByVal sender As Object, ByVal e As CancelEventArgs)

        FileSync.FileSyncHelper.IsVerbose = False

        If Not Application.OpenForms.OfType(Of VelneTecFR)().Any() Then
            Dim mainForm As VelneTecFMain = New VelneTecFMain()
            mainForm.Show()
        End If

    End Sub
End Class
End Namespace
