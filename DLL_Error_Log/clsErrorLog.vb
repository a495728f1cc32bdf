''' <summary>
''' Writes failures to error.log beside the running program.
''' </summary>
Public Class clsErrorLog

    ''' <summary>
    ''' Appends the time, the exception's message and stack trace and psInfo to the log. Never throws.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception, ByVal psInfo As String)
        Try
            System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.Message & vbCrLf & _
                                         ex.StackTrace & vbCrLf & psInfo & vbCrLf & vbCrLf)
        Catch
        End Try
    End Sub

End Class
