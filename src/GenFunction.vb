Namespace Cylaza.Sysatro.CAS.Domain
    Public Class GenFunction
        ' Appends one dated entry to LogPath ("" for Errorlog\Errorlog.txt under the application's folder),
        ' with the exception's text when one is given and Source when it is not empty.
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal LogPath As String, ByVal Source As String)
            If LogPath = "" Then LogPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Errorlog", "Errorlog.txt")
            Dim entry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " "
            If Source <> "" Then entry &= "[" & Source & "] "
            entry &= Message
            If ex IsNot Nothing Then entry &= vbCrLf & ex.ToString()
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(LogPath))
            System.IO.File.AppendAllText(LogPath, entry & vbCrLf)
        End Sub
    End Class
End Namespace
