' <summary>
' Sends a file as a download, speed bytes a second at most.
' </summary>
Namespace CLRUtility
    Public Class Utilitys
        Public Shared Function ResponseDownloadFile(ByVal request As Web.HttpRequest, ByVal response As Web.HttpResponse, ByVal fileName As String, ByVal fullPath As String, ByVal speed As Long) As Boolean
            ' A missing file gives False before any header is written.
            If Not IO.File.Exists(fullPath) Then Return False
            Dim size = FileLen(fullPath)
            response.ContentType = "application/octet-stream"
            response.AddHeader("Content-Disposition", "attachment; filename=" & Uri.EscapeDataString(fileName))
            response.AddHeader("Content-Length", size)
            ' Each pass writes speed \ 10 bytes and then sleeps 100 ms, so there are about ten
            ' passes a second. A speed of 1024000 gives 102400-byte chunks.
            For offset = 0 To size - 1 Step speed \ 10
                If Not response.IsClientConnected Then Exit For
                ' Math.Min trims the last chunk: a 250000-byte file at that speed is written as
                ' 102400, 102400, then 45200 bytes.
                response.WriteFile(fullPath, offset, Math.Min(speed \ 10, size - offset))
                response.Flush()
                Threading.Thread.Sleep(100)
            Next
            Return True
        End Function
    End Class
End Namespace
