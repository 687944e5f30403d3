' Panel that wraps a borderless text box to give it a rounded, themed frame. Add moves the text
' box inside the panel and takes over its position, width and tab order. It also hooks the box's
' enabled, font, visibility and back colour events so the frame's fill follows the box. OnPaint
' fills a rounded rectangle in FillColor over the panel's form-coloured background, leaving the
' corners in the form colour.
Imports System.Drawing.Drawing2D

Public Class DavTextBoxWrapper
    Inherits Panel
    Private m_UITheme As BrilariaTheme = BrilariaTheme.Instance
    ''' <summary>
    ''' Colour of the rounded fill; follows the text box's back colour while it is visible.
    ''' </summary>
    Private Property FillColor As Color

    Public Sub New()
        MyBase.New()
        FillColor = BrilariaTheme.Instance.GetColor(Of TextBox)("BackColor")
        Me.BackColor = BrilariaTheme.Instance.GetColor(Of Form)("BackColor")
    End Sub

    Public Overloads Sub Add(ByVal textbox As TextBox)
        ' A box already inside a wrapper is left alone, so adding it a second time has no effect.
        If TypeOf textbox.Parent Is DavTextBoxWrapper Then
            Return
        End If
        SetTextBoxDisableStyle(textbox)
        Dim innerPadding As Integer = 2
        Me.Name = "Wrapper" & textbox.Name
        Me.TabIndex = textbox.TabIndex
        ' Font is forced to 8.25 points in the same family.
        textbox.Font = New Font(textbox.Font.FontFamily, 8.25)
        Me.Font = textbox.Font
        Me.Location = New Point(textbox.Location.X, textbox.Location.Y)
        ' Single-line wrappers are a fixed 20 pixels high; multiline ones add 2 pixels above and
        ' below, so a 60-pixel box gets a 64-pixel wrapper.
        Me.Height = If(textbox.Multiline, textbox.Height + 2 * innerPadding, 20)
        Me.Width = textbox.Width
        textbox.BorderStyle = BorderStyle.None
        ' Box is placed at (4,3) and made 8 pixels narrower than the wrapper so it sits inside the
        ' rounded border; a 120-pixel wrapper holds a 112-pixel box.
        textbox.Location = New Point(innerPadding + 2, innerPadding + 1)
        textbox.Width = Me.Width - 2 * (innerPadding + 2)
        AddHandler textbox.EnabledChanged, AddressOf EnableChangedTB
        AddHandler textbox.FontChanged, AddressOf FontChangedTB
        AddHandler textbox.VisibleChanged, AddressOf VisibleChangedTB
        Me.Controls.Add(textbox)
        Me.Invalidate(True)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Dim txt As TextBox = CType(Me.Controls(0), TextBox)
        If Not IsNothing(txt) Then
            txt.Focus()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        Using fill As New SolidBrush(FillColor), border As GraphicsPath = GetBoxBorder()
            e.Graphics.FillPath(fill, border)
        End Using
    End Sub

    ''' <summary>
    ''' Rounded rectangle with 3-pixel corner arcs, 2 pixels narrower and 1 shorter than the client
    ''' area; a 100x20 panel gives a path spanning (0,0) to (98,19).
    ''' </summary>
    Private Function GetBoxBorder() As GraphicsPath
        Dim path As New GraphicsPath
        Dim r As Rectangle = Me.ClientRectangle
        r.Width -= 2
        r.Height -= 1
        Dim radius As Integer = 3
        'left
        path.AddLine(r.X, r.Bottom - radius, r.X, r.Y + radius)
        path.AddArc(r.X, r.Y, radius * 2, radius * 2, 180, 90)
        'top
        path.AddLine(r.X + radius, r.Y, r.Right - radius, r.Y)
        path.AddArc((r.Right - (radius * 2)), r.Y, radius * 2, radius * 2, 270, 90)
        'right
        path.AddLine(r.Right, r.Y + radius, r.Right, r.Bottom - radius)
        path.AddArc((r.Right - (radius * 2)), (r.Bottom - (radius * 2)), radius * 2, radius * 2, 0, 90)
        'Bottom
        path.AddLine(r.Right - radius, r.Bottom, r.X + radius, r.Bottom)
        path.AddArc(r.X, r.Bottom - (radius * 2), radius * 2, radius * 2, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Private Sub FontChangedTB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        Dim innerPadding As Integer = 2
        ' Reapplies the same height rule and position that Add uses, after the box's font changes.
        Me.Height = If(tb.Multiline, tb.Height + 2 * innerPadding, 20)
        tb.Location = New Point(innerPadding + 2, innerPadding + 1)
    End Sub

    Private Sub BackgroundChangedTB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        FillColor = tb.BackColor
        Me.Invalidate()
    End Sub

    Private Sub EnableChangedTB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        SetTextBoxDisableStyle(tb)
        Me.Invalidate()
    End Sub

    Private Sub VisibleChangedTB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As TextBox = CType(sender, TextBox)
        ' While the box is hidden the fill switches to the form colour, so no box shape shows; the
        ' panel repaints only when the colour actually changes.
        Dim newColor = If(tb.Visible, tb.BackColor, BrilariaTheme.Instance.GetColor(Of Form)("BackColor"))
        If newColor <> FillColor Then
            FillColor = newColor
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Applies theme colours for the disabled, read-only or normal state. BackgroundChangedTB is
    ''' detached while the colours are set so these changes do not trigger it, then reattached;
    ''' removing it first also keeps it from being subscribed twice.
    ''' </summary>
    Private Sub SetTextBoxDisableStyle(ByRef textbox As TextBox)
        RemoveHandler textbox.BackColorChanged, AddressOf BackgroundChangedTB
        With textbox
            If Not .Enabled Then
                .BackColor = m_UITheme.GetColor(Of TextBox)("DisabledBackColor")
                .ForeColor = m_UITheme.GetColor(Of TextBox)("DisabledForeColor")
            Else
                If .ReadOnly Then
                    .BackColor = m_UITheme.GetColor(Of TextBox)("DisabledBackColor")
                    .ForeColor = m_UITheme.GetColor(Of TextBox)("ForeColor")
                Else
                    .BackColor = m_UITheme.GetColor(Of TextBox)("BackColor")
                    .ForeColor = m_UITheme.GetColor(Of TextBox)("ForeColor")
                End If
            End If
            ' Fill copies the new back colour, or becomes transparent while the box is hidden.
            FillColor = If(.Visible, .BackColor, Color.Transparent)
        End With
        AddHandler textbox.BackColorChanged, AddressOf BackgroundChangedTB
    End Sub
End Class
