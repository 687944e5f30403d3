Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SplitButton
    Inherits Button
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Width in pixels of the arrow area at the right edge. It also drives the left padding formula
    ''' in PaintArrowAndLine.
    ''' </summary>
    Private SplitSectionWidth As Integer = 18
    Private LineWidth As Single = 1

    '//////////////////////////////////////////////////////         Data Members
    ' True if the button should skip the call to ShowDropDown() during
    ' Click processing.  E.g. the user clicked the dropdown button
    ' which is automatically hidden when the DropDown is shown.

    Private SkipNextOpen As Boolean
    ' Retangle for the DropDown portion of the ToolStripSplitButton.
    Private DropDownRectangle As Rectangle
    ' Varible to control when Split move
    Private _ShowSplit As Boolean
    ' Keeps track of when the drop-down should be displayed for a 
    ' ToolStripSplitButton that is in Overflow.
    Private IsSplitMenuVisible As Boolean

    '============================================================================
    ' Class code
    '============================================================================
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


    'Required by the Windows Form Designer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub


    ''' <summary>
    ''' The inherited property and SplitMenuStrip always refer to the same menu.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property ContextMenuStrip() As ContextMenuStrip
        Get
            Return Me.SplitMenuStrip
        End Get
        Set(ByVal Value As ContextMenuStrip)
            Me.SplitMenuStrip = Value
        End Set
    End Property
    Private _SplitMenuStrip As ContextMenuStrip

    ' <summary>
    ' Gets or sets an associated SplitContextMenuStrip.
    ' </summary>
    <DefaultValue(CStr(Nothing))> _
    Public Property SplitMenuStrip() As ContextMenuStrip
        Get
            'the value that is returned for this property
            Return _SplitMenuStrip
        End Get
        Set(ByVal Value As ContextMenuStrip)
            ' Handlers move from the old menu to the new one, so a replaced menu no longer changes
            ' IsSplitMenuVisible or SkipNextOpen.
            If Not IsNothing(_SplitMenuStrip) Then
                RemoveHandler _SplitMenuStrip.Closing, AddressOf SplitMenuStrip_Closing
                RemoveHandler _SplitMenuStrip.Opening, AddressOf SplitMenuStrip_Opening
            End If
            If Not IsNothing(Value) Then
                ShowSplit = True
                AddHandler Value.Closing, AddressOf SplitMenuStrip_Closing
                AddHandler Value.Opening, AddressOf SplitMenuStrip_Opening
            Else
                ShowSplit = False
            End If
            'the code to set the property value
            _SplitMenuStrip = Value
        End Set
    End Property
    <DefaultValue(False)> _
    Public WriteOnly Property ShowSplit() As Boolean
        Set(ByVal Value As Boolean)
            ' Only a real change repaints and asks the parent to lay out again.
            If Value <> _ShowSplit Then
                _ShowSplit = Value
                Invalidate()
                If Not IsNothing(Parent) Then Parent.PerformLayout()
            End If
        End Set
    End Property

    Public Overrides Property ForeColor() As System.Drawing.Color
        Get
            'the value that is returned for this property
            Dim l_ForeColor As Color

            ' The colour always comes from the theme, keyed by Tag, so a value given to the setter
            ' is stored on the base but never returned. Tag must be a String or Nothing, or
            ' DirectCast throws.
            Select Case DirectCast(Tag, String)
                Case "MouseOver"
                    l_ForeColor = BrilariaTheme.Instance.GetColor(Of Button)("HoverForeColor")
                Case "MouseDown"
                    l_ForeColor = BrilariaTheme.Instance.GetColor(Of Button)("ClickForeColor")
                Case "Disable"
                    l_ForeColor = BrilariaTheme.Instance.GetColor(Of Button)("DisabledForeColor")
                Case Else
                    l_ForeColor = BrilariaTheme.Instance.GetColor(Of Button)("ForeColor")
            End Select

            Return l_ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.ForeColor = Value
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If Not _ShowSplit Then Exit Sub

        ' DropDownRectangle is only set in OnPaint, so clicks before the first paint never open
        ' the menu. The menu opens on press, not release, and never while it is already open.
        If DropDownRectangle.Contains(e.Location) AndAlso
              Not IsSplitMenuVisible AndAlso e.Button = MouseButtons.Left Then
            ShowContextMenuStrip()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' For a left release on the arrow, the base handler runs with the button disabled. Enabled
        ' is then given back as it was.
        Dim callBaseOnMouseUp As Boolean = Not (DropDownRectangle.Contains(e.Location) AndAlso
              e.Button = MouseButtons.Left)
        Dim wasEnabled As Boolean = Me.Enabled

        If Not callBaseOnMouseUp Then
            Me.Enabled = False
        End If

        MyBase.OnMouseUp(e)

        If Not callBaseOnMouseUp Then Me.Enabled = wasEnabled
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        ' Call the OnPaint method of the base class.
        MyBase.OnPaint(pevent)

        If Not _ShowSplit Then Exit Sub

        Dim g As Graphics = pevent.Graphics
        Dim bounds As Rectangle = Me.ClientRectangle
        ' Recomputed on every paint so the arrow area follows resizes. The mouse handlers use the
        ' last painted value.
        DropDownRectangle = New Rectangle(bounds.Right - SplitSectionWidth, 0, SplitSectionWidth, bounds.Height)

        ' Draw the arrow and the line that separates the areas
        PaintArrowAndLine(g, DropDownRectangle)

    End Sub

    Private Sub PaintArrowAndLine(ByVal g As Graphics, ByVal dropDownRect As Rectangle)
        Dim middle As New Point(Convert.ToInt32(dropDownRect.Left + dropDownRect.Width / 2),
                                Convert.ToInt32(dropDownRect.Top + dropDownRect.Height / 2))
        ' Adds one pixel only for odd widths. The default width of 18 adds nothing.
        middle.X += dropDownRect.Width Mod 2

        'Arrow shape
        Dim arrows As Point() = {New Point(middle.X - 4, middle.Y - 2),
                                New Point(middle.X + 4, middle.Y - 2),
                                New Point(middle.X, middle.Y + 2)}

        ' The arrow is an 8 by 4 pixel downward triangle centred on middle.
        Using arrowBrush As New SolidBrush(ForeColor)
            g.FillPolygon(arrowBrush, arrows)

            ' Line of split button
            Using wallPen As New Pen(arrowBrush, LineWidth)
                g.DrawLine(wallPen, dropDownRect.Left, dropDownRect.Top + 4, dropDownRect.Left, dropDownRect.Bottom - 4)
            End Using
        End Using

        ' Empiric formula to set the padding for the text, when the control is longer
        ' the text only move away some pixels and not move out the split button control.
        Dim posPadding = CInt(-0.143 * SplitSectionWidth * Text.Length + SplitSectionWidth / 0.7) 'Ln(2) = 0.7
        ' Negative results are clamped to 0. Only the left padding changes.
        Padding = New Padding(If(posPadding < 0, 0, posPadding), Padding.Top, Padding.Right, Padding.Bottom)
    End Sub

    Private Sub ShowContextMenuStrip()
        ' This consumes the flag set in SplitMenuStrip_Closing, so the left click on the arrow
        ' that closed the menu does not reopen it at once.
        If SkipNextOpen Then
            ' we were called because we're closing the context menu strip
            ' when clicking the dropdown button.
            SkipNextOpen = False
            Exit Sub
        End If

        If Not IsNothing(_SplitMenuStrip) Then
            ' The menu opens directly under the button, aligned with its left edge.
            _SplitMenuStrip.Show(Me, New Point(0, Height), ToolStripDropDownDirection.BelowRight)
        End If
    End Sub

    Private Sub SplitMenuStrip_Opening(ByVal sender As Object, ByVal e As CancelEventArgs)
        IsSplitMenuVisible = True
    End Sub

    Private Sub SplitMenuStrip_Closing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs)

        IsSplitMenuVisible = False
        ' Only an AppClicked close with the cursor on the arrow and the left button down sets the
        ' skip flag. Other close reasons leave it unchanged.
        If e.CloseReason = ToolStripDropDownCloseReason.AppClicked Then
            SkipNextOpen = DropDownRectangle.Contains(PointToClient(Cursor.Position)) AndAlso MouseButtons = Windows.Forms.MouseButtons.Left
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)

        If m.Msg = &HE0212 Then
            ' WM_DROPDOWNCLOSED
            ' When we close the dropdown using the same button that opened it,
            ' the cycle is Deactivate -> DropDownClose -> MouseOver -> Click
            ' On DropDownClose we remove the hover/focused effects from the button
            ' so it disturbs the visual effect of closing the menu.
            IsSplitMenuVisible = False
        End If
        ' Every message, including this one, still reaches the base handler.
        MyBase.WndProc(m)
    End Sub

End Class
