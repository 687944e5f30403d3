''' <summary>
''' Takes a license serial that is typed or pasted into four boxes and checks it with the native
''' license library. When the serial is valid, the form shows that library's request code split over
''' four boxes of a registration dialog, together with the machine fingerprint. The constructor
''' first picks the server path by matching the working directory against the CRA and SiteManager
''' paths and tells the library which one is in use. It then loads language resources from that
''' path's daview.ini before building the controls.
''' </summary>
Public Class FrmSerial
    ''' <summary>
    ''' Full serial length, matching the 7 + 7 + 7 + 6 characters that the paste handler spreads
    ''' over the four boxes.
    ''' </summary>
    Const licPacketSize As Integer = 27

    Public Declare Auto Function getSendCode Lib ".\LicenseLib.dll" (ByRef TriggerNumber As String) As String

    ' TriggerNumber goes as a BSTR, as Auto gives on Windows NT; Mono does not marshal Auto's TBStr.
    Public Declare Auto Function checkFirstValidity Lib ".\LicenseLib.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByRef TriggerNumber As String) As Int16

    Public Declare Auto Function getDBFingerPrint Lib ".\LicenseLib.dll" () As String

    Public Declare Auto Sub setUseCRAServerPath Lib "LicenseLib.dll" ()

    Public Declare Auto Sub setUseSiteManagerPath Lib "LicenseLib.dll" ()

    Public Sub New()
        Dim serverpath As String = Nothing

        Try
            ' The comparison ignores case and adds a trailing backslash to the working directory,
            ' so it matches only paths that are returned with a trailing backslash.
            If String.Compare(System.Environment.CurrentDirectory + "\", getCRAServerPath(), True) = 0 Then
                setUseCRAServerPath()
                serverpath = getCRAServerPath()
                Me.Text = Me.Text + "   �CRA�   "
            ElseIf String.Compare(System.Environment.CurrentDirectory + "\", getSiteManagerPath(), True) = 0 Then
                setUseSiteManagerPath()
                serverpath = getSiteManagerPath()
                Me.Text = Me.Text + "   �SiteManager�   "
            Else
                serverpath = getServerPath()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

        Dim lang As String
        lang = getStringFromIni("VIEWCLIENT", "LANG", "", serverpath, "daview.ini")

        ' An empty setting falls back to "es"; only the first two characters, lowercased, pick the
        ' resources, so "ES-es" gives "es".
        If lang = "" Then lang = "es"
        If lang(0) = Nothing Then lang = "es"

        lang = lang.Substring(0, 2).ToLower()
        loadIdiomResources(lang)

        InitializeComponent()

        FormatForm(Me, Nothing, False, ToolBar.NONE)

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim serial As String
        Dim Code As String
        Dim Dialog As FrmRegDlg

        Dim startIndex As Integer

        serial = Me.Serial1.Text + Me.Serial2.Text + Me.Serial3.Text + Me.Serial4.Text
        ' A return of 1 means the serial passed the library's check; any other value shows the
        ' error.
        If checkFirstValidity(serial) = 1 Then
            serial = Me.Serial1.Text + Me.Serial2.Text + Me.Serial3.Text + Me.Serial4.Text
            Code = getSendCode(serial)

            Dialog = New FrmRegDlg()
            ' Request code chunks are 7 characters for a 27-character serial and 6 otherwise; e.g.
            ' with 7, the boxes get characters 0–6, 7–13 and 14–20 and the rest from 21 on, so
            ' Code must hold at least three full chunks.
            startIndex = 7
            If serial.Length <> licPacketSize Then
                startIndex = 6
            End If
            Dialog.Code1.Text = Code.Substring(0, startIndex)
            Dialog.Code2.Text = Code.Substring(startIndex, startIndex)
            Dialog.Code3.Text = Code.Substring(startIndex * 2, startIndex)
            If serial.Length = licPacketSize Then
                Dialog.Code4.Text = Code.Substring(startIndex * 3)
            Else
                Dialog.Code4.Text = Code.Substring(startIndex * 3)
            End If

            Dim strHw As String = ""
            Dim fprint As String = ""
            Dim fprintVersion As String = ""
            Dim strHwDesc As String = ""
            DavLib.DavFingerPrint.GetBinFingerPrint(fprint, strHw, "")
            DavLib.DavFingerPrint.GetFingerPrintVersion(fprintVersion)
            DavLib.DavFingerPrint.GetBinHardwareDescription(strHwDesc)
            ' The box holds the version, fingerprint and hardware description as
            ' "version;fingerprint$description".
            Dialog.FingerprintBox.Text = fprintVersion + ";" + fprint + "$" + strHwDesc
            Dialog.ShowDialog(Me)
        Else
            ShowDavError(Me, "License.No.Title")
        End If
    End Sub

    Private Sub Serial1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Serial1.KeyDown
        Const len As Integer = 7
        ' Ctrl+V spreads the clipboard over the four boxes in 7, 7, 7 and 6 characters, and each
        ' box is filled only when the clipboard reaches the end of its slice, so a 20-character
        ' paste fills only the first two boxes.
        If ((e.Modifiers = Keys.Control) And (e.KeyCode = Keys.V)) Then
            If Clipboard.GetText.Length >= len Then
                Me.Serial1.Text = Clipboard.GetText.Substring(0, len)
            End If
            If Clipboard.GetText.Length >= (len * 2) Then
                Me.Serial2.Text = Clipboard.GetText.Substring(len, len)
            End If
            If Clipboard.GetText.Length >= (len * 3) Then
                Me.Serial3.Text = Clipboard.GetText.Substring(len * 2, len)
            End If
            If Clipboard.GetText.Length >= ((len * 4) - 1) Then
                Me.Serial4.Text = Clipboard.GetText.Substring(len * 3, len - 1)
            End If
        End If
    End Sub

    Private Sub BCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BCancel.Click
        Me.Close()
    End Sub

    Private Sub FrmSerial_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Repeats the constructor's directory test on Load to mark the title with the mode in use.
        If String.Compare(System.Environment.CurrentDirectory + "\", getCRAServerPath(), True) = 0 Then
            Me.Text = Me.Text + "   �CRA�   "
        ElseIf String.Compare(System.Environment.CurrentDirectory + "\", getSiteManagerPath(), True) = 0 Then
            Me.Text = Me.Text + "   �SiteManager�   "
        End If
    End Sub


End Class
