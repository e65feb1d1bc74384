' Runs PhoneForm as the program does, on a UI thread that all tests share, with a working folder and a call
' list database of its own, and answers its dialogs as a user does.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports VBNet_Softphone
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Phone
    Implements IDisposable

    Private Shared ReadOnly host As Form = StartHost()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly form As PhoneForm

    Private Shared Function StartHost() As Form
        ' Every form asks the licence server once and keeps its connection open, as a program started once may.
        System.Net.ServicePointManager.DefaultConnectionLimit = 100
        Dim ready As New ManualResetEventSlim()
        Dim created As Form = Nothing
        Dim ui As New Thread(Sub()
                                 created = New Form()
                                 AddHandler created.Load, Sub() ready.Set()
                                 Application.Run(created)
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.Wait()
        Return created
    End Function

    ' Settings: the lines of FD_NET_VOIP_Settings_3.txt, or Nothing for none.
    Public Sub New(settings As String())
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        If settings IsNot Nothing Then File.WriteAllLines("FD_NET_VOIP_Settings_3.txt", settings)
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "DBFoodDeliveryPro.mdb"))
            db.Open()
            Call New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tbl_Verwaltung_Anruferliste.sql")), db).ExecuteNonQuery()
        End Using
        SaveSetting("Food-Delivery Pro.NETSettings", "DB", "Root", Folder)
        Dim shown As New ManualResetEventSlim()
        form = CType(host.Invoke(Function()
                                     Dim created As New PhoneForm()
                                     AddHandler created.Shown, Sub() shown.Set()
                                     created.Show()
                                     Return created
                                 End Function), PhoneForm)
        shown.Wait(30000)
    End Sub

    ' A control's text, or the form's title for "PhoneForm".
    Public Function Text(name As String) As String
        Return CStr(host.Invoke(Function() Find(name).Text))
    End Function

    Public Sub SetText(name As String, value As String)
        host.Invoke(Sub() Find(name).Text = value)
    End Sub

    Public Function Checked(name As String) As Boolean
        Return CBool(host.Invoke(Function() CType(Find(name), CheckBox).Checked))
    End Function

    Public Sub Check(name As String)
        host.Invoke(Sub() CType(Find(name), CheckBox).Checked = True)
    End Sub

    ' Raises a control's event (OnClick, OnDoubleClick) as a user does; returns when it is handled or has opened a dialog.
    Public Sub Raise(name As String, handler As String)
        host.BeginInvoke(Sub() GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Find(name), {EventArgs.Empty}))
        host.Invoke(Sub() Return)
    End Sub

    ' Waits up to five seconds for a control to show the text, and returns what it shows.
    Public Function WaitFor(name As String, expected As String) As String
        For i = 1 To 50
            If Text(name) = expected Then Exit For
            Thread.Sleep(100)
        Next
        Return Text(name)
    End Function

    ' Waits for the dialog that the form opened, types the input where it asks for one, presses its default
    ' button and returns its message.
    Public Function Answer(Optional input As String = Nothing) As String
        For i = 1 To 100
            Dim message = CStr(host.Invoke(Function() AnswerDialog(input)))
            If message IsNot Nothing Then Return message
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Private Function AnswerDialog(input As String) As String
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot host AndAlso TypeOf f IsNot PhoneForm).ToList()
            Dim messageBoxText = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim message = If(messageBoxText Is Nothing, dialog.Controls.OfType(Of Label)().First().Text, CStr(messageBoxText.GetValue(dialog)))
            For Each box In dialog.Controls.OfType(Of TextBox)()
                box.Text = input
            Next
            If dialog.AcceptButton IsNot Nothing Then dialog.AcceptButton.PerformClick() Else dialog.Close()
            Return message
        Next
        Return Nothing
    End Function

    ' The rows of the call list: number, date, OLE date, time, flag_Kunde.
    Public Function CallList() As List(Of Object())
        Using db As New SqliteConnection("Data Source=" & Path.Combine(Folder, "DBFoodDeliveryPro.mdb")), command As New SqliteCommand("SELECT * FROM tbl_Verwaltung_Anruferliste", db)
            db.Open()
            Dim table As New DataTable()
            table.Load(command.ExecuteReader())
            Return table.Rows.Cast(Of DataRow)().Select(Function(row) row.ItemArray).ToList()
        End Using
    End Function

    Private Function Find(name As String) As Control
        Return If(name = form.Name, form, form.Controls.Find(name, True)(0))
    End Function

    ' The form stays open, hidden: its line may still be answered.
    Public Sub Dispose() Implements IDisposable.Dispose
        host.Invoke(Sub() form.Hide())
    End Sub
End Class
