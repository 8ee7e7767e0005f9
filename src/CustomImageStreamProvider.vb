' Downloads image data over HTTP for the document engine: GetStream copies the response at the
' given URI into memory and returns it as a MemoryStream. Any failure, whether creating the
' request or reading the response, yields an empty MemoryStream instead of an exception.
Imports System.IO
Imports System.Net
Imports DevExpress.Office.Services

Public Class CustomImageStreamProvider
    Implements IUriStreamProvider
    Private Function IUriStreamProvider_GetStream(ByVal uri As String) As Stream Implements IUriStreamProvider.GetStream
        Try
            Dim request = CType(WebRequest.Create(uri), HttpWebRequest)
            request.Timeout = 1000
            request.UserAgent = "RichEditDocument"

            Try
                Dim response = request.GetResponse()
                Dim responseStream As Stream = response.GetResponseStream()
                Dim result As MemoryStream
                If response.ContentLength > 0 Then
                    result = New MemoryStream(CInt(response.ContentLength))
                Else
                    result = New MemoryStream()
                End If
                responseStream.CopyTo(result)
                response.Close()
                ' CopyTo leaves the position at the end, so rewinding to zero lets the caller read
                ' the whole image.
                result.Seek(0, SeekOrigin.Begin)
                Return result
            Catch e As Exception
                request.Abort()
                Return New MemoryStream()
            End Try

        Catch e As Exception
            Return New MemoryStream()
        End Try
    End Function
End Class
