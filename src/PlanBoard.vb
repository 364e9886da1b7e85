' Draws a time-scaled planning chart on a Windows Forms panel: a date axis with vertical grid
' lines and date labels, plus one PlanRow child control per record of a rows table. DrawPlanning
' takes the earliest non-null low date and the latest high date from the items table. It calls
' DrawScale to derive hours per grid column, ZeroHour and HoursPerPoint, then creates PlanRows
' that copy those values and the configured table and field names before Show is called. OnPaint
' recomputes the scale from the current width and redraws the axes, grid and labels. The name and
' color properties must be set before DrawPlanning, because each PlanRow copies them when it is
' created.
Option Strict Off
Option Explicit On

Public Class PlanBoard
    Inherits System.Windows.Forms.Panel
    ''' <summary>
    ''' Each value is a span in hours: 8760 = 365 × 24, 744 = 31 × 24, 168 = 7 × 24.
    ''' </summary>
    Private Enum _TimeBasis
        Year = 8760
        HalfYear = 4380
        Quarter = 2184
        Month = 744
        Week = 168
        day = 24
        hour = 1
    End Enum
    Private Const bTrial As Boolean = True
    Private _XScale As String
    Private _ZoomLock As Boolean = False
    Private _Opacity As Integer = 100
    ''' <summary>
    ''' The start and end of the plotted range, which DrawPlanning replaces from the data; the grid,
    ''' the labels and the per-pixel scale are all measured from them.
    ''' </summary>
    Private _LowDate As DateTime = Now
    Private _HighDate As DateTime = Now.AddHours(2003)
    Private _LabelWidth As Single = 100
    ''' <summary>
    ''' Pixel spacing between vertical grid lines, used both by OnPaint's loop and by DrawScale's
    ''' column count.
    ''' </summary>
    Private _GridWidth As Single = 100
    ''' <summary>
    ''' Pixels left of the first vertical grid line, kept for row names; the horizontal axis lines
    ''' start at half of this.
    ''' </summary>
    Private _XOffset As Single = 160
    Private _CurrentItemRow As Integer = 0
    ''' <summary>
    ''' Set by DrawScale and copied into every PlanRow, so that all rows share one time origin and
    ''' one scale.
    ''' </summary>
    Private ZeroHour As Single
    Private HoursPerPoint As Single
    Private _GridColor As System.Drawing.Color = System.Drawing.Color.Blue 'Blue
    Private _BackColor As System.Drawing.Color = System.Drawing.Color.White
    ''' <summary>
    ''' Percentages of the parent's size that FitParent applies.
    ''' </summary>
    Private _HeightPerc As Integer = 100
    Private _WidthPerc As Integer = 100
    Private _RowHeight As Integer = 10
    Private _Spacer As Integer = 2
    Private _Rows As String = "dtPlanBoard"
    Private _RowsID As String = "PlanBoardID"
    Private _RowsName As String = "Name"
    Private _YAxName As String = "Planning Objects"
    Private _RowForeColor As System.Drawing.Color = Color.Red
    Private _Items As String = "dtPlanItems"
    Private _ItemsID As String = "dtPlanItemsID"
    Private _LowDateName As String = "LowDate"
    Private _HighDateName As String = "HighDate"
    Private _ItemName As String = "Name"
    Private _ItemForeColor As System.Drawing.Color = Color.Blue
    Private _ItemBackColor As System.Drawing.Color = Color.White
    Private _ItemForeColorFieldName As String = ""
    Private _ItemBackColorFieldName As String = ""
    Private _ItemStartDateStatusFieldName As String = ""
    Private _ItemEndDateStatusFieldName As String = ""
    Private _ItemStatusFieldName As String = ""
    ''' <summary>
    ''' Set by DrawScale from the range length; OnPaint uses them to choose between date-only,
    ''' time-only and full date-time labels.
    ''' </summary>
    Private bDate As Boolean = False
    Private bTime As Boolean = False
    ''' <summary>
    ''' The axis name, title and date labels and the title font, made once and reused by every
    ''' paint, so repaints add no controls.
    ''' </summary>
    Private lblAxisName As New System.Windows.Forms.Label
    Private lblTitle As New System.Windows.Forms.Label
    Private _DateLabels As New List(Of System.Windows.Forms.Label)
    Private _TitleFont As New Font("Cooper BlkIt Bt", 25, FontStyle.Bold)
    Public Sub New()
        With Me
            .Top = 0
            .Left = 0
            .Height = 500
            .Width = 750
            .BackColor = _BackColor
            .Visible = True
        End With
    End Sub
    Public Property ScaleWidth() As Integer
        Get
            Return _WidthPerc
        End Get
        Set(ByVal Value As Integer)
            _WidthPerc = Value
        End Set
    End Property
    Public Property ScaleHeight() As Integer
        Get
            Return _HeightPerc
        End Get
        Set(ByVal Value As Integer)
            _HeightPerc = Value
        End Set
    End Property
    Public Property ZoomLock() As Boolean
        Get
            Return _ZoomLock
        End Get
        Set(ByVal Value As Boolean)
            _ZoomLock = Value
        End Set
    End Property
    Public Property RowHeight() As Integer
        Get
            Return _RowHeight
        End Get
        Set(ByVal Value As Integer)
            _RowHeight = Value
        End Set
    End Property
    Public Property Spacer() As Integer
        Get
            Return _Spacer
        End Get
        Set(ByVal Value As Integer)
            _Spacer = Value
        End Set
    End Property
    ''' <summary>
    ''' The field is Single, so under Option Strict Off the getter rounds it to Integer and the
    ''' setter widens it.
    ''' </summary>
    Public Property XOffSet() As Integer
        Get
            Return _XOffset
        End Get
        Set(ByVal Value As Integer)
            _XOffset = Value
        End Set
    End Property
    Public Property RowsAxisName() As String
        Get
            Return _YAxName
        End Get
        Set(ByVal Value As String)
            _YAxName = Value
        End Set
    End Property
    Public Property RowsDataTable() As String
        Get
            Return _Rows
        End Get
        Set(ByVal Value As String)
            _Rows = Value
        End Set
    End Property
    Public Property RowsDataTableID() As String
        Get
            Return _RowsID
        End Get
        Set(ByVal Value As String)
            _RowsID = Value
        End Set
    End Property
    Public Property RowsFieldName() As String
        Get
            Return _RowsName
        End Get
        Set(ByVal Value As String)
            _RowsName = Value
        End Set
    End Property
    Public Property ItemsDatatable() As String
        Get
            Return _Items
        End Get
        Set(ByVal Value As String)
            _Items = Value
        End Set
    End Property
    Public Property ItemsDatatableID() As String
        Get
            Return _ItemsID
        End Get
        Set(ByVal Value As String)
            _ItemsID = Value
        End Set
    End Property
    Public Property ItemsFieldName() As String
        Get
            Return _ItemName
        End Get
        Set(ByVal Value As String)
            _ItemName = Value
        End Set
    End Property
    Public Property ItemsLowDate() As String
        Get
            Return _LowDateName
        End Get
        Set(ByVal Value As String)
            _LowDateName = Value
        End Set
    End Property
    Public Property ItemsHighDate() As String
        Get
            Return _HighDateName
        End Get
        Set(ByVal Value As String)
            _HighDateName = Value
        End Set
    End Property
    Public Property ItemsForeColor() As System.Drawing.Color
        Get
            Return _ItemForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _ItemForeColor = Value
        End Set
    End Property
    Public Property ItemsBackColor() As System.Drawing.Color
        Get
            Return _ItemBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _ItemBackColor = Value
        End Set
    End Property
    Public Property ItemsStartDateStatusField() As String
        Get
            Return _ItemStartDateStatusFieldName
        End Get
        Set(ByVal Value As String)
            _ItemStartDateStatusFieldName = Value
        End Set
    End Property
    Public Property ItemsEndDateStatusField() As String
        Get
            Return _ItemEndDateStatusFieldName
        End Get
        Set(ByVal Value As String)
            _ItemEndDateStatusFieldName = Value
        End Set
    End Property
    Public Property ItemsStatusField() As String
        Get
            Return _ItemStatusFieldName
        End Get
        Set(ByVal Value As String)
            _ItemStatusFieldName = Value
        End Set
    End Property
    Public Property ItemsForeColorFieldName() As String
        Get
            Return _ItemForeColorFieldName
        End Get
        Set(ByVal Value As String)
            _ItemForeColorFieldName = Value
        End Set
    End Property
    Public Property ItemsBackColorFieldName() As String
        Get
            Return _ItemBackColorFieldName
        End Get
        Set(ByVal Value As String)
            _ItemBackColorFieldName = Value
        End Set
    End Property
    ''' <summary>
    ''' Removes every child control, including PlanRows and the reused labels; OnPaint adds the
    ''' labels back on its next run because it calls Controls.Add each time.
    ''' </summary>
    Public Sub Clear()
        _CurrentItemRow = 0
        Me.Controls.Clear()
    End Sub
    Public Sub NewRow()
        ' Advances the row counter that AddRow uses to place its row vertically.
        _CurrentItemRow = _CurrentItemRow + 1
    End Sub
    Private Sub AddRow(ByRef _PlanRow As PlanRow)
        _PlanRow.Parent = Me
        ' The row's top edge is the row index times one row plus its gap, e.g. row 3 with height
        ' 10 and spacer 2 gives 36.
        Dim RowTop As Integer = _CurrentItemRow * (_RowHeight + _Spacer)
        If DateDiff(DateInterval.Year, _LowDate, _HighDate) > 0 Then
        ElseIf DateDiff(DateInterval.DayOfYear, _LowDate, _HighDate) > 0 Then
        ElseIf DateDiff(DateInterval.DayOfYear, _LowDate, _HighDate) > 0 Then
        Else
        End If
        Dim ColsWidth As Integer = Me.Width / DateDiff(DateInterval.DayOfYear, _LowDate, _HighDate)
    End Sub
    Private Sub AddRow(ByRef _PlanRow As PlanRow, ByVal Index As Integer, Optional ByVal Overwrite As Boolean = False)
        _PlanRow.Parent = Me
        Dim RowTop As Integer = Index * (_RowHeight + _Spacer)
        Dim ColsWidth As Integer = Me.Width / DateDiff(DateInterval.DayOfYear, _LowDate, _HighDate)
    End Sub
    Private Sub AddRow(ByRef dsDataset As DataSet, ByVal strRowTable As String, ByVal strRowTableIndex As String, _
    ByVal iID As Integer, ByVal strPlanTable As String, ByVal strPlanTableIndex As String, ByVal iIndex As Integer, _
    Optional ByVal Overwrite As Boolean = False)
        Dim PlanRow As New PlanRow
        PlanRow.Parent = Me
        Dim tblRow As DataTable = dsDataset.Tables(strRowTable)
        ' Builds a filter of the form "ID = 5" to select the row records with that key.
        Dim strFilter As String = strRowTableIndex & " = " & iID
        For Each drRow As DataRow In tblRow.Select(strFilter)
        Next
    End Sub
    Private Sub DrawPlanning()
    End Sub
    Public Sub DrawPlanning(ByRef Ds As DataSet, ByVal strdtRows As String, ByVal strdtItems As String, _
    Optional ByVal bReadOnly As Boolean = False)
        'Sort Datatable to make sure lowdate is not empty or null (dbnull)
        Dim i As Integer = 0
        ' DataTable.Select sorts nulls first when ascending, so this loop skips items that have no
        ' low date until it reaches the earliest real one.
        Dim iItems As Integer = Ds.Tables(strdtItems).Rows.Count
        Do While i < iItems AndAlso Ds.Tables(strdtItems).Select("", _LowDateName & " ASC")(i)(_LowDateName) Is DBNull.Value
            i = i + 1
        Loop
        ' Stops without drawing when the items table is empty or no item has a low date.
        If i >= iItems OrElse Ds.Tables(strdtItems).Select("", _LowDateName & " ASC")(i)(_LowDateName) Is DBNull.Value Then Exit Sub
        _LowDate = Ds.Tables(strdtItems).Select("", _LowDateName & " ASC")(i)(_LowDateName)
        ' Nulls sort last when descending, so the range ends one hour from now only when no item
        ' has a high date.
        If Ds.Tables(strdtItems).Select("", _HighDateName & " DESC")(0)(_HighDateName) Is DBNull.Value Then
            _HighDate = Now.AddHours(1)
        Else
            _HighDate = Ds.Tables(strdtItems).Select("", _HighDateName & " DESC")(0)(_HighDateName)
        End If
        ' Called for its side effects: ZeroHour and HoursPerPoint must be set before the PlanRows
        ' below copy them.
        Dim HorizontalScale As Single = DrawScale()
        ' Row indexes count up from 2, one per record in name order.
        _CurrentItemRow = 2
        ' Rows are sorted by their name field, so they appear alphabetically.
        For Each drRow As DataRow In Ds.Tables(strdtRows).Select("", _RowsName & " ASC")
            Dim PlanRow As New PlanRow
            With PlanRow
                .Parent = Me
                .DataSource = Ds
                .DataTable = Ds.Tables(strdtItems)
                .RowsDataTable = strdtRows
                .RowsDataTableID = _RowsID
                .RowsDataTableIndex = drRow(_RowsID)
                .RowHeight = _RowHeight
                .Spacer = _Spacer
                .ItemsDatatable = strdtItems
                .ItemsDatatableID = _ItemsID
                .ItemsHighDate = _HighDateName
                .ItemsLowDate = _LowDateName
                .ItemsFieldName = _ItemName

                ' Appending "" turns Nothing into an empty string, so a null or empty field name
                ' both fall back to the single fixed color; a named field lets PlanRow take its
                ' colors from each record.
                If _ItemForeColorFieldName & "" <> "" Then
                    .ItemsForeColorFieldName = _ItemForeColorFieldName
                Else
                    .ItemsForeColor = _ItemForeColor
                End If
                If _ItemBackColorFieldName & "" <> "" Then
                    .ItemsBackColorFieldName = _ItemBackColorFieldName
                Else
                    .ItemsBackColor = _ItemBackColor
                End If

                ' The status fields are passed only when configured, so otherwise PlanRow keeps
                ' its own values.
                If _ItemStartDateStatusFieldName & "" <> "" Then
                    .ItemsStartDateStatusField = _ItemStartDateStatusFieldName
                End If
                If _ItemEndDateStatusFieldName & "" <> "" Then
                    .ItemsEndDateStatusField = _ItemEndDateStatusFieldName
                End If
                If _ItemStatusFieldName & "" <> "" Then
                    .ItemsStatusField = _ItemStatusFieldName
                End If

                .Index = _CurrentItemRow
                .XOffSet = _XOffset
                .ZeroHour = ZeroHour
                .HoursPerPoint = HoursPerPoint
                ' Appending "" turns a null name into an empty string.
                .ObjectName = drRow(_RowsName) & ""
            End With
            ' Each row gets the whole dataset and the read-only flag, and draws its own items.
            PlanRow.Show(Ds, bReadOnly)
            _CurrentItemRow = _CurrentItemRow + 1
        Next
    End Sub
    Public Sub FitParent(ByVal _Panel As System.Windows.Forms.Panel)
        With Me
            ' The margin is one hundredth of the parent's height on both top and left; for
            ' example, a 600-high, 800-wide parent at 100% gives Top = Left = 6, Height 588 and
            ' Width 788.
            .Top = _Panel.Height / 100
            .Left = _Panel.Height / 100
            .Height = _Panel.Height * _HeightPerc / 100 - _Panel.Height / 50
            .Width = _Panel.Width * _WidthPerc / 100 - _Panel.Height / 50
            .TabIndex = 1
            .Visible = True
        End With
    End Sub
    Public Sub FitParent(ByVal _Form As System.Windows.Forms.Form)
        With Me
            .Top = _Form.Height / 100
            .Left = _Form.Height / 100
            .Height = _Form.Height * _HeightPerc / 100 - _Form.Height / 50
            .Width = _Form.Width * _WidthPerc / 100 - _Form.Height / 50
            .TabIndex = 1
            .Visible = True
        End With
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Recomputed on every paint, so after a resize the same date range is spread over a
        ' different number of columns.
        Dim HorizontalScale As Single = DrawScale()
        Dim bFirst As Boolean = False
        Dim i As Single
        Dim Grid As Single
        Dim BottomAxisY As Single

        Dim g As System.Drawing.Graphics = e.Graphics

        'Add axis name label
        With lblAxisName
            .Left = _Spacer
            .Top = _RowHeight
            .Text = _YAxName
            .ForeColor = Color.Red
        End With
        Me.Controls.Add(lblAxisName)
        Grid = Me.Width - _Spacer
        ' The bottom axis sits two row slots above the bottom edge, e.g. 500 - 2 × (10 + 2) = 476
        ' with the defaults.
        BottomAxisY = Me.Height - 2 * (_RowHeight + _Spacer)
        Dim myPen As New System.Drawing.Pen(_GridColor)
        With myPen
            .Width = 2
            .StartCap = Drawing2D.LineCap.Round
            .EndCap = Drawing2D.LineCap.Round
        End With
        ' Bottom axis, running from half the label offset to just inside the right edge.
        g.DrawLine(myPen, _XOffset / 2, _
        BottomAxisY, Grid, BottomAxisY)
        ' Top axis, placed just below the axis-name row at RowHeight + 2 × Spacer, which is 14 by
        ' default.
        g.DrawLine(myPen, _XOffset / 2, _
        _RowHeight + 2 * _Spacer, Grid, _RowHeight + 2 * _Spacer)
        i = _XOffset
        Dim GridDate As DateTime = _LowDate
        'Draw Vertical Lines
        Grid = Me.Width - 10
        ' The first vertical line is drawn 2 pixels wide at XOffset; the loop's first thin line
        ' then lands at the same x.
        g.DrawLine(myPen, i, _
        _RowHeight + _Spacer, i, Me.Height - _RowHeight - _Spacer)
        myPen.Width = 1
        Dim iLabel As Integer = 0
        ' Draws one line and label per grid step until 10 pixels from the right edge; with a width
        ' of 750, an offset of 160 and a grid of 100, lines fall at 160, 260 … 660, six in all.
        Do While i < Grid
            g.DrawLine(myPen, i, _
            _RowHeight + _Spacer, i, Me.Height - _RowHeight - _Spacer)
            ' Labels are reused by position and only created when this paint needs more than
            ' exist.
            If iLabel = _DateLabels.Count Then _DateLabels.Add(New System.Windows.Forms.Label)
            Dim lblDate As System.Windows.Forms.Label = _DateLabels(iLabel)
            iLabel = iLabel + 1
            With lblDate
                .AutoSize = True
                ' The first label always carries the date; later labels depend on the range length
                ' set in DrawScale.
                If Not bFirst Then
                    If bDate Then
                        .Text = Format(GridDate, "dd-MM-yyyy")
                    Else
                        .Text = Format(GridDate, "dd-MM-yyyy HH:mm")
                    End If
                    bFirst = True
                Else
                    If bDate Then
                        .Text = Format(GridDate, "dd-MM-yyyy")
                    ElseIf bTime Then
                        ' In time mode (range of 24 hours or less), a label repeats the date only
                        ' when its hours since midnight are below one grid step; with a 4-hour
                        ' step, 02:00 shows the date and 06:00 shows only the time.
                        If DateDiff(DateInterval.Minute, GridDate.Date, GridDate) / 60 < HorizontalScale Then
                            .Text = Format(GridDate, "dd-MM-yyyy HH:mm")
                        Else
                            .Text = Format(GridDate, "HH:mm")
                        End If
                    Else
                        ' Ranges longer than a day and up to a week fall here and show the date
                        ' with the time.
                        .Text = Format(GridDate, "dd-MM-yyyy HH:mm")
                    End If
                End If
                .Top = BottomAxisY + _Spacer
                ' Centres the label on its grid line using its auto-sized width.
                .Left = i - .Width / 2
                .Visible = True
            End With
            Me.Controls.Add(lblDate)
            ' Each grid step advances the label date by the scale; AddHours accepts fractional
            ' hours.
            GridDate = GridDate.AddHours(HorizontalScale)
            i = i + _GridWidth
        Loop
        myPen.Dispose()
        ' Date labels left over from a wider board are removed.
        Do While _DateLabels.Count > iLabel
            _DateLabels(iLabel).Dispose()
            _DateLabels.RemoveAt(iLabel)
        Loop
        'Add title label
        With lblTitle
            .AutoSize = True
            .Text = "Belralio B.V."
            .Top = 0
            .Left = Me.Width / 3
            .Height = 40
            .Width = 120
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .ForeColor = Color.Blue
            .Font = _TitleFont
        End With
        Me.Controls.Add(lblTitle)
    End Sub
    ''' <summary>
    ''' Returns the hours between grid lines and sets the per-pixel scale over the board's own
    ''' width, which the grid is drawn over.
    ''' </summary>
    Private Function DrawScale() As Single
        ' Number of grid columns that fit beside the label area. With a board 750 wide, offset
        ' 160 and grid width 100: (750 - 10 - 160) / 100 = 5.8.
        Dim GridColumns As Single = (Me.Width - 10 - _XOffset) / _GridWidth
        ' Hours per grid column; for example, a 580-hour range over 5.8 columns gives 100 hours
        ' per step. DateDiff counts hour boundaries crossed, so any part-hours are dropped.
        Dim HorizontalScale As Single = DateDiff(DateInterval.Hour, _LowDate, _HighDate) / GridColumns
        ' Hours from a fixed reference date to the range start, which gives every PlanRow the same
        ' origin.
        ZeroHour = DateDiff(DateInterval.Hour, CType("1-1-2000", Date), _LowDate)
        ' Hours per pixel across the width right of the offset; 580 hours over 750 - 2 - 160 = 588
        ' pixels is about 0.99.
        HoursPerPoint = DateDiff(DateInterval.Hour, _LowDate, _HighDate) / (Me.Width - _Spacer - _XOffset)
        ' A range of up to 24 hours switches labels to time-oriented formatting.
        If DateDiff(DateInterval.Hour, _LowDate, _HighDate) <= 24 Then
            bTime = True
        Else
            bTime = False
        End If
        ' A range over 168 hours (a week) shows dates only; between 24 and 168 hours neither flag
        ' is set.
        If DateDiff(DateInterval.Hour, _LowDate, _HighDate) > 168 Then
            bDate = True
        Else
            bDate = False
        End If
        Return HorizontalScale
    End Function
End Class
