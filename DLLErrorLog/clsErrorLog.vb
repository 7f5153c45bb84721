Public Class clsErrorLog

    ''' <summary>
    ''' Appends the time, s and the exception to ErrorLog.txt in the application's folder.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception, ByVal s As String)

        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), _
                              Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & s & vbTab & ex.ToString & vbNewLine)

    End Sub

End Class
