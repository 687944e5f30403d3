' Draws a tree of machines and their properties entirely by hand. Each node's ImageIndex, compared
' with IMAGE_INDEX, decides whether it is a machine row drawn with a status icon or a property row
' drawn with a bold prefix such as "IP: ". For each node, OnDrawNode gets that prefix, places the
' text, draws dotted connector lines and the expand or collapse image, then paints the selection
' and the text. All colours come from the BrilariaTheme singleton under LogicViewTV keys.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles

Public Class LogicViewTV
    ''' <summary>
    ''' The first five values are machine states that get an icon; the rest map to prefixes. IN_OUT
    ''' is 16, not 11, so ImageIndex must hold 16 to match it.
    ''' </summary>
    Public Enum IMAGE_INDEX
        MACHINE_SLAVE
        MACHINE_WARNING
        MACHINE_ERROR
        MACHINE_MASTER
        MACHINE_LOCKED
        LICENSE
        IP
        VIDEO_PORT
        MAINTENANCE_PORT
        VERSION
        NUMBER_CAMERAS
        IN_OUT = 16
    End Enum

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function

    Private Const TVM_SETEXTENDEDSTYLE As Integer = 4396
    Private Const TVM_GETEXTENDEDSTYLE As Integer = 4397
    Private Const TVS_EX_DOUBLEBUFFER As Integer = &H4

    Private Property Theme As BrilariaTheme = BrilariaTheme.Instance
    ''' <summary>
    ''' Within this class, references to ImageList reach this private instance. Its only use is its
    ''' 16 by 16 ImageSize, which the layout arithmetic treats as the icon size.
    ''' </summary>
    Private Property ImageList As ImageList
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        BackColor = Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.BackColor)
        ForeColor = Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.ForeColor)
        LineColor = Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.Bordercolor)
        ' With OwnerDrawAll, OnDrawNode paints each part of a node, including lines and expand
        ' images.
        DrawMode = TreeViewDrawMode.OwnerDrawAll

        ImageList = New ImageList()
        ImageList.ImageSize = New Size(16, 16)

    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        ' Sent once the native handle exists, and again whenever it is recreated. Passing the flag
        ' as both mask and value turns on native double buffering and leaves other extended styles
        ' unchanged.
        SendMessage(Handle, TVM_SETEXTENDEDSTYLE, CType(TVS_EX_DOUBLEBUFFER, IntPtr), CType(TVS_EX_DOUBLEBUFFER, IntPtr))
        MyBase.OnHandleCreated(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim testResult As TreeViewHitTestInfo = HitTest(e.X, e.Y)
        If Not IsNothing(testResult) Then
            ' GetNodeAt returns Nothing over empty space, which clears the selection. Any mouse
            ' button selects a node, and Invalidate repaints the highlight at once.
            Dim clickedNode As TreeNode = GetNodeAt(e.Location)
            SelectedNode = clickedNode
            Invalidate()
        End If

    End Sub
    Protected Overrides Sub OnDrawNode(e As DrawTreeNodeEventArgs)

        Dim node As TreeNode
        Dim descriptionLabel As String = ""
        Dim textRect As RectangleF
        Try

            node = e.Node
            ' GetDescriptionForNode throws only for a missing node. In that case a message box is
            ' shown and the node is left undrawn.
            descriptionLabel = GetDescriptionForNode(node)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return
        End Try

        textRect = node.Bounds()

        With e.Graphics
            .InterpolationMode = InterpolationMode.HighQualityBicubic
            .TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        End With

        ' A prefix moves the text right by the prefix width minus the icon width. Example: bounds
        ' X 60 and a 24-pixel prefix give text X 60 - 16 + 24 - 1 = 67, one pixel above the
        ' bounds. A childless MACHINE_SLAVE gets "ID: ", so it takes this branch and gets no
        ' server icon.
        If descriptionLabel <> "" Then
            Dim description As Size
            description = TextRenderer.MeasureText(descriptionLabel, Font)
            textRect = New RectangleF(node.Bounds().X - ImageList.ImageSize.Width + description.Width - 1, node.Bounds().Y - 1, node.Bounds().Width, node.Bounds().Height)
        Else
            DrawMachineNode(node, e.Graphics)
        End If


        DrawNodeGraphics(node, textRect, e.Graphics)
        DrawTreeViewText(e.Node, descriptionLabel, textRect, e.Graphics)

    End Sub

    ''' <summary>
    ''' Lines are drawn in a column left of the node. With x = bounds X - 16 - 3 - 8, bounds X 60
    ''' gives x 33, and y is the middle of textRect. The horizontal stub runs from x - 3 to x + 8.
    ''' </summary>
    Private Sub DrawNodeGraphics(node As TreeNode, textRect As RectangleF, graphics As Graphics)

        Dim imgWidth As Integer = ImageList.ImageSize.Width
        Dim imgHeight As Integer = ImageList.ImageSize.Height
        Dim x As Integer = CType(node.Bounds().X - imgWidth - 3 - imgWidth / 2, Integer)
        Dim y As Integer = CType((textRect.Top + textRect.Bottom) / 2, Integer)

        Using dashPen As Pen = New Pen(Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.Bordercolor), 1)
            dashPen.DashStyle = DashStyle.Dot

            ' Horizontal Line
            graphics.DrawLine(dashPen, x - 3, y, CType(x + imgHeight / 2, Integer), y)

            ' Vertical Line
            Dim yTop As Integer
            Dim yBottom As Integer
            ' The vertical segment starts half an icon above y when there is an earlier sibling or
            ' the row is LICENSE, and ends half an icon below y when there is a later sibling.
            ' Sibling segments therefore join into one line, and the last sibling ends in an L
            ' shape.
            If node.PrevNode IsNot Nothing Or node.ImageIndex = IMAGE_INDEX.LICENSE Then : yTop = CType(y - imgHeight / 2, Integer) : Else : yTop = y : End If
            If node.NextNode Is Nothing Then : yBottom = y : Else : yBottom = CType(y + imgHeight / 2, Integer) : End If

            graphics.DrawLine(dashPen, x - 3, yTop, x - 3, yBottom)

            If node.Nodes.Count > 0 Then

                ' Draw plus
                Dim imageName As String = If(node.IsExpanded, "minus99", "plus99")
                ' The 9 by 9 image is drawn 8 pixels left of x and centred on y, and it follows
                ' IsExpanded on each repaint.
                Dim plusImage As Image = vbLib.GetImage(imageName, vbLib.getClientPath() & "OEM\Resources\Icon\")

                Dim xImg As Integer = CType(x - imgWidth / 2, Integer)
                graphics.DrawImage(plusImage, xImg, y - 5, 9, 9)

            ElseIf node.Parent IsNot Nothing AndAlso node.Parent.NextNode IsNot Nothing Then

                ' Only childless nodes with a parent get here. The parent level's vertical line is
                ' carried through this row while the parent has a later sibling.
                Dim imgY As Integer = CType(y - imgHeight / 2, Integer)

                ' Draw vertical prolongation (I)
                graphics.DrawLine(dashPen, x - 6 - imgWidth, imgY, x - 6 - imgWidth, imgY + node.Bounds().Height)

            End If

        End Using

    End Sub
    Private Sub DrawTreeViewText(ByRef node As TreeNode, ByRef descriptionLabel As String, ByRef textRect As RectangleF, ByRef graphics As Graphics)
        If node Is Nothing Then
            Throw New NullReferenceException("Node not specified")
        End If
        If descriptionLabel Is Nothing Then
            Throw New NullReferenceException("Description not specified")
        End If

        Dim imgSize As Size = ImageList.ImageSize
        Dim labelSize As Size = TextRenderer.MeasureText(descriptionLabel, Font)

        Dim nodeText As String = node.Text
        ' Empty or missing text is shown as "-----", and textRect is narrowed to that width so the
        ' highlight fits it.
        If node.Text Is Nothing Or node.Text = "" Then

            nodeText = "-----"
            textRect.Width = TextRenderer.MeasureText(nodeText, Font).Width
        End If


        If node.IsSelected Then

            ' We need to draw the background and take into account
            ' that the node is selected.
            Const RADIUS As Integer = 1

            ' Rows without a prefix start the highlight 19 pixels further right, which leaves the
            ' machine icon outside it. With bounds X 60, the highlight starts at 59 without a
            ' prefix and at 40 with one, and its width is prefix plus text plus 4.
            Dim lrLen As Integer = If(descriptionLabel = "", 19, 0)

            Dim grPath As GraphicsPath = New GraphicsPath()
            Dim bounds As Rectangle = node.Bounds()
            bounds.X = bounds.X + lrLen - imgSize.Width - 4
            bounds.Width = CType(labelSize.Width + textRect.Width + 4, Integer)
            bounds.Height = bounds.Height - 2
            grPath.AddLine(bounds.X, bounds.Bottom - RADIUS, bounds.X, bounds.Y + RADIUS)
            grPath.AddArc(bounds.X, bounds.Y, RADIUS * 2, RADIUS * 2, 180, 90)
            grPath.AddLine(bounds.X + RADIUS, bounds.Y, bounds.Right - RADIUS,
              bounds.Y)
            grPath.AddArc(bounds.Right - (RADIUS * 2), bounds.Y, RADIUS * 2,
              RADIUS * 2, 270, 90)
            grPath.AddLine(bounds.Right, bounds.Y + RADIUS, bounds.Right,
              bounds.Bottom - RADIUS)
            grPath.AddArc(bounds.Right - (RADIUS * 2),
              bounds.Bottom - (RADIUS * 2), RADIUS * 2, RADIUS * 2, 0, 90)
            grPath.AddLine(bounds.Right - RADIUS, bounds.Bottom,
              bounds.X + RADIUS, bounds.Bottom)
            grPath.AddArc(bounds.X, bounds.Bottom - (RADIUS * 2), RADIUS * 2,
              RADIUS * 2, 90, 90)
            grPath.CloseFigure()

            ' The highlight uses the LogicViewTV border colour, the same colour as the connector
            ' lines.
            Using selectionBrush As New SolidBrush(Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.Bordercolor))
                graphics.FillPath(selectionBrush, grPath)
            End Using
            grPath.Dispose()

        End If

        If node.Bounds().X <> 0 Then 'if 0 the node is not visible

            Dim col As Color = Theme.GetColor(Of LogicViewTV)(BrilariaTheme.ControlColor.ForeColor)
            TextRenderer.DrawText(graphics, nodeText, Font, Rectangle.Round(textRect), col)
            Using boldFont As New Font(Font, FontStyle.Bold)
                TextRenderer.DrawText(graphics, descriptionLabel, boldFont, New Point(node.Bounds().X - imgSize.Width - 3, node.Bounds().Y), col)
            End Using
        End If
    End Sub


    Private Sub DrawMachineNode(node As TreeNode, graphics As Graphics)

        ' ImageKey Is supposed to be string but IDE doesn't understand how to show a dropdown list with options at design time
        Dim imageKey As String = ""
        ' Icon names are looked up under OEM\Resources\Icon in the client path.
        Select Case node.ImageIndex
            Case IMAGE_INDEX.MACHINE_SLAVE
                imageKey = "server_slave"
            Case IMAGE_INDEX.MACHINE_WARNING
                imageKey = "server_warning"
            Case IMAGE_INDEX.MACHINE_ERROR
                imageKey = "server_error"
            Case IMAGE_INDEX.MACHINE_MASTER
                imageKey = "server_master"
            Case IMAGE_INDEX.MACHINE_LOCKED
                imageKey = "server_locked"
        End Select

        Dim machineImage As Image = vbLib.GetImage(imageKey, vbLib.getClientPath() & "OEM\Resources\Icon\")
        ' The 16 by 16 icon is drawn 19 pixels left of the node bounds, top-aligned with the row,
        ' in the space a prefix would otherwise use.
        Dim machineLeft As Integer = node.Bounds().X - ImageList.ImageSize.Width - 3
        graphics.DrawImage(machineImage, machineLeft, node.Bounds().Y, 16, 16)
    End Sub

    ''' <summary>
    ''' Machine states return no prefix, and OnDrawNode treats that as a machine row. A
    ''' MACHINE_SLAVE without children is the exception and returns "ID: ".
    ''' </summary>
    Private Function GetDescriptionForNode(ByVal node As TreeNode) As String
        If node Is Nothing Then
            Throw New NullReferenceException("Node not specified")
        End If

        Dim text As String
        Select Case node.ImageIndex
            Case IMAGE_INDEX.MACHINE_SLAVE
                text = If(node.Nodes.Count() = 0, "ID: ", "")
            Case IMAGE_INDEX.MACHINE_WARNING
                text = ""
            Case IMAGE_INDEX.MACHINE_ERROR
                text = ""
            Case IMAGE_INDEX.MACHINE_MASTER
                text = ""
            Case IMAGE_INDEX.MACHINE_LOCKED
                text = ""
            Case IMAGE_INDEX.LICENSE
                text = "Lic: "
            Case IMAGE_INDEX.IP
                text = "IP: "
            Case IMAGE_INDEX.VIDEO_PORT
                text = "V. Port: "
            Case IMAGE_INDEX.MAINTENANCE_PORT
                text = "M. Port: "
            Case IMAGE_INDEX.VERSION
                text = "Ver: "
            Case IMAGE_INDEX.NUMBER_CAMERAS
                text = "Num. cam: "
            Case IMAGE_INDEX.IN_OUT
                text = "I/O: "
            Case Else
                text = ""
        End Select
        Return text
    End Function

End Class
