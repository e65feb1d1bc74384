' Tests of what the program does, through PhoneForm as the program runs it, with the
' licence server's stand-in running and the SIP peer played on loopback by Peer.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each test gets its own peer port where it can, because a Phone's form stays open after Dispose.
''' A line left registered by an earlier test could otherwise still reach a later test's peer. Port
''' 5060 is kept for the built-in account.
''' </summary>
Public Class PhoneFormTests
    ''' <summary>
    ''' This is the label text the tests expect once a registration has succeeded.
    ''' </summary>
    Private Const Success = "Anmeldung erfolgreich"
    Private Const BuiltInUser = "0210000000", BuiltInPassword = "<sip-password>"

    ' The settings file as "Anmeldung Speichern" writes it, for an account at 127.0.0.1 and the port given.
    Private Shared Function Settings(port As Integer, Optional user As String = "0441112233", Optional password As String = "secret", Optional swisscom As String = "#FALSE#") As String()
        Return {"""" & user & """", """" & user & """", """" & password & """", """127.0.0.1""", """" & port & """", swisscom, "#FALSE#"}
    End Function

    ' Answers the hidden "Lizenz Test" with the code given, as a user does; returns the licence message then shown.
    Private Shared Function LicenceTest(phone As Phone, code As String) As String
        ' The double-click must open an input dialog whose message is "Lizenz Test". Answer types
        ' the code into it and presses its default button.
        phone.Raise("lbl_LizenzTest", "OnDoubleClick")
        Assert.Equal("Lizenz Test", phone.Answer(code))
        ' For a refused code, WaitFor gives up after five seconds and returns whatever the label
        ' then shows. That is how a refusal is observed.
        Return phone.WaitFor("lblLicenseMsg", "Ihre VoIP Lizenz ist aktiv.")
    End Function

    <Fact>
    Public Sub LicenceServerRefusesAtStart()
        ' No peer listens on port 5999, so only the licence check is tested here, and the licence
        ' server answers 0.
        Using phone As New Phone(Settings(5999))
            Assert.Equal("Sie besitzen noch keine VoIP Lizenz.", phone.Text("lblLicenseMsg"))
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsRegisterAtStart()
        Using peer As New Peer("127.0.0.1", 5070), phone As New Phone(Settings(5070))
            ' Register returns only once the phone has sent an authorized REGISTER with Expires
            ' 3600, so the later checks run after the start-up registration.
            Assert.StartsWith("REGISTER sip:127.0.0.1 SIP/2.0", peer.Register("0441112233", "secret"))
            Assert.Equal("0441112233", phone.Text("txtUserName"))
            Assert.Equal(Success, phone.WaitFor("labelCallStateInfo", Success))
            Assert.Equal("Food-Delivery.NET VOIP - Online", phone.Text("PhoneForm"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableSettingsFallBackToTheTestAccount_WhichCanBeSavedAgain()
        Using peer As New Peer("127.0.0.1", 5060), phone As New Phone({"""test"""})
            Assert.Contains("<sip:" & BuiltInUser & "@sip.netvoip.ch>", peer.Register(BuiltInUser, BuiltInPassword))
            Assert.Equal("test", phone.Text("txtDomainName"))
            phone.Raise("cmdSave", "OnClick")
            ' Waiting for the re-registration that saving starts makes sure the file has been
            ' written before it is read.
            peer.Register(BuiltInUser, BuiltInPassword)
            ' The file holds what the fields show, "test" and port 5060, not the built-in
            ' credentials.
            Assert.Equal({"""test""", """test""", """test""", """test""", """5060""", "#FALSE#", "#FALSE#"}, File.ReadAllLines(Path.Combine(phone.Folder, "FD_NET_VOIP_Settings_3.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesTheSettingsAndRegistersWithThem_EndingTheOldRegistration()
        Using peer As New Peer("127.0.0.1", 5071), newPeer As New Peer("127.0.0.1", 5077), phone As New Phone(Settings(5071))
            ' Comparing the Contact headers proves that the unregistering REGISTER came from the
            ' same local address and port as the first registration.
            Dim contact = Function(request As String) Regex.Match(request, "^Contact: .*$", RegexOptions.Multiline).Value
            Dim registered = contact(peer.Register("0441112233", "secret"))
            phone.SetText("txtUserName", "0449998877")
            phone.SetText("txtRegisterName", "0449998877")
            phone.SetText("txtRegisterPwd", "neu")
            phone.SetText("txtPortName", "5077")
            phone.Raise("cmdSave", "OnClick")
            ' Each peer buffers its own datagrams, so waiting for the new registration first does
            ' not lose an unregister that reaches the old peer earlier.
            Assert.Contains("<sip:0449998877@127.0.0.1>", newPeer.Register("0449998877", "neu"))
            ' expires:=0 makes Register skip any refresh and return the request that ends the old
            ' registration.
            Assert.Equal(registered, contact(peer.Register("0441112233", "secret", expires:=0)))
            Assert.Equal(Success, phone.WaitFor("labelCallStateInfo", Success))
            Assert.Equal(Settings(5077, "0449998877", "neu"), File.ReadAllLines(Path.Combine(phone.Folder, "FD_NET_VOIP_Settings_3.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub TestButtonRegistersTheBuiltInAccount()
        Using peer As New Peer("127.0.0.1", 5060), phone As New Phone(Nothing)
            ' Without a settings file, the phone registers the built-in account at start; this
            ' waits for that before the button is pressed.
            peer.Register(BuiltInUser, BuiltInPassword)
            phone.SetText("txtUserName", "someone")
            phone.Raise("cmdTest", "OnClick")
            Assert.StartsWith("REGISTER sip:sip.netvoip.ch SIP/2.0", peer.Register(BuiltInUser, BuiltInPassword))
            Assert.Equal(Success, phone.WaitFor("labelCallStateInfo", Success))
            ' After the test registration, a dialog must name the built-in number.
            Assert.Contains("Telefonnummer 0210000000", phone.Answer())
            Assert.Equal("test", phone.Text("txtUserName"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedPasswordAndPortThatIsNoNumberShowFailures()
        Using peer As New Peer("127.0.0.1", 5072), phone As New Phone(Settings(5072, password:="falsch"))
            ' The phone's digest is built from "falsch", so the peer answers 403, and the label
            ' must then show the failed state.
            peer.Register("0441112233", "secret")
            Assert.Equal("RegistrationFailed", phone.WaitFor("labelCallStateInfo", "RegistrationFailed"))
            phone.SetText("txtPortName", "fünf")
            phone.Raise("cmdSave", "OnClick")
            ' The expected text is taken from Convert.ToInt32 itself, so the test holds whatever
            ' the runtime's language.
            Assert.Equal(Assert.Throws(Of FormatException)(Function() Convert.ToInt32("fünf")).Message, phone.Answer())
        End Using
    End Sub

    <Fact>
    Public Sub TheCheckedProxyGetsTheRegister_TheTestAccountNone()
        Using swisscom As New Peer("127.0.0.2", 5073), upc As New Peer("127.0.0.3", 5073), builtIn As New Peer("127.0.0.1", 5060),
              phone As New Phone(Settings(5073, swisscom:="#TRUE#"))
            Assert.StartsWith("REGISTER sip:127.0.0.1 SIP/2.0", swisscom.Register("0441112233", "secret"))
            phone.Check("checkUPC")
            ' Checking UPC must clear the Swisscom box, so that only one proxy is chosen.
            Assert.False(phone.Checked("checkSwisscom"))
            phone.Raise("cmdSave", "OnClick")
            upc.Register("0441112233", "secret")
            phone.SetText("txtUserName", "test")
            phone.Raise("cmdSave", "OnClick")
            builtIn.Register(BuiltInUser, BuiltInPassword)
            Assert.Equal(Success, phone.WaitFor("labelCallStateInfo", Success))
        End Using
    End Sub

    <Fact>
    Public Sub LicensedCallGoesIntoTheCallList()
        Using peer As New Peer("127.0.0.1", 5074), phone As New Phone(Settings(5074))
            peer.Register("0441112233", "secret")
            ' The licence must be on before the call, or the number would not be written.
            LicenceTest(phone, "Valletor_01")
            Assert.StartsWith("SIP/2.0 180 Ringing", peer.Invite("+41441234567"))
            Assert.Equal("Die Nummer wurde in die Anruferliste übertragen.", phone.WaitFor("lblNummerInDB", "Die Nummer wurde in die Anruferliste übertragen."))
            Assert.Equal("Anruf", phone.Text("labelCallStateInfo"))
            Assert.Equal("+41441234567", phone.Text("lblCallerID"))
            Dim row = phone.CallList().Single()
            ' The caller's "+41441234567" must be stored as "0441234567", with today's date as
            ' dd/MM/yyyy and flag_Kunde False.
            Assert.Equal({"0441234567", Date.Now.ToString("dd/MM/yyyy"), "False"}, {row(0), row(1), CStr(row(4))})
            ' The OLE date must lie within the last minute, which ties it to the moment of the
            ' call.
            Assert.InRange(CDbl(row(2)), Date.Now.AddMinutes(-1).ToOADate(), Date.Now.ToOADate())
            Assert.Matches("^\d\d:\d\d:\d\d$", CStr(row(3)))
        End Using
    End Sub

    <Fact>
    Public Sub CallerHangingUpCompletesTheCall_WhichWithoutLicenceIsNotWritten()
        Using peer As New Peer("127.0.0.1", 5075), phone As New Phone(Settings(5075))
            peer.Register("0441112233", "secret")
            peer.Invite("+41441234567")
            ' Without a licence, the call opens a dialog instead of writing a row. Answer closes
            ' the dialog so the form can go on.
            Assert.Equal("Sie haben noch keine VoIP Lizenz erworben.", phone.Answer())
            Assert.Equal("+41441234567", phone.Text("lblCallerID"))
            Assert.Empty(phone.CallList())
            Dim answers = peer.Cancel("+41441234567")
            Assert.Contains("SIP/2.0 200 OK", answers)
            Assert.Contains("SIP/2.0 487 Request Terminated", answers)
            ' Only the CANCEL completes the call; the phone never answered it.
            Assert.Equal("Completed", phone.WaitFor("labelCallStateInfo", "Completed"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceTestTurnsTheLicenceOnForItsCodeOnly()
        Using phone As New Phone(Settings(5999))
            ' A wrong code must leave the licence off, and the right code must then turn it on in
            ' the same form.
            Assert.Equal("Sie besitzen noch keine VoIP Lizenz.", LicenceTest(phone, "Valletor_02"))
            Assert.Equal("Ihre VoIP Lizenz ist aktiv.", LicenceTest(phone, "Valletor_01"))
        End Using
    End Sub

    <Fact>
    Public Sub DbWriteTestWritesItsRow()
        Using phone As New Phone(Settings(5999))
            phone.Raise("Button1", "OnClick")
            ' Button1 writes one row with a fixed number into the otherwise empty call list.
            Assert.Equal("0440000000", phone.CallList().Single()(0))
        End Using
    End Sub
End Class
