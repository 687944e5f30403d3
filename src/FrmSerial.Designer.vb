<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSerial
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Serial1 As System.Windows.Forms.TextBox
    Friend WithEvents Serial2 As System.Windows.Forms.TextBox
    Friend WithEvents Serial3 As System.Windows.Forms.TextBox
    Friend WithEvents Serial4 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents BCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSerial))
        Me.Serial1 = New System.Windows.Forms.TextBox
        Me.Serial2 = New System.Windows.Forms.TextBox
        Me.Serial3 = New System.Windows.Forms.TextBox
        Me.Serial4 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.BCancel = New System.Windows.Forms.Button
        Dim Label2 As System.Windows.Forms.Label
        Dim Label1 As System.Windows.Forms.Label
        Dim Label3 As System.Windows.Forms.Label
        Dim Label4 As System.Windows.Forms.Label
        Label2 = New System.Windows.Forms.Label
        Label1 = New System.Windows.Forms.Label
        Label3 = New System.Windows.Forms.Label
        Label4 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label2
        '
        resources.ApplyResources(Label2, "Label2")
        Label2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Label2.Name = "Label2"
        '
        'Label1
        '
        resources.ApplyResources(Label1, "Label1")
        Label1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Label1.Name = "Label1"
        '
        'Label3
        '
        resources.ApplyResources(Label3, "Label3")
        Label3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Label3.Name = "Label3"
        '
        'Label4
        '
        resources.ApplyResources(Label4, "Label4")
        Label4.Name = "Label4"
        '
        'Serial1
        '
        resources.ApplyResources(Me.Serial1, "Serial1")
        Me.Serial1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Serial1.Name = "Serial1"
        '
        'Serial2
        '
        resources.ApplyResources(Me.Serial2, "Serial2")
        Me.Serial2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Serial2.Name = "Serial2"
        '
        'Serial3
        '
        resources.ApplyResources(Me.Serial3, "Serial3")
        Me.Serial3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Serial3.Name = "Serial3"
        '
        'Serial4
        '
        resources.ApplyResources(Me.Serial4, "Serial4")
        Me.Serial4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Serial4.Name = "Serial4"
        '
        'Button1
        '
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.Name = "Button1"
        '
        'BCancel
        '
        resources.ApplyResources(Me.BCancel, "BCancel")
        Me.BCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BCancel.Name = "BCancel"
        '
        'FrmSerial
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.BCancel)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Label4)
        Me.Controls.Add(Me.Serial4)
        Me.Controls.Add(Me.Serial3)
        Me.Controls.Add(Me.Serial2)
        Me.Controls.Add(Me.Serial1)
        Me.Controls.Add(Label1)
        Me.Controls.Add(Label2)
        Me.Controls.Add(Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSerial"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()
        Me.Text = vbLib.getStringFromIni("LICENSE", "TITLE", "Tallerel Technologies", vbLib.getClientPath + "OEM\", "OEM.ini")

    End Sub
End Class
