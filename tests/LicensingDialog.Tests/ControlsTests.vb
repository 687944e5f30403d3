''' <summary>
''' The themed controls, each on a form that FormatForm formats as the program formats its forms.
''' </summary>
Public Class ControlsTests
    ''' <summary>
    ''' Reference colours for the Near checks: the selected tab's text is compared with Orange, and
    ''' ordinary text and highlighted foregrounds with Dark.
    ''' </summary>
    Private ReadOnly Shared Orange As Color = Color.FromArgb(255, 163, 0)
    Private ReadOnly Shared Dark As Color = Color.FromArgb(38, 38, 38)

    Private Class ProgramForm
        Inherits Form
    End Class

    ''' <summary>
    ''' Setup and the English resources come first, and the controls are added before FormatForm
    ''' runs so its formatting reaches them; the text box test relies on this when it finds them
    ''' re-parented into wrappers. Show creates the window handles, so painting and events behave as
    ''' on a live form, and callers dispose the returned form to close it.
    ''' </summary>
    Private Function OnForm(ParamArray controls As Control()) As Form
        Setup()
        loadIdiomResources("en")
        Dim f As New ProgramForm With {.Size = New Size(500, 400)}
        f.Controls.AddRange(controls)
        FormatForm(f)
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Reads each item's Text in the items' current order, which is the order a sort rearranges;
    ''' every call here passes 0.
    ''' </summary>
    Private Function Column(lv As ListView, i As Integer) As String()
        Return lv.Items.Cast(Of ListViewItem)().Select(Function(it) it.Text).ToArray()
    End Function

    <Fact>
    Public Sub AListViewHeaderClickSortsDescendingFirstThenFlips()
        Dim lv As New BrilariaListView With {.View = View.Details, .Size = New Size(400, 200)}
        lv.Columns.Add("Name") : lv.Columns.Add("Count") : lv.Columns.Add("Date") : lv.Columns.Add("Note")
        lv.Items.Add(New ListViewItem({"a", "9", "2024-01-05", "pear"}))
        lv.Items.Add(New ListViewItem({"b", (1000).ToString("N0"), "2023-12-31", "apple"}))
        lv.Items.Add(New ListViewItem({"c", "2", "2024-03-01"}))
        Using f As Form = OnForm(lv)
            ' Count holds 9, 1000 written with a group separator, and 2. The first click sorts
            ' descending, and b,a,c is the numeric order 1000, 9, 2; comparing the strings would
            ' give a,c,b instead.
            Raise(lv, "OnColumnClick", New ColumnClickEventArgs(1))
            Assert.Equal({"b", "a", "c"}, Column(lv, 0))
            Raise(lv, "OnColumnClick", New ColumnClickEventArgs(1))
            Assert.Equal({"c", "a", "b"}, Column(lv, 0))
            ' A different column starts descending again: the dates 2024-03-01, 2024-01-05 and
            ' 2023-12-31 give c,a,b, which happens to match the previous order.
            Raise(lv, "OnColumnClick", New ColumnClickEventArgs(2))
            Assert.Equal({"c", "a", "b"}, Column(lv, 0))
            ' Item c has no Note sub-item, yet the click still sorts, and the two expected orders
            ' are exact reverses of each other.
            Raise(lv, "OnColumnClick", New ColumnClickEventArgs(3))
            Assert.Equal({"c", "b", "a"}, Column(lv, 0))
            Raise(lv, "OnColumnClick", New ColumnClickEventArgs(3))
            Assert.Equal({"a", "b", "c"}, Column(lv, 0))
        End Using
    End Sub

    <Fact>
    Public Sub ASplitButtonOpensItsMenuBelowFromTheArrowAndKeepsTheArrowClear()
        Dim sb As New SplitButton With {.Text = "WWWWWWWWWWWWWWWWWWWW", .Location = New Point(10, 10), .Size = New Size(120, 30)}
        Dim menu As New ContextMenuStrip
        menu.Items.Add("Item")
        sb.ContextMenuStrip = menu
        ' Setting ContextMenuStrip is read back through SplitMenuStrip as the same object.
        Assert.Same(menu, sb.SplitMenuStrip)
        Using f As Form = OnForm(sb)
            Dim bmp As Bitmap = Painted(sb)
            Assert.Equal("MouseUp", sb.Tag)
            Dim middle As Integer = sb.Height \ 2
            ' With Width 120 and Height 30, middle is 15, so the strip checked runs from x 104 to
            ' 114 and y 7 to 11. It must be wholly white, so the twenty W's, far wider than the
            ' button, draw nothing there.
            Dim arrowRoom As New Rectangle(sb.Width - 16, middle - 8, 11, 5)
            Assert.All(Pixels(bmp, arrowRoom), Sub(c) Assert.True(Near(c, Color.White), c.ToString()))
            Assert.Contains(Pixels(bmp, New Rectangle(10, middle - 8, 20, 16)), Function(c) Near(c, Dark))

            ' A press at x 20 is on the text part and leaves the menu shut. A press at Width - 8 =
            ' 112 is on the arrow and opens the menu with its top-left at the button's bottom-left
            ' corner in screen coordinates.
            Raise(sb, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, middle, 0))
            Assert.False(menu.Visible)
            Raise(sb, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, sb.Width - 8, middle, 0))
            Assert.True(menu.Visible)
            Assert.Equal(sb.PointToScreen(New Point(0, sb.Height)), menu.Location)
            menu.Close()

            sb.Enabled = False
            Raise(sb, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, sb.Width - 8, middle, 0))
            Assert.False(sb.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ALogicTreeDrawsLabelsAndMachinePicturesAndSelectsByClick()
        Dim tv As New LogicViewTV With {.Location = New Point(10, 10), .Size = New Size(300, 200)}
        Dim master As TreeNode = tv.Nodes.Add("Server")
        master.ImageIndex = LogicViewTV.IMAGE_INDEX.MACHINE_MASTER
        Dim ip As TreeNode = master.Nodes.Add("127.0.0.1")
        ip.ImageIndex = LogicViewTV.IMAGE_INDEX.IP
        master.Nodes.Add("5").ImageIndex = LogicViewTV.IMAGE_INDEX.LICENSE
        Dim slave As TreeNode = tv.Nodes.Add("Slave")
        slave.ImageIndex = LogicViewTV.IMAGE_INDEX.MACHINE_SLAVE
        slave.Nodes.Add("8080").ImageIndex = LogicViewTV.IMAGE_INDEX.VIDEO_PORT
        Dim empty As TreeNode = tv.Nodes.Add("Empty")
        empty.ImageIndex = LogicViewTV.IMAGE_INDEX.MACHINE_MASTER
        Using f As Form = OnForm(tv)
            tv.ExpandAll()
            ' The bitmap is cleared to magenta, so any white found later was painted by the node
            ' drawing; each node is drawn through OnDrawNode with its own Bounds.
            Dim bmp As New Bitmap(tv.Width, tv.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Magenta)
                For Each n As TreeNode In {master, ip, master.Nodes(1), slave, slave.Nodes(0), empty}
                    Raise(tv, "OnDrawNode", New DrawTreeNodeEventArgs(g, n, n.Bounds, TreeNodeStates.Default))
                Next
            End Using
            ' The IP node is expected to carry a bold "IP: " label left of its bounds. Dark pixels
            ' are sought from 19 px left of the node over the label's measured width less 4.
            Dim labelWidth As Integer = TextRenderer.MeasureText("IP: ", New Font(tv.Font, FontStyle.Bold)).Width
            Assert.Contains(Pixels(bmp, New Rectangle(ip.Bounds.X - 19, ip.Bounds.Y, labelWidth - 4, ip.Bounds.Height)), Function(c) Near(c, Dark, 40))
            ' On the magenta background, white 11 px left of a machine node and 8 px down must
            ' come from that node's drawing, checked for both the master and the slave image
            ' index.
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(master.Bounds.X - 11, master.Bounds.Y + 8).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(slave.Bounds.X - 11, slave.Bounds.Y + 8).ToArgb())

            Raise(tv, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, ip.Bounds.X + 2, ip.Bounds.Y + 2, 0))
            Assert.Same(ip, tv.SelectedNode)
            Raise(tv, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, tv.Height - 5, 0))
            Assert.Null(tv.SelectedNode)
        End Using
    End Sub

    <Fact>
    Public Sub TheTabControlDrawsTheSelectedTabInClickColourAndADisabledOneGrey()
        Dim tc As New BrilariaTabControl With {.Location = New Point(10, 10), .Size = New Size(400, 200)}
        tc.TabPages.Add("One") : tc.TabPages.Add("Two") : tc.TabPages.Add("Three")
        tc.TabPages(2).Enabled = False
        Using f As Form = OnForm(tc)
            Dim bmp As Bitmap = Painted(tc)
            ' grey is the expected text colour of an unselected, enabled tab. HotTrack is left
            ' False, so the hover colour cannot apply wherever the real cursor happens to be.
            Dim grey As Color = Color.FromArgb(100, 100, 100)
            Dim inTab = Function(i As Integer, c As Color)
                            Dim r As Rectangle = tc.GetTabRect(i)
                            ' Each search covers the tab's rectangle minus its bottom 3 rows, with
                            ' a tolerance of 6.
                            Return Pixels(bmp, New Rectangle(r.X, r.Y, r.Width, r.Height - 3)).Any(Function(p) Near(p, c, 6))
                        End Function
            Assert.True(inTab(0, Orange) And Not inTab(0, grey))
            Assert.True(inTab(1, grey) And Not inTab(1, Orange))
            Assert.True(inTab(2, Color.DarkGray) And Not inTab(2, grey) And Not inTab(2, Orange))
        End Using
    End Sub

    <Fact>
    Public Sub LabelCheckBoxAndRadioButtonDrawTheirWholeTextRightAlignedAndInDisabledColour()
        Dim controls As Control() = {New BrilariaLabel, New BrilariaCheckBox, New DavRadioButton}
        For i As Integer = 0 To 2
            controls(i).Text = "WWWWWW"
            controls(i).SetBounds(10, 10 + 30 * i, 120, 24)
        Next
        ' How far apart the first and last columns holding dark text are, right of the box where
        ' there is one.
        Dim ink = Function(c As Control)
                      Dim bmp As Bitmap = Painted(c)
                      Dim left As Integer = If(TypeOf c Is Label, 0, 16)
                      ' A column counts as inked if any pixel in it has red below 128.
                      Dim xs As Integer() = Enumerable.Range(left, c.Width - left).Where(Function(x) Enumerable.Range(0, c.Height).Any(Function(y) bmp.GetPixel(x, y).R < 128)).ToArray()
                      Return xs.Last() - xs.First()
                  End Function
        Using f As Form = OnForm(controls)
            For Each c As Control In controls
                Assert.Contains(Pixels(Painted(c), New Rectangle(0, 0, c.Width, c.Height)), Function(p) Near(p, Dark))
                ' The text WWWWWW fits within 120 px, so the inked span after switching to
                ' MiddleRight must equal the default alignment's, which shows the whole text is
                ' still drawn.
                Dim leftAligned As Integer = ink(c)
                ' CObj makes TextAlign late-bound, since Control itself declares no TextAlign.
                CObj(c).TextAlign = ContentAlignment.MiddleRight
                Assert.Equal(leftAligned, ink(c))
                c.Enabled = False
                Dim disabled As Color() = Pixels(Painted(c), New Rectangle(0, 0, c.Width, c.Height)).ToArray()
                Assert.Contains(disabled, Function(p) Near(p, Color.FromArgb(210, 210, 210), 4))
                Assert.DoesNotContain(disabled, Function(p) p.R < 150)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TextBoxesAndNumericUpDownsAreWrappedInColoursThatFollowTheirState()
        Dim plain As New TextBox With {.Location = New Point(10, 10)}
        Dim readOnlyBox As New TextBox With {.Location = New Point(10, 40), .ReadOnly = True}
        Dim noWrap As New TextBox With {.Location = New Point(10, 70), .Tag = "NO_WRAP"}
        Dim nud As New NumericUpDown With {.Location = New Point(10, 100)}
        Dim inGroup As New TextBox With {.Location = New Point(10, 20)}
        Dim group As New GroupBox With {.Location = New Point(200, 10), .Size = New Size(150, 60)}
        group.Controls.Add(inGroup)
        Using f As Form = OnForm(plain, readOnlyBox, noWrap, nud, group)
            Assert.IsType(Of DavTextBoxWrapper)(plain.Parent)
            Assert.IsType(Of DavTextBoxWrapper)(inGroup.Parent)
            Assert.IsType(Of BrilariaNumericUpDownWrapper)(nud.Parent)
            Assert.Same(f, noWrap.Parent)
            ' The enabled back colour is 210 grey and the read-only one 230; disabling turns the
            ' box to 230 on 66.
            Assert.Equal({Color.FromArgb(210, 210, 210), Color.FromArgb(230, 230, 230)}, {plain.BackColor, readOnlyBox.BackColor})
            plain.Enabled = False
            Assert.Equal({Color.FromArgb(230, 230, 230), Color.FromArgb(66, 66, 66)}, {plain.BackColor, plain.ForeColor})
            ' The wrapper's pixel at (10, 1) takes the text box's back colour, and it turns white
            ' once the box is hidden.
            Assert.Equal(Color.FromArgb(230, 230, 230).ToArgb(), Painted(plain.Parent).GetPixel(10, 1).ToArgb())
            plain.Visible = False
            Assert.Equal(Color.White.ToArgb(), Painted(plain.Parent).GetPixel(10, 1).ToArgb())

            Dim wrap As BrilariaNumericUpDownWrapper = nud.Parent
            ' The NumericUpDown wrapper keeps its colour in FillColor, which follows the control:
            ' 210 when enabled, 230 when disabled, Transparent when hidden.
            Assert.Equal(Color.FromArgb(210, 210, 210), wrap.FillColor)
            nud.Enabled = False
            Assert.Equal({Color.FromArgb(230, 230, 230), Color.FromArgb(230, 230, 230)}, {nud.BackColor, wrap.FillColor})
            nud.Visible = False
            Assert.Equal(Color.Transparent, wrap.FillColor)
        End Using
    End Sub

    <Fact>
    Public Sub AHeldImageButtonKeepsItsImageNameWhenTheMouseLeaves()
        Dim b As New Button With {.Image = New Bitmap(8, 8), .Tag = "ok", .Location = New Point(10, 10)}
        Using f As Form = OnForm(b)
            ' The handler is attached after the form is shown, and the mouse leaving must keep the
            ' Tag, the image name, as ok.
            AddHandler b.MouseLeave, AddressOf OnMouseLeaveHoldButton
            Raise(b, "OnMouseLeave", EventArgs.Empty)
            Assert.Equal("ok", b.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyHighlightedTextUsesTheOkOrWrongColours()
        ' No form is needed here: the colours are set on a bare text box and a bare wrapper, whose
        ' background lands in FillColor.
        Dim tb As New TextBox
        ApplyHighlightedText(tb, True)
        Assert.Equal({Color.FromArgb(144, 238, 144), Dark}, {tb.BackColor, tb.ForeColor})
        Dim wrap As New BrilariaNumericUpDownWrapper
        ApplyHighlightedText(wrap, False)
        Assert.Equal({Color.FromArgb(240, 128, 128), Dark}, {wrap.FillColor, wrap.ForeColor})
    End Sub
End Class
