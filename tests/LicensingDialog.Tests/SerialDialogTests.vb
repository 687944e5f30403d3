''' <summary>
''' The serial dialog, made as My.Application makes it, with the licence library's stand-in.
''' </summary>
Public Class SerialDialogTests
    ''' <summary>
    ''' The native library reports which server folder the form told it about; the last test expects
    ''' 1 after the CRA case and 2 after the SiteManager case.
    ''' </summary>
    Private Declare Function getUsedServerPath Lib "libLicenseLib.so" () As Integer

    <Fact>
    Public Sub StartShowsTheOemTitleInItsBarAndTheStringsOfLang()
        ' The mixed-case "EN-us" still yields the English strings checked below, and the OEM title
        ' becomes the form's text.
        Setup("EN-us", "Acme Licensing")
        Using f As New FrmSerial()
            f.Show()
            ' Find searches nested controls, and Single fails the test if the title bar is missing
            ' or duplicated.
            Dim bar As Control = f.Controls.Find("titleName", True).Single()
            Assert.Equal("Acme Licensing", bar.Text)
            ' The bar shows the new text at once, so it follows later changes to Form.Text rather
            ' than only the first one.
            f.Text = "Renamed"
            Assert.Equal("Renamed", bar.Text)
            Dim header As Control = bar.Parent
            ' Every top-level control except the bar's own container must start at or below that
            ' container's bottom, so none is covered by the title bar; a failing control's Name
            ' becomes the message.
            Assert.All(f.Controls.OfType(Of Control)().Where(Function(c) c IsNot header), Sub(c) Assert.True(c.Top >= header.Bottom, c.Name))
            Assert.Equal("Serial number:", f.Controls.Find("Label3", True).Single().Text)
            Assert.Equal("Please wait...", GetString("wait"))
        End Using
    End Sub

    <Fact>
    Public Sub DraggingTheTitleBarMovesTheForm()
        Setup()
        Using f As New FrmSerial()
            f.Show()
            f.Location = New Point(50, 40)
            Dim bar As Control = f.Controls.Find("titleName", True).Single()
            ' Between press and move, the screen cursor goes from (60,45) to (90,75) and the event
            ' coordinates from (10,5) to (40,35), both 30 by 30, so the form at (50,40) must end
            ' at (80,70).
            Cursor.Position = New Point(60, 45)
            Raise(bar, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 5, 0))
            Cursor.Position = New Point(90, 75)
            Raise(bar, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 40, 35, 0))
            Raise(bar, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 40, 35, 0))
            Assert.Equal(New Point(80, 70), f.Location)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutLangOrTitleTheDialogIsSpanishWithTheDefaultTitle()
        ' With an empty LANG and no OEM.ini, the default title and the Spanish strings are
        ' expected even though the form is never shown, so both are set when the form is built.
        Setup()
        Using f As New FrmSerial()
            Assert.Equal("Tallerel Technologies", f.Text)
            Assert.Equal("Número de serie:", f.Controls.Find("Label3", True).Single().Text)
            Assert.Equal("Espere, por favor...", GetString("wait"))
        End Using
    End Sub

    <Fact>
    Public Sub OkIsRefusedWithAnErrorBoxAndTheDialogStaysOpen()
        Setup("en")
        Using f As New FrmSerial()
            f.Show()
            f.Serial1.Text = "ABCDEFG" : f.Serial2.Text = "HIJKLMN" : f.Serial3.Text = "OPQRSTU" : f.Serial4.Text = "VWXYZ0"
            ' Answer is set up before the click because the box is modal: its timer clicks OK
            ' while PerformClick is blocked in the box's loop.
            Dim boxes As List(Of Box) = Answer("OK")
            f.Button1.PerformClick()
            Assert.Equal({"Attention", "The licence is not valid.", "OK"}, {boxes(0).Title, boxes(0).Message, boxes(0).Buttons.Single()})
            Assert.True(f.Visible)

            ' With all four boxes empty, the serial is still checked and refused with the same
            ' box.
            f.Serial1.Text = "" : f.Serial2.Text = "" : f.Serial3.Text = "" : f.Serial4.Text = ""
            boxes = Answer("OK")
            f.Button1.PerformClick()
            Assert.Equal("The licence is not valid.", boxes(0).Message)
            Assert.True(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlVSplitsTheClipboardSevenSevenSevenSix()
        Setup()
        Using f As New FrmSerial()
            Paste(f.Serial1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ0")
            Assert.Equal({"ABCDEFG", "HIJKLMN", "OPQRSTU", "VWXYZ0"}, {f.Serial1.Text, f.Serial2.Text, f.Serial3.Text, f.Serial4.Text})

            ' A 10-character paste is not split: only its first seven characters go into Serial1,
            ' and the other three boxes keep their text.
            Paste(f.Serial1, "1234567890")
            Assert.Equal({"1234567", "HIJKLMN", "OPQRSTU", "VWXYZ0"}, {f.Serial1.Text, f.Serial2.Text, f.Serial3.Text, f.Serial4.Text})
        End Using
    End Sub

    <Fact>
    Public Sub CancelClosesTheDialogAndTheProgramEnds()
        Setup()
        ' The handler must exist before Run, which blocks in the program's loop; Run returning and
        ' the form being disposed show that Cancel ends the program.
        Dim shown As List(Of Box) = WhenShown("FrmSerial", Sub(f) Click(f, "BCancel"))
        Call New LicensingDialog.My.MyApplication().Run(New String() {})
        Assert.True(shown.Single().Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub StartedInTheCraOrSiteManagerFolderTheTitleIsMarkedAndTheLibraryTold()
        Setup()
        ' The CRA path is the current directory with a trailing backslash, so the folder the
        ' program starts in matches it.
        SetPath("DavIniCRAServerPath", Environment.CurrentDirectory & "\")
        Using f As New FrmSerial()
            f.Show()
            Assert.EndsWith("CRA" & ChrW(&HFFFD) & "   ", f.Text)
            Assert.Equal(1, getUsedServerPath())
        End Using
        ' Setup deletes the key again, removing the CRA path so that only the SiteManager path can
        ' match; its upper-cased value shows that the folder comparison ignores case.
        Setup()
        SetPath("DavIniSiteManagerPath", Environment.CurrentDirectory.ToUpper() & "\")
        Using f As New FrmSerial()
            f.Show()
            Assert.EndsWith("SiteManager" & ChrW(&HFFFD) & "   ", f.Text)
            Assert.Equal(2, getUsedServerPath())
        End Using
    End Sub
End Class
