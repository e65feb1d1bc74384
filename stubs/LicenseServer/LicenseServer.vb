' Stand-in for the licence server that CheckUserLicense in src/PhoneForm.vb asks: HTTPS on 127.0.0.1:443
' with the certificate of the .pfx named as its argument. It always refuses, that is, answers 0.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module LicenseServer
    Sub Main(args As String())
        Dim certificate As New X509Certificate2(args(0), "stub")
        Dim listener As New TcpListener(IPAddress.Loopback, 443)
        listener.Start()
        Do
            Using client = listener.AcceptTcpClient(), tls As New SslStream(client.GetStream())
                client.ReceiveTimeout = 5000 ' one client at a time: one that sends nothing is let go
                Try
                    tls.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                    Dim reader As New StreamReader(tls, Encoding.ASCII)
                    Do While reader.ReadLine() <> "" ' the request's line and headers
                    Loop
                    Dim answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Length: 1" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "0")
                    tls.Write(answer, 0, answer.Length)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub
End Module
