''' <summary>
''' Appends each error to error_log.txt with its time, number, message, SQL and full exception text,
''' in the environment folder or the application folder when that is empty. When asked, it also
''' shows the message in a box titled by MyGlobals.
''' </summary>
Public Class clsErrorLog
    ' Appends the error to error_log.txt in the environment folder; shows it when pblnShowError is set.
    Public Shared Sub WriteErrorLog(ByVal pException As Exception, ByVal pblnShowError As Boolean, ByVal plngErrorNumber As Integer, ByVal pstrSQL As String, ByVal pstrMessage As String)
        Dim mstrFolder As String = clsGlobals.moPath.Environment
        If String.IsNullOrEmpty(mstrFolder) Then mstrFolder = AppDomain.CurrentDomain.BaseDirectory

        File.AppendAllText(Path.Combine(mstrFolder, "error_log.txt"), Now.ToString("MM/dd/yyyy HH:mm:ss") & "  " & plngErrorNumber & "  " & pstrMessage & "  " & pstrSQL & vbCrLf & pException.ToString & vbCrLf)
        If pblnShowError Then MessageBox.Show(pException.Message, If(MyGlobals Is Nothing, "", MyGlobals.Msg), MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
