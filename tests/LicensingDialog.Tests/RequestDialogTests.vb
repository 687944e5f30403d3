''' <summary>
''' The request-code dialog opens in the program only after the licence library accepts a serial,
''' which its stand-in never does, so these tests begin behind that check: they make the dialog
''' and fill it as FrmSerial.Button1_Click does.
''' </summary>
Public Class RequestDialogTests
    Private Function Dialog() As FrmRegDlg
        Setup("en")
        loadIdiomResources("en")
        Dim d As New FrmRegDlg()
        Dim fprint As String = "", strHw As String = "", version As String = "", description As String = ""
        d.Code1.Text = "ABCDEFG" : d.Code2.Text = "HIJKLMN" : d.Code3.Text = "OPQRSTU" : d.Code4.Text = "VWXYZ0"
        DavLib.DavFingerPrint.GetBinFingerPrint(fprint, strHw, "")
        DavLib.DavFingerPrint.GetFingerPrintVersion(version)
        DavLib.DavFingerPrint.GetBinHardwareDescription(description)
        d.FingerprintBox.Text = version + ";" + fprint + "$" + description
        d.Show()
        Return d
    End Function

    ''' <summary>
    ''' Closing the dialog asks license.cancel again; Cancel there lets it close without ending.
    ''' </summary>
    Private Sub CloseDialog(d As FrmRegDlg)
        Answer("Cancel")
        d.Close()
    End Sub

    <Fact>
    Public Sub CopyPutsTheCodeJoinedAndTheFingerprintOnTheClipboard()
        Dim d As FrmRegDlg = Dialog()
        d.CopyCodeNumberButton.PerformClick()
        Assert.Equal("ABCDEFGHIJKLMNOPQRSTUVWXYZ0", Clipboard.GetText())
        d.CopyFingerprintButton.PerformClick()
        Assert.Equal(d.FingerprintBox.Text, Clipboard.GetText())
        Assert.Matches("^1;[01]{64}\$Machine ", Clipboard.GetText())
        CloseDialog(d)
    End Sub

    <Fact>
    Public Sub CtrlVSplits27CharactersSevenSevenSevenSixAndOtherLengthsSixEach()
        Dim d As FrmRegDlg = Dialog()
        Paste(d.Serial1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ0")
        Assert.Equal({"ABCDEFG", "HIJKLMN", "OPQRSTU", "VWXYZ0"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        Paste(d.Serial1, "abcdefghijklmnopqrstuvwx")
        Assert.Equal({"abcdef", "ghijkl", "mnopqr", "stuvwx"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        Paste(d.Serial1, "1234567890123")
        Assert.Equal({"123456", "789012", "mnopqr", "stuvwx"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        CloseDialog(d)
    End Sub

    ''' <summary>
    ''' Runs a message loop of the program's, in which act runs once, and returns when it ends.
    ''' </summary>
    Private Sub RunProgram(act As Action)
        Dim program As New Form
        WhenShown("Form", Sub(f) act())
        Application.Run(program)
        Assert.True(program.IsDisposed)
    End Sub

    <Fact>
    Public Sub OkIsRefusedByTheThirdCheckAndTheProgramEnds()
        Dim d As FrmRegDlg = Dialog()
        Dim boxes As List(Of Box) = Answer("OK", "Cancel")
        RunProgram(Sub() d.BOk.PerformClick())
        Assert.Equal({"The licence is not valid.", "Do you want to leave without registering the licence?"}, boxes.Select(Function(b) b.Message))
        Assert.True(d.IsDisposed)
    End Sub

    <Fact>
    Public Sub CancelAsksAndOnlyOkEndsTheProgram()
        Dim d As FrmRegDlg = Dialog()
        Dim boxes As List(Of Box) = Answer("Cancel")
        d.BCancel.PerformClick()
        Assert.Equal("Do you want to leave without registering the licence?", boxes(0).Message)
        Assert.Equal({"Cancel", "OK"}, boxes(0).Buttons)
        Assert.True(d.Visible)
        Answer("OK", "Cancel")
        RunProgram(Sub() d.BCancel.PerformClick())
        Assert.True(d.IsDisposed)
    End Sub
End Class
