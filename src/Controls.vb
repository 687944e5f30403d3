' Owner-drawn WinForms controls: a check box, a group box and a label that paint their own text,
' box and border in set colors, and a list view that re-sorts by the clicked column.
' ListViewItemComparer does that sorting, comparing two rows as numbers, dates or text.
' BrilariaNumericUpDownWrapper is a panel that takes over a NumericUpDown through Add and fills a
' rounded area behind it. Its handlers restyle the hosted control when its state changes, and the
' fill follows that control's colors through the shared FillColor field. Theme colors come from
' BrilariaTheme.Instance by control type and key.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Public Class BrilariaCheckBox
    Inherits CheckBox

    Private m_disabledColor As Color
    ''' <summary>
    ''' Set in OnGotFocus and cleared in OnLostFocus, so it mirrors keyboard focus for OnPaint.
    ''' </summary>
    Private m_haveFocus As Boolean
    ''' <summary>
    ''' Set on any mouse press and cleared only when focus is lost. A box focused by clicking shows
    ''' no focus rectangle until focus leaves and comes back without a click.
    ''' </summary>
    Private m_clicked As Boolean

    Public Sub New()
        InitializeComponent()
        DisabledColor = Color.LightGray
        Me.BackColor = Color.White
        Me.ForeColor = Color.Black
        m_haveFocus = False
        m_clicked = False
    End Sub

    ''' <summary>
    ''' Used for both the box and the label text while the control is disabled, in place of
    ''' ForeColor.
    ''' </summary>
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

    Protected Overrides Sub OnGotFocus(e As System.EventArgs)
        MyBase.OnGotFocus(e)
        m_haveFocus = True
    End Sub

    Protected Overrides Sub OnLostFocus(e As System.EventArgs)
        MyBase.OnLostFocus(e)
        m_haveFocus = False
        m_clicked = False
    End Sub

    Protected Overrides Sub OnMouseDown(mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(mevent)
        m_clicked = True
    End Sub

    ''' <summary>
    ''' The label is painted first because PaintLabel fills the whole client area with BackColor.
    ''' Drawing the box first would erase it. The focus rectangle follows e.ClipRectangle, the
    ''' region being repainted.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        PaintLabel(e.Graphics)
        PaintCheckBox(e.Graphics)
        If Me.ShowFocusCues And m_haveFocus And Not m_clicked Then
            ControlPaint.DrawFocusRectangle(e.Graphics, e.ClipRectangle, Me.ForeColor, Me.BackColor)
        End If
    End Sub

    Private Sub PaintCheckBox(ByVal g As Graphics)
        Dim boxColor As Color = Me.ForeColor

        If Not (Me.Enabled) Then
            boxColor = DisabledColor
        End If
        ' An 11x11 box 2 px from the left, roughly centred vertically. For a height of 17,
        ' CInt(8.5) rounds to even and gives 8, so the box top is 3 and it spans rows 3 to 13.
        Dim rec As New Rectangle(New Point( _
            Me.ClientRectangle.X + 2, CInt(Me.ClientRectangle.Height / 2) - 5), New Size(11, 11))
        Using boxBrush As New SolidBrush(boxColor), backBrush As New SolidBrush(Me.BackColor)
            g.FillRectangle(boxBrush, rec)
            ' Shrinking by 1 on each side leaves a 9x9 interior filled with BackColor, inside a 1
            ' px frame of boxColor.
            rec.X += 1
            rec.Y += 1
            rec.Width -= 2
            rec.Height -= 2
            g.FillRectangle(backBrush, rec)
            If Checked Then
                ' Shrinking by 2 more per side gives a 5x5 check mark. It sits 3 px inside the
                ' outer box, with a 2 px gap to the frame.
                rec.X += 2
                rec.Y += 2
                rec.Width -= 4
                rec.Height -= 4
                g.FillRectangle(boxBrush, rec)
            End If
        End Using
    End Sub

    Private Sub PaintLabel(ByVal g As Graphics)
        Dim foreColor As Color = Me.ForeColor

        If Not Enabled Then foreColor = DisabledColor

        Dim TextFormat As TextFormatFlags = vbInterface.ConvertContentAlignmentToTextFormatFlags(MyBase.TextAlign)

        Dim rec As Rectangle = Me.ClientRectangle
        Using backBrush As New SolidBrush(Me.BackColor)
            g.FillRectangle(backBrush, rec)
        End Using
        ' The text starts 16 px in, so it clears the box, which ends at X+13.
        rec.X += 16
        rec.Width -= 16

        TextRenderer.DrawText(g, Text, Font, rec, foreColor, TextFormat)
    End Sub

End Class

''' <summary>
''' Replaces the standard group box drawing with a rounded BorderColor outline and a caption drawn
''' over it at the top left.
''' </summary>
Public Class BrilariaGroupBox
    Inherits GroupBox

    Private mborderColor As Color

    Public Sub New()
        InitializeComponent()
        BorderColor = Color.LightGray
        Me.BackColor = Color.White
        Me.ForeColor = Color.Black
    End Sub

    <Category("Appearance")> _
    <Browsable(True)> _
    <Description("Set border color")> _
    Public Property BorderColor() As Color
        Get
            Return mborderColor
        End Get
        Set(ByVal value As Color)
            mborderColor = value
        End Set
    End Property

    ''' <summary>
    ''' The border is drawn first. A BackColor patch is then laid over it so the outline's top edge,
    ''' 6 px down, is hidden behind the caption.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim textSize As Size = TextRenderer.MeasureText(Me.Text, Me.Font)
        Using borderPen As New Pen(Me.BorderColor), border As GraphicsPath = GetBoxBorder()
            e.Graphics.DrawPath(borderPen, border)
        End Using

        Dim cr As Rectangle = Me.ClientRectangle
        cr.X += 6
        ' The patch widens by 10 px for every full 100 px of text. For text 150 px wide it is 150
        ' + 3 + 10 = 163 px.
        cr.Width = textSize.Width + 3 + (CInt(Math.Floor(textSize.Width / 100)) * 10)
        cr.Height = textSize.Height
        Using backBrush As New SolidBrush(Me.BackColor), textBrush As New SolidBrush(Me.ForeColor)
            e.Graphics.FillRectangle(backBrush, cr)
            ' The rectangle given to DrawString is 5 px wider than the cleared patch.
            cr.Width = textSize.Width + 8 + (CInt(Math.Floor(textSize.Width / 100)) * 10)

            e.Graphics.DrawString(Me.Text, Me.Font, textBrush, cr)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed rounded rectangle clockwise from the lower left edge, with 90 degree arcs of
    ''' radius 3 at the corners. The caller owns the path and disposes it.
    ''' </summary>
    Private Function GetBoxBorder() As GraphicsPath
        'Create the graphics path.

        Dim path As New GraphicsPath()
        Dim cr As Rectangle = Me.ClientRectangle
        ' The top moves down 6 px to run behind the caption. The width and height shrink so the
        ' right and bottom lines fall inside the client area.
        cr.Width -= 2
        cr.Height -= 7
        cr.Y += 6

        Dim radius As Integer = 3
        path.AddLine(cr.X, cr.Bottom - radius, cr.X, cr.Y + radius)
        path.AddArc(cr.X, cr.Y, radius * 2, radius * 2, 180.0F, 90.0F)
        path.AddLine(cr.X + radius, cr.Y, cr.Right - radius, cr.Y)
        path.AddArc(cr.Right - (radius * 2), cr.Y, radius * 2, radius * 2, 270.0F, 90.0F)
        path.AddLine(cr.Right, cr.Y + radius, cr.Right, cr.Bottom - radius)
        path.AddArc(cr.Right - (radius * 2), cr.Bottom - (radius * 2), radius * 2, radius * 2, 0.0F, 90.0F)
        path.AddLine(cr.Right - radius, cr.Bottom, cr.X + radius, cr.Bottom)
        path.AddArc(cr.X, cr.Bottom - (radius * 2), radius * 2, radius * 2, 90.0F, 90.0F)
        path.CloseFigure()

        Return path
    End Function
