Imports DavLib

Partial Public Class FrmRegDlg
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As BrilariaGroupBox
    Friend WithEvents CopyCodeNumberButton As Button
    Friend WithEvents Code3 As TextBox
    Friend WithEvents Code2 As TextBox
    Friend WithEvents Code4 As TextBox
    Friend WithEvents Code1 As TextBox
    Friend WithEvents BCancel As Button
    Friend WithEvents BOk As Button
    Friend WithEvents Label9 As BrilariaLabel
    Friend WithEvents Serial4 As TextBox
    Friend WithEvents Serial3 As TextBox
    Friend WithEvents Serial2 As TextBox
    Friend WithEvents Serial1 As TextBox
    Friend WithEvents Label4 As BrilariaLabel
    Friend WithEvents Label8 As BrilariaLabel
    Friend WithEvents Label7 As BrilariaLabel
    Friend WithEvents Label6 As BrilariaLabel
    Friend WithEvents Label5 As BrilariaLabel
    Friend WithEvents Label3 As BrilariaLabel
    Friend WithEvents Label2 As BrilariaLabel
    Friend WithEvents CopyFingerprintButton As Button
    Friend WithEvents FingerprintBox As TextBox
    Friend WithEvents Label15 As BrilariaLabel

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmRegDlg))
        Me.GroupBox1 = New LicensingDialog.BrilariaGroupBox()
        Me.CopyFingerprintButton = New System.Windows.Forms.Button()
        Me.FingerprintBox = New System.Windows.Forms.TextBox()
        Me.Label15 = New LicensingDialog.BrilariaLabel()
        Me.CopyCodeNumberButton = New System.Windows.Forms.Button()
        Me.Code3 = New System.Windows.Forms.TextBox()
        Me.Code2 = New System.Windows.Forms.TextBox()
        Me.Code4 = New System.Windows.Forms.TextBox()
        Me.Code1 = New System.Windows.Forms.TextBox()
        Me.BCancel = New System.Windows.Forms.Button()
        Me.BOk = New System.Windows.Forms.Button()
        Me.Label9 = New LicensingDialog.BrilariaLabel()
        Me.Serial4 = New System.Windows.Forms.TextBox()
        Me.Serial3 = New System.Windows.Forms.TextBox()
        Me.Serial2 = New System.Windows.Forms.TextBox()
        Me.Serial1 = New System.Windows.Forms.TextBox()
        Me.Label4 = New LicensingDialog.BrilariaLabel()
        Me.Label8 = New LicensingDialog.BrilariaLabel()
        Me.Label7 = New LicensingDialog.BrilariaLabel()
        Me.Label6 = New LicensingDialog.BrilariaLabel()
        Me.Label5 = New LicensingDialog.BrilariaLabel()
        Me.Label3 = New LicensingDialog.BrilariaLabel()
        Me.Label2 = New LicensingDialog.BrilariaLabel()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.White
        Me.GroupBox1.BorderColor = System.Drawing.Color.LightGray
        Me.GroupBox1.Controls.Add(Me.CopyFingerprintButton)
        Me.GroupBox1.Controls.Add(Me.FingerprintBox)
        Me.GroupBox1.Controls.Add(Me.Label15)
        Me.GroupBox1.Controls.Add(Me.CopyCodeNumberButton)
        Me.GroupBox1.Controls.Add(Me.Code3)
        Me.GroupBox1.Controls.Add(Me.Code2)
        Me.GroupBox1.Controls.Add(Me.Code4)
        Me.GroupBox1.Controls.Add(Me.Code1)
        Me.GroupBox1.Controls.Add(Me.BCancel)
        Me.GroupBox1.Controls.Add(Me.BOk)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Serial4)
        Me.GroupBox1.Controls.Add(Me.Serial3)
        Me.GroupBox1.Controls.Add(Me.Serial2)
        Me.GroupBox1.Controls.Add(Me.Serial1)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.ForeColor = System.Drawing.Color.Black
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'CopyFingerprintButton
        '
        resources.ApplyResources(Me.CopyFingerprintButton, "CopyFingerprintButton")
        Me.CopyFingerprintButton.Name = "CopyFingerprintButton"
        Me.CopyFingerprintButton.UseVisualStyleBackColor = True
        '
        'FingerprintBox
        '
        Me.FingerprintBox.BackColor = System.Drawing.SystemColors.Control
        Me.FingerprintBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.FingerprintBox, "FingerprintBox")
        Me.FingerprintBox.Name = "FingerprintBox"
        Me.FingerprintBox.ReadOnly = True
        Me.FingerprintBox.TabStop = False
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.Color.White
        Me.Label15.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Name = "Label15"
        '
        'CopyCodeNumberButton
        '
        resources.ApplyResources(Me.CopyCodeNumberButton, "CopyCodeNumberButton")
        Me.CopyCodeNumberButton.Name = "CopyCodeNumberButton"
        '
        'Code3
        '
        Me.Code3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Code3, "Code3")
        Me.Code3.Name = "Code3"
        Me.Code3.ReadOnly = True
        Me.Code3.TabStop = False
        '
        'Code2
        '
        Me.Code2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Code2, "Code2")
        Me.Code2.Name = "Code2"
        Me.Code2.ReadOnly = True
        Me.Code2.TabStop = False
        '
        'Code4
        '
        Me.Code4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Code4, "Code4")
        Me.Code4.Name = "Code4"
        Me.Code4.ReadOnly = True
        Me.Code4.TabStop = False
        '
        'Code1
        '
        Me.Code1.BackColor = System.Drawing.SystemColors.Control
        Me.Code1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Code1, "Code1")
        Me.Code1.Name = "Code1"
        Me.Code1.ReadOnly = True
        Me.Code1.TabStop = False
        '
        'BCancel
        '
        Me.BCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.BCancel, "BCancel")
        Me.BCancel.Name = "BCancel"
        '
        'BOk
        '
        resources.ApplyResources(Me.BOk, "BOk")
        Me.BOk.Name = "BOk"
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.White
        Me.Label9.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Name = "Label9"
        '
        'Serial4
        '
        Me.Serial4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Serial4, "Serial4")
        Me.Serial4.Name = "Serial4"
        '
        'Serial3
        '
        Me.Serial3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Serial3, "Serial3")
        Me.Serial3.Name = "Serial3"
        '
        'Serial2
        '
        Me.Serial2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Serial2, "Serial2")
        Me.Serial2.Name = "Serial2"
        '
        'Serial1
        '
        Me.Serial1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.Serial1, "Serial1")
        Me.Serial1.Name = "Serial1"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.White
        Me.Label4.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Name = "Label4"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.White
        Me.Label8.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Name = "Label8"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.White
        Me.Label7.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Name = "Label7"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.White
        Me.Label6.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Name = "Label6"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.White
        Me.Label5.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Name = "Label5"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.White
        Me.Label3.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Name = "Label3"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.White
        Me.Label2.DisabledColor = System.Drawing.Color.LightGray
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Name = "Label2"
        '
        'FrmRegDlg
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmRegDlg"
        Me.TopMost = True
        Me.Text = getStringFromIni("LICENSE", "TITLE", "Tallerel Technologies", getClientPath() & "OEM\", "OEM.ini")
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
