Imports Ozeki.VoIP
Imports Ozeki.Media
Imports Ozeki.Common
Imports System.Net
Imports System.IO

Public Class PhoneForm
    Private InitLicense As Integer
    ''' <summary>
    ''' Holds the current call; set when a call comes in and cleared when that call reaches
    ''' Completed, so it is Nothing between calls.
    ''' </summary>
    Private phoneCall As IPhoneCall
    Private phoneLine As IPhoneLine
    ''' <summary>
    ''' Last registration state reported for the line; written on the SDK's event thread before the
    ''' UI update is marshalled.
    ''' </summary>
    Private phoneLineInformation As RegState
    Private softPhone As ISoftPhone
    Private inComingCall As Boolean
    ''' <summary>
    ''' Raw text of the license server's reply; WriteNumberToDB treats only "1" as licensed.
    ''' </summary>
    Private myVoIPLicense As String
    ''' <summary>
    ''' Account values used by InitializeSoftPhone; ReadUserVOIPSettings, cmdSave_Click and
    ''' cmdTest_Click overwrite them from the settings file, the text boxes or these same defaults.
    ''' </summary>
    Dim myUserName As String = "0210000000"
    Dim myRegisterName As String = "0210000000"
    Dim myUserPwd As String = "<sip-password>"
    Dim myDomainName As String = "sip.netvoip.ch"
    Dim myPortName As String = "5060"
    Dim myProxyNameSwisscom As String = "fs1.ims.swisscom.ch"
    Dim myProxyNameUPC As String = "b2bsip001.upc-cablecom.ch"
    ''' <summary>
    ''' At most one proxy flag is expected to be set, because the two checkbox handlers untick each
    ''' other; if both were set, the Swisscom branch in InitializeSoftPhone wins.
    ''' </summary>
    Dim mySwisscomProxy As Boolean = False
    Dim myUPCProxy As Boolean = False
    ''' <summary>
    ''' Filled by CheckUserLicense from the registry during Load and used as the folder of the
    ''' database file for every insert.
    ''' </summary>
    Private DBLocation As String
    ' --- Purpose: At the loading of the form look if user has already a license.
    Private Sub PhoneForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runs a blocking web request before the form is shown, so the label reflects the server
        ' reply from the start.
        myVoIPLicense = CheckUserLicense()
        ' Only a reply comparing equal to 0 gives the no-license text; any other reply shows the
        ' active text, while WriteNumberToDB still requires exactly "1".
        If myVoIPLicense = 0 Then
            lblLicenseMsg.Text = "Sie besitzen noch keine VoIP Lizenz."
        Else
            lblLicenseMsg.Text = "Ihre VoIP Lizenz ist aktiv."
        End If

    End Sub


    ' --- Purpose: If an incomming call detected: 1. it passes the consumers' phonecall object. 
    ' -                                           2. Pass the number to WriteNumberToDB 
    Private Sub softPhone_IncomingCall(ByVal sender As Object, ByVal e As VoIPEventArgs(Of IPhoneCall))
        ' connecting to the GUI thread 
        InvokeGUIThread(Sub()
                            labelCallStateInfo.Text = "Anruf"
                            ' The label text is reused as the number written to the call list, so
                            ' whatever CallerID formats to here is what gets stored.
                            lblCallerID.Text = String.Format("{0}", e.Item.DialInfo.CallerID)

                            ' connecting to the call events 
                            phoneCall = e.Item
                            WireUpCallEvents()
                            inComingCall = True

                            'Write the caller's number into the call list
                            WriteNumberToDB(myVoIPLicense, lblCallerID.Text)

                        End Sub)
    End Sub


    Private Sub phoneLine_RegistrationStateChanged(ByVal sender As Object, ByVal e As RegistrationStateChangedArgs)
        phoneLineInformation = e.State
        InvokeGUIThread(Sub()
                            ' Only success changes the window title; every other state is shown by
                            ' its enum name.
                            If e.State = RegState.RegistrationSucceeded Then
                                Me.Text = "Food-Delivery.NET VOIP - Online"
                                labelCallStateInfo.Text = "Anmeldung erfolgreich"
                            Else
                                labelCallStateInfo.Text = e.State.ToString()

                            End If

                        End Sub)
    End Sub


    Private Sub phoneCall_CallStateChanged(ByVal sender As Object, ByVal e As CallStateChangedArgs)
        ' Only the label update is marshalled; the Select below runs on the SDK's event thread.
        InvokeGUIThread(Sub() labelCallStateInfo.Text = e.State.ToString())
        Select Case e.State
            Case CallState.Initiate
            Case CallState.Answered

            Case CallState.Completed

                ' Handlers are removed before the field is cleared, because WireDownCallEvents
                ' reads phoneCall and would skip the removal if it were already Nothing.
                WireDownCallEvents()
                phoneCall = Nothing


            Case Else

        End Select
    End Sub

    Private Sub InitializeSoftPhone()
        Try
            ' The SDK license is set on every call, before any softphone is created.
            LicenseManager.Instance.SetLicense("<ozeki-license-id>", "<ozeki-license-key>")
            ' Release the line and softphone made before, so that they take no more calls and free their port.
            If phoneLine IsNot Nothing Then
                RemoveHandler CType(phoneLine, ISIPClient).RegistrationStateChanged, AddressOf phoneLine_RegistrationStateChanged
                softPhone.UnregisterPhoneLine(phoneLine)
                phoneLine = Nothing
            End If
            If softPhone IsNot Nothing Then
                RemoveHandler softPhone.IncomingCall, AddressOf softPhone_IncomingCall
                softPhone.Close()
            End If
            Dim localIp = SoftPhoneFactory.GetLocalIP()
            ' Media ports are taken from the range 5000 to 10000 on the detected local address.
            softPhone = SoftPhoneFactory.CreateSoftPhone(localIp, 5000, 10000)
            AddHandler softPhone.IncomingCall, AddressOf softPhone_IncomingCall

            ' Checking user input for swisscom proxy server.
            If mySwisscomProxy = True Then
                phoneLine = softPhone.CreatePhoneLine(New SIPAccount(True, "FoodDelivery.NET-VOIP", myUserName, myRegisterName, myUserPwd, myDomainName, Convert.ToInt32(myPortName), myProxyNameSwisscom))
            ElseIf myUPCProxy = True Then
                phoneLine = softPhone.CreatePhoneLine(New SIPAccount(True, "FoodDelivery.NET-VOIP", myUserName, myRegisterName, myUserPwd, myDomainName, Convert.ToInt32(myPortName), myProxyNameUPC))
            Else
                phoneLine = softPhone.CreatePhoneLine(New SIPAccount(True, "FoodDelivery.NET-VOIP", myUserName, myRegisterName, myUserPwd, myDomainName, Convert.ToInt32(myPortName)))
            End If
            ' The handler is attached before RegisterPhoneLine so the first state changes of this
            ' registration are seen.
            AddHandler CType(phoneLine, ISIPClient).RegistrationStateChanged, AddressOf phoneLine_RegistrationStateChanged
            softPhone.RegisterPhoneLine(phoneLine)
        Catch exception As System.Exception
            ' An SDKException with ErrorCode 30000 is swallowed silently; every other exception is
            ' shown as a message box and the method returns.
            If Not (TypeOf exception Is SDKException AndAlso DirectCast(exception, SDKException).ErrorCode = 30000) Then MessageBox.Show(exception.Message)
        End Try
    End Sub

    Private Sub WireUpCallEvents()
        AddHandler CType(phoneCall, IBaseCall).CallStateChanged, AddressOf phoneCall_CallStateChanged
    End Sub

    Private Sub WireDownCallEvents()
        If phoneCall IsNot Nothing Then
            RemoveHandler CType(phoneCall, IBaseCall).CallStateChanged, AddressOf phoneCall_CallStateChanged
        End If
    End Sub

    Private Sub InvokeGUIThread(ByVal action As Action)
        ' Invoke blocks the calling thread until the action has run on the form's thread.
        Me.Invoke(action)
    End Sub

    'Not inputs needed.
    Private Sub cmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        ' The boxes show "test" while the fields get the default account; saving with user name
        ' "test" later maps back to those defaults.
        txtUserName.Text = "test"
        txtRegisterName.Text = "test"
        txtRegisterPwd.Text = "test"
        txtDomainName.Text = "test"
        txtPortName.Text = "5060"
        checkSwisscom.Checked = False
        checkUPC.Checked = False
        myUserName = "0210000000"
        myRegisterName = "0210000000"
        myUserPwd = "<sip-password>"
        myDomainName = "sip.netvoip.ch"
        myPortName = "5060"
        mySwisscomProxy = False
        myUPCProxy = False
        InitializeSoftPhone()

        MsgBox("Sie können die Funktion testen indem Sie die Telefonnummer 0210000000 wählen.")
    End Sub


    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click

        ' Write user inputs into a file for later use.
        FileOpen(1, "FD_NET_VOIP_Settings_3.txt", OpenMode.Output)
        WriteLine(1, txtUserName.Text)
        WriteLine(1, txtRegisterName.Text)
        WriteLine(1, txtRegisterPwd.Text)
        WriteLine(1, txtDomainName.Text)
        WriteLine(1, txtPortName.Text)
        ' The seven values are written in a fixed order that ReadUserVOIPSettings reads back one
        ' by one, so both lists must change together.
        WriteLine(1, checkSwisscom.Checked)
        WriteLine(1, checkUPC.Checked)
        FileClose()

        ' The comparison is case-sensitive after trimming, so "Test" is used as a real user name.
        If Trim(txtUserName.Text) = "test" Then
            myUserName = "0210000000"
            myRegisterName = "0210000000"
            myUserPwd = "<sip-password>"
            myDomainName = "sip.netvoip.ch"
            myPortName = "5060"
            mySwisscomProxy = False
            myUPCProxy = False
        Else
            ' The entered text is taken as is, including the port text, which is only converted
            ' inside InitializeSoftPhone.
            myUserName = txtUserName.Text
            myRegisterName = txtRegisterName.Text
            myUserPwd = txtRegisterPwd.Text
            myDomainName = txtDomainName.Text
            myPortName = txtPortName.Text
            mySwisscomProxy = checkSwisscom.Checked
            myUPCProxy = checkUPC.Checked
        End If

        'Call InitializeSoftPhone
        InitializeSoftPhone()
    End Sub


    Private Sub ReadUserVOIPSettings()
        'Open file and read into textboxes.

        Try
            ' Reads in the same order cmdSave_Click writes; a missing or short file throws and
            ' falls into the Catch.
            FileOpen(1, "FD_NET_VOIP_Settings_3.txt", OpenMode.Input)
            Input(1, txtUserName.Text)
            Input(1, txtRegisterName.Text)
            Input(1, txtRegisterPwd.Text)
            Input(1, txtDomainName.Text)
            Input(1, txtPortName.Text)
            Input(1, checkSwisscom.Checked)
            Input(1, checkUPC.Checked)
            FileClose()

            myUserName = txtUserName.Text
            myRegisterName = txtRegisterName.Text
            myUserPwd = txtRegisterPwd.Text
            myDomainName = txtDomainName.Text
            myPortName = txtPortName.Text
            mySwisscomProxy = checkSwisscom.Checked
            myUPCProxy = checkUPC.Checked

            ' Applied after the copy, so a stored "test" user always ends up on the default
            ' account whatever else the file held.
            If Trim(txtUserName.Text) = "test" Then
                myUserName = "0210000000"
                myRegisterName = "0210000000"
                myUserPwd = "<sip-password>"
                myDomainName = "sip.netvoip.ch"
                myPortName = "5060"
                mySwisscomProxy = False
                myUPCProxy = False
            End If
        Catch ex As Exception
            'If the settings cannot be read, reset fields to the test account.
            FileClose()
            txtUserName.Text = "test"
            txtRegisterName.Text = "test"
            txtRegisterPwd.Text = "test"
            txtDomainName.Text = "test"
            txtPortName.Text = "5060"
            myUserName = "0210000000"
            myRegisterName = "0210000000"
            myUserPwd = "<sip-password>"
            myDomainName = "sip.netvoip.ch"
            myPortName = "5060"
            mySwisscomProxy = False
            myUPCProxy = False
        End Try
        ' Runs whether or not the file was read, so the phone always starts with some account.
        InitializeSoftPhone()
    End Sub

    ' --- Purpose: Starts the VoIP_CallerID Application with whatever input he Caller-ID is submiting. 
    Private Sub StartCallerIDApp(ByVal funcCallerID As String)
        Dim psi As ProcessStartInfo = New ProcessStartInfo()
        psi.FileName = "VoIP_CallerID.exe"
        ' License text and caller ID are joined with no separator, e.g. "1" and "0441234567" give
        ' the argument "10441234567".
        psi.Arguments = myVoIPLicense & funcCallerID
        psi.UseShellExecute = True
        psi.WindowStyle = ProcessWindowStyle.Normal
        Dim p As Process = Process.Start(psi)
    End Sub

    Private Sub PhoneForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Settings are read and the phone is initialized after the form is first displayed; the
        ' license check has already run in Load.
        ReadUserVOIPSettings() 'Read user inputs from File
    End Sub

    Private Function CheckUserLicense()
        Dim myURL As String = "www.license-server.example"
        ' Falls back to "DEMO" when no name is stored in the registry.
        Dim pID1 As String = GetSetting("Food-Delivery Pro.NETLogin", "User", "Name", "DEMO") 'Reads the registry Name
        ' The stored password is a space-separated list of numbers that StringFromHex turns into
        ' characters.
        Dim pID2 As String = StringFromHex(GetSetting("Food-Delivery Pro.NETLogin", "User", "PWD", " &H44 &H45 &H4D &H4F")) 'Reads the registry Password.
        ' An empty default leaves DBLocation empty, so the database path becomes the bare file
        ' name prefixed by a backslash.
        DBLocation = GetSetting("Food-Delivery Pro.NETSettings", "DB", "Root", "")

        Dim webRequest As System.Net.WebRequest
        Dim webResponse As System.Net.WebResponse
        Dim reader As StreamReader

        ' Sets TLS 1.2 for the whole process before the request is created.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        webRequest = System.Net.WebRequest.Create("https://" & myURL & "/rootFoodDeliveryProNet/System/FoodDeliveryProNet_VoIP_Permission.asp?id1=" & pID1 & "&id2=" & pID2)
        webResponse = webRequest.GetResponse
        reader = New StreamReader(webResponse.GetResponseStream)
        Dim TempString
        ' The whole response body is returned unparsed as the license value.
        TempString = reader.ReadToEnd
        'TempString returns the value 1 if user has a VoIP license.

        Return TempString
    End Function

    ''' <summary>
    ''' Turns each space-separated token into one character, e.g. "&amp;H41 &amp;H42" gives "AB",
    ''' since CInt accepts the &amp;H hex prefix.
    ''' </summary>
    Function StringFromHex(ByVal EvalString As String) As String
        Dim Result As String = ""
        Dim TempStr As String = ""
        Dim StrArr() As String
        Dim I As Integer, N As Integer

        'Password umkehren from Tint to String. Old code from NetLogin.vb

        'Make sure that string contains valid data
        EvalString = Trim(EvalString)
        ' An input of only spaces trims to empty and returns "".
        If Len(EvalString) = 0 Then
            StringFromHex = ""
        Else
            'Split string into words
            StrArr = Split(EvalString, " ")
            N = UBound(StrArr)

            For I = 0 To N
                'Convert to text
                Result = Result & Chr(CInt(StrArr(I)))
            Next
            'Return result
            TempStr = Result
            StringFromHex = TempStr
        End If

    End Function


    Private Sub WriteNumberToDB(ByVal funcLicence, ByVal funcPhoneNbr)
        ' Only the exact text "1" writes to the database; anything else shows the no-license
        ' message instead.
        If funcLicence = "1" Then
            Dim Password As String
            Password = "<database-password>"
            Dim Conn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBLocation & "\DBFoodDeliveryPro.mdb;Persist Security Info=False;Jet OLEDB:Database Password=" & Password & ";")
            Dim oCmd As New OleDb.OleDbCommand

            Conn.Open()
            oCmd.Connection = Conn
            'Delete +41 and replace with 0
            funcPhoneNbr = Replace(funcPhoneNbr, "+41", "0")
            funcPhoneNbr = Replace(funcPhoneNbr, "+49", "")
            funcPhoneNbr = Replace(funcPhoneNbr, "+43", "")

            ' OleDb binds the ? markers by position, so the parameters below must be added in
            ' column order; their names are not used for matching.
            oCmd.CommandText = "INSERT INTO tbl_Verwaltung_Anruferliste (txt_Telefon, txt_Datum, lng_Datum, txt_Zeit, flag_Kunde) VALUES (?, ?, ?, ?, false)"
            oCmd.Parameters.AddWithValue("@Telefon", CStr(funcPhoneNbr))
            ' The date is stored twice: as dd/MM/yyyy text and as an OLE Automation double in
            ' lng_Datum.
            oCmd.Parameters.AddWithValue("@Datum", DateTime.Now.ToString("dd/MM/yyyy"))
            oCmd.Parameters.AddWithValue("@lngDatum", DateTime.Now.ToOADate)
            oCmd.Parameters.AddWithValue("@Zeit", DateTime.Now.ToString("HH:mm:ss"))
            oCmd.ExecuteNonQuery()
            Conn.Close()
            ' The beep and label text come only after the insert succeeds; a failed Open or insert
            ' throws out of the method first.
            Beep()
            lblNummerInDB.Text = "Die Nummer wurde in die Anruferliste übertragen."
        Else
            MsgBox("Sie haben noch keine VoIP Lizenz erworben.")
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim Password As String
        Password = "<database-password>"
        Dim Conn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBLocation & "\DBFoodDeliveryPro.mdb;Persist Security Info=False;Jet OLEDB:Database Password=" & Password & ";")
        Dim oCmd As New OleDb.OleDbCommand

        Conn.Open()
        oCmd.Connection = Conn
        ' Inserts a fixed sample number, normalised the same way as +41 in WriteNumberToDB, with
        ' the values built into the SQL text rather than passed as parameters.
        Dim myTel As String = "+41440000000"
        myTel = Replace(myTel, "+41", "0")
        oCmd.CommandText = "INSERT INTO tbl_Verwaltung_Anruferliste (txt_Telefon, txt_Datum, lng_Datum, txt_Zeit, flag_Kunde) VALUES ('" & myTel & "', '" & DateTime.Now.ToString("dd/MM/yyyy") & "', " & DateTime.Now.ToOADate & ", '" & DateTime.Now.ToString("HH:mm:ss") & "', false)"
        oCmd.ExecuteNonQuery()
    End Sub

    Private Sub lbl_LizenzTest_DoubleClick(sender As Object, e As EventArgs) Handles lbl_LizenzTest.DoubleClick
        Dim chk As String = InputBox("Lizenz Test", "", "")
        ' A match sets the license only in memory for this session; nothing is saved, so the next
        ' start asks the server again.
        If chk = "Valletor_01" Then
            myVoIPLicense = 1
            lblLicenseMsg.Text = "Ihre VoIP Lizenz ist aktiv."
        End If
    End Sub

    Private Sub checkSwisscom_CheckedChanged(sender As Object, e As EventArgs) Handles checkSwisscom.CheckedChanged
        ' Together with checkUPC_CheckedChanged this keeps at most one proxy box ticked; unticking
        ' a box changes nothing.
        If checkSwisscom.Checked Then checkUPC.Checked = False
    End Sub

    Private Sub checkUPC_CheckedChanged(sender As Object, e As EventArgs) Handles checkUPC.CheckedChanged
        If checkUPC.Checked Then checkSwisscom.Checked = False
    End Sub
End Class
