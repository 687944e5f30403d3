''' <summary>
''' The error dialog and the message boxes of UseDavMsgBox, in English.
''' </summary>
Public Class MessageBoxTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with English set up and
    ''' loaded.
    ''' </summary>
    Public Sub New()
        Setup("en")
        loadIdiomResources("en")
    End Sub

    ''' <summary>
    ''' Find searches nested controls, and Single fails the test unless exactly one control has the
    ''' name.
    ''' </summary>
    Private Function Visible(f As Form, name As String) As Boolean
        Return f.Controls.Find(name, True).Single().Visible
    End Function

    <Fact>
    Public Sub TheErrorDialogShowsBothMessagesAndTogglesTheStackTrace()
        Dim inner As Exception = Nothing
        Try
            Throw New InvalidOperationException("Inner")
        Catch ex As Exception
            inner = ex
        End Try
        Dim seen As New List(Of String)
        ' The callback is registered before ShowError opens the dialog. It records the button
        ' text, the form height and whether the details box is visible, toggles the details twice,
        ' then closes the dialog with Button1.
        Dim boxes As List(Of Box) = WhenShown("frmException",
            Sub(f)
                Dim details As Button = f.Controls.Find("Button2", True).Single()
                seen.Add(details.Text & " " & f.Height & " " & Visible(f, "TextBoxDetalles"))
                details.PerformClick()
                seen.Add(details.Text & " " & f.Height & " " & Visible(f, "TextBoxDetalles") & " " & f.Controls.Find("TextBoxDetalles", True).Single().Text)
                details.PerformClick()
                seen.Add(details.Text & " " & f.Height & " " & Visible(f, "TextBoxDetalles"))
                Click(f, "Button1")
            End Sub)
        ShowError(New DavException("Outer", inner))
        Assert.Equal("Outer" & vbNewLine & "Inner", boxes(0).Message)
        Assert.Equal("Details >> 150 False", seen(0))
        ' Expanded, the form grows from 150 to 300 and the details box shows the stack trace,
        ' which names this method because inner was thrown here.
        Assert.StartsWith("<< Details 300 True ", seen(1))
        Assert.Contains(NameOf(TheErrorDialogShowsBothMessagesAndTogglesTheStackTrace), seen(1))
        Assert.Equal("Details >> 150 False", seen(2))
        Assert.True(boxes(0).Form.IsDisposed OrElse Not boxes(0).Form.Visible)
    End Sub

    <Fact>
    Public Sub TheErrorDialogWithoutAnExceptionSaysItIsNotDefined()
        Dim boxes As List(Of Box) = WhenShown("frmException", Sub(f) Click(f, "Button1"))
        ' Given Nothing, the dialog still opens and shows its undefined-error text.
        ShowError(Nothing)
        Assert.Equal("Undefined error.", boxes(0).Message)
    End Sub

    <Fact>
    Public Sub ErrorWarningAndInfoBoxesShowTheTitleMessageAndOneButton()
        ' Answer gives the replies in order, one for each box shown; the fourth box, shown without
        ' an image, lists no icon.
        Dim boxes As List(Of Box) = Answer("OK", "OK", "OK", "OK")
        ShowDavError(Nothing, "License.No.Title")
        ShowDavWarning(Nothing, "license.doneok")
        ShowDavInfo(Nothing, "Msg.Title")
        ShowDavInfoNoImage(Nothing, "wait", "license.nomonths")
        Assert.Equal({"Attention", "Attention", "Attention", "Please wait..."}, boxes.Select(Function(b) b.Title))
        Assert.Equal({"The licence is not valid.", "Licence registered", "The licence has been registered.", "no limit"}, boxes.Select(Function(b) b.Message))
        Assert.All(boxes, Sub(b) Assert.Equal({"OK"}, b.Buttons))
        Assert.Equal({"IconError", "iconWarning", "iconInfo", ""}, boxes.Select(Function(b) String.Join(",", b.Icons)))
    End Sub

    <Fact>
    Public Sub YesNoAndOkCancelAreTrueOnlyForYesAndOk()
        Dim boxes As List(Of Box) = Answer("OK", "Cancel", "OK", "Cancel")
        Assert.True(ShowDavYesNo(Nothing, "license.cancel"))
        Assert.False(ShowDavYesNo(Nothing, "license.cancel"))
        Assert.True(ShowDavOKCancel(Nothing, "license.cancel"))
        Assert.False(ShowDavOKCancel(Nothing, "license.cancel"))
        ' Buttons are listed No before Yes and Cancel before OK, and the first reply of each pair
        ' is the one that yields True.
        Assert.Equal({"No", "Yes"}, boxes(0).Buttons)
        Assert.Equal({"Cancel", "OK"}, boxes(2).Buttons)
    End Sub

    <Fact>
    Public Sub CallDavInfoFromAnotherThreadShowsTheBoxOnTheFormsThread()
        Using owner As New Form
            owner.Show()
            Dim boxes As List(Of Box) = Answer("OK")
            Dim worker As New Threading.Thread(Sub() CallDavInfo(owner, "Msg.Title"))
            worker.Start()
            ' This thread keeps pumping messages until the worker ends, which a call marshalled
            ' onto the form's thread needs in order to run at all.
            While worker.IsAlive
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Equal("The licence has been registered.", boxes(0).Message)
            Assert.True(boxes(0).OnThisThread)
        End Using
    End Sub

    <Fact>
    Public Sub TheWaitBoxShowsWithoutBlockingAndMovesItsBar()
        Using owner As New Form
            owner.Show()
            Dim wait As New DavWaitMsgBox(owner, "license.doneok", True)
            ' Show returns at once, so the box is found among the open forms as the last one of
            ' type frmDavMsgBox.
            wait.Show()
            Dim f As Form = Application.OpenForms.Cast(Of Form)().Last(Function(o) o.GetType().Name = "frmDavMsgBox")
            Dim bar As ProgressBar = f.Controls.Find("ProgressBar1", True).Single()
            Assert.True(f.Visible And bar.Visible)
            Assert.Equal({"Please wait...", "Licence registered"}, {f.Controls.Find("titleName", True).Single().Text, f.Controls.Find("Label1", True).Single().Text})
            wait.SetSteps(10)
            ' Steps add up: two steps of 4 on a scale of 10 leave the bar at 8.
            wait.DoStep(4)
            wait.DoStep(4)
            Assert.Equal(8, bar.Value)
            ' UpdateMsg replaces the message on the same form.
            wait.UpdateMsg("Msg.Title")
            Assert.Equal("The licence has been registered.", f.Controls.Find("Label1", True).Single().Text)
            wait.Close()
            Assert.False(f.Visible)
        End Using
    End Sub
End Class
