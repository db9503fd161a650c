' Stand-in for the RedCorona.Net HTTP server library, which no registry serves. It holds only what
' MyHandler and the program's start call: a server on a TCP port that reads each HTTP GET request,
' hands it to its handler's Process and answers with the response's Content as text/plain.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace RedCorona.Net

    Public Class HttpServer
        Private ReadOnly listener As TcpListener
        Private ReadOnly handler As SubstitutingFileReader

        ' Starts listening on port at once; requests are served one after another on a background thread.
        Public Sub New(ByVal port As Integer, ByVal handler As SubstitutingFileReader)
            Me.handler = handler
            listener = New TcpListener(IPAddress.Any, port)
            listener.Start()
            Dim thr As New Thread(AddressOf Serve)
            thr.IsBackground = True
            thr.Start()
        End Sub

        Private Sub Serve()
            While True
                Using client As TcpClient = listener.AcceptTcpClient()
                    Try
                        Answer(client.GetStream())
                    Catch ex As Exception
                        ' The client went away, or the handler failed: the connection is closed unanswered.
                    End Try
                End Using
            End While
        End Sub

        Private Sub Answer(ByVal stream As NetworkStream)
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim parts() As String = (If(reader.ReadLine(), "")).Split(" "c)
            Do While reader.ReadLine() <> ""
            Loop
            Dim response As New HttpResponse()
            If parts.Length >= 2 Then handler.Process(Me, New HttpRequest(parts(1)), response)
            Dim body() As Byte = Encoding.UTF8.GetBytes(If(response.Content, ""))
            Dim head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Sub
    End Class

    Public Class HttpRequest
        ' The path and query as requested, for example "/?username=a&mobileno=1,2".
        Public ReadOnly Url As String

        Public Sub New(ByVal url As String)
            Me.Url = url
        End Sub

        ' The value of name as it stands in the URL, not decoded; Nothing when the query has no such name.
        Public Function Query(ByVal name As String) As String
            Dim at As Integer = Url.IndexOf("?"c)
            If at < 0 Then Return Nothing
            For Each pair As String In Url.Substring(at + 1).Split("&"c)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq >= 0 AndAlso pair.Substring(0, eq) = name Then Return pair.Substring(eq + 1)
            Next
            Return Nothing
        End Function
    End Class

    Public Class HttpResponse
        Public Content As String
    End Class

    ' The base of a request handler: Process answers one request and tells whether it was handled.
    Public MustInherit Class SubstitutingFileReader
        Public MustOverride Function Process(ByVal server As HttpServer, ByVal request As HttpRequest, ByVal response As HttpResponse) As Boolean
    End Class

End Namespace
