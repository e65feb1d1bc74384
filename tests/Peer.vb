' The SIP registrar and caller that the tests play on a loopback address.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Plays the SIP registrar and the caller on one UDP socket. The phone's endpoint is taken from the
''' last REGISTER received, so Register must have run before Invite or Cancel can send anything.
''' </summary>
Public Class Peer
    Implements IDisposable

    Private ReadOnly socket As UdpClient
    ''' <summary>
    ''' Doubles as the digest nonce in each challenge and as the Call-ID and branch of the INVITE
    ''' and CANCEL. Because the CANCEL shares the INVITE's Call-ID, the phone can match it to the
    ''' ringing call.
    ''' </summary>
    Private ReadOnly callId As String = Guid.NewGuid().ToString("N")
    Private phone As IPEndPoint

    Public Sub New(address As String, port As Integer)
        socket = New UdpClient(New IPEndPoint(IPAddress.Parse(address), port))
        ' With this timeout, a phone that never sends makes Receive throw after ten seconds, and
        ' the test fails instead of hanging.
        socket.Client.ReceiveTimeout = 10000
    End Sub

    ' Answers REGISTERs as a registrar: a challenge, then 200 where the digest fits the name and password,
    ' else 403. Returns the first REGISTER that it answered so with the Expires given.
    Public Function Register(name As String, password As String, Optional expires As Integer = 3600) As String
        Do
            Dim request = Receive()
            ' Only the WWW form of the header is read, which matches the 401 challenge this
            ' registrar sends. A request without it is challenged again.
            Dim authorization = Regex.Match(request, "^Authorization: (.*)$", RegexOptions.Multiline).Groups(1).Value
            If authorization = "" Then
                Reply(request, "401 Unauthorized", "WWW-Authenticate: Digest realm=""loopback"", nonce=""" & callId & """")
            Else
                Dim param = Function(key As String) Regex.Match(authorization, " " & key & "=""([^""]*)""").Groups(1).Value
                ' The challenge carries no qop, so the expected response is the plain digest
                ' MD5(HA1:nonce:MD5("REGISTER:" & uri)). HA1 is MD5(name:"loopback":password), and
                ' the uri is taken from the phone's own header. A wrong password still gets a
                ' reply, a 403.
                Dim fits = param("response") = Md5(Md5(name & ":loopback:" & password) & ":" & callId & ":" & Md5("REGISTER:" & param("uri")))
                Reply(request, If(fits, "200 OK", "403 Forbidden"))
                ' An authorized REGISTER with another Expires is answered, and the loop then waits
                ' on. With expires:=0, the 3600 refreshes are passed over until the unregistering
                ' request arrives.
                If request.Contains("Expires: " & expires & vbCrLf) Then Return request
            End If
        Loop
    End Function

    ' Calls the phone that registered last, from the number given; returns its answer.
    Public Function Invite(number As String) As String
        Send(Request("INVITE", number))
        Return Receive()
    End Function

    ' Cancels that call; returns the answers to the CANCEL and to the INVITE.
    Public Function Cancel(number As String) As String
        Send(Request("CANCEL", number))
        ' Two datagrams arrive here: the 200 for the CANCEL and the 487 for the INVITE. They are
        ' joined so that a test can look for each with Contains.
        Return Receive() & Receive()
    End Function

    Private Function Request(method As String, number As String) As String
        Dim local = socket.Client.LocalEndPoint.ToString()
        ' The number is put in the user part of From, where the phone reads the caller ID. CSeq is
        ' 1 for both methods because a CANCEL carries the INVITE's CSeq number.
        Return String.Join(vbCrLf, {method & " sip:phone@" & phone.ToString() & " SIP/2.0",
            "Via: SIP/2.0/UDP " & local & ";branch=z9hG4bK" & callId,
            "From: <sip:" & number & "@" & local & ">;tag=caller",
            "To: <sip:phone@" & phone.ToString() & ">",
            "Call-ID: " & callId,
            "CSeq: 1 " & method,
            "Content-Length: 0", "", ""})
    End Function

    Private Sub Reply(request As String, status As String, ParamArray headers As String())
        ' To is copied unchanged, so replies add no To tag. The match needs the colon straight
        ' after the header name, as the phone writes it.
        Dim copied = Regex.Matches(request, "^(Via|From|To|Call-ID|CSeq):[^\r\n]*", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Value)
        Send(String.Join(vbCrLf, {"SIP/2.0 " & status}.Concat(copied).Concat(headers).Concat({"Content-Length: 0", "", ""})))
    End Sub

    Private Function Receive() As String
        Dim source As IPEndPoint = Nothing
        Dim text = Encoding.UTF8.GetString(socket.Receive(source))
        ' Only a REGISTER updates the target, so each reply and each call goes to the port that
        ' registered last.
        If text.StartsWith("REGISTER") Then phone = source
        Return text
    End Function

    Private Sub Send(text As String)
        Dim data = Encoding.UTF8.GetBytes(text)
        ' Before any REGISTER has been received, phone is still Nothing and there is nowhere to
        ' send.
        socket.Send(data, data.Length, phone)
    End Sub

    Private Shared Function Md5(text As String) As String
        Using hash = System.Security.Cryptography.MD5.Create()
            Return String.Concat(hash.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Close()
    End Sub
End Class
