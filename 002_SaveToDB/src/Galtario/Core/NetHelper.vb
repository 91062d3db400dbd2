Imports System.IO
Imports System.Net
Imports System.Text

Namespace Galtario.Core
''' <summary>
''' Web requests of the add-in.
''' </summary>
Friend NotInheritable Class NetHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Posts postData (form-encoded) to uri and returns the status of the answer, with its body in
    ''' response. With no answer at all it returns 0 and the error message.
    ''' </summary>
    Friend Shared Function Download(uri As Uri, postData As String, ByRef response As String) As HttpStatusCode
        Try
            Dim request = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim body = Encoding.UTF8.GetBytes(If(postData, String.Empty))
            request.ContentLength = body.Length
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
            Using answer = DirectCast(request.GetResponse(), HttpWebResponse)
                Return ReadResponse(answer, response)
            End Using
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            Using answer = DirectCast(ex.Response, HttpWebResponse)
                Return ReadResponse(answer, response)
            End Using
        Catch ex As WebException
            response = ex.Message
            Return 0
        End Try
    End Function

    Private Shared Function ReadResponse(answer As HttpWebResponse, ByRef response As String) As HttpStatusCode
        Using reader As New StreamReader(answer.GetResponseStream())
            response = reader.ReadToEnd()
        End Using
        Return answer.StatusCode
    End Function

End Class
End Namespace
