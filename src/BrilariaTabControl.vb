' Draws a tab control entirely by hand through two off-screen bitmaps. Each paint copies a cached
' snapshot of what the parent draws under the control into the back buffer. It then draws the tabs
' onto a separate tab buffer, unselected tabs first and the selected tab last so it ends on top.
' The tab buffer is composited over the back buffer and the result is copied to the screen. The
' parent snapshot is discarded on resize and move so it is rebuilt for the new size or position,
' and both buffers are recreated on resize. Colours are read from the theme on every paint.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.TabControl))> _
Public Class BrilariaTabControl
    Inherits TabControl

    Private m_UITheme As BrilariaTheme = BrilariaTheme.Instance
    ''' <summary>
    ''' Picture of the parent's rendering beneath this control; built on the first paint that finds
    ''' it missing and cleared on resize or move so the next paint rebuilds it.
    ''' </summary>
    Dim _BackImage As Bitmap
    ''' <summary>
    ''' Composited frame (background snapshot plus tabs), copied to the screen in a single call.
    ''' </summary>
    Dim _BackBuffer As Bitmap
    Dim _BackBufferGraphics As Graphics
    ''' <summary>
    ''' Holds only the tabs; cleared to transparent each paint so the background shows through
    ''' wherever no tab is drawn.
    ''' </summary>
    Dim _TabBuffer As Bitmap
    Dim _TabBufferGraphics As Graphics

    Private defaultFontName As String = "Arial"

    ''' <summary>
    ''' Tab captions are always drawn with this bold font, whatever the control's Font property
    ''' holds.
    ''' </summary>
    Private m_fBoldFontStyle As New Font(defaultFontName, 10, FontStyle.Bold)
    Private m_fRegularFontStyle As New Font(defaultFontName, 10, FontStyle.Regular)
    Private m_privateFontCollection As PrivateFontCollection = New PrivateFontCollection


    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' With UserPaint and Opaque the base control paints no background, so CustomPaint has to
        ' cover the whole client area; ResizeRedraw forces a repaint on every size change.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
            ControlStyles.UserPaint Or _
            ControlStyles.ResizeRedraw Or _
            ControlStyles.Opaque, True)
        ' Buffers are sized here and recreated by OnResize, so they match the control whenever it
        ' has a positive size.
        _BackBuffer = New Bitmap(Width, Height)
        _BackBufferGraphics = Graphics.FromImage(_BackBuffer)
        _TabBuffer = New Bitmap(Width, Height)
        _TabBufferGraphics = Graphics.FromImage(_TabBuffer)
        DoubleBuffered = True
        Invalidate()


    End Sub


    ''' <summary>
    ''' Custom drawing runs before the base handler, so Paint event subscribers draw on top of the
    ''' tabs.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        CustomPaint(e.Graphics)
        MyBase.OnPaint(e)
    End Sub

    Private Sub CustomPaint(ByVal screenGraphics As Graphics)

        If Width > 0 AndAlso Height > 0 Then
            ' The parent snapshot is rendered only when missing, so frequent repaints such as
            ' those on mouse move reuse it instead of repainting the parent.
            If _BackImage Is Nothing Then
                _BackImage = New Bitmap(Width, Height)
                Using g As Graphics = Graphics.FromImage(_BackImage)
                    g.Clear(Color.Transparent)
                    PaintTransparentBackground(g, ClientRectangle)
                End Using
            End If
            _BackBufferGraphics.Clear(Color.Transparent)
            _BackBufferGraphics.DrawImageUnscaled(_BackImage, 0, 0)

            _TabBufferGraphics.Clear(Color.Transparent)
            If TabCount > 0 Then
                ' Clips tab drawing to the client area minus 3 pixels on each side; for a
                ' 200-pixel-wide control tabs appear only between x=3 and x=197.
                _TabBufferGraphics.SetClip(New RectangleF(ClientRectangle.X + 3, ClientRectangle.Y, ClientRectangle.Width - 6, ClientRectangle.Height))
                ' Unselected tabs are painted from last to first so lower-index tabs overlap
                ' higher ones; the selected tab is drawn afterwards so its page and outline sit
                ' above all others.
                For i As Integer = TabCount - 1 To 0 Step -1
                    If i <> SelectedIndex Then
                        DrawTabPage(i, _TabBufferGraphics)
                    End If
                Next
                If SelectedIndex > -1 Then
                    DrawTabPage(SelectedIndex, _TabBufferGraphics)
                End If
                ' Separator lines are drawn last, over every tab.
                DrawHorizontalLines(_TabBufferGraphics)
            End If
            _TabBufferGraphics.Flush()
            ' Compositing keeps the tab buffer's alpha, so its transparent areas leave the
            ' background snapshot visible.
            _BackBufferGraphics.DrawImage(_TabBuffer, New Rectangle(0, 0, _TabBuffer.Width, _TabBuffer.Height), 0, 0, _TabBuffer.Width, _TabBuffer.Height, GraphicsUnit.Pixel)
            _BackBufferGraphics.Flush()
            screenGraphics.DrawImageUnscaled(_BackBuffer, 0, 0)

        End If
    End Sub

    ''' <summary>
    ''' Renders the parent's background and foreground shifted by this control's location, so the
    ''' parent's pixels under the control land at (0,0); at Location (20,30), parent point (20,30)
    ''' maps to local (0,0). Without a parent the graphics is only cleared.
    ''' </summary>
    Protected Sub PaintTransparentBackground(ByVal graphics As Graphics, ByVal clipRect As Rectangle)
        graphics.Clear(Color.Transparent)
        If Parent IsNot Nothing Then
            ' The clip rectangle is moved into parent coordinates to match the translated
            ' transform.
            clipRect.Offset(Location)
            Dim state As System.Drawing.Drawing2D.GraphicsState = graphics.Save()
            graphics.TranslateTransform(-Location.X, -Location.Y)
            graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
            Dim pea As New PaintEventArgs(graphics, clipRect)
            Try
                Me.InvokePaintBackground(Parent, pea)
                Me.InvokePaint(Parent, pea)
            Finally
                ' Restored even if the parent's painting throws, so later drawing on this graphics
                ' is not left offset.
                graphics.Restore(state)
                clipRect.Offset(-Location.X, -Location.Y)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fills the combined header-and-page outline, then draws the header face, caption and border
    ''' in that order, so the border is not covered by the fills.
    ''' </summary>
    Private Sub DrawTabPage(ByVal index As Integer, ByVal graphics As Graphics)
        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
        Using path As GraphicsPath = GetTabPageBorder(index), back As New SolidBrush(m_UITheme.GetColor(Of BrilariaTabControl)("BackColor"))
            graphics.FillPath(back, path)
            DrawTab(index, graphics)
            DrawTabText(index, graphics)
            DrawTabBorder(path, index, graphics)
        End Using
    End Sub


    ''' <summary>
    ''' Reapplies control styles after the font change; the repaint is skipped while the control is
    ''' hidden.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        UpdateStyles()
        If Visible Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Both buffers are recreated at the new size and the snapshot dropped so the next paint
    ''' re-renders the parent; a zero width or height leaves the old buffers in place.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        If Width > 0 AndAlso Height > 0 Then
            If _BackImage IsNot Nothing Then
                _BackImage.Dispose()
                _BackImage = Nothing
            End If
            If _BackBufferGraphics IsNot Nothing Then
                _BackBufferGraphics.Dispose()
            End If
            If _BackBuffer IsNot Nothing Then
                _BackBuffer.Dispose()
            End If
            _BackBuffer = New Bitmap(Width, Height)
            _BackBufferGraphics = Graphics.FromImage(_BackBuffer)

            If _TabBufferGraphics IsNot Nothing Then
                _TabBufferGraphics.Dispose()
            End If
            If _TabBuffer IsNot Nothing Then
                _TabBuffer.Dispose()
            End If
            _TabBuffer = New Bitmap(Width, Height)
            _TabBufferGraphics = Graphics.FromImage(_TabBuffer)

            If _BackImage IsNot Nothing Then
                _BackImage.Dispose()
                _BackImage = Nothing
            End If
        End If
        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' A move changes which part of the parent lies under the control, so the snapshot is discarded
    ''' and rebuilt on the next paint.
    ''' </summary>
    Protected Overrides Sub OnMove(ByVal e As System.EventArgs)

        If Width > 0 AndAlso Height > 0 Then
            If _BackImage IsNot Nothing Then
                _BackImage.Dispose()
                _BackImage = Nothing
            End If
        End If
        MyBase.OnMove(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Repaints on every mouse move so the hover colour follows ActiveIndex.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        ' Repaints on leave so a hovered tab returns to its normal colour.
        Invalidate()
    End Sub

    ''' <summary>
    ''' Index of the tab whose header rectangle contains the current mouse position, or -1 when none
    ''' does; hidden from the property grid.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ActiveIndex() As Integer
        Get
            For i As Integer = 0 To Me.TabCount - 1
                If GetTabRect(i).Contains(PointToClient(MousePosition)) Then
                    Return i
                End If
            Next
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Builds one closed outline around a tab header and its page: up the header's left side, over
    ''' the top with 4-pixel rounded corners, down the right side, then around the page rectangle
    ''' and back to the header's left edge.
    ''' </summary>
    Private Function GetTabPageBorder(ByVal index As Integer) As GraphicsPath
        Dim path As New GraphicsPath
        Dim r As Rectangle = TabPages(index).Bounds

        r.Width += 1
        r.Height += 1
        ' Keeps the page bottom 4 pixels above the control's bottom, where the lower separator
        ' line is drawn; with Height 300 and Bottom 299 the height shrinks by 3, so the page ends
        ' at 296.
        If r.Bottom > Me.Height - 4 Then
            r.Height -= (r.Bottom - Me.Height + 4)
        End If

        Dim tr As Rectangle = GetTabRect(index)

        ' Extends the header 2 pixels down and 1 to the right before its outline is traced.
        tr.Height += 2
        tr.Width += 1

        Dim radius As Integer = 4

        'left
        path.AddLine(tr.X, tr.Bottom, tr.X, tr.Y + radius)
        path.AddArc(tr.X, tr.Y, radius * 2, radius * 2, 180, 90)

        'top
        path.AddLine(tr.X + radius, tr.Y, tr.Right - radius, tr.Y)
        path.AddArc((tr.Right - (radius * 2)), tr.Y, radius * 2, radius * 2, 270, 90)

        'right
        path.AddLine(tr.Right, tr.Y + radius, tr.Right, tr.Bottom)
        path.AddLine(tr.Right, r.Y, r.Right, r.Y)
        path.AddLine(r.Right, r.Y, r.Right, r.Bottom)
        path.AddLine(r.Right, r.Bottom, r.X, r.Bottom)
        path.AddLine(r.X, r.Bottom, r.X, r.Y)
        path.AddLine(r.X, r.Y, tr.X, r.Y)
        path.CloseFigure()
        Return path

    End Function

    ''' <summary>
    ''' Outline of the header alone with 1-pixel corners; CloseFigure joins the bottom of the right
    ''' side back to the starting point.
    ''' </summary>
    Private Function GetTabBorder(ByVal index As Integer) As GraphicsPath
        Dim path As New GraphicsPath

        Dim r As Rectangle = GetTabRect(index)

        ' For the first tab only, the part of the header left of the page's X is cut off; a header
        ' at X=0, width 80, with page X=4 becomes X=4, width 76.
        If index = 0 AndAlso r.Right > 0 Then
            Dim pageLeft As Integer = TabPages(index).Bounds.X
            If r.X < pageLeft Then
                r.Width -= (pageLeft - r.X)
                r.X = pageLeft
            End If
        End If

        Dim radius As Integer = 1


        'left
        path.AddLine(r.X, r.Bottom, r.X, r.Y + radius)
        path.AddArc(r.X, r.Y, radius * 2, radius * 2, 180, 90)

        'top
        path.AddLine(r.X + radius, r.Y, r.Right - radius, r.Y)
        path.AddArc((r.Right - (radius * 2)), r.Y, radius * 2, radius * 2, 270, 90)

        'right
        path.AddLine(r.Right, r.Y + radius, r.Right, r.Bottom)
        path.CloseFigure()

        Return path

    End Function

    ''' <summary>
    ''' Text area is taken from the header outline's bounds, moved 4 pixels down and made 6 shorter,
    ''' then narrowed until both top corners lie inside the path.
    ''' </summary>
    Private Function GetTabTextRect(ByVal index As Integer) As Rectangle

        Dim result As Rectangle
        Using path As GraphicsPath = GetTabBorder(index)
            Dim pathBounds As RectangleF = path.GetBounds
            result = New Rectangle(CInt(Fix(pathBounds.X)), CInt(Fix(pathBounds.Y)), CInt(Fix(pathBounds.Width)), CInt(Fix(pathBounds.Height)))

            result.Y += 4
            result.Height -= 6

            ' Trims the right edge first, then moves the left edge inward; both loops stop once
            ' the width reaches zero.
            While Not path.IsVisible(result.Right, result.Y) AndAlso (result.Width > 0)
                result.Width -= 1
            End While

            While Not path.IsVisible(result.X, result.Y) AndAlso (result.Width > 0)
                result.X += 1
                result.Width -= 1
            End While

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Fills the header outline with the theme back colour over the page fill already drawn by
    ''' DrawTabPage.
    ''' </summary>
    Private Sub DrawTab(ByVal index As Integer, ByVal tabGraphics As Graphics)

        Using path As GraphicsPath = GetTabBorder(index)
            Using tabBrush As Brush = New SolidBrush(m_UITheme.GetColor(Of BrilariaTabControl)("BackColor"))
                tabGraphics.FillPath(tabBrush, path)
            End Using
        End Using

    End Sub

    Private Sub DrawTabText(ByVal index As Integer, ByVal graphics As Graphics)

        graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim r As Rectangle = GetTabTextRect(index)
        ' Caption starts 10 pixels in from the text rectangle's left edge.
        r.X += 10

        ' Text is left aligned and vertically centred; ampersand mnemonics are underlined only
        ' when the owning form has KeyPreview on, otherwise the underline is hidden.
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        ' Assume tabs acquires the Parent keypreview property

        If Me.FindForm IsNot Nothing AndAlso Me.FindForm.KeyPreview Then
            sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
        Else
            sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Hide
        End If

        Dim textColor As Color
        ' Colour priority: the selected tab uses ClickColor; otherwise a disabled page is dark
        ' grey, a hot-tracked tab under the mouse uses HoverColor, and any other tab uses
        ' ForeColor.
        If Me.SelectedIndex = index Then
            textColor = Me.UITheme.GetColor(Of BrilariaTabControl)("ClickColor")
        Else
            If Me.TabPages(index).Enabled Then
                If Me.HotTrack AndAlso index = Me.ActiveIndex AndAlso index <> Me.SelectedIndex Then
                    textColor = Me.UITheme.GetColor(Of BrilariaTabControl)("HoverColor")
                Else
                    textColor = Me.UITheme.GetColor(Of BrilariaTabControl)("ForeColor")
                End If
            Else
                textColor = Color.DarkGray
            End If
        End If


        Using textBrush As Brush = New SolidBrush(textColor)
            graphics.DrawString(TabPages(index).Text, m_fBoldFontStyle, textBrush, r, sf)
        End Using

    End Sub

    Private Sub DrawTabBorder(ByVal path As GraphicsPath, ByVal index As Integer, ByVal graphics As Graphics)

        graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

        ' The outline is stroked 3 pixels wide in the form's background colour rather than the
        ' tab's.
        Using borderPen As New Pen(m_UITheme.GetColor(Of Form)("BackColor"), 3)
            graphics.DrawPath(borderPen, path)
        End Using
    End Sub

    Private Sub DrawHorizontalLines(ByVal graphics As Graphics)
        graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Using lightPen As New Pen(UITheme.GetColor(Of BrilariaTabControl)("BorderColor"), 1)
            ' Draws two lines inset 15 pixels from each side: one at the first tab's height plus
            ' 1, one 4 pixels above the bottom to match the trimmed page bottom.
            Dim rect As Rectangle = GetTabRect(0)
            Dim lineMargin As Integer = 15
            graphics.DrawLine(lightPen, New Point(lineMargin, rect.Height + 1), New Point(Width - lineMargin, rect.Height + 1))
            graphics.DrawLine(lightPen, New Point(lineMargin, Height - 4), New Point(Width - lineMargin, Height - 4))
        End Using
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public Property UITheme() As BrilariaTheme
        Get
            Return m_UITheme
        End Get
        Set(ByVal value As BrilariaTheme)
            ' Detaches from the old theme before the swap so it no longer repaints this control,
            ' recolours every page with the new form colour, then subscribes to the new theme and
            ' repaints at once.
            RemoveHandler m_UITheme.ThemeChanged, AddressOf ThemeChanged
            m_UITheme = value
            ' react to setting the Theme property because this does not happen automatically.
            For Each page As TabPage In TabPages
                page.BackColor = m_UITheme.GetColor(Of Form)("BackColor")
            Next
            AddHandler m_UITheme.ThemeChanged, AddressOf ThemeChanged
            Refresh()
        End Set
    End Property

    Sub ThemeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Only invalidates, because every colour is read from the theme during painting.
        Invalidate()
    End Sub


End Class
