<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PhoneForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PhoneForm))
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.lblCallerID = New System.Windows.Forms.Label()
        Me.labelCallStateInfo = New System.Windows.Forms.Label()
        Me.panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtRegisterName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtRegisterPwd = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDomainName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPortName = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.checkSwisscom = New System.Windows.Forms.CheckBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblLicenseMsg = New System.Windows.Forms.Label()
        Me.lblNummerInDB = New System.Windows.Forms.Label()
        Me.lbl_LizenzTest = New System.Windows.Forms.Label()
        Me.checkUPC = New System.Windows.Forms.CheckBox()
        Me.panel1.SuspendLayout()
        Me.panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'panel1
        '
        Me.panel1.BackColor = System.Drawing.Color.White
        Me.panel1.Controls.Add(Me.lblCallerID)
        Me.panel1.Controls.Add(Me.labelCallStateInfo)
        Me.panel1.Location = New System.Drawing.Point(3, 4)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(237, 68)
        Me.panel1.TabIndex = 18
        '
        'lblCallerID
        '
        Me.lblCallerID.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblCallerID.Location = New System.Drawing.Point(5, 33)
        Me.lblCallerID.Name = "lblCallerID"
        Me.lblCallerID.Size = New System.Drawing.Size(229, 24)
        Me.lblCallerID.TabIndex = 4
        Me.lblCallerID.Text = "-"
        Me.lblCallerID.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labelCallStateInfo
        '
        Me.labelCallStateInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.labelCallStateInfo.Location = New System.Drawing.Point(5, 7)
        Me.labelCallStateInfo.Name = "labelCallStateInfo"
        Me.labelCallStateInfo.Size = New System.Drawing.Size(229, 24)
        Me.labelCallStateInfo.TabIndex = 0
        Me.labelCallStateInfo.Text = "No connection"
        Me.labelCallStateInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'panel2
        '
        Me.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel2.Controls.Add(Me.panel1)
        Me.panel2.Location = New System.Drawing.Point(12, 7)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(245, 78)
        Me.panel2.TabIndex = 22
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 114)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "User Name"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(98, 111)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(159, 20)
        Me.txtUserName.TabIndex = 24
        Me.txtUserName.Text = "test"
        '
        'txtRegisterName
        '
        Me.txtRegisterName.Location = New System.Drawing.Point(99, 137)
        Me.txtRegisterName.Name = "txtRegisterName"
        Me.txtRegisterName.Size = New System.Drawing.Size(159, 20)
        Me.txtRegisterName.TabIndex = 26
        Me.txtRegisterName.Text = "test"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 140)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Register Name"
        '
        'txtRegisterPwd
        '
        Me.txtRegisterPwd.Location = New System.Drawing.Point(99, 163)
        Me.txtRegisterPwd.Name = "txtRegisterPwd"
        Me.txtRegisterPwd.Size = New System.Drawing.Size(159, 20)
        Me.txtRegisterPwd.TabIndex = 28
        Me.txtRegisterPwd.Text = "test"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 166)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(50, 13)
        Me.Label3.TabIndex = 27
        Me.Label3.Text = "Passwort"
        '
        'txtDomainName
        '
        Me.txtDomainName.Location = New System.Drawing.Point(99, 189)
        Me.txtDomainName.Name = "txtDomainName"
        Me.txtDomainName.Size = New System.Drawing.Size(159, 20)
        Me.txtDomainName.TabIndex = 30
        Me.txtDomainName.Text = "test"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 192)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(43, 13)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "Domain"
        '
        'txtPortName
        '
        Me.txtPortName.Location = New System.Drawing.Point(99, 215)
        Me.txtPortName.Name = "txtPortName"
        Me.txtPortName.Size = New System.Drawing.Size(159, 20)
        Me.txtPortName.TabIndex = 32
        Me.txtPortName.Text = "5060"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 218)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(26, 13)
        Me.Label5.TabIndex = 31
        Me.Label5.Text = "Port"
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(99, 307)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(158, 23)
        Me.cmdSave.TabIndex = 33
        Me.cmdSave.Text = "Anmeldung Speichern"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdTest
        '
        Me.cmdTest.Location = New System.Drawing.Point(12, 350)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(75, 23)
        Me.cmdTest.TabIndex = 34
        Me.cmdTest.Text = "Test"
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'checkSwisscom
        '
        Me.checkSwisscom.AutoSize = True
        Me.checkSwisscom.Location = New System.Drawing.Point(12, 250)
        Me.checkSwisscom.Name = "checkSwisscom"
        Me.checkSwisscom.Size = New System.Drawing.Size(206, 17)
        Me.checkSwisscom.TabIndex = 35
        Me.checkSwisscom.Text = "Swisscom Proxy:  fs1.ims.swisscom.ch"
        Me.checkSwisscom.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(185, 350)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 23)
        Me.Button1.TabIndex = 36
        Me.Button1.Text = "DB Write Test"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'lblLicenseMsg
        '
        Me.lblLicenseMsg.AutoSize = True
        Me.lblLicenseMsg.Location = New System.Drawing.Point(12, 392)
        Me.lblLicenseMsg.Name = "lblLicenseMsg"
        Me.lblLicenseMsg.Size = New System.Drawing.Size(58, 13)
        Me.lblLicenseMsg.TabIndex = 37
        Me.lblLicenseMsg.Text = "Lizenz Info"
        '
        'lblNummerInDB
        '
        Me.lblNummerInDB.AutoSize = True
        Me.lblNummerInDB.Location = New System.Drawing.Point(12, 88)
        Me.lblNummerInDB.Name = "lblNummerInDB"
        Me.lblNummerInDB.Size = New System.Drawing.Size(96, 13)
        Me.lblNummerInDB.TabIndex = 38
        Me.lblNummerInDB.Text = "Noch keine Anrufe"
        '
        'lbl_LizenzTest
        '
        Me.lbl_LizenzTest.AutoSize = True
        Me.lbl_LizenzTest.Location = New System.Drawing.Point(263, -8)
        Me.lbl_LizenzTest.Name = "lbl_LizenzTest"
        Me.lbl_LizenzTest.Size = New System.Drawing.Size(10, 13)
        Me.lbl_LizenzTest.TabIndex = 39
        Me.lbl_LizenzTest.Text = "."
        '
        'checkUPC
        '
        Me.checkUPC.AutoSize = True
        Me.checkUPC.Location = New System.Drawing.Point(12, 275)
        Me.checkUPC.Name = "checkUPC"
        Me.checkUPC.Size = New System.Drawing.Size(220, 17)
        Me.checkUPC.TabIndex = 40
        Me.checkUPC.Text = "UPC Proxy:  b2bsip001.upc-cablecom.ch"
        Me.checkUPC.UseVisualStyleBackColor = True
        '
        'PhoneForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(270, 415)
        Me.Controls.Add(Me.checkUPC)
        Me.Controls.Add(Me.lbl_LizenzTest)
        Me.Controls.Add(Me.lblNummerInDB)
        Me.Controls.Add(Me.lblLicenseMsg)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.checkSwisscom)
        Me.Controls.Add(Me.cmdTest)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.txtPortName)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtDomainName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtRegisterPwd)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtRegisterName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PhoneForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Loading Connection - Please wait....."
        Me.panel1.ResumeLayout(False)
        Me.panel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents labelCallStateInfo As System.Windows.Forms.Label
    Private WithEvents panel2 As System.Windows.Forms.Panel
    Private WithEvents lblCallerID As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtRegisterName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtRegisterPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDomainName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPortName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents checkSwisscom As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblLicenseMsg As System.Windows.Forms.Label
    Friend WithEvents lblNummerInDB As System.Windows.Forms.Label
    Friend WithEvents lbl_LizenzTest As System.Windows.Forms.Label
    Friend WithEvents checkUPC As System.Windows.Forms.CheckBox
End Class