End Class

Public Class BrilariaLabel
    Inherits Label

    Private m_disabledColor As Color

    Public Sub New()
        InitializeComponent()
        DisabledColor = Color.LightGray
        Me.BackColor = Color.White
        Me.ForeColor = Color.Black
    End Sub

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

    ''' <summary>
    ''' Paints the whole client area in BackColor, then the text, using DisabledColor instead of
    ''' ForeColor when disabled.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim foreColor As Color = Me.ForeColor

        If Not Enabled Then foreColor = DisabledColor

        Dim TextFormat As TextFormatFlags = vbInterface.ConvertContentAlignmentToTextFormatFlags(MyBase.TextAlign)
        ' WordBreak makes the text wrap within the client rectangle instead of running past it.
        TextFormat = TextFormat Or TextFormatFlags.WordBreak
        e.Graphics.FillRectangle(New SolidBrush(Me.BackColor), Me.ClientRectangle)
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, Me.ClientRectangle, foreColor, TextFormat)
    End Sub

End Class

Public Class BrilariaListView
    Inherits ListView

    Public Sub New()
        HeaderStyle = ColumnHeaderStyle.Clickable
        Sorting = SortOrder.None
    End Sub

    ''' <summary>
    ''' Any state other than Descending, including the initial None, becomes Descending, so the
    ''' first click on a column sorts it in descending order. Assigning a new ListViewItemSorter
    ''' makes the list re-sort with that column and direction.
    ''' </summary>
    Protected Overrides Sub OnColumnClick(e As System.Windows.Forms.ColumnClickEventArgs)
        Dim sort As SortOrder
        If Sorting = SortOrder.Descending Then
            Sorting = SortOrder.Ascending
            sort = SortOrder.Ascending
        Else
            Sorting = SortOrder.Descending
            sort = SortOrder.Descending
        End If

        ListViewItemSorter = New ListViewItemComparer(e.Column, sort)
        MyBase.OnColumnClick(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If Me.Enabled Then
            Me.BackColor = BrilariaTheme.Instance.GetColor(Of ListView)("BackColor")
            Me.ForeColor = BrilariaTheme.Instance.GetColor(Of ListView)("ForeColor")
        Else
            ' The back color is the same in both states; only ForeColor switches to the theme's
            ' disabled key.
            Me.BackColor = BrilariaTheme.Instance.GetColor(Of ListView)("BackColor")
            Me.ForeColor = BrilariaTheme.Instance.GetColor(Of ListView)("DisabledForeColor")
        End If
    End Sub

    ''' <summary>
    ''' WM_ENABLE is dropped before the base window procedure sees it, so the native list view does
    ''' not react to it. The disabled look comes only from the colors set in OnEnabledChanged.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_ENABLE As Integer = &HA
        Select Case m.Msg
            Case WM_ENABLE
                Return
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class

''' <summary>
''' Compares two ListViewItems by the text in one column, for use as a ListViewItemSorter.
''' </summary>
Friend Class ListViewItemComparer
    Implements IComparer

    Private col As Integer
    Private order As SortOrder

    Public Sub New()
        col = 0
        order = SortOrder.Ascending
    End Sub

    Public Sub New(column As Integer, sortType As SortOrder)
        col = column
        order = sortType
    End Sub

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim returnVal As Integer = -1

        Dim vx As ListViewItem = DirectCast(x, ListViewItem)
        Dim vy As ListViewItem = DirectCast(y, ListViewItem)
        ' A row with too few subitems compares as an empty string in that column instead of
        ' failing.
        Dim textA As String = If(vx.SubItems.Count > col, vx.SubItems(col).Text, "")
        Dim textB As String = If(vy.SubItems.Count > col, vy.SubItems(col).Text, "")

        ' Only when both texts parse as numbers are they compared as doubles, so "9" sorts before
        ' "10", whereas String.Compare would put "10" first. Pairs that mix kinds fall through to
        ' the text comparison.
        If IsNumeric(textA) And IsNumeric(textB) Then
            returnVal = CDbl(textA).CompareTo(CDbl(textB))
        ElseIf IsDate(textA) And IsDate(textB) Then
            returnVal = Date.Parse(textA).CompareTo(Date.Parse(textB))
        Else
            returnVal = String.Compare(textA, textB)
        End If

        ' Descending order negates the result, so a -1 becomes 1 and the pair swaps.
        If order = SortOrder.Descending Then
            returnVal = returnVal * (-1)
        End If
        Return returnVal
    End Function

End Class

'''<summary>
'''Custom NumericUpDown control
'''</summary>
Public Class BrilariaNumericUpDownWrapper
    Inherits Panel

    ''' <summary>
    ''' Setting FillColor also sets the BackColor of the first child. When there is no child yet,
    ''' the exception is caught and a message is written to the console.
    ''' </summary>
    Public Property FillColor() As Color
        Get
            Return m_fillColor
        End Get
        Set(value As Color)
            m_fillColor = value
            Try
                Me.Controls(0).BackColor = value
            Catch ex As Exception
                Console.WriteLine("No NumericUpDown found.")
            End Try

            Invalidate()
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.BackColor = BrilariaTheme.Instance.GetColor(Of Form)("BackColor")
    End Sub

    ''' <summary>
    ''' Returns early when the control already sits in a wrapper, so the same NumericUpDown is never
    ''' wrapped twice.
    ''' </summary>
    Public Sub Add(nud As NumericUpDown)
        If TypeOf nud.Parent Is BrilariaNumericUpDownWrapper Then Return
        SetNumericUpDownDisableStyle(nud)

        Dim txtSize As Size = TextRenderer.MeasureText("Lorem Ipsum", nud.Font)
        Dim padding As Integer = 3

        ' The wrapper takes over the control's name (prefixed), tab index and position. Its height
        ' is the font's text height plus 12 px, for example 15 + 12 = 27.
        Me.Name = "Wrapper" + nud.Name
        Me.TabIndex = nud.TabIndex
        Me.Location = New Point(nud.Location.X, nud.Location.Y)
        Me.Size = New Size(nud.Width, txtSize.Height + 4 * padding)

        ' Inside the wrapper the control sits at (3, 5) and is 6 px narrower, leaving a margin of
        ' the rounded fill around it.
        nud.Location = New Point(padding, padding + 2)
        nud.Size = New Size(Me.Width - 2 * padding, nud.Height)

        AddHandler nud.EnabledChanged, AddressOf EnableChangedNumUpDown
        AddHandler nud.TextChanged, AddressOf TextChangedNumUpDown
        AddHandler nud.VisibleChanged, AddressOf VisibleChangedNumUpDown
        ' Controls.Add moves the NumericUpDown from its current parent into this panel.
        Me.Controls.Add(nud)

        Me.Invalidate(True)
    End Sub

    Private Sub TextChangedNumUpDown(sender As Object, e As EventArgs)
        Me.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Fills the rounded area with FillColor. That is normally the hosted control's own BackColor,
    ''' so the borderless control appears to sit inside a rounded box.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

        Using fill As New SolidBrush(Me.FillColor), border As GraphicsPath = Me.GetBoxBorder
            e.Graphics.FillPath(fill, border)
        End Using
    End Sub

    Private Function GetBoxBorder() As GraphicsPath
        'Create the graphics path.

        Dim path As New GraphicsPath()
        ' Inset by 1 px at the top left and 2 px at the bottom right, so the anti-aliased edge
        ' stays inside the panel.
        Dim cr As Rectangle = Me.ClientRectangle
        cr.X += 1
        cr.Y += 1
        cr.Width -= 3
        cr.Height -= 3
        Dim radius As Integer = 3
        path.AddLine(cr.X, cr.Bottom - radius, cr.X, cr.Y + radius)
        path.AddArc(cr.X, cr.Y, radius * 2, radius * 2, 180.0F, 90.0F)
        path.AddLine(cr.X + radius, cr.Y, cr.Right - radius, cr.Y)
        path.AddArc(cr.Right - (radius * 2), cr.Y, radius * 2, radius * 2, 270.0F, 90.0F)
        path.AddLine(cr.Right, cr.Y + radius, cr.Right, cr.Bottom - radius)
        path.AddArc(cr.Right - (radius * 2), cr.Bottom - (radius * 2), radius * 2, radius * 2, 0.0F, 90.0F)
        path.AddLine(cr.Right - radius, cr.Bottom, cr.X + radius, cr.Bottom)
        path.AddArc(cr.X, cr.Bottom - (radius * 2), radius * 2, radius * 2, 90.0F, 90.0F)
        path.CloseFigure()

        Return path
    End Function

    Private Sub EnableChangedNumUpDown(sender As Object, e As EventArgs)
        Dim nud As NumericUpDown = DirectCast(sender, NumericUpDown)
        SetNumericUpDownDisableStyle(nud)
        Invalidate(True)
    End Sub

    Private Sub VisibleChangedNumUpDown(sender As Object, e As EventArgs)
        Dim nud As NumericUpDown = DirectCast(sender, NumericUpDown)
        SetNumericUpDownDisableStyle(nud)
        Invalidate(True)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Restyles only when the panel holds exactly one child, which is cast to NumericUpDown.
        If Controls.Count = 1 Then
            Dim nud As NumericUpDown = DirectCast(Controls(0), NumericUpDown)
            SetNumericUpDownDisableStyle(nud)
        End If
        Invalidate()
    End Sub

    Private Sub SetNumericUpDownDisableStyle(ByRef numericUpDown As NumericUpDown)
        With numericUpDown
            ' The native border is removed so the wrapper's rounded fill serves as the frame.
            .BorderStyle = BorderStyle.None
            ' A read-only control gets the same TextBox disabled colors as a disabled one.
            ' Otherwise the NumericUpDown theme colors apply.
            If Not .Enabled Or .ReadOnly Then
                .BackColor = BrilariaTheme.Instance.GetColor(Of TextBox)("DisabledBackColor")
                .ForeColor = BrilariaTheme.Instance.GetColor(Of TextBox)("DisabledForeColor")
            ElseIf .Enabled Then
                .BackColor = BrilariaTheme.Instance.GetColor(Of NumericUpDown)("BackColor")
                .ForeColor = BrilariaTheme.Instance.GetColor(Of NumericUpDown)("ForeColor")
            End If
            ' The fill follows the control's BackColor. It becomes Transparent when the control is
            ' hidden, so no empty rounded box remains.
            FillColor = If(.Visible, .BackColor, Color.Transparent)

        End With
    End Sub

    ''' <summary>
    ''' White is the fill until the first restyle replaces it.
    ''' </summary>
    Private m_fillColor As Color = Color.White
End Class
