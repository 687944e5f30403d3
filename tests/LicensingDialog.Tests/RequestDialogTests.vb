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
        d.Show()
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
        d.Show()
        Paste(d.Serial1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ0")
        Assert.Equal({"ABCDEFG", "HIJKLMN", "OPQRSTU", "VWXYZ0"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        Paste(d.Serial1, "abcdefghijklmnopqrstuvwx")
        Assert.Equal({"abcdef", "ghijkl", "mnopqr", "stuvwx"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        Paste(d.Serial1, "1234567890123")
        Assert.Equal({"123456", "789012", "mnopqr", "stuvwx"}, {d.Serial1.Text, d.Serial2.Text, d.Serial3.Text, d.Serial4.Text})
        CloseDialog(d)
    End Sub

    ''' <summary>
    ''' Runs the program as it runs behind the check: Application.Run's loop over a FrmSerial that
    ''' shows the filled dialog with ShowDialog, as its OK does. act runs on the dialog and every
    ''' question is answered OK. The loop has a thread of its own, so that a hang fails in seconds.
    ''' </summary>
    Private Function RunProgram(act As Action(Of Form)) As List(Of Box)
        Dim boxes As List(Of Box) = Nothing, failure As Exception = Nothing
        Dim program As New Threading.Thread(
            Sub()
                Try
                    Dim d As FrmRegDlg = Dialog()
                    Dim serial As New FrmSerial()
                    WhenShown("FrmSerial", Sub(f) d.ShowDialog(f))
                    WhenShown("FrmRegDlg", act)
                    boxes = Answer("OK", "OK", "OK", "OK")
                    Application.Run(serial)
                    Assert.True(serial.IsDisposed)
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub) With {.IsBackground = True}
        program.Start()
        If Not program.Join(15000) Then
            ' What the hung loop still shows is disposed, so that no later test answers its boxes.
            For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.InvokeRequired).ToArray()
                f.Invoke(New Action(AddressOf f.Dispose))
            Next
            Assert.Fail("Application.Run did not return")
        End If
        If failure IsNot Nothing Then Throw failure
        Return boxes
    End Function

    <Fact>
    Public Sub OkIsRefusedByTheThirdCheckAndTheProgramEnds()
        Dim boxes As List(Of Box) = RunProgram(Sub(f) Click(f, "BOk"))
        Assert.Equal("The licence is not valid.", boxes(0).Message)
        Assert.All(boxes.Skip(1), Sub(b) Assert.Equal("Do you want to leave without registering the licence?", b.Message))
        Assert.InRange(boxes.Count, 1, 2)
    End Sub

    <Fact>
    Public Sub CancelAsksAndOnlyOkEndsTheProgram()
        Dim d As FrmRegDlg = Dialog()
        d.Show()
        Dim boxes As List(Of Box) = Answer("Cancel")
        d.BCancel.PerformClick()
        Assert.Equal("Do you want to leave without registering the licence?", boxes(0).Message)
        Assert.Equal({"Cancel", "OK"}, boxes(0).Buttons)
        Assert.True(d.Visible)
        CloseDialog(d)
        boxes = RunProgram(Sub(f) Click(f, "BCancel"))
        Assert.All(boxes, Sub(b) Assert.Equal("Do you want to leave without registering the licence?", b.Message))
        Assert.InRange(boxes.Count, 1, 2)
    End Sub
End Class
