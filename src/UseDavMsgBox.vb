' Shows the program's modal message dialogs and a modeless wait box, all built on one private form
' class whose controls come from designer resources. Each public Show routine creates a fresh form
' and calls one of its setup methods, which chooses the icon, buttons and captions and sizes the
' form from measured text. The routine then passes the form through vbInterface.FormatForm, shows
' it modally with the caller as owner, and disposes it. The setup methods set the goodAnswer and
' badanswer fields, which the two button handlers copy into DialogResult, and the handlers also
' set isOK, which the Boolean routines return. DavWaitMsgBox keeps one form alive across calls so
' its progress bar and text can change while it is shown.
Imports System.ComponentModel
Module UseDavMsgBox
    ''' <summary>
    ''' Every setup method adds its offset to Label1's designer position instead of setting it
    ''' outright. Call only one setup method per new instance, because a second call would shift the
    ''' label again.
    ''' </summary>
    Private Class frmDavMsgBox
        Inherits Form
#Region "Designer"
        Private components As System.ComponentModel.IContainer
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents OK As System.Windows.Forms.Button
        Friend WithEvents IconError As System.Windows.Forms.PictureBox
        Friend WithEvents iconQuestion As System.Windows.Forms.PictureBox
        Friend WithEvents iconInfo As System.Windows.Forms.PictureBox
        Friend WithEvents iconWarning As System.Windows.Forms.PictureBox
        Friend WithEvents Cancel As System.Windows.Forms.Button
        Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
        Public Sub New()
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
        End Sub
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Starts False and is changed only by the two button handlers. OK/Yes/Close sets it to
        ''' True and Cancel/No/Retry sets it to False, so it stays False if neither button is
        ''' clicked.
        ''' </summary>
        Public isOK As Boolean = False
        'Modificarla con il programma di progettazione Windows Form. 
        'Non modificarla nell'editor del codice.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(frmDavMsgBox))
            Me.OK = New System.Windows.Forms.Button
            Me.Label1 = New System.Windows.Forms.Label
            Me.IconError = New System.Windows.Forms.PictureBox
            Me.iconQuestion = New System.Windows.Forms.PictureBox
            Me.iconInfo = New System.Windows.Forms.PictureBox
            Me.iconWarning = New System.Windows.Forms.PictureBox
            Me.Cancel = New System.Windows.Forms.Button
            Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
            CType(Me.IconError, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.iconQuestion, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.iconInfo, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.iconWarning, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'OK
            '
            resources.ApplyResources(Me.OK, "OK")
            Me.OK.Name = "OK"
            '
            'Label1
            '
            Me.Label1.BackColor = System.Drawing.SystemColors.Control
            resources.ApplyResources(Me.Label1, "Label1")
            Me.Label1.Name = "Label1"
            '
            'IconError
            '
            resources.ApplyResources(Me.IconError, "IconError")
            Me.IconError.Name = "IconError"
            Me.IconError.Tag = "IconError"
            Me.IconError.TabStop = False
            '
            'iconQuestion
            '
            resources.ApplyResources(Me.iconQuestion, "iconQuestion")
            Me.iconQuestion.Name = "iconQuestion"
            Me.iconQuestion.Tag = "IconQuestion"
            Me.iconQuestion.TabStop = False
            '
            'iconInfo
            '
            resources.ApplyResources(Me.iconInfo, "iconInfo")
            Me.iconInfo.Name = "iconInfo"
            Me.iconInfo.Tag = "IconInfo"
            Me.iconInfo.TabStop = False
            '
            'iconWarning
            '
            resources.ApplyResources(Me.iconWarning, "iconWarning")
            Me.iconWarning.Name = "iconWarning"
            Me.iconWarning.Tag = "IconWarning"
            Me.iconWarning.TabStop = False
            '
            'Cancel
            '
            Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            resources.ApplyResources(Me.Cancel, "Cancel")
            Me.Cancel.Name = "Cancel"
            '
            'ProgressBar1
            '
            resources.ApplyResources(Me.ProgressBar1, "ProgressBar1")
            Me.ProgressBar1.Name = "ProgressBar1"
            '
            'frmDavMsgBox
            '
            Me.AcceptButton = Me.OK
            resources.ApplyResources(Me, "$this")
            Me.CancelButton = Me.Cancel
            Me.ControlBox = False
            Me.Controls.Add(Me.ProgressBar1)
            Me.Controls.Add(Me.Cancel)
            Me.Controls.Add(Me.OK)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.iconWarning)
            Me.Controls.Add(Me.iconInfo)
            Me.Controls.Add(Me.iconQuestion)
            Me.Controls.Add(Me.IconError)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmDavMsgBox"
            Me.ShowInTaskbar = False
            Me.TopMost = True
            CType(Me.IconError, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.iconQuestion, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.iconInfo, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.iconWarning, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

#End Region
        Private reset As Boolean = False
        ''' <summary>
        ''' A fixed 32-pixel allowance that WaitFrm and InformativeFrm add to the form height below
        ''' the last laid-out control.
        ''' </summary>
        Private bluebar As Int16 = 32
        ''' <summary>
        ''' The two buttons hand back these results, and the setup methods overwrite them. This is
        ''' how the same OK and Cancel buttons yield Yes/No in YesNoFrm or OK/Retry in
        ''' CloseRetryFrm.
        ''' </summary>
        Private badanswer As DialogResult = DialogResult.Cancel
        Private goodAnswer As DialogResult = DialogResult.OK

        Public Sub MakeRefreshedStep()
        End Sub
        ''' <summary>
        ''' Load runs at first show, after a setup method has sized the form, so SetLocation centres
        ''' it using the final Width and Height. The label's designer Control background is replaced
        ''' with Transparent here.
        ''' </summary>
        Private Sub frmDavMsgBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Me.Icon = vbLib.UseThisIcon
            Me.TopMost = True
            ' Location is a property, so passing it ByRef makes VB copy the changed value back
            ' after the call, and that copy-back is what moves the form.
            SetLocation(Me.Location, Width, Height)
            Label1.BackColor = Color.Transparent
        End Sub
        ''' <summary>
        ''' Hides every icon, both buttons, the label and the bar, and it is the only code that
        ''' undoes putIcon. Label position, captions and form size are left unchanged.
        ''' </summary>
        Public Sub refreshFrm()
            Me.IconError.Visible = False
            Me.iconWarning.Visible = False
            Me.iconInfo.Visible = False
            Me.iconQuestion.Visible = False
            Me.OK.Visible = False
            Me.Cancel.Visible = False
            Me.Label1.Visible = False
            Me.ProgressBar1.Visible = False
        End Sub
        Public Sub WaitFrmWithBar(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = TypeofDavIcon.iTallerel)
            WaitFrm(title, msg, image, True)
        End Sub
        Public Sub WaitFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = TypeofDavIcon.iTallerel, _
            Optional ByVal useBar As Boolean = False)
            ' OK is never made visible here, but OK.Top is still computed because the form height
            ' is derived from it. The width also measures msg in the form font, not the title.
            Dim offset As Integer = 0
            ' An enum argument is never Nothing, so this branch always runs and the message is
            ' always indented by 40 pixels. iTallerel shows no picture but still gets the indent.
            If Not IsNothing(image) Then
                putIcon(image)
                offset = 40
            End If
            Me.Label1.Visible = True
            If useBar Then Me.ProgressBar1.Visible = True
            Me.Text = title
            Me.OK.Text = vbLib.GetString("button.ok", True)
            Me.Label1.Text = msg
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(msg, Me.Font)

            Label1.Left += offset
            ' Integer division, so an offset of 40 lowers the label by 6 pixels.
            Label1.Top += (offset \ 6)
            Label1.Height = CInt(dim1.Height) + 10
            Label1.Width = CInt(dim1.Width) + 5
            ' Example: label text 200 wide, form-font text 190 wide, offset 40. Then wLabel1 =
            ' max(240, 36) = 240 and wText = 222. OK.Left = (36 + 240) \ 2 - 44 = 94, and the
            ' width on the line below is 32 + 240 = 272.
            Dim wLabel1 As Integer = max(Of Integer)(CInt(dim1.Width) + offset, 36)
            Dim wText As Integer = CInt(dim2.Width) + 32
            OK.Left = (36 + max(Of Integer)(wLabel1, wText)) \ 2 - 44
            OK.Top = Label1.Top + CInt(dim1.Height) + 20
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 36.0F), dim2.Width + 32.0F))
            ' Height is OK.Top + 32 + 20. With a bar, 20 more pixels are added and the bar is
            ' stretched to 48 pixels less than the form width.
            Me.Height = OK.Top + bluebar + 20
            If useBar Then
                Me.Height += 20
                Me.ProgressBar1.Width = Me.Width - 48
            End If
        End Sub
        Public Sub OKFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            ' -1 means no icon and no indent. Any enum value, including iTallerel, gives a
            ' 40-pixel indent.
            Dim offset As Int16 = 0
            If image <> -1 Then
                putIcon(image)
                offset = 40
            End If
            Me.OK.Visible = True
            Me.Label1.Visible = True
            Me.Text = title
            Me.OK.Text = vbLib.GetString("button.ok", True)
            Me.Label1.Text = msg
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(title, Me.Font)

            Label1.Left += offset
            ' "/" yields a Double, so 40 / 6 = 6.67 is rounded to 7 when assigned to the Integer
            ' Top.
            Label1.Top += (offset / 6)
            Label1.Height = (dim1.Height + 10)
            Label1.Width = (dim1.Width)
            ' Example: message 200 wide, title 100 wide, with an icon. The width is 32 +
            ' max(max(240, 36), 132) = 272, so OK.Left = 136 - 44 = 92, close to the centre.
            OK.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 36.0F), dim2.Width + 32.0F)) / 2 - 44
            OK.Top = Label1.Top + dim1.Height + 30
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 36.0F), dim2.Width + 32.0F))
            ' Height leaves 100 pixels under the label top plus text height, which covers the
            ' button row and the window frame.
            Me.Height = CInt(Label1.Top + dim1.Height + 100)
            Me.goodAnswer = DialogResult.OK
            Invalidate()
        End Sub
        ''' <summary>
        ''' Same as OKFrm but with a 160-pixel minimum content width, so there is room for two
        ''' buttons side by side.
        ''' </summary>
        Public Sub OKCancelFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            Dim offset As Int16 = 0
            If image <> -1 Then
                putIcon(image)
                offset = 40
            End If
            Me.OK.Visible = True
            Me.Cancel.Visible = True
            Me.Label1.Visible = True
            Me.Text = title
            Me.OK.Text = vbLib.GetString("button.ok", True)
            Me.Cancel.Text = vbLib.GetString("button.cancel", True)
            Me.Label1.Text = msg
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(title, Me.Font)
            Label1.Left += offset
            Label1.Top += (offset / 6)
            Label1.Height = (dim1.Height + 10)
            Label1.Width = (dim1.Width)
            ' Example: message 100 wide, no icon, title 50 wide. The width is 32 + max(max(100,
            ' 160), 82) = 192 and the midpoint is 96. OK.Left is 96 - 44 - 45 = 7 and Cancel.Left
            ' is 96 - 44 + 45 = 97, so the buttons sit 90 pixels apart.
            OK.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 - 45
            OK.Top = Label1.Top + dim1.Height + 30
            Cancel.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 + 45
            Cancel.Top = Label1.Top + dim1.Height + 30
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F))
            Me.Height = CInt(Label1.Top + dim1.Height + 100)
            Me.goodAnswer = DialogResult.OK
            Me.badanswer = DialogResult.Cancel
        End Sub
        ''' <summary>
        ''' Same layout as OKCancelFrm. OK reads Yes and returns Yes, and Cancel reads No and
        ''' returns No. isOK is still True for Yes.
        ''' </summary>
        Public Sub YesNoFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            Dim offset As Int16 = 0
            If image <> -1 Then
                putIcon(image)
                offset = 40
            End If
            Me.OK.Visible = True
            Me.Cancel.Visible = True
            Me.Label1.Visible = True
            Me.Text = title
            Me.OK.Text = vbLib.GetString("button.yes", True)
            Me.Cancel.Text = vbLib.GetString("button.no", True)
            Me.Label1.Text = msg
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(title, Me.Font)
            Label1.Left += offset
            Label1.Top += (offset / 6)
            Label1.Height = (dim1.Height + 10)
            Label1.Width = (dim1.Width)
            OK.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 - 45
            OK.Top = Label1.Top + dim1.Height + 30
            Cancel.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 + 45
            Cancel.Top = Label1.Top + dim1.Height + 30
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F))
            Me.Height = CInt(Label1.Top + dim1.Height + 100)
            Me.goodAnswer = DialogResult.Yes
            Me.badanswer = DialogResult.No
        End Sub
        Public Sub CloseFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            ' OKFrm sets OK.Text itself, so the Close caption must be applied after it or it would
            ' be overwritten.
            OKFrm(title, msg, image)
            Me.OK.Text = vbLib.GetString("button.close", True)
            reset = True
        End Sub
        ''' <summary>
        ''' The Close button is OK, which returns OK and sets isOK to True. Retry is the Cancel
        ''' button, which returns Retry and sets isOK to False. Cancel is also the form's
        ''' CancelButton, so Escape goes through Cancel_Click and likewise yields Retry.
        ''' </summary>
        Public Sub CloseRetryFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            Dim offset As Int16 = 0
            If image <> -1 Then
                putIcon(image)
                offset = 40
            End If
            Me.OK.Visible = True
            Me.Cancel.Visible = True
            Me.Label1.Visible = True
            Me.Text = title
            Me.OK.Text = vbLib.GetString("button.close", True)
            Me.Cancel.Text = vbLib.GetString("button.retry", True)
            Me.Label1.Text = msg
            reset = True
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(title, Me.Font)
            Label1.Left += offset
            Label1.Top += (offset / 6)
            Label1.Height = (dim1.Height + 10)
            Label1.Width = (dim1.Width)
            OK.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 - 45
            OK.Top = Label1.Top + dim1.Height + 30
            Cancel.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F)) / 2 - 44 + 45
            Cancel.Top = Label1.Top + dim1.Height + 30
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 160.0F), dim2.Width + 32.0F))
            Me.Height = CInt(Label1.Top + dim1.Height + 100)
            Me.goodAnswer = DialogResult.OK
            Me.badanswer = DialogResult.Retry
        End Sub
        ''' <summary>
        ''' Both buttons are hidden, so OK is positioned only to anchor the height. Here the label
        ''' drop is offset / 4, which is 10 pixels with an icon.
        ''' </summary>
        Public Sub InformativeFrm(ByVal title As String, ByVal msg As String, _
            Optional ByVal image As TypeofDavIcon = -1)
            Dim offset As Int16 = 0
            If image <> -1 Then
                putIcon(image)
                offset = 40
            End If
            Me.OK.Visible = False
            Me.Cancel.Visible = False
            Me.Label1.Visible = True
            Me.Text = title
            Me.Label1.Text = msg
            Dim dim1 As SizeF = getTextSize(msg, Me.Label1.Font)
            Dim dim2 As SizeF = getTextSize(title, Me.Font)
            Label1.Left += offset
            Label1.Top += (offset / 4)
            Label1.Height = (dim1.Height + 10)
            Label1.Width = (dim1.Width)
            OK.Left = (32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 36.0F), dim2.Width + 32.0F)) / 2 - 44
            OK.Top = Label1.Top + Label1.Height + 5
            Me.Width = CInt(32.0F + max(Of Single)(max(Of Single)(dim1.Width + offset, 36.0F), dim2.Width + 32.0F))
            ' Height is OK.Top + OK.Height + 32 + 10, so space is kept for the hidden button.
            Me.Height = OK.Top + OK.Height + bluebar + 10
            Me.goodAnswer = DialogResult.OK
            Me.badanswer = DialogResult.Retry
        End Sub
        ''' <summary>
        ''' Setting DialogResult ends a modal dialog. Close also ends the form when it is shown
        ''' modelessly, where DialogResult alone would not close it.
        ''' </summary>
        Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
            Me.DialogResult = goodAnswer
            isOK = True
            Me.Close()
        End Sub
        Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
            Me.DialogResult = badanswer
            isOK = False
            Me.Close()
        End Sub
        ''' <summary>
        ''' Measures on the form's own Graphics, which Using disposes after the measurement.
        ''' MeasureString takes line breaks into account, so a multi-line message returns a taller
        ''' size.
        ''' </summary>
        Public Function getTextSize(ByVal text As String, ByVal font As Font) As SizeF
            Using g As Graphics = Me.CreateGraphics
                Return g.MeasureString(text, font)
            End Using
        End Function
        ''' <summary>
        ''' Returns y when the two values are equal. CompareTo is called on x, so x must not be
        ''' Nothing, which never happens for the Integer and Single values used here.
        ''' </summary>
        Public Function max(Of T As IComparable)(ByVal x As T, ByVal y As T) As T
            If x.CompareTo(y) > 0 Then
                Return x
            End If
            Return y
        End Function
        ''' <summary>
        ''' This only ever turns an icon on. refreshFrm is the only place that hides them again.
        ''' Values outside 1-4, including iTallerel, show nothing.
        ''' </summary>
        Public Sub putIcon(ByVal i As Int16)
            Select Case i
                Case TypeofDavIcon.iTallerel
                Case TypeofDavIcon.iError
                    Me.IconError.Visible = True
                Case TypeofDavIcon.iQuestion
                    Me.iconQuestion.Visible = True
                Case TypeofDavIcon.iInfo
                    Me.iconInfo.Visible = True
                Case TypeofDavIcon.iWarning
                    Me.iconWarning.Visible = True
            End Select
        End Sub
        ''' <summary>
        ''' Only the primary screen is used, and loc is left unchanged if no screen reports Primary.
        ''' Example: a working area at (0,0) of 1920x1040 with a 300x150 form gives (960,520) -
        ''' (150,75) = (810,445).
        ''' </summary>
        Private Sub SetLocation(ByRef loc As Point, ByVal w As Integer, ByVal h As Integer)
            For Each scr As Screen In Screen.AllScreens
                If scr.Primary Then
                    loc = scr.WorkingArea.Location + New Point(CInt(scr.WorkingArea.Width / 2), CInt(scr.WorkingArea.Height / 2)) - New Point(CInt(w / 2), CInt(h / 2))
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Title and message both pass through vbLib.GetString before display. The form is modal with
    ''' caller as owner, and it is disposed once ShowDialog returns.
    ''' </summary>
    Public Sub ShowDavError(ByRef caller As Form, ByVal title As String, ByVal msg As String)
        Dim myfrm As New frmDavMsgBox
        myfrm.OKFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), TypeofDavIcon.iError)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
    End Sub
    Public Sub ShowDavError(ByRef caller As Form, ByVal msg As String)
        ' The two-argument overloads use "General.Atention" as the title, which also goes through
        ' GetString.
        ShowDavError(caller, "General.Atention", msg)
    End Sub
    Public Sub ShowDavWarning(ByRef caller As Form, ByVal title As String, ByVal msg As String)
        Dim myfrm As New frmDavMsgBox
        myfrm.OKFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), TypeofDavIcon.iWarning)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
    End Sub
    Public Sub ShowDavWarning(ByRef caller As Form, ByVal msg As String)
        ShowDavWarning(caller, "General.Atention", msg)
    End Sub
    Public Sub ShowDavInfo(ByVal caller As Form, ByVal title As String, ByVal msg As String)
        Dim myfrm As New frmDavMsgBox
        myfrm.OKFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), TypeofDavIcon.iInfo)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
    End Sub
    Public Sub ShowDavInfoNoImage(ByVal caller As Form, ByVal title As String, ByVal msg As String)
        Dim myfrm As New frmDavMsgBox
        ' Passing -1 gives no icon and no 40-pixel indent, unlike iTallerel, which shows no icon
        ' but still indents.
        myfrm.OKFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), -1)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
    End Sub
    Public Sub ShowDavInfo(ByVal caller As Form, ByVal msg As String)
        ShowDavInfo(caller, "General.Atention", msg)
    End Sub
    ''' <summary>
    ''' From a thread other than frm's, Invoke runs this same routine on frm's thread through
    ''' DavInfoCallback. There InvokeRequired is False and the dialog shows. Invoke waits, so the
    ''' calling thread blocks until the dialog closes. With Nothing, the dialog shows on the calling
    ''' thread with no owner.
    ''' </summary>
    Public Sub CallDavInfo(ByVal frm As Form, ByVal text As String)
        If IsNothing(frm) Then
            ShowDavInfo(frm, text)
        Else
            If frm.InvokeRequired Then
                Dim d As New DavInfoCallback(AddressOf CallDavInfo)
                frm.Invoke(d, New Object() {frm, text})
            Else
                ShowDavInfo(frm, text)
            End If
        End If
    End Sub
    Public Function ShowDavYesNo(ByRef caller As Form, ByVal title As String, ByVal msg As String) As Boolean
        Dim myfrm As New frmDavMsgBox
        myfrm.YesNoFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), TypeofDavIcon.iQuestion)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
        ' Returns True only if Yes was clicked. isOK is a plain field, so it can still be read
        ' after Dispose.
        Return myfrm.isOK
    End Function
    Public Function ShowDavYesNo(ByRef caller As Form, ByVal msg As String) As Boolean
        Return ShowDavYesNo(caller, "General.Atention", msg)
    End Function
    Public Function ShowDavOKCancel(ByRef caller As Form, ByVal title As String, ByVal msg As String) As Boolean
        Dim myfrm As New frmDavMsgBox
        ' Uses the warning icon and returns True only for OK.
        myfrm.OKCancelFrm(vbLib.GetString(title, True), vbLib.GetString(msg, True), TypeofDavIcon.iWarning)
        vbInterface.FormatForm(Of frmDavMsgBox)(myfrm, Nothing, False, vbInterface.ToolBar.NONE)
        myfrm.ShowDialog(caller)
        myfrm.Dispose()
        Return myfrm.isOK
    End Function
    Public Function ShowDavOKCancel(ByRef caller As Form, ByVal msg As String) As Boolean
        Return ShowDavOKCancel(caller, "General.Atention", msg)
    End Function

    ''' <summary>
    ''' iTallerel (0) is a valid icon choice that shows no picture. -1, used as the "no icon"
    ''' default, is outside this enum.
    ''' </summary>
    Public Enum TypeofDavIcon
        iTallerel = 0
        iError = 1
        iQuestion = 2
        iInfo = 3
        iWarning = 4
    End Enum
    ''' <summary>
    ''' Usage order is: construct to configure, Show, then SetSteps before DoStep, and Close at the
    ''' end. Each wrapper creates and owns its own form.
    ''' </summary>
    Public Class DavWaitMsgBox
        Private m_bShowBar As Boolean = False
        Private m_davMsgBox As New frmDavMsgBox()
        Private m_frmCaller As Form
        ''' <summary>
        ''' The title is always GetString("wait") and the icon is always iInfo. useBar selects the
        ''' bar variant, which makes the form 20 pixels taller.
        ''' </summary>
        Public Sub New(ByRef caller As Form, ByVal msg As String, Optional ByVal useBar As Boolean = False)
            m_frmCaller = caller
            If useBar Then
                m_davMsgBox.WaitFrmWithBar(vbLib.GetString("wait", True), _
                        vbLib.GetString(msg, True), TypeofDavIcon.iInfo)
            Else
                m_davMsgBox.WaitFrm(vbLib.GetString("wait", True), _
                        vbLib.GetString(msg, True), TypeofDavIcon.iInfo, False)
            End If

        End Sub

        ''' <summary>
        ''' Show is non-blocking. Refresh paints the form at once instead of waiting for the message
        ''' loop.
        ''' </summary>
        Public Sub Show()
            vbInterface.FormatForm(Of frmDavMsgBox)(m_davMsgBox, Nothing, False, vbInterface.ToolBar.NONE)
            m_davMsgBox.Show(m_frmCaller)
            m_davMsgBox.Refresh()
        End Sub
        Public Sub Refresh()
            m_davMsgBox.Refresh()
        End Sub
        Public Sub Close()
            ' Closing a modelessly shown form also disposes it, so a new wrapper is needed to show
            ' the box again.
            m_davMsgBox.Close()
        End Sub
        Public Sub SetSteps(ByVal sptTotal As Integer)
            ' Only Maximum changes. Minimum and the current Value are left as they are.
            m_davMsgBox.ProgressBar1.Maximum = sptTotal
        End Sub
        Public Sub DoStep(ByVal stp As Integer)
            m_davMsgBox.ProgressBar1.Step = stp
            ' Example: after SetSteps(10), four calls of DoStep(3) give 3, 6, 9 and then 10,
            ' because PerformStep stops at Maximum.
            m_davMsgBox.ProgressBar1.PerformStep()
            m_davMsgBox.Refresh()
        End Sub
        Public Sub UpdateMsg(ByVal msg As String)
            ' The label keeps the size measured for the constructor's message. The new text also
            ' goes through GetString.
            m_davMsgBox.Label1.Text = vbLib.GetString(msg, True)
        End Sub

    End Class
    ''' <summary>
    ''' Its signature matches CallDavInfo, so Invoke can call that routine with {frm, text}.
    ''' </summary>
    Public Delegate Sub DavInfoCallback(ByVal frm As Form, ByVal text As String)
End Module
