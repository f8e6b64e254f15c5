Module Program
    Sub Main()
        FileSync.FileSyncHelper.RunApplication()
    End Sub
End Module
