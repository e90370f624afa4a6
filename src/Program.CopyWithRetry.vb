Partial Friend Module Program

    Private Const CopyAttempts As Integer = 5
    Private Const CopyRetryDelayMilliseconds As Integer = 500

    Private Sub CopyWithRetry(sourcePath As String, destinationPath As String, overwrite As Boolean)
        For attempt = 1 To CopyAttempts
            Try
                File.Copy(sourcePath, destinationPath, overwrite)
                Return
            Catch ex As IOException When attempt < CopyAttempts
                ' A program that is closing may still hold the file for a moment, so the copy waits
                ' and tries again. The last failure is not caught, so Main logs it.
                Thread.Sleep(CopyRetryDelayMilliseconds)
            End Try
        Next
    End Sub

End Module
