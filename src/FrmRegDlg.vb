' Shows the license registration dialog, passes the typed serial to native license functions, and
' ends the application once the dialog is dismissed. Confirm, cancel and close all schedule the
' same idle-time exit handler, which waits until the modal loop has finished before ending the
' thread. Pasting into the first serial box splits the clipboard text across the four serial
' boxes.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports DavLib

Partial Public Class FrmRegDlg
    ''' <summary>
    ''' Length of a full pasted key, split into three 7-character parts and a final 6-character
    ''' part.
    ''' </summary>
    Const licPacketSize As Integer = 27

    ''' <summary>
    ''' The library is loaded from the process's current directory, and Auto marshals strings in the
    ''' platform's default character set.
    ''' </summary>
    Declare Auto Function getMonthsOfLicense Lib ".\LicenseLib.dll" () As Integer
    Declare Auto Function checkThirdValidity Lib ".\LicenseLib.dll" (ByVal TriggerNumber As String) As Short
    Declare Auto Function getMyOEM Lib ".\LicenseLib.dll" () As String
    Declare Auto Sub createLicense Lib ".\LicenseLib.dll" (ByVal idSerial As Long)
    Declare Auto Function master Lib ".\LicenseLib.dll" (ByVal fp As String) As Boolean


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FormatForm(Me, Nothing, False, ToolBar.NONE)
    End Sub

    Private Sub BCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BCancel.Click
        ' Only an OK answer schedules the exit. Cancel leaves the dialog open.
        If ShowDavOKCancel(Me, GetString("license.cancel", True)) Then
            AddHandler Application.Idle, AddressOf ExitOnceClosed
        End If
    End Sub

    ''' <summary>
    ''' Ends the application once this dialog's loop is over. Under Mono, Application.Exit raises
    ''' Closing again at every call, and no exit from inside the modal dialog's loop ends the
    ''' serial dialog's loop.
    ''' </summary>
    Private Sub ExitOnceClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' The Idle event fires repeatedly, so the handler waits until the modal loop is over, then
        ' removes itself so that ExitThread runs once.
        If Not Modal Then
            RemoveHandler Application.Idle, AddressOf ExitOnceClosed
            Application.ExitThread()
        End If
    End Sub

    Private Sub BOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BOk.Click

        Dim binfp, strfp As String
        Dim valid As Boolean
        binfp = ""
        strfp = ""
        valid = False
        ' Fills both fingerprint strings through ByRef arguments. Only the string form is passed
        ' on.
        DavLib.DavFingerPrint.GetBinFingerPrint(binfp, strfp, "")
        '05/10/2011 for now is useless to control the binary fingerprint for install with no specific customer application
        valid = master(strfp)

        ' The four boxes are joined with no separators, matching the unsplit form the paste
        ' handler accepts.
        Dim TriggerStr As String = Serial1.Text & Serial2.Text & Serial3.Text & Serial4.Text
        ' A return of 1 is the only value treated as an accepted serial.
        If checkThirdValidity(TriggerStr) = 1 Then

            createLicense(1)

            Dim info As String
            info = GetString("license.doneok", True) + ". "
            ' Picks the duration wording: 0 gives the "no months" text, 1 the singular, and any
            ' other count the number followed by the plural, e.g. 12 gives "12 months".
            Select Case getMonthsOfLicense()
                Case 0
                    info = info + GetString("license.duration", True) + ": " + GetString("license.nomonths", True)
                Case 1
                    info = info + GetString("license.duration", True) + ": " + "1 " + GetString("license.month", True)
                Case Else
                    info = info + GetString("license.duration", True) + ": " + getMonthsOfLicense().ToString + " " + GetString("license.months", True)
            End Select

            ShowDavInfo(Me, "Msg.Title")
        Else

            ShowDavError(Me, "License.No.Title")
        End If

        ' The dialog closes and the exit is scheduled whether or not the serial was accepted.
        Close()
        AddHandler Application.Idle, AddressOf ExitOnceClosed

    End Sub

    Private Sub Serial1_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Serial1.KeyDown
        If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.V Then
            Dim i As Integer = 7
            ' With exactly 27 characters the parts are 7/7/7/6. Any other length is read as four
            ' 6-character parts.
            If Clipboard.GetText.Length <> licPacketSize Then
                i = 6 'default value if the dialog is started without a right string in clipboard
            End If
            ' Each box is filled only if the text reaches that far, so a short paste fills only
            ' the leading boxes.
            If Clipboard.GetText.Length >= i Then
                Me.Serial1.Text = Clipboard.GetText.Substring(0, i)
            End If
            If Clipboard.GetText.Length >= i * 2 Then
                Me.Serial2.Text = Clipboard.GetText.Substring(i, i)
            End If
            If Clipboard.GetText.Length >= i * 3 Then
                Me.Serial3.Text = Clipboard.GetText.Substring(i * 2, i)
            End If
            ' The end of the fourth part is 21+6=27 when i is 7, and 18+6=24 when i is 6.
            If Clipboard.GetText.Length >= i * 3 + If(i = 7, i - 1, i) Then
                If i = 7 Then
                    Me.Serial4.Text = Clipboard.GetText.Substring(i * 3, i - 1)
                Else
                    Me.Serial4.Text = Clipboard.GetText.Substring(i * 3, i)

                End If
            End If
        End If
    End Sub


    Private Sub FrmRegDlg_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        ' CancelEventArgs is left untouched, so the form closes either way. Only an OK answer
        ' schedules the application exit.
        If ShowDavOKCancel(Me, GetString("license.cancel", True)) Then
            AddHandler Application.Idle, AddressOf ExitOnceClosed
        End If
    End Sub

    Private Sub FrmRegDlg_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub CopyCodeNumberButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyCodeNumberButton.Click
        ' Copies the four code parts joined with no separators.
        Clipboard.SetText(Code1.Text + Code2.Text + Code3.Text + Code4.Text)
    End Sub


    Private Sub CopyFingerprintButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyFingerprintButton.Click
        Clipboard.SetText(FingerprintBox.Text)
    End Sub
End Class
