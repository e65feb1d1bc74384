' Stand-in for the commercial SIP SDK's namespace Ozeki.VoIP, written from the calls in src/PhoneForm.vb:
' a small SIP user agent over UDP. It registers and unregisters a line (answering a digest challenge) and
' rings for incoming calls until the caller cancels or hangs up; it carries no media and answers no call.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports Ozeki.Common

Namespace Ozeki.VoIP
    Public Enum RegState
        RegistrationSucceeded
        RegistrationFailed
    End Enum

    Public Enum CallState
        Initiate
        Answered
        Completed
    End Enum

    Public Class VoIPEventArgs(Of T)
        Inherits EventArgs
        Public ReadOnly Property Item As T
        Public Sub New(item As T)
            Me.Item = item
        End Sub
    End Class

    Public Class RegistrationStateChangedArgs
        Inherits EventArgs
        Public ReadOnly Property State As RegState
        Public Sub New(state As RegState)
            Me.State = state
        End Sub
    End Class

    Public Class CallStateChangedArgs
        Inherits EventArgs
        Public ReadOnly Property State As CallState
        Public Sub New(state As CallState)
            Me.State = state
        End Sub
    End Class

    Public Class DialInfo
        Public ReadOnly Property CallerID As String
        Public Sub New(callerID As String)
            Me.CallerID = callerID
        End Sub
    End Class

    ' The line always registers, whatever registrationRequired says.
    Public Class SIPAccount
        Friend ReadOnly DisplayName, UserName, RegisterName, RegisterPassword, DomainServerHost, OutboundProxy As String
        Friend ReadOnly DomainServerPort As Integer

        Public Sub New(registrationRequired As Boolean, displayName As String, userName As String, registerName As String, registerPassword As String, domainServerHost As String, domainServerPort As Integer, Optional outboundProxy As String = Nothing)
            Me.DisplayName = displayName
            Me.UserName = userName
            Me.RegisterName = registerName
            Me.RegisterPassword = registerPassword
            Me.DomainServerHost = domainServerHost
            Me.DomainServerPort = domainServerPort
            Me.OutboundProxy = outboundProxy
        End Sub
    End Class

    Public Interface ISoftPhone
        Event IncomingCall As EventHandler(Of VoIPEventArgs(Of IPhoneCall))
        Function CreatePhoneLine(account As SIPAccount) As IPhoneLine
        Sub RegisterPhoneLine(line As IPhoneLine)
        Sub UnregisterPhoneLine(line As IPhoneLine)
        Sub Close()
    End Interface

    Public Interface IPhoneLine
    End Interface

    Public Interface ISIPClient
        Event RegistrationStateChanged As EventHandler(Of RegistrationStateChangedArgs)
    End Interface

    Public Interface IPhoneCall
        ReadOnly Property DialInfo As DialInfo
    End Interface

    Public Interface IBaseCall
        Event CallStateChanged As EventHandler(Of CallStateChangedArgs)
    End Interface

    Public NotInheritable Class SoftPhoneFactory
        ' This machine's own IPv4 address, for the Contact header.
        Public Shared Function GetLocalIP() As IPAddress
            Return (From nic In NetworkInterface.GetAllNetworkInterfaces(), unicast In nic.GetIPProperties().UnicastAddresses
                    Where unicast.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(unicast.Address)
                    Select unicast.Address).DefaultIfEmpty(IPAddress.Loopback).First()
        End Function

        ' A user agent on the first free UDP port of the range, listening on all addresses.
        Public Shared Function CreateSoftPhone(localIp As IPAddress, minPort As Integer, maxPort As Integer) As ISoftPhone
            For port = minPort To maxPort
                Dim socket As New UdpClient(AddressFamily.InterNetwork) With {.ExclusiveAddressUse = True}
                Try
                    socket.Client.Bind(New IPEndPoint(IPAddress.Any, port))
                    Return New SoftPhone(localIp, socket)
                Catch ex As SocketException
                    socket.Close()
                End Try
            Next
            Throw New SDKException("No free UDP port from " & minPort & " to " & maxPort & ".", 1)
        End Function
    End Class

    Friend Class SoftPhone
        Implements ISoftPhone

        Private ReadOnly socket As UdpClient
        Friend ReadOnly Contact As String
        Private ReadOnly lines As New ConcurrentDictionary(Of String, PhoneLine)
        Private ReadOnly calls As New Dictionary(Of String, PhoneCall)
        ' Registering, unregistering and closing run one after another, off the caller's thread.
        Private work As Task = Task.CompletedTask
        Private closed As Boolean

        Public Event IncomingCall As EventHandler(Of VoIPEventArgs(Of IPhoneCall)) Implements ISoftPhone.IncomingCall

        Friend Sub New(localIp As IPAddress, socket As UdpClient)
            Me.socket = socket
            Contact = localIp.ToString() & ":" & CType(socket.Client.LocalEndPoint, IPEndPoint).Port
            Call New Thread(AddressOf Receive) With {.IsBackground = True}.Start()
        End Sub

        Public Function CreatePhoneLine(account As SIPAccount) As IPhoneLine Implements ISoftPhone.CreatePhoneLine
            Dim line As New PhoneLine(Me, account)
            lines(line.CallId) = line
            Return line
        End Function

        Public Sub RegisterPhoneLine(line As IPhoneLine) Implements ISoftPhone.RegisterPhoneLine
            work = work.ContinueWith(Sub(done) DirectCast(line, PhoneLine).Register(3600))
        End Sub

        Public Sub UnregisterPhoneLine(line As IPhoneLine) Implements ISoftPhone.UnregisterPhoneLine
            work = work.ContinueWith(Sub(done) DirectCast(line, PhoneLine).Register(0))
        End Sub

        ' Frees the UDP port once what was queued before is done; the receiving thread then ends.
        Public Sub Close() Implements ISoftPhone.Close
            work = work.ContinueWith(Sub(done)
                                         closed = True
                                         socket.Close()
                                     End Sub)
        End Sub

        Friend Sub Send(message As String, target As IPEndPoint)
            Dim data = Encoding.UTF8.GetBytes(message)
            socket.Send(data, data.Length, target)
        End Sub

        Private Sub Receive()
            Do
                Dim source As IPEndPoint = Nothing
                Dim message As SipMessage
                Try
                    message = New SipMessage(Encoding.UTF8.GetString(socket.Receive(source)))
                Catch ex As Exception When closed
                    Return
                Catch ex As SocketException ' an ICMP "port unreachable" for an earlier send
                    Continue Do
                End Try
                Dim line As PhoneLine = Nothing
                If message.StatusCode > 0 Then
                    If lines.TryGetValue(message.Header("Call-ID"), line) Then line.OnResponse(message)
                Else
                    OnRequest(message, source)
                End If
            Loop
        End Sub

        Private Sub OnRequest(request As SipMessage, source As IPEndPoint)
            Dim callId = request.Header("Call-ID")
            Dim phoneCall As PhoneCall = Nothing
            calls.TryGetValue(callId, phoneCall)
            Select Case request.Method
                Case "INVITE"
                    Dim retransmission = phoneCall IsNot Nothing
                    If Not retransmission Then
                        phoneCall = New PhoneCall(request, source)
                        calls(callId) = phoneCall
                    End If
                    Send(request.Reply(180, "Ringing", phoneCall.Tag), source)
                    If Not retransmission Then RaiseEvent IncomingCall(Me, New VoIPEventArgs(Of IPhoneCall)(phoneCall))
                Case "CANCEL", "BYE"
                    If phoneCall Is Nothing Then
                        Send(request.Reply(481, "Call/Transaction Does Not Exist", SipMessage.NewTag()), source)
                        Return
                    End If
                    Send(request.Reply(200, "OK", phoneCall.Tag), source)
                    If request.Method = "CANCEL" Then Send(phoneCall.Invite.Reply(487, "Request Terminated", phoneCall.Tag), phoneCall.Source)
                    calls.Remove(callId)
                    phoneCall.Complete()
                Case "ACK"
                Case Else
                    Send(request.Reply(501, "Not Implemented", SipMessage.NewTag()), source)
            End Select
        End Sub
    End Class

    Friend Class PhoneLine
        Implements IPhoneLine, ISIPClient

        Private ReadOnly phone As SoftPhone
        Private ReadOnly account As SIPAccount
        Friend ReadOnly CallId As String = Guid.NewGuid().ToString("N")
        Private ReadOnly tag As String = SipMessage.NewTag()
        Private cseq As Integer
        Private ReadOnly responses As New BlockingCollection(Of SipMessage)

        Public Event RegistrationStateChanged As EventHandler(Of RegistrationStateChangedArgs) Implements ISIPClient.RegistrationStateChanged

        Friend Sub New(phone As SoftPhone, account As SIPAccount)
            Me.phone = phone
            Me.account = account
        End Sub

        Friend Sub OnResponse(response As SipMessage)
            If response.StatusCode >= 200 Then responses.Add(response)
        End Sub

        ' REGISTER to the outbound proxy where there is one, else to the domain, at the account's port;
        ' with expires 0 it ends the registration, and raises no event.
        Friend Sub Register(expires As Integer)
            Dim state = RegState.RegistrationFailed
            Try
                Dim host = If(String.IsNullOrEmpty(account.OutboundProxy), account.DomainServerHost, account.OutboundProxy)
                Dim target As New IPEndPoint(Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork), account.DomainServerPort)
                Dim authorization = ""
                Do
                    Dim response = Transaction(target, authorization, expires)
                    If response Is Nothing Then Exit Do
                    If response.StatusCode = 200 Then state = RegState.RegistrationSucceeded
                    If authorization <> "" OrElse (response.StatusCode <> 401 AndAlso response.StatusCode <> 407) Then Exit Do
                    authorization = Digest(response)
                Loop
            Catch ex As SocketException ' the host can't be resolved
            End Try
            If expires > 0 Then RaiseEvent RegistrationStateChanged(Me, New RegistrationStateChangedArgs(state))
        End Sub

        ' Sends the request up to four times, a second apart, and returns its final response, or Nothing.
        Private Function Transaction(target As IPEndPoint, authorization As String, expires As Integer) As SipMessage
            cseq += 1
            Dim aor = "sip:" & account.UserName & "@" & account.DomainServerHost
            Dim request = String.Join(vbCrLf, {
                "REGISTER sip:" & account.DomainServerHost & " SIP/2.0",
                "Via: SIP/2.0/UDP " & phone.Contact & ";rport;branch=z9hG4bK" & SipMessage.NewTag(),
                "Max-Forwards: 70",
                "From: """ & account.DisplayName & """ <" & aor & ">;tag=" & tag,
                "To: <" & aor & ">",
                "Call-ID: " & CallId,
                "CSeq: " & cseq & " REGISTER",
                "Contact: <sip:" & account.UserName & "@" & phone.Contact & ">",
                "Expires: " & expires,
                authorization & "Content-Length: 0", "", ""})
            Dim response As SipMessage = Nothing
            For attempt = 1 To 4
                phone.Send(request, target)
                While responses.TryTake(response, 1000)
                    If response.Header("CSeq") = cseq & " REGISTER" Then Return response
                End While
            Next
            Return Nothing
        End Function

        ' The MD5 digest of the register name and password for a 401 or 407 challenge.
        Private Function Digest(challenge As SipMessage) As String
            Dim proxy = challenge.StatusCode = 407
            Dim header = challenge.Header(If(proxy, "Proxy-Authenticate", "WWW-Authenticate"))
            Dim param = Function(name As String) Regex.Match(header, "\b" & name & "=""?([^"",]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim uri = "sip:" & account.DomainServerHost
            Dim ha1 = Md5(account.RegisterName & ":" & param("realm") & ":" & account.RegisterPassword)
            Dim qopAuth = param("qop").Contains("auth")
            Dim nonce = param("nonce") & If(qopAuth, ":00000001:" & tag & ":auth", "")
            Dim qop = If(qopAuth, ", qop=auth, nc=00000001, cnonce=""" & tag & """", "")
            Dim opaque = If(param("opaque") = "", "", ", opaque=""" & param("opaque") & """")
            Return If(proxy, "Proxy-Authorization", "Authorization") & ": Digest username=""" & account.RegisterName &
                """, realm=""" & param("realm") & """, nonce=""" & param("nonce") & """, uri=""" & uri &
                """, response=""" & Md5(ha1 & ":" & nonce & ":" & Md5("REGISTER:" & uri)) & """, algorithm=MD5" & opaque & qop & vbCrLf
        End Function

        Private Shared Function Md5(text As String) As String
            Using hash = System.Security.Cryptography.MD5.Create()
                Return String.Concat(hash.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class

    Friend Class PhoneCall
        Implements IPhoneCall, IBaseCall

        Friend ReadOnly Invite As SipMessage
        Friend ReadOnly Source As IPEndPoint
        Friend ReadOnly Tag As String = SipMessage.NewTag()

        Public ReadOnly Property DialInfo As DialInfo Implements IPhoneCall.DialInfo
        Public Event CallStateChanged As EventHandler(Of CallStateChangedArgs) Implements IBaseCall.CallStateChanged

        ' The caller's number is the user part of the From header.
        Friend Sub New(invite As SipMessage, source As IPEndPoint)
            Me.Invite = invite
            Me.Source = source
            DialInfo = New DialInfo(Regex.Match(invite.Header("From"), "sips?:([^@;>]*)").Groups(1).Value)
        End Sub

        Friend Sub Complete()
            RaiseEvent CallStateChanged(Me, New CallStateChangedArgs(CallState.Completed))
        End Sub
    End Class

    Friend Class SipMessage
        Private ReadOnly text As String

        Friend Sub New(text As String)
            Me.text = text
        End Sub

        Friend ReadOnly Property Method As String
            Get
                Return Regex.Match(text, "^\S*").Value
            End Get
        End Property

        ' 0 for a request.
        Friend ReadOnly Property StatusCode As Integer
            Get
                Return CInt(Val(Regex.Match(text, "^SIP/2\.0 (\d{3})").Groups(1).Value))
            End Get
        End Property

        Friend Function Header(name As String) As String
            Return Regex.Match(text, "^" & name & "[ \t]*:[ \t]*([^\r\n]*)", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Groups(1).Value
        End Function

        ' A response to this request, sent back with its Via, From, Call-ID and CSeq, and a To tag.
        Friend Function Reply(code As Integer, reason As String, toTag As String) As String
            Dim copied = From m In Regex.Matches(text, "^(Via|From|Call-ID|CSeq)[ \t]*:[^\r\n]*", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Cast(Of Match)() Select m.Value
            Dim [to] = "To: " & Header("To") & If(Header("To").Contains(";tag="), "", ";tag=" & toTag)
            Return String.Join(vbCrLf, {"SIP/2.0 " & code & " " & reason}.Concat(copied).Concat({[to], "Content-Length: 0", "", ""}))
        End Function

        Friend Shared Function NewTag() As String
            Return Guid.NewGuid().ToString("N").Substring(0, 10)
        End Function
    End Class
End Namespace
