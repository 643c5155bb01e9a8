' Stand-in for the internet on this machine: the program's connectivity check fetches
' http://www.google.com through the http_proxy setting, which points here. It listens on loopback
' (port 8080, or the first argument) and answers every HTTP request with 200 OK.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(ByVal args As String())
        Dim lListener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 8080))
        lListener.Start()
        Do
            Dim lClient As TcpClient = lListener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(AddressOf Answer, lClient)
        Loop
    End Sub

    Private Sub Answer(ByVal lState As Object)
        Using lClient As TcpClient = CType(lState, TcpClient)
            Try
                Dim lStream As NetworkStream = lClient.GetStream()
                Dim lReader As New StreamReader(lStream)
                Do
                    Dim lLine As String = lReader.ReadLine()
                    If String.IsNullOrEmpty(lLine) Then Exit Do
                Loop
                Dim lReply As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK")
                lStream.Write(lReply, 0, lReply.Length)
            Catch ex As IOException
            End Try
        End Using
    End Sub

End Module
