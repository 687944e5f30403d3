<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a folder of their own that HKLM\Software\Tallerel names as the client and
''' server path (in the registry that tests/run gives Mono through MONO_REGISTRY_PATH), the INI
''' files the program reads there, and the answering of the modal boxes it opens.
''' </summary>
Public Module Ui
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "LicensingDialog.Tests") & "/"

    Sub New()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder & "OEM")
    End Sub

    ''' <summary>
    ''' daview.ini gets [VIEWCLIENT] LANG=lang, OEM\OEM.ini [LICENSE] TITLE=title (no file when
    ''' title is Nothing), and only the client and server paths are set.
    ''' </summary>
    Public Sub Setup(Optional lang As String = "", Optional title As String = Nothing)
        File.WriteAllText(Folder & "daview.ini", "[VIEWCLIENT]" & vbCrLf & "LANG=" & lang & vbCrLf)
        File.Delete(Folder & "OEM/OEM.ini")
        If title IsNot Nothing Then File.WriteAllText(Folder & "OEM/OEM.ini", "[LICENSE]" & vbCrLf & "TITLE=" & title & vbCrLf)
        Registry.LocalMachine.DeleteSubKeyTree("Software\Tallerel", False)
        SetPath("DavIniClientPath", Folder)
        SetPath("DavIniServerPath", Folder)
    End Sub

    Public Sub SetPath(name As String, value As String)
        Registry.LocalMachine.CreateSubKey("Software\Tallerel").SetValue(name, value)
    End Sub

    Public Class Box
        Public Form As Form
        Public Title As String
        Public Message As String
        Public Buttons As String()
        Public Icons As String()
        Public OnThisThread As Boolean
    End Class

    ''' <summary>
    ''' Each of the next forms of the named type that show is read into the list and handed to the
    ''' next of acts. A timer of this thread does it, so it runs inside the forms' modal loops.
    ''' </summary>
    Public Function WhenShown(formType As String, ParamArray acts As Action(Of Form)()) As List(Of Box)
        Dim boxes As New List(Of Box)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(
                    Function(o) o.GetType().Name = formType AndAlso o.Visible AndAlso Not boxes.Any(Function(b) b.Form Is o))
                If f Is Nothing Then Return
                If boxes.Count = acts.Length - 1 Then timer.Dispose()
                boxes.Add(New Box With {
                    .Form = f, .OnThisThread = Not f.InvokeRequired,
                    .Title = f.Controls.Find("titleName", True).FirstOrDefault()?.Text,
                    .Message = f.Controls.Find(If(formType = "frmException", "ErrorMsg", "Label1"), True).FirstOrDefault()?.Text,
                    .Buttons = f.Controls.OfType(Of Button)().Where(Function(b) b.Visible).Select(Function(b) b.Text).OrderBy(Function(t) t).ToArray(),
                    .Icons = f.Controls.OfType(Of PictureBox)().Where(Function(p) p.Visible).Select(Function(p) p.Name).ToArray()})
                acts(boxes.Count - 1)(f)
            End Sub
        timer.Start()
        Return boxes
    End Function

    ''' <summary>
    ''' Each of the next message boxes is read and answered with the next of the named buttons.
    ''' </summary>
    Public Function Answer(ParamArray buttons As String()) As List(Of Box)
        Return WhenShown("frmDavMsgBox", buttons.Select(Function(b) New Action(Of Form)(Sub(f) Click(f, b))).ToArray())
    End Function

    Public Sub Click(f As Form, button As String)
        DirectCast(f.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Raises an event of a control as Windows Forms does, through its protected On method, with e.
    ''' </summary>
    Public Sub Raise(c As Control, method As String, e As EventArgs)
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>
    ''' Puts text on the clipboard and presses Ctrl+V in box.
    ''' </summary>
    Public Sub Paste(box As TextBox, text As String)
        Clipboard.SetText(text)
        Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.V))
    End Sub

    ''' <summary>
    ''' Paints a control into a bitmap first filled with magenta, through its own OnPaint.
    ''' </summary>
    Public Function Painted(c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Magenta)
            GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(c, {New PaintEventArgs(g, New Rectangle(0, 0, c.Width, c.Height))})
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' The colours of the pixels of r in bmp.
    ''' </summary>
    Public Function Pixels(bmp As Bitmap, r As Rectangle) As IEnumerable(Of Color)
        Return From y In Enumerable.Range(Math.Max(r.Top, 0), Math.Min(r.Bottom, bmp.Height) - Math.Max(r.Top, 0))
               From x In Enumerable.Range(Math.Max(r.Left, 0), Math.Min(r.Right, bmp.Width) - Math.Max(r.Left, 0))
               Select bmp.GetPixel(x, y)
    End Function

    Public Function Near(a As Color, b As Color, Optional tolerance As Integer = 12) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) <= tolerance AndAlso Math.Abs(CInt(a.G) - b.G) <= tolerance AndAlso Math.Abs(CInt(a.B) - b.B) <= tolerance
    End Function
End Module
