Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports PlanBoardClass
Imports Xunit

' One class, so the tests run one after another on the window system.
Public Class PlanBoardTests
    ' Planning objects "B" (ID 1) and "A" (ID 2); item 10 of B and item 11 of A span 600 hours.
    Private Shared Function NewData() As DataSet
        Dim ds As New DataSet
        With ds.Tables.Add("dtPlanBoard")
            .Columns.Add("PlanBoardID", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Rows.Add(1, "B")
            .Rows.Add(2, "A")
        End With
        With ds.Tables.Add("dtPlanItems")
            .Columns.Add("dtPlanItemsID", GetType(Integer))
            .Columns.Add("PlanBoardID", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("LowDate", GetType(Date))
            .Columns.Add("HighDate", GetType(Date))
            ' Both items together run from 1 to 26 March, 600 hours: item 10 covers 48 hours, and
            ' item 11 starts 240 hours in and covers 360.
            .Rows.Add(10, 1, "Too long a name for this bar", #3/1/2026#, #3/3/2026#)
            .Rows.Add(11, 2, "Long", #3/11/2026#, #3/26/2026#)
        End With
        Return ds
    End Function

    ' A board 762 wide on a wider panel; with the defaults one pixel of the board is one hour.
    Private Shared Function NewBoard(ByVal ds As DataSet, Optional ByVal width As Integer = 762, _
    Optional ByVal setup As Action(Of PlanBoard) = Nothing, Optional ByVal bReadOnly As Boolean = False) As PlanBoard
        Dim host As New Panel With {.Width = 1000, .Height = 500}
        ' As in BoardOffsetAndSpacerPlaceRowsAndBars, width less spacer less offset is the drawing
        ' width: 762 - 2 - 160 = 600 px for NewData's 600 hours.
        Dim board As New PlanBoard With {.Width = width}
        host.Controls.Add(board)
        ' Runs before DrawPlanning, so the settings it makes shape the layout.
        If setup IsNot Nothing Then setup(board)
        board.DrawPlanning(ds, "dtPlanBoard", "dtPlanItems", bReadOnly)
        ' The text boxes' own mouse handling needs window handles.
        host.CreateControl()
        Return board
    End Function

    Private Shared Function Item(ByVal board As PlanBoard, ByVal id As Integer) As PlanItem
        ' Single fails unless exactly one bar carries that item ID, so a missing or duplicated bar
        ' breaks the test here.
        Return board.Controls.OfType(Of PlanItem)().Single(Function(p) p.ItemsIndex = id)
    End Function

    Private Shared Function LabelTexts(ByVal parent As Control, ByVal top As Integer) As String
        ' Only direct children on one exact Top are joined, left to right, so a row of labels
        ' reads as one string.
        Return String.Join("|", parent.Controls.OfType(Of Label)().Where(Function(l) l.Top = top).OrderBy(Function(l) l.Left).Select(Function(l) l.Text))
    End Function

    ' Raises a protected On... method, as the window system does.
    Private Shared Sub Raise(ByVal c As Control, ByVal name As String, ByVal e As EventArgs)
        ' Invoke on the Control base method still runs the board's or bar's own override, so the
        ' control sees the event as if the window system sent it.
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub

    Private Shared Sub Drag(ByVal p As PlanItem, ByVal x As Integer, ByVal toX As Integer)
        ' Only one move lies between press and release, all at y = 5, so a drag is one step of toX
        ' - x pixels.
        Raise(p, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, 5, 0))
        Raise(p, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, toX, 5, 0))
        Raise(p, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, toX, 5, 0))
    End Sub

    <Fact>
    Public Sub FitParentSizesTheBoardFromAPanelOrAForm()
        Dim board As New PlanBoard
        board.FitParent(New Panel With {.Width = 800, .Height = 600})
        ' An 800 x 600 panel leaves a 6 px margin all round: 800 - 12 = 788 and 600 - 12 = 588.
        Assert.Equal(New Rectangle(6, 6, 788, 588), board.Bounds)
        board.ScaleWidth = 50
        board.ScaleHeight = 50
        board.FitParent(New Form With {.Width = 800, .Height = 600})
        ' At 50 % the board takes half the form's outer size less the margins: 400 - 12 = 388 and
        ' 300 - 12 = 288.
        Assert.Equal(New Rectangle(6, 6, 388, 288), board.Bounds)
    End Sub

    <Theory>
    <InlineData("2026-03-01 00:00", "2026-03-26 00:00", "01-03-2026|05-03-2026|09-03-2026|13-03-2026|17-03-2026|21-03-2026")>
    <InlineData("2026-03-01 00:00", "2026-03-06 00:00", "01-03-2026 00:00|01-03-2026 20:00|02-03-2026 16:00|03-03-2026 12:00|04-03-2026 08:00|05-03-2026 04:00")>
    <InlineData("2026-03-14 12:00", "2026-03-15 06:00", "14-03-2026 12:00|15:00|18:00|21:00|15-03-2026 00:00|03:00")>
    Public Sub PaintDrawsTheGridAndADateLabelEveryScaleStep(ByVal low As String, ByVal high As String, ByVal labels As String)
        ' The culture is fixed so the expected strings do not depend on the machine running the
        ' tests.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim ds As DataSet = NewData()
        ' A single item sets the range: 600, 120 and 18 hours give label steps of 4 days, 20 hours
        ' and 3 hours, and only the shortest range drops the date where the day does not change.
        ds.Tables(1).Rows.Clear()
        ds.Tables(1).Rows.Add(10, 1, "Job", Date.Parse(low, CultureInfo.InvariantCulture), Date.Parse(high, CultureInfo.InvariantCulture))
        ' A board 770 wide gives six grid columns of 100 px beside the 160 px offset.
        Dim board As PlanBoard = NewBoard(ds, 770, Sub(b) b.RowsAxisName = "Machines")
        Using bmp As New Bitmap(board.Width, board.Height), g As Graphics = Graphics.FromImage(bmp)
            Raise(board, "OnPaint", New PaintEventArgs(g, board.ClientRectangle))
            ' x = 260 is the first grid line past the 160 px offset, x = 210 lies between lines,
            ' and y = 476 is the bottom axis, one spacer above the date labels.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(260, 200).ToArgb())
            Assert.NotEqual(Color.Blue.ToArgb(), bmp.GetPixel(210, 200).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(400, 476).ToArgb())
        End Using
        ' The axis name sits at Top = RowHeight.
        Assert.Equal("Machines", LabelTexts(board, board.RowHeight))
        ' Date labels sit one spacer below the bottom axis at 500 - 2 * (10 + 2).
        Assert.Equal(labels, LabelTexts(board, 478))
        ' A repaint of a narrower board sets the labels anew: one axis name and five dates.
        board.Width = 670
        Using bmp As New Bitmap(670, 500), g As Graphics = Graphics.FromImage(bmp)
            Raise(board, "OnPaint", New PaintEventArgs(g, board.ClientRectangle))
        End Using
        Assert.Equal("Machines", LabelTexts(board, board.RowHeight))
        ' Only the count is checked here.
        Assert.Equal(5, LabelTexts(board, 478).Split("|"c).Length)
    End Sub

    <Fact>
    Public Sub DrawPlanningMakesARowPerObjectAndABarPerItem()
        Dim ds As DataSet = NewData()
        ' Items with no begin date or no end date leave the range to the other items.
        ds.Tables(1).Rows.Add(12, 9, "Undated", DBNull.Value, #3/20/2026#)
        ' Neither item belongs to a planning object in dtPlanBoard, and the asserts below expect
        ' no change to A and B.
        ds.Tables(1).Rows.Add(13, 9, "Open", #3/20/2026#, DBNull.Value)
        Dim board As PlanBoard = NewBoard(ds)
        ' Rows follow the names, not the IDs: A (ID 2) takes the row at 2 * (10 + 2) = 24 and B
        ' the next one at 36.
        Assert.Equal("A", LabelTexts(board, 24))
        Assert.Equal("B", LabelTexts(board, 36))
        Dim a As PlanItem = Item(board, 11)
        ' Item 11 starts 240 hours after 1 March, so 160 + 240 = 400, and its 15 days give 360 px.
        Assert.Equal(New Integer() {400, 24, 360}, New Integer() {a.Left, a.Top, a.Width})
        Assert.Equal("Long", a.Text)
        Dim b As PlanItem = Item(board, 10)
        Assert.Equal(New Integer() {160, 36, 48}, New Integer() {b.Left, b.Top, b.Width})
        ' The full name stays as the bar's text, even though the bar is only 48 px wide.
        Assert.Equal("Too long a name for this bar", b.Text)
    End Sub

    <Fact>
    Public Sub BoardOffsetAndSpacerPlaceRowsAndBars()
        ' 905 - 5 - 300 leaves 600 px for 600 hours.
        Dim board As PlanBoard = NewBoard(NewData(), 905, Sub(b)
                                                              ' Rows now step by 20 + 5 = 25: A at 2 * 25 = 50,
                                                              ' B's bar at 75, and item 11 at 300 + 240 = 540.
                                                              b.XOffSet = 300
                                                              b.Spacer = 5
                                                              b.RowHeight = 20
                                                          End Sub)
        Assert.Equal("A", LabelTexts(board, 50))
        Assert.Equal(New Integer() {300, 75}, New Integer() {Item(board, 10).Left, Item(board, 10).Top})
        Assert.Equal(540, Item(board, 11).Left)
    End Sub

    <Fact>
    Public Sub ItemColoursAreFixedOrReadFromTheirColumns()
        Dim board As PlanBoard = NewBoard(NewData(), setup:=Sub(b)
                                                               ' With no colour columns named, every bar takes
                                                               ' these fixed colours.
                                                               b.ItemsForeColor = Color.Green
                                                               b.ItemsBackColor = Color.Yellow
                                                           End Sub)
        Assert.Equal(New Color() {Color.Green, Color.Yellow}, New Color() {Item(board, 10).ForeColor, Item(board, 10).BackColor})

        Dim ds As DataSet = NewData()
        ' The columns hold Color values, and each row's own colours are expected on its bar.
        ds.Tables(1).Columns.Add("Fore", GetType(Color))
        ds.Tables(1).Columns.Add("Back", GetType(Color))
        ds.Tables(1).Rows(0).ItemArray = New Object() {10, 1, "x", #3/1/2026#, #3/3/2026#, Color.Navy, Color.Pink}
        ds.Tables(1).Rows(1).ItemArray = New Object() {11, 2, "y", #3/11/2026#, #3/26/2026#, Color.Olive, Color.Gray}
        board = NewBoard(ds, setup:=Sub(b)
                                        b.ItemsForeColorFieldName = "Fore"
                                        b.ItemsBackColorFieldName = "Back"
                                    End Sub)
        Assert.Equal(New Color() {Color.Navy, Color.Pink}, New Color() {Item(board, 10).ForeColor, Item(board, 10).BackColor})
        Assert.Equal(New Color() {Color.Olive, Color.Gray}, New Color() {Item(board, 11).ForeColor, Item(board, 11).BackColor})

        ' A PlanItem on its own reads both colour columns in Put.
        Dim p As New PlanItem With {.Parent = New Panel, .ItemsDatatable = "dtPlanItems", .ItemsDatatableID = "dtPlanItemsID", _
            .ItemsLowDate = "LowDate", .ItemsHighDate = "HighDate", .HoursPerPoint = 1, _
            .ItemsForeColorField = "Fore", .ItemsBackColorField = "Back"}
        ' Put looks the item up by its ID in the table named by ItemsDatatable.
        p.Put(ds, 11)
        Assert.Equal(New Color() {Color.Olive, Color.Gray}, New Color() {p.ForeColor, p.BackColor})
    End Sub

    ' Lock markers (< begin, > end), then the drags that move the bar: L left edge, R right edge, M middle.
    Private Shared Function Locks(ByVal p As PlanItem) As String
        ' The marker string comes from the RichTextBox children: one at Left 0 counts as a begin
        ' marker and any other as an end marker.
        Dim s As String = String.Concat(p.Controls.OfType(Of RichTextBox)().Select(Function(m) If(m.Left = 0, "<", ">"))) & ":"
        For Each t As Char In "LRM"
            ' Grab points lie 2 px inside each edge and at the middle, and are taken from the
            ' bar's current width.
            Dim x As Integer = If(t = "L"c, 2, If(t = "R"c, p.Width - 2, p.Width \ 2))
            Dim before As Rectangle = p.Bounds
            Drag(p, x, x - 20)
            ' Each drag is compared with the bounds just before it, so a letter means that drag
            ' changed the bar, even after earlier drags have moved it.
            If p.Bounds <> before Then s &= t
        Next
        Return s
    End Function

    <Theory>
    <InlineData("", False, "<:R", ">:L")>
    <InlineData("Locked", False, "<>:", ":LRM")>
    <InlineData("Locked", True, "<>:", "<>:")>
    Public Sub LocksMarkTheBarAndStopTheirDrags(ByVal statusField As String, ByVal bReadOnly As Boolean, ByVal item10 As String, ByVal item11 As String)
        Dim ds As DataSet = NewData()
        With ds.Tables(1)
            .Columns.Add("Locked", GetType(Boolean))
            .Columns.Add("BeginLocked", GetType(Boolean))
            .Columns.Add("EndLocked", GetType(Boolean))
            ' Item 10 is locked as a whole and at its begin; item 11 only at its end.
            .Rows(0).ItemArray = New Object() {10, 1, "x", #3/1/2026#, #3/11/2026#, True, True, False}
            .Rows(1).ItemArray = New Object() {11, 2, "y", #3/11/2026#, #3/26/2026#, False, False, True}
        End With
        ' Read-only, then the whole-item status column, decide before the begin and end columns.
        Dim board As PlanBoard = NewBoard(ds, setup:=Sub(b)
                                                         ' With no status field the begin and end columns
                                                         ' decide; with "Locked", item 11 is free despite
                                                         ' EndLocked, and read-only locks both bars at both
                                                         ' ends.
                                                         b.ItemsStatusField = statusField
                                                         b.ItemsStartDateStatusField = "BeginLocked"
                                                         b.ItemsEndDateStatusField = "EndLocked"
                                                     End Sub, bReadOnly:=bReadOnly)
        Assert.Equal(item10, Locks(Item(board, 10)))
        Assert.Equal(item11, Locks(Item(board, 11)))
    End Sub

    <Fact>
    Public Sub AnItemsOwnLockColumnsMarkItOnceAPutAndStopItsDrags()
        Dim ds As DataSet = NewData()
        ds.Tables(1).Columns.Add("BeginLocked", GetType(Boolean))
        ds.Tables(1).Rows(0)("BeginLocked") = True
        Dim host As New Panel
        Dim p As New PlanItem With {.Parent = host, .ItemsDatatable = "dtPlanItems", .ItemsDatatableID = "dtPlanItemsID", _
            .ItemsLowDate = "LowDate", .ItemsHighDate = "HighDate", .HoursPerPoint = 1, .ItemsStartDateStatusField = "BeginLocked"}
        host.CreateControl()
        p.Put(ds, 10)
        ' A second Put with the same data must not add a second begin marker, which Locks would
        ' show as "<<".
        p.Put(ds, 10)
        Assert.Equal("<:R", Locks(p))
        ds.Tables(1).Rows(0)("BeginLocked") = False
        ' Clearing the column and putting again must remove the marker and free all three drags.
        p.Put(ds, 10)
        Assert.Equal(":LRM", Locks(p))
    End Sub

    <Fact>
    Public Sub HoverShowsTheDatesBelowAndTheNameAboveANarrowBar()
        Dim board As PlanBoard = NewBoard(NewData())
        Dim a As PlanItem = Item(board, 11)
        Raise(a, "OnMouseHover", EventArgs.Empty)
        ' Item 11 is wide, so its two dates show 5 px below the bar.
        Assert.Equal("11-03-2026|26-03-2026", LabelTexts(board, a.Top + a.Height + 5))
        Dim b As PlanItem = Item(board, 10)
        Raise(b, "OnMouseHover", EventArgs.Empty)
        ' The 48 px bar shows its name 28 px above instead.
        Assert.Equal("Too long a name for this bar", LabelTexts(board, b.Top - 28))
        ' Single also requires exactly one label with item 11's name, and after hovering item 10
        ' it must be hidden.
        Assert.False(board.Controls.OfType(Of Label)().Single(Function(l) l.Text = a.Text).Visible)
    End Sub

    <Fact>
    Public Sub DraggingMovesOrStretchesTheBarAndReleaseWritesItsDates()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Dim ds As DataSet = NewData()
        ' Only the bar is kept; the row is read back to see what release wrote.
        Dim a As PlanItem = Item(NewBoard(ds), 11)
        Dim row As DataRow = ds.Tables(1).Rows(1)
        ' A 20 px drag from the middle is expected to leave the bar at 390, still 360 wide, with
        ' both dates one day earlier in the row.
        Drag(a, 180, 160)
        Assert.Equal(New Integer() {390, 360}, New Integer() {a.Left, a.Width})
        Assert.Equal(New Date() {#3/10/2026#, #3/25/2026#}, New Date() {row("LowDate"), row("HighDate")})
        ' Pulling the left edge 20 px out moves only the begin: left 380, width 370, right edge
        ' still at 750.
        Drag(a, 2, -18)
        Assert.Equal(New Integer() {380, 370}, New Integer() {a.Left, a.Width})
        ' Pulling the right edge 20 px out widens the bar to 380, and the end date moves back to
        ' 26 March while the begin stays at 10 March.
        Drag(a, 368, 388)
        Assert.Equal(New Integer() {380, 380}, New Integer() {a.Left, a.Width})
        Assert.Equal(New Date() {#3/10/2026#, #3/26/2026#}, New Date() {row("LowDate"), row("HighDate")})
    End Sub

    <Fact>
    Public Sub AClickWithoutADragLeavesTheRow()
        Dim ds As DataSet = NewData()
        ' 10:00 is not on a day boundary, so any rewrite of the row on release would show.
        ds.Tables(1).Rows(1)("LowDate") = #3/11/2026 10:00:00 AM#
        Dim a As PlanItem = Item(NewBoard(ds), 11)
        Raise(a, "OnMouseHover", EventArgs.Empty)
        Drag(a, 180, 180)
        Assert.Equal(#3/11/2026 10:00:00 AM#, ds.Tables(1).Rows(1)("LowDate"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheBoardAndDrawPlanningDrawsItAgain()
        Dim ds As DataSet = NewData()
        Dim board As PlanBoard = NewBoard(ds)
        ' Every child goes: row labels, date labels and bars.
        board.Clear()
        Assert.Empty(board.Controls)
        board.DrawPlanning(ds, "dtPlanBoard", "dtPlanItems")
        Assert.Equal(2, board.Controls.OfType(Of PlanItem)().Count())
        Assert.Equal("A", LabelTexts(board, 24))
    End Sub

    <Fact>
    Public Sub RowShowLabelsFromItsFieldOrNameAndItemPutPlacesTheBar()
        Dim host As New Panel
        ' RowsDataTableIndex 2 is the ID of row "A", and Index 3 puts its label at 3 * (10 + 2) =
        ' 36.
        Dim row As New PlanRow With {.Parent = host, .RowsDataTable = "dtPlanBoard", .RowsDataTableID = "PlanBoardID", _
            .RowsDataTableIndex = 2, .RowsFieldName = "Name", .HoursPerPoint = 1, .Index = 3}
        row.Show(NewData())
        Assert.Equal("A", LabelTexts(host, 36))
        ' With no field name, the label shows ObjectName instead, here at 4 * 12 = 48.
        row.RowsFieldName = ""
        row.ObjectName = "Crane"
        row.Index = 4
        row.Show(NewData())
        Assert.Equal("Crane", LabelTexts(host, 48))

        ' Ten hours after the base date at half an hour per pixel.
        Dim p As New PlanItem With {.Parent = host, .HoursPerPoint = 0.5, .BeginDate = #1/1/2000 10:00:00 AM#, .EndDate = #1/2/2000#}
        p.Put()
        ' 10 hours / 0.5 = 20 px past the 160 offset gives 180, and the 14 hours up to midnight
        ' give 28 px.
        Assert.Equal(New Integer() {180, 28}, New Integer() {p.Left, p.Width})
    End Sub
End Class
