' Themes Windows Forms windows and their controls. FormatForm removes the native border and
' inserts a painted title bar, with optional close, restore and minimize icons and a resize grip.
' It then walks every child control and clips the form to a rounded region that is rebuilt on
' resize. FormatControl sends each child to a per-type formatter by exact type name, and the
' container formatters call back into FormatControl. Text buttons keep their visual state as a
' string in Tag, which DavButtonPaint reads; image buttons keep an image base name in Tag and swap
' BackgroundImage through ChangeButtonImage using suffixes. Dragging runs on module-level fields,
' so one drag offset is shared by all forms.
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices

Module vbInterface
    'Definition of the Toolbar control
    Public Enum ToolBar As Integer
        NONE
        CLOSE
        COMPLETE
        NOHIDE 'hide minimize icon
    End Enum
    'Button Control
    Private Const cButtonW As Integer = 190
    ''' <summary>
    ''' Menu buttons are 190 by 26, and AddButtonsMenu moves each next button down by cButtonH plus
    ''' cButtonHM, which is 29 pixels.
    ''' </summary>
    Private Const cButtonH As Integer = 26
    Private Const cButtonHM As Integer = 3 'Menu
    ''' <summary>
    ''' cButtonHB and cButtonWB are the top and left offsets of the first menu button; cButtonHB is
    ''' also the edge length of the resize grip.
    ''' </summary>
    Private Const cButtonHB As Integer = 10 'Medium size button (close and restore icon)
    Private Const cButtonWB As Integer = 15 'Medium size button (close and restore icon)

    'Form
    Private Const cFormBorderWidth As Integer = 3
    ''' <summary>
    ''' The title bar height; the form grows by exactly this amount and its existing controls are
    ''' pushed down by it. cFormBorderWidth is also used as the corner radius of text buttons and as
    ''' the base of the form border pen width.
    ''' </summary>
    Private Const cTitleHeight As Integer = 30
    ''' <summary>
    ''' Theme singleton captured at module load; every color in this module is looked up from it by
    ''' control type and key.
    ''' </summary>
    Private m_UITheme As BrilariaTheme = BrilariaTheme.Instance
    Private m_sFontName As String = "Trebuchet MS" ' Form Font
    ''' <summary>
    ''' Set at load and read again at the start of each FormatForm call, so the panels, tab pages
    ''' and trackbars formatted afterwards use the current theme.
    ''' </summary>
    Private m_cFormColor As Color = m_UITheme.GetColor(Of Form)("BackColor") ' Form Color
    ''' <summary>
    ''' Ellipse size passed to CreateRoundRectRgn for forms, and for any control after its first
    ''' resize through ControlSizeChanged.
    ''' </summary>
    Private Const m_cFormRadius As Integer = 12

    'Label
    Private Const HOLD_CLICK As String = "HOLD_CLICK"
    Private Const HOLDING_CLICK_STATE As String = "HOLDING"

    'Link/Unlink Windows
    Private m_pMouseOffset As Point
    ''' <summary>
    ''' Drag state is module-wide, not per form. The offset is the negated position of the grab
    ''' point in the form's client area; m_bDrag is raised on mouse down on a title label and
    ''' cleared on mouse up.
    ''' </summary>
    Private m_bDrag As Boolean

    'ResX
    Private assemb As Assembly = Assembly.GetExecutingAssembly
    ''' <summary>
    ''' Cache for DavResourcesManager, built lazily on the first read unless a value is assigned
    ''' first.
    ''' </summary>
    Private m_resourcesManager As ResourceManager = Nothing

    ''' <summary>
    ''' Native region helpers; the handle returned by CreateRoundRectRgn is a GDI object, which
    ''' DeleteObject releases.
    ''' </summary>
    Public Declare Function CreateRoundRectRgn Lib "gdi32" (
        nLeftRect As Integer, nTopRect As Integer, nRightRect As Integer,
        nBottomRect As Integer, nWidthEllipse As Integer, nHeightEllipse As Integer) As IntPtr
    Public Declare Function DeleteObject Lib "gdi32" (hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Single shared instance that LVSizeChanged uses to test whether the scrollbar is visible.
    ''' </summary>
    Public LVHelper As New LVHelperClass()

    Public Class LVHelperClass
        ''' <summary>
        ''' Reads the window style bits of a control's native handle to tell whether Windows is
        ''' currently showing its vertical scrollbar.
        ''' </summary>
        Private Const GWL_STYLE As Integer = -16
        Private Const WS_HSCROLL As Integer = &H100000
        Private Const WS_VSCROLL As Integer = &H200000

        <DllImport("user32.dll", EntryPoint:="GetWindowLong", SetLastError:=True)>
        Private Shared Function GetWindowLong(
                hWnd As IntPtr,
                nIndex As Integer) As Integer
        End Function

        Friend Shared Function IsVScrollVisible(ctl As Control) As Boolean
            ' Reading Handle creates the native window if it does not exist yet, and the
            ' WS_VSCROLL bit is set only while the vertical bar is shown.
            Dim style As Integer = GetWindowLong(ctl.Handle, GWL_STYLE)
            Return (style And WS_VSCROLL) <> 0
        End Function

        ''' <summary>
        ''' Instance wrapper over the shared check, so callers can go through the LVHelper field.
        ''' </summary>
        Public Function IsVerticalScrollVisible(ctl As Control) As Boolean
            Return IsVScrollVisible(ctl)
        End Function
    End Class

#Region "ResX"

    ''' <summary>
    ''' On the first read, scans the assembly's manifest resource names for one that contains
    ''' ".Res." and uses the text up to and including ".Res" as the base name. For
    ''' "App.Res.Strings.resources" the index is 3, so Substring(0, 7) gives "App.Res". The loop
    ''' does not stop at a match, so the last matching name wins.
    ''' </summary>
    Public Property DavResourcesManager As ResourceManager
        Get
            Dim res As String = Nothing
            If IsNothing(m_resourcesManager) Then
                Dim resxNames As String() = assemb.GetManifestResourceNames
                For Each fname As String In resxNames
                    Dim baseNameIndex As Integer = fname.IndexOf(".Res.")
                    If baseNameIndex <> -1 Then
                        res = fname.Substring(0, baseNameIndex + 4)
                    End If
                Next

                ' Writes the chosen base name to the console output.
                Console.WriteLine(res)

                m_resourcesManager = New ResourceManager(res, assemb)
            End If
            Return m_resourcesManager
        End Get
        Set(value As ResourceManager)
            ' Assigning a value replaces the cache, so the scan never runs once a manager is set;
            ' assigning Nothing makes the next read scan again.
            m_resourcesManager = value
        End Set
    End Property

#End Region
#Region "Buttons"

    ''' <summary>
    ''' Fills arrayB with numButtons new menu buttons in one column of panelMenu, starting at (15,
    ''' 10) and stepping 29 pixels down, so the third button (i = 2) has a top of 68. arrayB must
    ''' already hold at least numButtons slots. Each Tag is the button's 1-based position, which
    ''' lets the single shared clkAct handler tell the buttons apart.
    ''' </summary>
    Public Sub AddButtonsMenu(ByRef panelMenu As Panel, ByRef arrayB() As Button, ByVal clkAct As EventHandler, ByVal numButtons As Integer)
        Dim x As Integer = cButtonWB
        Dim y As Integer = cButtonHB
        For i As Int16 = 0 To numButtons - 1
            arrayB(i) = New Button
            FormatMenuButton(arrayB(i))
            With arrayB(i)
                .Tag = i + 1
                .Left = x
                .Top = y
                panelMenu.Controls.Add(arrayB(i))
                y = y + cButtonHM + cButtonH
                AddHandler .Click, clkAct
            End With
        Next
    End Sub

    ''' <summary>
    ''' Detaches the handlers that FormatFormButton attaches, either one kind or all of them. HOVER
    ''' has no case, so passing it removes nothing. The Paint handler added for text buttons is not
    ''' among those removed.
    ''' </summary>
    Public Sub RemoveButtonEvents(ByRef button As Button, Optional e As DavButtonEvent = DavButtonEvent.ALL)
        With button
            Select Case e
                Case DavButtonEvent.ENTER
                    RemoveHandler .MouseEnter, AddressOf OnMouseEnter
                Case DavButtonEvent.LEAVE
                    RemoveHandler .MouseLeave, AddressOf OnMouseLeave
                Case DavButtonEvent.DOWN
                    RemoveHandler .MouseDown, AddressOf OnMouseDown
                Case DavButtonEvent.UP
                    RemoveHandler .MouseUp, AddressOf OnMouseUp
                Case DavButtonEvent.ENABLE
                    RemoveHandler .EnabledChanged, AddressOf OnEnableChange
                Case DavButtonEvent.ALL
                    RemoveHandler .MouseEnter, AddressOf OnMouseEnter
                    RemoveHandler .MouseLeave, AddressOf OnMouseLeave
                    RemoveHandler .MouseUp, AddressOf OnMouseUp
                    RemoveHandler .MouseDown, AddressOf OnMouseDown
                    RemoveHandler .EnabledChanged, AddressOf OnEnableChange
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Gives menu buttons a fixed look that does not depend on the theme: flat and borderless, with
    ''' bold left-aligned text and fixed hover and press colors.
    ''' </summary>
    Private Sub FormatMenuButton(ByRef b As Button)
        With b
            .Width = cButtonW
            .Height = cButtonH
            .BackColor = Color.LightSlateGray
            .FlatStyle = FlatStyle.Flat
            .Font = New Font(m_sFontName, 9.75F, FontStyle.Bold)
            .ForeColor = Color.White
            .FlatAppearance.MouseDownBackColor = Color.DeepSkyBlue
            .FlatAppearance.MouseOverBackColor = Color.DodgerBlue
            .FlatAppearance.BorderSize = 0
            .TextAlign = ContentAlignment.MiddleLeft
        End With
    End Sub

#Region "Custom"
    ''' <summary>
    ''' Splits buttons into two kinds. Text-only buttons are owner painted, with Tag holding a state
    ''' name. Buttons with any image have the picture moved into a stretched BackgroundImage and
    ''' transparent flat colors, and their Tag is treated as an image base name. Both kinds then get
    ''' the same five state handlers, and each call adds them again.
    ''' </summary>
    Private Sub FormatFormButton(ByRef b As Button, Optional isSplit As Boolean = False)
        With b
            .FlatStyle = FlatStyle.Flat
            ' Do not modify image buttons
            If .Image Is Nothing AndAlso .ImageList Is Nothing AndAlso .BackgroundImage Is Nothing Then
                .TextAlign = If(isSplit, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter)
                FormatButtonEnabled(b)
            Else
                .BackColor = m_UITheme.GetColor(Of Button)("BackColor")
                ' A foreground Image takes precedence over an existing BackgroundImage; Image is
                ' cleared below, so the picture is drawn only as the background.
                .BackgroundImage = If(.Image, .BackgroundImage)
                .BackgroundImageLayout = ImageLayout.Stretch
                .FlatStyle = FlatStyle.Flat
                .FlatAppearance.MouseDownBackColor = Color.Transparent
                .FlatAppearance.MouseOverBackColor = Color.Transparent
                .FlatAppearance.BorderSize = 0
                ' A disabled image button loads the Tag name with "_disable" appended, so "save"
                ' becomes "save_disable".
                Dim name As String = If(.Enabled, .Tag, .Tag + "_disable")
                ChangeButtonImage(b, name)
            End If
            .Image = Nothing

            AddHandler .MouseEnter, AddressOf OnMouseEnter
            AddHandler .MouseDown, AddressOf OnMouseDown
            AddHandler .MouseUp, AddressOf OnMouseUp
            AddHandler .MouseLeave, AddressOf OnMouseLeave
            AddHandler .EnabledChanged, AddressOf OnEnableChange
        End With
    End Sub

    ''' <summary>
    ''' Setting the flat hover, press and border colors equal to BackColor makes the stock flat
    ''' states look like the resting state, so the look comes only from DavButtonPaint. Tag starts
    ''' as "MouseUp" or "Disable", depending on Enabled.
    ''' </summary>
    Private Sub FormatButtonEnabled(ByRef b As Button)
        With b
            .BackColor = m_UITheme.GetColor(Of Button)("BackColor")
            .ForeColor = m_UITheme.GetColor(Of Button)("ForeColor")
            .Tag = If(.Enabled, "MouseUp", "Disable")
            .FlatAppearance.MouseDownBackColor = .BackColor
            .FlatAppearance.MouseOverBackColor = .BackColor
            .FlatAppearance.BorderColor = .BackColor
            .FlatAppearance.BorderSize = 0
            AddHandler .Paint, AddressOf DavButtonPaint
        End With
    End Sub

    ''' <summary>
    ''' Draws a text button from its Tag state. It fills the rounded path from RoundButtonBorders,
    ''' draws the text centered, outlines the path, and adds a dashed inner outline when the button
    ''' has focus. Tag values other than MouseOver, MouseDown and Disable, such as MouseUp or
    ''' MouseLeave, use the normal colors.
    ''' </summary>
    Private Sub DavButtonPaint(sender As Object, e As PaintEventArgs)
        Dim button As Button = DirectCast(sender, Button)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.HighQuality
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim sf As New StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }

        Dim backColor As Color = m_UITheme.GetColor(Of Button)("BackColor")
        Dim borderColor As Color = m_UITheme.GetColor(Of Button)("BorderColor")
        ' The brush color is replaced per state below, and the brush is disposed at the end.
        Dim foreColor As New SolidBrush(m_UITheme.GetColor(Of Button)("ForeColor"))
        Using path As GraphicsPath = RoundButtonBorders(button)
            Select Case DirectCast(button.Tag, String)
                Case "MouseOver"
                    backColor = m_UITheme.GetColor(Of Button)("HoverBackColor")
                    borderColor = m_UITheme.GetColor(Of Button)("HoverBorderColor")
                    foreColor.Color = m_UITheme.GetColor(Of Button)("HoverForeColor")
                Case "MouseDown"
                    backColor = m_UITheme.GetColor(Of Button)("ClickBackColor")
                    borderColor = m_UITheme.GetColor(Of Button)("ClickBorderColor")
                    foreColor.Color = m_UITheme.GetColor(Of Button)("ClickForeColor")
                Case "Disable"
                    backColor = m_UITheme.GetColor(Of Button)("DisabledBackColor")
                    borderColor = m_UITheme.GetColor(Of Button)("DisabledBorderColor")
                    foreColor.Color = m_UITheme.GetColor(Of Button)("DisabledForeColor")
                Case Else
                    ' Neutral, MouseUp
                    borderColor = m_UITheme.GetColor(Of Button)("BorderColor")
            End Select

            Using backBrush As New SolidBrush(backColor)
                g.FillPath(backBrush, path)
            End Using

            ' Split buttons lose 18 pixels of text width on the right, so the centered text stays
            ' clear of the arrow area. The match is on the exact type name, as in FormatControl.
            Dim bounds As Rectangle = button.ClientRectangle
            Dim tName As Type = button.GetType()
            If tName.Name = GetType(SplitButton).Name Then
                bounds.Width = bounds.Width - 18
            End If
            g.DrawString(button.Text, button.Font, foreColor, bounds, sf)

            Dim p As Pen = New Pen(borderColor, 1.0F)
            g.DrawPath(p, path)
            ' The focus outline reuses the same path. Translate and Scale both prepend, so scaling
            ' happens first and x becomes x*ratio+2 while y becomes y*0.8+2. For a 100 by 30
            ' button the ratio is 0.96, so the right edge moves from 98 to about 96.1 and the
            ' bottom from 28 to 24.4.
            If button.Focused Then
                p.DashStyle = Drawing2D.DashStyle.Dash
                Dim ratio As Single = CSng(1 - 4 / button.Width)
                Dim pm As New Drawing2D.Matrix()
                pm.Translate(2.0F, 2.0F)
                pm.Scale(ratio, 0.8F)
                path.Transform(pm)
                g.DrawPath(p, path)
            End If
            p.Dispose()
            foreColor.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded rectangle inset from the client area, with corner radius
    ''' cFormBorderWidth (3). For a 100 by 30 button r becomes (1, 1, 97, 27), so the outline runs
    ''' from 1 to 98 across and from 1 to 28 down. The caller owns and disposes the returned path.
    ''' </summary>
    Private Function RoundButtonBorders(button As Button) As GraphicsPath
        Dim path As New GraphicsPath

        Dim r As Rectangle = button.ClientRectangle
        r.X += 1
        r.Y += 1
        r.Width -= 3
        r.Height -= 3

        Dim radius As Integer = cFormBorderWidth

        path.AddLine(r.X, r.Bottom - radius, r.X, r.Y + radius)
        path.AddArc(r.X, r.Y, radius * 2, radius * 2, 180, 90)
        path.AddLine(r.X + radius, r.Y, r.Right - radius, r.Y)
        path.AddArc(r.Right - radius * 2, r.Y, radius * 2, radius * 2, 270, 90)
        path.AddLine(r.Right, r.Y + radius, r.Right, r.Bottom - radius)
        path.AddArc(r.Right - radius * 2, r.Bottom - radius * 2, radius * 2, radius * 2, 0, 90)
        path.AddLine(r.Right - radius, r.Bottom, r.X + radius, r.Bottom)
        path.AddArc(r.X, r.Bottom - radius * 2, radius * 2, radius * 2, 90, 90)
        path.CloseFigure()

        Return path
    End Function

    ''' <summary>
    ''' Hover state: text buttons switch Tag to "MouseOver" and repaint, while image buttons keep
    ''' Tag as the base name and load that name plus "_hover". UseVisualStyleBackColor is saved and
    ''' written back unchanged here and in the other state handlers, because OnMouseLeaveHoldButton
    ''' reads it as a held flag.
    ''' </summary>
    Private Sub OnMouseEnter(sender As Object, e As EventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) Then
                .Tag = "MouseOver"
            Else
                ChangeButtonImage(b, b.Tag + "_hover")
            End If
            .UseVisualStyleBackColor = val
        End With
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Press state: text buttons switch Tag to "MouseDown", and image buttons load the base name
    ''' plus "_click".
    ''' </summary>
    Private Sub OnMouseDown(sender As Object, e As MouseEventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) Then
                .Tag = "MouseDown"
            Else
                ChangeButtonImage(b, b.Tag + "_click")
            End If
            .UseVisualStyleBackColor = val
        End With
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Text buttons go back to "MouseUp", or to "Disable" if the button was disabled in the
    ''' meantime. Image buttons reload their base image only while enabled, so a disabled image
    ''' stays in place.
    ''' </summary>
    Public Sub OnMouseUp(sender As Object, e As MouseEventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) Then
                .Tag = If(.Enabled, "MouseUp", "Disable")
            Else
                If .Enabled Then
                    ChangeButtonImage(b, b.Tag)
                End If
            End If
            .UseVisualStyleBackColor = val
        End With
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' A disabled text button keeps its "Disable" Tag instead of becoming "MouseLeave", so leaving
    ''' does not paint it with normal colors. "MouseLeave" itself falls into the normal branch of
    ''' DavButtonPaint. Image buttons reload their base image only while enabled.
    ''' </summary>
    Private Sub OnMouseLeave(sender As Object, e As EventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) And .Tag <> "Disable" Then
                .Tag = "MouseLeave"
            Else
                If .Enabled Then
                    ChangeButtonImage(b, b.Tag)
                End If
            End If
            .UseVisualStyleBackColor = val
        End With
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Leave handler for buttons that stay pressed. A caller that sets UseVisualStyleBackColor to
    ''' False marks the button as held, and leaving then keeps the pressed look ("MouseDown" or the
    ''' "_click" image). A value of True gives the normal leave result.
    ''' </summary>
    Public Sub OnMouseLeaveHoldButton(sender As Object, e As EventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) Then
                If .UseVisualStyleBackColor Then
                    .Tag = "MouseLeave"
                Else
                    .Tag = "MouseDown"
                End If
            Else
                If .UseVisualStyleBackColor Then
                    ChangeButtonImage(b, b.Tag)
                Else
                    ChangeButtonImage(b, b.Tag + "_click")
                End If
            End If
            .UseVisualStyleBackColor = val
        End With

        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Keeps the look in step with Enabled. Text buttons switch Tag between "MouseUp" and
    ''' "Disable", and image buttons load either the base name or the base name plus "_disable". The
    ''' Tag of an image button is never changed, so suffixes do not pile up.
    ''' </summary>
    Private Sub OnEnableChange(sender As Object, e As EventArgs)
        Dim b As Button = DirectCast(sender, Button)
        With b
            Dim val As Boolean = .UseVisualStyleBackColor
            If IsNothing(.Image) And IsNothing(.ImageList) And IsNothing(.BackgroundImage) Then
                .Tag = If(.Enabled, "MouseUp", "Disable")
            Else
                Dim name As String = b.Tag
                name = If(b.Enabled, name, name + "_disable")
                ChangeButtonImage(b, name)
            End If
            .UseVisualStyleBackColor = val
        End With
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Loads the named image, or the Tag name when none is given, from the client's
    ''' OEM\Resources\Button folder into BackgroundImage. If GetImage throws or returns Nothing, the
    ''' current background image stays, so a missing state image leaves the previous picture
    ''' showing.
    ''' </summary>
    Public Sub ChangeButtonImage(button As Button, Optional imageName As String = Nothing)
        imageName = If(imageName, button.Tag)
        Dim img As Image
        Try
            img = GetImage(imageName, getClientPath() + "OEM\Resources\Button\")
        Catch
            img = button.BackgroundImage
        End Try
        If (Not img Is Nothing) Then
            button.BackgroundImage = img
        Else
            button.BackgroundImage = button.BackgroundImage
        End If
    End Sub
#End Region
#End Region '/Buttons
#Region "Form"

#Region "Format Form"
    ''' <summary>
    ''' Order matters. The border is removed first, then the title bar and resize grip are added, so
    ''' FormatControls also walks those new controls. The rounded region is applied last, at the
    ''' final size.
    ''' </summary>
    Public Sub FormatForm(Of T As Form)(ByRef f As T, Optional ByVal fPicture As Image = Nothing, Optional ByVal resize As Boolean = False, Optional ByVal toolbar As ToolBar = ToolBar.NONE)
        ' Read again here so this call, and every formatter it triggers, uses the theme's current
        ' form color.
        m_cFormColor = m_UITheme.GetColor(Of Form)("BackColor")
        With f
            .FormBorderStyle = Windows.Forms.FormBorderStyle.None
            .BackColor = m_cFormColor
            AddFormTitle(Of T)(f, resize, toolbar, fPicture)
            If resize Then
                AddResizeIcon(Of T)(f)
            End If
            FormatControls(Of T)(f)
            FormRoundBorders(f)
            ' Keeps the title label text in step with later changes to the form's Text.
            AddHandler .TextChanged, AddressOf TitleChanged
        End With
    End Sub

    ''' <summary>
    ''' Formats each direct child of the form; container formatters handle their own children. The
    ''' children are copied to an array first, because FormatTextBox and FormatNumericUpDown add
    ''' wrapper controls to the parent, which would change the collection while it is being walked.
    ''' An exception from one control is swallowed, so the rest are still formatted.
    ''' </summary>
    Public Sub FormatControls(Of T As Form)(ByRef f As T)
        Dim ctlarr() As Control = f.Controls.OfType(Of Control)().ToArray()
        For Each ctl As Control In ctlarr
            Try
                FormatControl(ctl)
            Catch ex As Exception
                Continue For
            End Try
        Next
    End Sub
#End Region
#End Region 'END FORM

#Region "Custom Translate"
    ''' <summary>
    ''' Replaces the control's Text only when the lookup by control name returns something other
    ''' than the name itself, so a lookup that just echoes the name leaves the designer text alone.
    ''' </summary>
    Private Sub ApplyCustomTranslateIfExists(ByRef ctl As Control)
        Dim localized As String = GetString(ctl.Name, True)
        If localized <> ctl.Name Then
            ctl.Text = localized
        End If
    End Sub
#End Region

#Region "Formatters"

    ''' <summary>
    ''' Dispatches on the exact runtime type name. A subclass with a different name matches no
    ''' branch, while same-named types from other namespaces do match. Every control, matched or
    ''' not, then gets the custom translation.
    ''' </summary>
    Private Sub FormatControl(ByRef ctl As Control)
        Dim type As Type = ctl.GetType

        If type.Name = GetType(Panel).Name OrElse type.Name = GetType(TableLayoutPanel).Name OrElse type.Name = GetType(FlowLayoutPanel).Name Then
            FormatPanel(ctl)
        ElseIf type.Name = GetType(ListView).Name OrElse type.Name = GetType(BrilariaListView).Name Then
            FormatListView(ctl)
        ElseIf type.Name = GetType(BrilariaLabel).Name Then
            FormatDavLabel(ctl)
        ElseIf type.Name = GetType(Label).Name Then
            FormatLabel(ctl)
        ElseIf type.Name = GetType(ComboBox).Name Then
            FormatComboBox(ctl)
        ElseIf type.Name = GetType(CheckBox).Name Then
            FormatCheckBox(ctl)
        ElseIf type.Name = GetType(BrilariaCheckBox).Name Then
            FormatDavCheckBox(ctl)
        ElseIf type.Name = GetType(MonthCalendar).Name Then
            FormatMonthCalendar(ctl)
        ElseIf type.Name = GetType(NumericUpDown).Name Then
            FormatNumericUpDown(ctl)
        ElseIf type.Name = GetType(TextBox).Name Then
            FormatTextBox(ctl)
        ElseIf type.Name = GetType(Button).Name Then
            ' Plain and split buttons both go through FormatFormButton; the flag only picks the
            ' text alignment.
            FormatFormButton(ctl, False)
        ElseIf type.Name = GetType(SplitButton).Name Then
            FormatFormButton(ctl, True)
        ElseIf type.Name = GetType(DavRadioButton).Name Then
            FormatDavRadioButton(ctl)
        ElseIf type.Name = GetType(RadioButton).Name Then
            FormatRadioButton(ctl)
        ElseIf type.Name = GetType(DataGrid).Name Then
            FormatDatagrid(ctl)
        ElseIf type.Name = GetType(TabControl).Name OrElse type.Name = GetType(BrilariaTabControl).Name Then
            FormatTabControl(ctl)
        ElseIf type.Name = GetType(TrackBar).Name Then
            FormatTrackBar(ctl)
        ElseIf type.Name = GetType(BrilariaGroupBox).Name Then
            FormatDavGroupBox(ctl)
        ElseIf type.Name = GetType(GroupBox).Name Then
            FormatGroupBox(ctl)
        ElseIf type.Name = GetType(SplitContainer).Name Then
            FormatSplitContainer(ctl)
        ElseIf type.Name = GetType(PictureBox).Name Then
            FormatPictureBox(ctl)
        ElseIf type.Name = GetType(LogicViewTV).Name Then
            FormatLogicViewTV(ctl)
        End If
        ApplyCustomTranslateIfExists(ctl)
    End Sub

    ''' <summary>
    ''' Clips the form to a rounded rectangle with ellipse size 12 at its current size. It then
    ''' draws the border on every Paint and rebuilds the region on every resize through
    ''' ControlSizeChanged.
    ''' </summary>
    Public Sub FormRoundBorders(ByRef form As Form)
        'Set Round Border
        form.Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, form.Width, form.Height, m_cFormRadius, m_cFormRadius))
        AddHandler form.Paint, AddressOf FormPaint
        AddHandler form.SizeChanged, AddressOf ControlSizeChanged
        form.Invalidate(True)
    End Sub

    ''' <summary>
    ''' The outline is drawn inside the client area shrunk by 2 pixels, with corner radius 7 and a
    ''' pen 3.75 wide (cFormBorderWidth + 0.75). For a 400 by 300 client area the right edge of the
    ''' path is at 398 and its bottom at 298.
    ''' </summary>
    Private Sub FormPaint(sender As Object, e As PaintEventArgs)
        Dim form As Form = DirectCast(sender, Form)
        Dim pen As New Drawing.Pen(m_UITheme.GetColor(Of Form)("BorderColor"), cFormBorderWidth + 0.75)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim r As Rectangle = form.ClientRectangle
        r.Width = r.Width - 2 'Set edge of control
        r.Height = r.Height - 2
        Dim path As New Drawing.Drawing2D.GraphicsPath
        Dim radius As Integer = 7

        path.AddLine(r.X, r.Bottom - radius, r.X, r.Y + radius)
        path.AddArc(r.X, r.Y, radius * 2, radius * 2, 180, 90)
        path.AddLine(r.X + radius, r.Y, r.Right - radius, r.Y)
        path.AddArc(r.Right - radius * 2, r.Y, radius * 2, radius * 2, 270, 90)
        path.AddLine(r.Right, r.Y + radius, r.Right, r.Bottom - radius)
        path.AddArc(r.Right - radius * 2, r.Bottom - radius * 2, radius * 2, radius * 2, 0, 90)
        path.AddLine(r.Right - radius, r.Bottom, r.X + radius, r.Bottom)
        path.AddArc(r.X, r.Bottom - radius * 2, radius * 2, radius * 2, 90, 90)
        path.CloseFigure()
        e.Graphics.DrawPath(pen, path)
        path.Dispose()
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Shared by forms, panels and split containers. Each resize rebuilds the region at the new
    ''' size with ellipse size m_cFormRadius, whatever radius the formatter used at first.
    ''' </summary>
    Private Sub ControlSizeChanged(sender As Object, e As EventArgs)
        Dim ctl As Control = DirectCast(sender, Control)
        ' Region.FromHrgn copies the native region, so the handle is deleted after.
        Dim hRgn As IntPtr = CreateRoundRectRgn(0, 0, ctl.Size.Width, ctl.Size.Height, m_cFormRadius, m_cFormRadius)
        ctl.Region = Region.FromHrgn(hRgn)
        DeleteObject(hRgn)
    End Sub

    ''' <summary>
    ''' Searches the form's whole control tree for the "titleName" label made in AddFormTitle and
    ''' copies the new Text into it; if no such label is found, nothing changes.
    ''' </summary>
    Private Sub TitleChanged(sender As Object, e As EventArgs)
        Dim f As Form = DirectCast(sender, Form)
        Dim t As Control() = f.Controls.Find("titleName", True)
        For Each c As Control In t
            If c.Name = "titleName" Then
                c.Text = f.Text
                c.Invalidate()
            End If
        Next
    End Sub
#End Region '/ Form Format
#Region "Resize Form"
#Region "Add Resize Icon"
    ''' <summary>
    ''' DavResForm windows resize through a message handed to the form on mouse down (MouseResize).
    ''' Any other form resizes itself on each mouse move while the left button is held
    ''' (ClickResize).
    ''' </summary>
    Public Sub AddResizeIcon(Of T As Form)(ByRef f As T)
        Dim pbRE As PictureBox = createResizeIcon(f)
        If TypeOf f Is DavResForm Then
            AddHandler pbRE.MouseDown, AddressOf MouseResize
        Else
            AddHandler pbRE.MouseMove, AddressOf ClickResize
        End If
        f.Controls.Add(pbRE)
    End Sub

    ''' <summary>
    ''' Releases mouse capture, then builds a message with id 161 and wParam 17 addressed to the
    ''' parent's handle and passes it to the form's DWP method. Only the left button starts it.
    ''' </summary>
    Private Sub MouseResize(sender As Control, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Dim p As PictureBox = DirectCast(sender, PictureBox)
            Dim f As DavResForm = DirectCast(p.Parent, DavResForm)
            sender.Capture = False
            Dim m As Message = Message.Create(sender.Parent.Handle, 161, New IntPtr(17), IntPtr.Zero)
            f.DWP(m)
        End If
    End Sub

    ''' <summary>
    ''' A 10-pixel grip placed 5 pixels in from the form's bottom-right corner and anchored there,
    ''' so on a 400 by 300 form it sits at (385, 285). RestoreWindow finds it by the name
    ''' "IconResize". It starts hidden if the form is already maximized.
    ''' </summary>
    Private Function createResizeIcon(f As Form) As PictureBox
        Dim pbRE As New PictureBox
        Dim size As Integer = cButtonHB
        Dim spacer As Integer = 5
        With pbRE
            .Name = "IconResize"
            .Size = New Size(size, size)
            .Location = New Point(f.Size.Width - (size + spacer), f.Size.Height - (size + spacer))
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            .BackColor = Color.Transparent
            .Image = vbLib.GetImage("resize", Nothing)
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Cursor = Cursors.SizeNWSE
            If f.WindowState = FormWindowState.Maximized Then
                .Visible = False
            End If
        End With
        Return pbRE
    End Function

    ''' <summary>
    ''' The grip sits at the bottom-right corner, so the cursor's client position becomes the new
    ''' size, clamped to MinimumSize. With a minimum of 300 by 200 and the cursor at (250, 400), the
    ''' form becomes 300 by 400. A borderless form has equal client and outer sizes, so both
    ''' assignments give the same result.
    ''' </summary>
    Private Sub ClickResize(sender As Object, e As MouseEventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        Dim f As Form = DirectCast(p.Parent, Form)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim newSize As New Size(f.PointToClient(Control.MousePosition).X, f.PointToClient(Control.MousePosition).Y)
            If newSize.Height <= f.MinimumSize.Height Then newSize.Height = f.MinimumSize.Height
            If newSize.Width <= f.MinimumSize.Width Then newSize.Width = f.MinimumSize.Width

            f.ClientSize = New Size(newSize.Width, newSize.Height)
            f.Size = New Size(newSize.Width, newSize.Height)
            f.Update()
            f.Refresh()
        End If
    End Sub
#End Region '/Resize Icon
    'Maximize/Minimize when double click
    Private Sub RestoreWindow(ByRef f As Form)

        ' Toggles only between Normal and Maximized; a minimized form is left as it is. The grip
        ' is looked up by name among the form's direct children and is hidden while the form is
        ' maximized.
        Dim pictureBoxIndex As Integer = f.Controls.IndexOfKey("IconResize")
        If f.WindowState = FormWindowState.Maximized Then
            f.WindowState = FormWindowState.Normal
            If pictureBoxIndex > -1 Then
                f.Controls(pictureBoxIndex).Visible = True
            End If
        Else
            If f.WindowState = FormWindowState.Normal Then
                f.WindowState = FormWindowState.Maximized
                If pictureBoxIndex > -1 Then
                    f.Controls(pictureBoxIndex).Visible = False
                End If
            End If
        End If
        f.Update()
        f.Refresh()
    End Sub

    ''' <summary>
    ''' A double-click on either title label toggles maximize, reaching the form through FindForm.
    ''' </summary>
    Private Sub RestoreDoubleClick(sender As Object, e As EventArgs)
        Dim c As Control = DirectCast(sender, Control)
        Dim f As Form = c.FindForm

        RestoreWindow(f)
    End Sub
#End Region 'Resize Form
#Region "Translate Form"
    ' Draw Header
    Private Sub DrawHeader(sender As Object, e As PaintEventArgs)
        ' Fills a shape with rounded top corners of radius 7 and square bottom corners, using the
        ' label's own Location as its origin. The header sits at (0, 0), so the shape starts at x
        ' 0 and y -1. The header color then shows behind the transparent title and icons.
        Dim l As Label = DirectCast(sender, Label)
        l.BackColor = Color.Transparent

        Dim x As Integer = l.Location.X
        Dim y As Integer = l.Location.Y - 1
        Dim r As Integer = 7

        Dim path As New Drawing2D.GraphicsPath
        path.AddLine(x, y + l.Height, x, y + r)
        path.AddArc(x, y, r * 2, r * 2, 180, 90)
        path.AddLine(x + r, y, l.Width - r, y)
        path.AddArc(l.Width - r * 2, y, r * 2, r * 2, 270, 90)
        path.AddLine(l.Width, y + r, l.Width, y + l.Height)
        path.AddLine(l.Width, y + l.Height, x, y + l.Height)
        path.CloseFigure()

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim brush As New SolidBrush(m_UITheme.GetColor(Of Header)("BackColor"))
        e.Graphics.FillPath(brush, path)
    End Sub
#End Region 'Translate Form
#Region "Move Form"
    ' Link Windows
    Private Sub getMouseOffset(sender As Object, e As MouseEventArgs)
        ' Form-level variant: it stores the negated click point but does not set m_bDrag, and it
        ' returns early for a maximized form.
        Dim f As Form = DirectCast(sender, Form)
        If f.WindowState = FormWindowState.Maximized Then Return 'Do not move maximized window
        m_pMouseOffset = New Point(-e.X, -e.Y)
    End Sub
    ''' <summary>
    ''' Adds up the Location of the control and of each parent up to the form, giving the control's
    ''' position in the form's client area, then stores the negated sum of that position and the
    ''' click point. A click at (50, 10) in the title label, which sits at (0, 0) in a header at (0,
    ''' 0), gives (-50, -10). The walk requires the control to lie inside its form.
    ''' </summary>
    Private Sub getMouseOffsetControl(sender As Control, e As MouseEventArgs)
        Dim f As Form = sender.FindForm
        If f.WindowState = FormWindowState.Maximized Then Return 'Do not move maximized window

        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim c As Control = sender
        While c IsNot f
            x += c.Location.X
            y += c.Location.Y
            c = c.Parent
        End While
        m_pMouseOffset = New Point(-x - e.X, -y - e.Y)
        m_bDrag = True
    End Sub
    ''' <summary>
    ''' Ends any drag, whichever form started it.
    ''' </summary>
    Private Sub stopFormDrag(sender As Object, e As MouseEventArgs)
        m_bDrag = False
    End Sub

    ''' <summary>
    ''' The form moves only while a drag is active and the left button is held.
    ''' </summary>
    Private Sub MouseMoveForm(sender As Object, e As MouseEventArgs)
        Dim f As Form = DirectCast(sender, Form)
        If m_bDrag Then
            If e.Button = MouseButtons.Left Then
                MoveForm(f)
            End If
        End If
    End Sub
    Private Sub MouseMoveControl(sender As Control, e As MouseEventArgs)
        If m_bDrag Then
            Dim f As Form = sender.FindForm
            If e.Button = MouseButtons.Left Then
                MoveForm(f)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places the form so the grabbed point stays under the cursor. With offset (-50, -10) and the
    ''' cursor at screen point (500, 300), the form moves to (450, 290). A borderless form's client
    ''' origin is its top-left corner, so the client-relative offset lines up with Location.
    ''' </summary>
    Private Sub MoveForm(ByVal f As Form)
        If f.WindowState = FormWindowState.Maximized Then Return 'Do not move maximized window
        Dim mousePos As Point = Control.MousePosition
        mousePos.Offset(m_pMouseOffset.X, m_pMouseOffset.Y)
        f.Location = mousePos
        f.Update()
    End Sub
#End Region 'Move Form

    ''' <summary>
    ''' The bar is a header label painted by DrawHeader, holding the toolbar icons and, on top, the
    ''' transparent "titleName" label with the form's Text and fPicture. Both drag the form. The form
    ''' grows by the bar's height and its controls move below it.
    ''' </summary>
    Public Sub AddFormTitle(Of T As Form)(ByRef f As T, resize As Boolean, toolbar As ToolBar, fPicture As Image)
        ' The header spans the client width and is anchored left and right, so it widens with the
        ' form, and the fill-docked title label inside it covers the whole bar.
        Dim header As New Label With {.Name = "header", .Location = New Point(0, 0),
            .Size = New Size(f.ClientSize.Width, cTitleHeight), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim title As New Label With {.Name = "titleName", .Text = f.Text, .Image = fPicture, .Dock = DockStyle.Fill,
            .ImageAlign = ContentAlignment.MiddleLeft, .TextAlign = ContentAlignment.MiddleCenter, .BackColor = Color.Transparent,
            .ForeColor = m_UITheme.GetColor(Of Header)("ForeColor"), .Font = New Font(m_sFontName, 10, FontStyle.Bold)}
        ' Both labels get the same drag handlers, so grabbing the bar anywhere moves the form. The
        ' double-click restore is wired only when resize is enabled.
        AddHandler header.Paint, AddressOf DrawHeader
        For Each l As Label In {header, title}
            AddHandler l.MouseDown, AddressOf getMouseOffsetControl
            AddHandler l.MouseMove, AddressOf MouseMoveControl
            AddHandler l.MouseUp, AddressOf stopFormDrag
            If resize Then AddHandler l.DoubleClick, AddressOf RestoreDoubleClick
        Next
        ' The icons are added before the title. Controls added later sit further back in z-order,
        ' so the icons stay in front of the fill-docked title and remain clickable.
        AddTitleToolBar(header, toolbar)
        header.Controls.Add(title)

        ' The height grows before the controls are shifted, which matches how MoveControlsDown
        ' treats anchored controls. The header is added after the shift, so it is not moved down
        ' itself.
        f.Height += cTitleHeight
        MoveControlsDown(f, cTitleHeight)
        f.Controls.Add(header)
    End Sub

    'Move Controls after adding title bar
    Private Sub MoveControlsDown(f As Form, distance As Integer)
        ' Shifts each direct child by distance according to its anchors. Top-anchored controls
        ' move down, and if they are also bottom-anchored they shrink by distance, so their bottom
        ' edge stays put. Bottom-only controls are left alone because the taller form carries
        ' their bottom edge, and controls with neither anchor move down. The check reads
        ' Anchor.ToString, for example "Top, Left".
        For Each sender As Control In f.Controls
            Dim sp As Control = sender
            Dim spP As Control = sp.Parent
            While spP.GetType Is GetType(Form)
                sp = spP
                spP = sp.Parent
            End While
            If sp.Anchor.ToString.Contains("Top") Then
                If sp.Anchor.ToString.Contains("Bottom") Then
                    sp.Size = New Size(sp.Size.Width, sp.Size.Height - distance)
                End If
                sp.Location = New Point(sp.Location.X, sp.Location.Y + distance)
            ElseIf sp.Anchor.ToString.Contains("Bottom") = False Then
                sp.Location = New Point(sp.Location.X, sp.Location.Y + distance)
            End If
        Next
    End Sub

#Region "ToolBar"
    'Title Tool Bar
    Private Sub AddTitleToolBar(ByRef l As Label, toolbar As ToolBar)
        ' Lays out up to three 19-pixel icons from the right edge of the header with 5-pixel gaps.
        ' Close goes at width minus 29, restore at width minus 53 and minimize at width minus 77,
        ' so a 400-wide bar places them at 371, 347 and 323.
        Dim pictureClose As PictureBox
        Dim pictureUnmaximize As PictureBox
        Dim pictureMinimize As PictureBox
        Dim hasClose As Boolean = False
        Dim hasReUnMax As Boolean = False
        Dim hasMinimize As Boolean = False
        Dim cSize As Integer = 19
        Dim cSpacer As Integer = 5
        ' Vertical centering: 30 / 2 - 19 / 2 is 5.5 in floating point, and converting it to
        ' Integer rounds to the even value 6.
        Dim cHeight As Integer = l.Height / 2 - cSize / 2
        ' NONE returns before any icon is created.
        If toolbar = toolbar.NONE Then Return

        If toolbar = toolbar.COMPLETE Then
            hasClose = True
            hasReUnMax = True
            hasMinimize = True
        ElseIf toolbar = toolbar.NOHIDE Then
            hasClose = True
            hasReUnMax = True
            hasMinimize = False
        ElseIf toolbar = toolbar.CLOSE Then
            hasClose = True
            hasReUnMax = False
            hasMinimize = False
        End If

        'CLOSE
        If hasClose Then
            pictureClose = createToolbarIcon(GetImage("close_inact", getClientPath() + "OEM\Resources\PictureBox\"), cSize, New Point(l.Size.Width - (cSize + 2 * cSpacer), cHeight))
            l.Controls.Add(pictureClose)
            With pictureClose
                AddHandler .Click, AddressOf ClickTBIconClose
                AddHandler .MouseEnter, AddressOf EnterTBIconClose
                AddHandler .MouseLeave, AddressOf LeaveTBIconClose
            End With
        End If
        'REUNMAX
        If hasReUnMax Then
            pictureUnmaximize = createToolbarIcon(GetImage("maximize_inact", getClientPath() + "OEM\Resources\PictureBox\"), cSize, New Point(l.Size.Width - (2 * cSize + 3 * cSpacer), cHeight))
            l.Controls.Add(pictureUnmaximize)
            With pictureUnmaximize
                AddHandler .Click, AddressOf ClickTBIconRestore
                AddHandler .MouseEnter, AddressOf EnterTBIconRestore
                AddHandler .MouseLeave, AddressOf LeaveTBIconRestore
            End With
        End If
        'MINIMIZE
        If hasMinimize Then
            pictureMinimize = createToolbarIcon(GetImage("minimize_inact", getClientPath() + "OEM\Resources\PictureBox\"), cSize, New Point(l.Size.Width - (3 * cSize + 4 * cSpacer), cHeight))
            l.Controls.Add(pictureMinimize)
            With pictureMinimize
                AddHandler .Click, AddressOf ClickTBIconMinimize
                AddHandler .MouseEnter, AddressOf EnterTBIconMinimize
                AddHandler .MouseLeave, AddressOf LeaveTBIconMinimize
            End With
        End If

        l.Update()
    End Sub

    ''' <summary>
    ''' Anchored top-right, so the icons stay at the right edge when the header widens with the
    ''' form.
    ''' </summary>
    Private Function createToolbarIcon(image As Image, size As Integer, ByRef loc As Point) As PictureBox
        Dim p As New PictureBox

        With p
            .Size = New Size(size, size)
            .Location = loc
            .Anchor = AnchorStyles.Right Or AnchorStyles.Top
            .Image = image
            .BackColor = Color.Transparent
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = True
        End With

        Return p
    End Function

    ' TOOLBAR EVENTS
    'CLOSE
    Private Sub EnterTBIconClose(sender As Object, e As EventArgs)
        ' Hovering swaps in the "_act" image and leaving restores the "_inact" image, both loaded
        ' from the client's OEM\Resources\PictureBox folder; the restore and minimize icons follow
        ' the same pattern.
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("close_act", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    Private Sub LeaveTBIconClose(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("close_inact", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    ''' <summary>
    ''' Closes the form that holds the icon, but only if the icon is still inside a form.
    ''' </summary>
    Private Sub ClickTBIconClose(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        Dim f As Form = p.FindForm
        If Not IsNothing(f) Then
            f.Close()
        End If
    End Sub

    'REUNMAXMIMIZE
    Private Sub EnterTBIconRestore(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("maximize_act", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    Private Sub LeaveTBIconRestore(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("maximize_inact", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    Private Sub ClickTBIconRestore(sender As Object, e As EventArgs)
        ' Performs the same toggle as double-clicking the title bar.
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        Dim f As Form = p.FindForm
        RestoreWindow(f)
    End Sub

    'MINIMIZE
    Private Sub EnterTBIconMinimize(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("minimize_act", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    Private Sub LeaveTBIconMinimize(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        p.Image = GetImage("minimize_inact", getClientPath() + "OEM\Resources\PictureBox\")
    End Sub
    Private Sub ClickTBIconMinimize(sender As Object, e As EventArgs)
        Dim p As PictureBox = DirectCast(sender, PictureBox)
        Dim f As Form = p.FindForm
        ' Minimizes whatever the current state; RestoreWindow later leaves a minimized form
        ' unchanged.
        f.WindowState = FormWindowState.Minimized
        f.Update()
    End Sub
#End Region '/ToolBar
#Region "! FORMATTERS"

#Region "Panel"
    ''' <summary>
    ''' Clips the panel to a rounded region with ellipse size 6. Only the default
    ''' SystemColors.Control background is replaced with the form color, so colors set in the
    ''' designer survive. Children are formatted from a snapshot, skipping any that throw. The
    ''' panel's SizeChanged handler later rebuilds the region with the form radius of 12.
    ''' </summary>
    Public Sub FormatPanel(ByRef p As Panel)
        With p
            .Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, p.Width, p.Height, 6, 6))
            If .BackColor = SystemColors.Control Then
                .BackColor = m_cFormColor
            End If
            Dim ctlarr() As Control = p.Controls.OfType(Of Control)().ToArray()
            For Each val As Control In ctlarr
                Try
                    FormatControl(val)
                Catch ex As Exception
                    Continue For
                End Try
            Next
            AddHandler .SizeChanged, AddressOf ControlSizeChanged
        End With
    End Sub

#End Region

#Region "Buttons"

#End Region

#Region "RadioButtons"
    ''' <summary>
    ''' Plain radio buttons only switch to flat style.
    ''' </summary>
    Public Sub FormatRadioButton(ByRef rb As RadioButton)
        rb.FlatStyle = FlatStyle.Flat
    End Sub

    ''' <summary>
    ''' DavRadioButton takes its colors, including DisabledColor, from the BrilariaLabel theme keys.
    ''' </summary>
    Public Sub FormatDavRadioButton(ByRef rb As DavRadioButton)
        rb.FlatStyle = FlatStyle.Flat
        rb.BackColor = m_UITheme.GetColor(Of BrilariaLabel)("BackColor")
        rb.ForeColor = m_UITheme.GetColor(Of BrilariaLabel)("ForeColor")
        rb.DisabledColor = m_UITheme.GetColor(Of BrilariaLabel)("DisabledForeColor")
    End Sub

#End Region

#Region "Labels"
    ''' <summary>
    ''' Colors are applied now and again on every Enabled change; only the fore color differs
    ''' between the two states.
    ''' </summary>
    Public Sub FormatLabel(ByRef l As Label)
        FormatLabelColors(l)
        AddHandler l.EnabledChanged, AddressOf EnableChangedLabel
    End Sub
    Private Sub EnableChangedLabel(sender As Object, e As EventArgs)
        Dim l As Label = DirectCast(sender, Label)
        FormatLabelColors(l)
    End Sub

    Public Sub FormatLabelColors(ByRef l As Label)
        If l.Enabled Then
            l.BackColor = m_UITheme.GetColor(Of Label)("BackColor")
            l.ForeColor = m_UITheme.GetColor(Of Label)("ForeColor")
        Else
            l.BackColor = m_UITheme.GetColor(Of Label)("BackColor")
            l.ForeColor = m_UITheme.GetColor(Of Label)("DisabledForeColor")
        End If
    End Sub

    Public Sub FormatDavLabel(ByRef l As BrilariaLabel)
        'no event needed, use control default events
        l.BackColor = m_UITheme.GetColor(Of BrilariaLabel)("BackColor")
        l.ForeColor = m_UITheme.GetColor(Of BrilariaLabel)("ForeColor")
        l.DisabledColor = m_UITheme.GetColor(Of BrilariaLabel)("DisabledForeColor")
    End Sub

#End Region

#Region "ComboBox"
    ''' <summary>
    ''' Drop-down-list combo boxes are returned untouched, with no handler attached. The others get
    ''' flat style and enabled or disabled colors, which are applied again on every Enabled change.
    ''' </summary>
    Public Sub FormatComboBox(ByRef cb As ComboBox)
        If cb.DropDownStyle = ComboBoxStyle.DropDownList Then Return 'Ignore UI of combobox boxes
        With cb
            SetComboBoxDisableStyle(cb)
            AddHandler .EnabledChanged, AddressOf EnableChangedComboBox
        End With
    End Sub

    Private Sub EnableChangedComboBox(sender As Object, e As EventArgs)
        Dim cb As ComboBox = DirectCast(sender, ComboBox)
        SetComboBoxDisableStyle(cb)
    End Sub

    Private Sub SetComboBoxDisableStyle(ByRef combobox As ComboBox)
        With combobox
            .FlatStyle = FlatStyle.Flat
            If .Enabled Then
                .BackColor = m_UITheme.GetColor(Of ComboBox)("BackColor")
                .ForeColor = m_UITheme.GetColor(Of ComboBox)("ForeColor")
            Else
                .BackColor = m_UITheme.GetColor(Of ComboBox)("DisabledBackColor")
                .ForeColor = m_UITheme.GetColor(Of ComboBox)("DisabledForeColor")
            End If
        End With
    End Sub

#End Region

#Region "CheckBox"
    ''' <summary>
    ''' BackColor is not set here; only the checked, press and hover colors and the fore color come
    ''' from the CheckBox theme keys.
    ''' </summary>
    Public Sub FormatCheckBox(ByRef cb As CheckBox)
        With cb
            Dim backColor As Color = m_UITheme.GetColor(Of CheckBox)("BackColor")
            .FlatAppearance.CheckedBackColor = backColor
            .FlatAppearance.MouseDownBackColor = backColor
            .FlatAppearance.MouseOverBackColor = backColor
            .FlatStyle = FlatStyle.Standard
            .ForeColor = m_UITheme.GetColor(Of CheckBox)("ForeColor")
        End With
    End Sub

    ''' <summary>
    ''' Works like FormatCheckBox but also sets BackColor and DisabledColor, using the BrilariaLabel
    ''' theme keys.
    ''' </summary>
    Public Sub FormatDavCheckBox(ByRef cb As BrilariaCheckBox)
        With cb
            Dim backColor As Color = m_UITheme.GetColor(Of BrilariaLabel)("BackColor")
            .BackColor = m_UITheme.GetColor(Of BrilariaLabel)("BackColor")
            .FlatAppearance.CheckedBackColor = backColor
            .FlatAppearance.MouseDownBackColor = backColor
            .FlatAppearance.MouseOverBackColor = backColor
            .FlatStyle = FlatStyle.Standard
            .ForeColor = m_UITheme.GetColor(Of BrilariaLabel)("ForeColor")
            .DisabledColor = m_UITheme.GetColor(Of BrilariaLabel)("DisabledForeColor")
        End With
    End Sub

#End Region

#Region "DataGrid"
    ''' <summary>
    ''' The header font becomes bold in the module font, keeping the grid's existing header size.
    ''' </summary>
    Public Sub FormatDatagrid(ByRef dg As DataGrid)
        With dg
            .FlatMode = True
            .HeaderBackColor = m_UITheme.GetColor(Of Form)("DisabledBackColor")
            .HeaderFont = New Font(m_sFontName, .HeaderFont.Size, FontStyle.Bold)
        End With
    End Sub
#End Region

#Region "MonthCalendar"
    Public Sub FormatMonthCalendar(ByRef mc As MonthCalendar)
        mc.TitleBackColor = m_UITheme.GetColor(Of Form)("DisabledBackColor")
    End Sub

#End Region

#Region "NumericUpDowns"

    ''' <summary>
    ''' Hands the control to a new wrapper, then adds the wrapper to the container the control was
    ''' in, which is read beforehand. The control itself loses its border and takes the theme
    ''' colors. The calling loops work on a snapshot, so the added wrapper is not visited in the
    ''' same pass.
    ''' </summary>
    Public Sub FormatNumericUpDown(ByVal nud As NumericUpDown)
        Dim wrap As New BrilariaNumericUpDownWrapper
        Dim parent As Control = nud.Parent
        wrap.Add(nud)

        nud.BorderStyle = BorderStyle.None
        nud.BackColor = m_UITheme.GetColor(Of NumericUpDown)("BackColor")
        nud.ForeColor = m_UITheme.GetColor(Of NumericUpDown)("ForeColor")

        parent.Controls.Add(wrap)
    End Sub

#End Region

#Region "TextBoxes"
    ''' <summary>
    ''' A Tag of "NO_WRAP" opts a text box out. Otherwise its border is removed and it is handed to
    ''' a new wrapper, which is added to the original parent read beforehand.
    ''' </summary>
    Public Sub FormatTextBox(tb As TextBox)
        If tb.Tag = "NO_WRAP" Then Return
        Dim wrap As New DavTextBoxWrapper
        Dim parent As Control = tb.Parent
        tb.BorderStyle = BorderStyle.None
        wrap.Add(tb)

        parent.Controls.Add(wrap)
    End Sub
#End Region

#Region "ListView"
    ''' <summary>
    ''' Turns on owner drawing but lets items and subitems draw by default, so only the column
    ''' headers are custom drawn. Columns are fitted once here and trimmed for the scrollbar on each
    ''' client size change.
    ''' </summary>
    Public Sub FormatListView(ByRef lv As ListView)
        With lv
            .BorderStyle = BorderStyle.None
            .BackColor = m_UITheme.GetColor(Of ListView)("BackColor")
            .ForeColor = m_UITheme.GetColor(Of ListView)("ForeColor")
            .OwnerDraw = True
            FitListViewColumns(lv)
            AddHandler .DrawItem, AddressOf DrawLVItem
            AddHandler .DrawSubItem, AddressOf DrawLVSubItem
            AddHandler .DrawColumnHeader, AddressOf DrawLVHeader
            AddHandler .ClientSizeChanged, AddressOf LVSizeChanged
        End With
    End Sub

    ''' <summary>
    ''' When the vertical scrollbar is showing and the free width is less than its width, the last
    ''' column shrinks by one scrollbar width. With a 17-pixel bar, a 400-wide list and columns
    ''' totalling 395, the free width of 5 is below 17, so the last column loses 17 and the total
    ''' drops to 378; the next check finds 22 and does nothing.
    ''' </summary>
    Private Sub LVSizeChanged(sender As Object, e As EventArgs)
        Dim lv As ListView = DirectCast(sender, ListView)
        Dim width As Integer = SystemInformation.VerticalScrollBarWidth
        If lv.Columns.Count = 0 Then Return

        Dim totalSize As Integer = 0

        For Each c As ColumnHeader In lv.Columns
            totalSize += c.Width
        Next

        If LVHelper.IsVerticalScrollVisible(lv) AndAlso
            lv.Width - totalSize < width Then
            With lv.Columns(lv.Columns.Count - 1)
                .Width -= width
            End With
        End If
    End Sub

    Private Sub DrawLVItem(sender As Object, e As DrawListViewItemEventArgs)
        e.DrawDefault = True
    End Sub

    Private Sub DrawLVSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Header cells are filled with the ListView border color and show white, centered text in an
    ''' 11-point font, whatever the header's own alignment.
    ''' </summary>
    Private Sub DrawLVHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        e.DrawBackground()
        Using headerBrush As New SolidBrush(m_UITheme.GetColor(Of ListView)("BorderColor")), font As New Font(m_sFontName, 11, FontStyle.Regular)
            e.Graphics.FillRectangle(headerBrush, e.Bounds)
            e.Graphics.DrawString(e.Header.Text, font, Brushes.White, e.Bounds, sf)
        End Using
    End Sub

    ''' <summary>
    ''' Widens any column that is narrower than its header text, measured in the same 11-point font
    ''' the header paint uses, to that width plus 2. The last column then takes the remaining list
    ''' width. With a 400-wide list and columns of 100 and 150 that fit their text, the last becomes
    ''' 150 + (400 - 250) = 300; if the columns already exceed the list width, the last one shrinks.
    ''' </summary>
    Private Sub FitListViewColumns(ByRef lv As ListView)
        If lv.Columns.Count = 0 Then Return

        Dim totalSize As Integer = 0
        Dim lastWidth As Integer = 0
        Dim font As New Font(m_sFontName, 11, FontStyle.Regular)
        For Each c As ColumnHeader In lv.Columns
            c.TextAlign = HorizontalAlignment.Center
            lastWidth = TextRenderer.MeasureText(c.Text, font).Width
            c.Width = If(c.Width < lastWidth, lastWidth + 2, c.Width)
            totalSize += c.Width
        Next

        If lv.Columns.Count < 1 Then Return
        With lv.Columns(lv.Columns.Count - 1)
            .Width += (lv.Width - totalSize)
        End With
    End Sub
#End Region

#Region "TabControl"

    ''' <summary>
    ''' Applies style for a TabControl
    ''' </summary>
    ''' <param name="tc">TabControl control</param>
    Public Sub FormatTabControl(ByRef tc As TabControl)
        ' Each tab page gets the form color and its translation, then its children are formatted
        ' from a snapshot. An exception here is not caught per control and propagates to the
        ' calling loop.
        With tc
            For Each tp As TabPage In .TabPages
                tp.BackColor = m_cFormColor
                ApplyCustomTranslateIfExists(tp)
                Dim ctlarr() As Control = tp.Controls.OfType(Of Control)().ToArray()
                For Each ctl As Control In ctlarr
                    FormatControl(ctl)
                Next
            Next
        End With
    End Sub
#End Region

#Region "Trackbar"
    ''' <summary>
    ''' Applies style for a TrackBar
    ''' </summary>
    ''' <param name="tb">Trackbar control</param>
    Public Sub FormatTrackBar(ByRef tb As TrackBar)
        With tb
            .BackColor = m_cFormColor
        End With
    End Sub
#End Region

#Region "SplitContainer"
    ''' <summary>
    ''' Rounds the container and each SplitterPanel with ellipse size 6, at first giving each panel
    ''' a region the size of the whole container. After any resize, the panel's own SizeChanged
    ''' handler rebuilds its region at panel size with radius 12. Default back colors become the
    ''' header color, and the panels' children are formatted without per-control error handling.
    ''' </summary>
    Public Sub FormatSplitContainer(ByRef p As SplitContainer)
        With p

            .Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, p.Width, p.Height, 6, 6))
            If .BackColor = SystemColors.Control Then
                .BackColor = m_UITheme.GetColor(Of Header)("BackColor")
            End If

            For Each c As SplitterPanel In .Controls
                With c
                    .Region = Region.FromHrgn(CreateRoundRectRgn(0, 0, p.Width, p.Height, 6, 6))
                    If .BackColor = SystemColors.Control Then
                        .BackColor = m_UITheme.GetColor(Of Header)("BackColor")
                    End If
                    Dim ctlarr() As Control = c.Controls.OfType(Of Control)().ToArray()
                    For Each val As Control In ctlarr
                        FormatControl(val)
                    Next
                    AddHandler .SizeChanged, AddressOf ControlSizeChanged
                End With
            Next
            AddHandler .SizeChanged, AddressOf ControlSizeChanged
        End With
    End Sub

#End Region

#Region "GroupBox"
    ''' <summary>
    ''' Applies style to a GroupBox control
    ''' </summary>
    Public Sub FormatGroupBox(ByRef gb As GroupBox)
        ' Themes the box and formats its children from a snapshot; an exception from a child stops
        ' the loop and propagates.
        With gb
            .BackColor = m_UITheme.GetColor(Of GroupBox)("BackColor")
            .ForeColor = m_UITheme.GetColor(Of GroupBox)("ForeColor")
            Dim ctlarr() As Control = gb.Controls.OfType(Of Control)().ToArray()
            For Each ctl As Control In ctlarr
                FormatControl(ctl)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Works like FormatGroupBox, using the BrilariaGroupBox keys and also setting a border color.
    ''' </summary>
    Public Sub FormatDavGroupBox(ByRef gb As BrilariaGroupBox)
        With gb
            .BackColor = m_UITheme.GetColor(Of BrilariaGroupBox)("BackColor")
            .ForeColor = m_UITheme.GetColor(Of BrilariaGroupBox)("ForeColor")
            .BorderColor = m_UITheme.GetColor(Of BrilariaGroupBox)("BorderColor")

            Dim ctlarr() As Control = gb.Controls.OfType(Of Control)().ToArray()
            For Each ctl As Control In ctlarr
                FormatControl(ctl)
            Next
        End With
    End Sub

#End Region

#Region "PictureBox"
    ''' <summary>
    ''' Treats Tag as the name of an image in the client's OEM\Resources\PictureBox folder. A found
    ''' image replaces the background image if one is set, otherwise the foreground image; if no
    ''' image is found, the box is left unchanged.
    ''' </summary>
    Public Sub FormatPictureBox(ByRef PictureBox As PictureBox)
        With PictureBox
            Dim img As Image = GetImage(.Tag, getClientPath() + "OEM\Resources\PictureBox\")
            If Not IsNothing(img) Then
                If Not IsNothing(PictureBox.BackgroundImage) Then
                    PictureBox.BackgroundImage = img
                Else
                    PictureBox.Image = img
                End If
            End If
        End With
    End Sub
#End Region

#Region "Custom"
    Public Sub FormatLogicViewTV(ByRef LV As LogicViewTV)
        With LV
            .BackColor = m_UITheme.GetColor(Of LogicViewTV)("BackColor")
            .ForeColor = m_UITheme.GetColor(Of LogicViewTV)("ForeColor")
            .LineColor = m_UITheme.GetColor(Of LogicViewTV)("BorderColor")
        End With
    End Sub
#End Region
#End Region 'FORMATTERS

#Region "Other"
    ''' <summary>
    ''' Maps each of the nine alignments to TextRenderer flags. Left and top need no flag, because
    ''' TextFormatFlags.Left, Top and Default are all zero, so TopLeft gives Default and MiddleRight
    ''' gives Right Or VerticalCenter. A value not listed returns zero flags.
    ''' </summary>
    Public Function ConvertContentAlignmentToTextFormatFlags(content As ContentAlignment) As TextFormatFlags
        Dim flags As TextFormatFlags
        If content = ContentAlignment.BottomCenter Then
            flags = TextFormatFlags.Bottom Or TextFormatFlags.HorizontalCenter
        ElseIf content = ContentAlignment.BottomLeft Then
            flags = TextFormatFlags.Bottom
        ElseIf content = ContentAlignment.BottomRight Then
            flags = TextFormatFlags.Bottom Or TextFormatFlags.Right
        ElseIf content = ContentAlignment.MiddleCenter Then
            flags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
        ElseIf content = ContentAlignment.MiddleLeft Then
            flags = TextFormatFlags.VerticalCenter
        ElseIf content = ContentAlignment.MiddleRight Then
            flags = TextFormatFlags.Right Or TextFormatFlags.VerticalCenter
        ElseIf content = ContentAlignment.TopCenter Then
            flags = TextFormatFlags.HorizontalCenter
        ElseIf content = ContentAlignment.TopLeft Then
            flags = TextFormatFlags.Default
        ElseIf content = ContentAlignment.TopRight Then
            flags = TextFormatFlags.Right
        End If
        Return flags
    End Function
#Region "Misc"
    ''' <summary>
    ''' True picks the HighlightedText OK colors and False the Wrong colors. A
    ''' BrilariaNumericUpDownWrapper, matched by exact type, gets FillColor instead of BackColor,
    ''' and every control gets the fore color.
    ''' </summary>
    Public Sub ApplyHighlightedText(ByRef Resource As Control, ApplyOrNot As Boolean)
        Dim fg As Color
        Dim bk As Color
        If ApplyOrNot Then
            bk = BrilariaTheme.Instance.GetColor("HighlightedText", "OKBackColor")
            fg = BrilariaTheme.Instance.GetColor("HighlightedText", "OKForeColor")
        Else
            bk = BrilariaTheme.Instance.GetColor("HighlightedText", "WrongBackColor")
            fg = BrilariaTheme.Instance.GetColor("HighlightedText", "WrongForeColor")
        End If

        If Resource.GetType Is GetType(BrilariaNumericUpDownWrapper) Then
            Dim view As BrilariaNumericUpDownWrapper = TryCast(Resource, BrilariaNumericUpDownWrapper)
            view.FillColor = bk
            Resource = view
        Else
            Resource.BackColor = bk
        End If

        Resource.ForeColor = fg
    End Sub
#End Region

    ''' <summary>
    ''' Empty type used only as the type argument for header colors in the theme lookups here.
    ''' </summary>
    Public Class Header

    End Class

#End Region

    ''' <summary>
    ''' Selects which handler RemoveButtonEvents detaches; HOVER matches no case there.
    ''' </summary>
    Public Enum DavButtonEvent
        ENTER
        LEAVE
        HOVER
        DOWN
        UP
        ENABLE
        ALL
    End Enum

End Module
