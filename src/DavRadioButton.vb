' Radio button that paints itself. OnPaint fills the background and draws the caption, then draws
' an 11-pixel circle and, when checked, a filled dot. Everything is drawn in ForeColor, or in
' DisabledColor while the control is disabled. The base OnPaint is not called, so the standard
' glyph is not drawn.
Imports System.ComponentModel
Public Class DavRadioButton
    Inherits RadioButton

    ''' <summary>
    ''' Replaces ForeColor for the circle, dot and text while the control is disabled.
    ''' </summary>
    Private m_disabledColor As Color

    <Category("Appearance")> _
    <Browsable(True)> _
    <Description("Set border color")> _
    Public Property DisabledColor() As Color
        Get
            Return m_disabledColor
        End Get
        Set(ByVal value As Color)
            m_disabledColor = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DisabledColor = Color.LightGray
        Me.BackColor = Color.White
        Me.ForeColor = Color.Black

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The label goes first because it fills the whole client area; drawing the circle
        ' afterwards keeps it visible.
        PaintLabel(e.Graphics)
        PaintCheckBox(e.Graphics)
    End Sub

    Private Sub PaintCheckBox(ByVal g As Graphics)
        Dim drawColor As Color
        drawColor = Me.ForeColor
        If (Not Me.Enabled) Then
            drawColor = DisabledColor
        End If

        ' Circle is 3 pixels from the left and vertically centred: at height 24 its top is 24/2 -
        ' 5 = 7.
        Dim rect As New Rectangle(New Point(Me.ClientRectangle.X + 3, CInt(Me.ClientRectangle.Height / 2) - 5), New Size(11, 11))
        Using circlePen As New Pen(drawColor)
            g.DrawEllipse(circlePen, rect)
        End Using

        If (Me.Checked) Then
            ' Dot is inset 4 pixels and sized 11 - 7 = 4, so a circle at (3,7) gets a 4x4 dot at
            ' (7,11).
            rect.X += 4
            rect.Y += 4
            rect.Width -= 7
            rect.Height -= 7
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            Using dotBrush As New SolidBrush(drawColor)
                g.FillEllipse(dotBrush, rect)
            End Using
        End If


    End Sub

    Private Sub PaintLabel(ByVal g As Graphics)
        Dim drawColor As Color
        drawColor = Me.ForeColor
        If (Not Me.Enabled) Then
            drawColor = DisabledColor
        End If
        Dim flags As TextFormatFlags = vbInterface.ConvertContentAlignmentToTextFormatFlags(Me.TextAlign)

        Dim rect = Me.ClientRectangle
        Using backBrush As New SolidBrush(Me.BackColor)
            g.FillRectangle(backBrush, rect)
        End Using
        ' Text starts 16 pixels in, clear of the circle.
        rect.X += 16
        rect.Width -= 16
        TextRenderer.DrawText(g, Me.Text, Me.Font, rect, drawColor, flags)
    End Sub

End Class
