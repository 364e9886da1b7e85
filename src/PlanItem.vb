' Draws one plan entry as a text box bar on a time axis inside its parent, and lets the user drag
' its edges or its body to change the dates. Properties either name a DataSet table and its
' columns or give dates and locks directly. One of the Put overloads copies these into the PI_
' working fields, and DrawItem turns the dates into a left position and width using XOffSet,
' ZeroHour and HoursPerPoint. The mouse handlers share the drag flags and MouseStart: MouseDown
' picks the drag mode, MouseMove shifts the bar and rewrites the date labels, and MouseUp parses
' those labels back into the row and date fields. Put needs the item to already have a parent and
' HoursPerPoint to be nonzero, because DrawItem adds the item to the parent's controls and divides
' by that value.
Option Explicit On

Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Public Class PlanItem
   Inherits System.Windows.Forms.TextBox
   Private _Parent As Panel
   Private _BeginDate As Date = Now
   Private _EndDate As Date = Now.AddHours(1)
   Private _ItemColor As Color = Color.Red
   Private _BackColor As Color = Color.Azure
   ''' <summary>
   ''' Pixel column where the time axis starts. The XOffSet property exposes it as an Integer,
   ''' rounded by CInt.
   ''' </summary>
   Private _XOffSet As Single = 160.0
   ''' <summary>
   ''' Hour count, counted from 1-1-2000, that falls on the XOffSet column.
   ''' </summary>
   Private _ZeroHour As Single
   ''' <summary>
   ''' Hours covered by one pixel. Larger values give shorter bars for the same date range.
   ''' </summary>
   Private _HoursPerPoint As Single
   Private _ItemIndexValue As Integer = 0
   Private _BeginDateLockStat As Boolean = False
   Private _EndDateLockStat As Boolean = False
   Private _ItemLocked As Boolean = False

   Private _DataSet As DataSet
   Private _Items As String = ""
   Private _ItemsID As String = ""
   Private _LowDateName As String = ""
   Private _HighDateName As String = ""
   Private _ItemName As String = ""
   Private _NameBeginLockStat As String = ""
   Private _NameEndLockStat As String = ""
   Private _NameLockStat As String = ""
   Private _NameBackColor As String = ""
   Private _NameForeColor As String = ""
   Private _NameLabel As String = ""

   ''' <summary>
   ''' Width in pixels of the grab zone at each end of the bar. MouseDown recomputes it from the
   ''' current bar width before each drag.
   ''' </summary>
   Private _MouseDev As Integer = 25

   ''' <summary>
   ''' Row chosen by Put(DS, Index). MouseUp writes dragged dates into it and saves nothing while it
   ''' is Nothing.
   ''' </summary>
   Private PlanItemRow As DataRow
   Private StartPoint As Single
   Private EndPoint As Single
   Private lblDatIn As New System.Windows.Forms.Label
   Private lblDatOut As New System.Windows.Forms.Label
   Private lblName As New System.Windows.Forms.Label
   ''' <summary>
   ''' Working values that are actually drawn and checked while dragging. Put fills them from row
   ''' columns when those names are set, otherwise from the matching properties.
   ''' </summary>
   Private PI_BeginDate As Date
   Private PI_EndDate As Date
   Private PI_BeginDateLockStat As Boolean
   Private PI_EndDateLockStat As Boolean

   Public Property DataSource() As DataSet
      Get
         DataSource = _DataSet
      End Get
      Set(ByVal Value As DataSet)
         _DataSet = Value
      End Set
   End Property

   Public Property ItemsDatatable() As String
      Get
         ItemsDatatable = _Items
      End Get
      Set(ByVal Value As String)
         _Items = Value
      End Set
   End Property

   Public Property ItemsDatatableID() As String
      Get
         ItemsDatatableID = _ItemsID
      End Get
      Set(ByVal Value As String)
         _ItemsID = Value
      End Set
   End Property

   Public Property ItemsName() As String
      Get
         ItemsName = _ItemName
      End Get
      Set(ByVal Value As String)
         _ItemName = Value
      End Set
   End Property


   Public Property ItemsLowDate() As String
      Get
         ItemsLowDate = _LowDateName
      End Get
      Set(ByVal Value As String)
         _LowDateName = Value
      End Set
   End Property

   Public Property ItemsHighDate() As String
      Get
         ItemsHighDate = _HighDateName
      End Get
      Set(ByVal Value As String)
         _HighDateName = Value
      End Set
   End Property

   Public Property ItemsIndex() As Integer
      Get
         ItemsIndex = _ItemIndexValue
      End Get
      Set(ByVal Value As Integer)
         _ItemIndexValue = Value
      End Set
   End Property

   Public Property ItemsStartDateStatusField() As String
      Get
         ItemsStartDateStatusField = _NameBeginLockStat
      End Get
      Set(ByVal Value As String)
         _NameBeginLockStat = Value
      End Set
   End Property

   Public Property ItemsEndDateStatusField() As String
      Get
         ItemsEndDateStatusField = _NameEndLockStat
      End Get
      Set(ByVal Value As String)
         _NameEndLockStat = Value
      End Set
   End Property

   Public Property ItemsStatusField() As String
      Get
         ItemsStatusField = _NameLockStat
      End Get
      Set(ByVal Value As String)
         _NameLockStat = Value
      End Set
   End Property

   Public Property ItemsForeColorField() As String
      Get
         ItemsForeColorField = _NameForeColor
      End Get
      Set(ByVal Value As String)
         _NameForeColor = Value
      End Set
   End Property

   Public Property ItemsBackColorField() As String
      Get
         ItemsBackColorField = _NameBackColor
      End Get
      Set(ByVal Value As String)
         _NameBackColor = Value
      End Set
   End Property


   Public Property XOffSet() As Integer
      Get
         XOffSet = CInt(_XOffSet)
      End Get
      Set(ByVal Value As Integer)
         _XOffSet = Value
      End Set
   End Property

   Public Property ZeroHour() As Single
      Get
         ZeroHour = _ZeroHour
      End Get
      Set(ByVal Value As Single)
         _ZeroHour = Value
      End Set
   End Property

   Public Property HoursPerPoint() As Single
      Get
         HoursPerPoint = _HoursPerPoint
      End Get
      Set(ByVal Value As Single)
         _HoursPerPoint = Value
      End Set
   End Property


   Public Property LockBeginDate() As Boolean
      Get
         LockBeginDate = _BeginDateLockStat
      End Get
      Set(ByVal Value As Boolean)
         _BeginDateLockStat = Value
      End Set
   End Property

   Public Property LockEndDate() As Boolean
      Get
         LockEndDate = _EndDateLockStat
      End Get
      Set(ByVal Value As Boolean)
         _EndDateLockStat = Value
      End Set
   End Property

   Public Property ItemLocked() As Boolean
      Get
         ItemLocked = _ItemLocked
      End Get
      Set(ByVal Value As Boolean)
         _ItemLocked = Value
      End Set
   End Property


   Public Property BeginDate() As Date
      Get
         BeginDate = _BeginDate
      End Get
      Set(ByVal Value As Date)
         _BeginDate = Value
      End Set
   End Property

   Public Property EndDate() As Date
      Get
         EndDate = _EndDate
      End Get
      Set(ByVal Value As Date)
         _EndDate = Value
      End Set
   End Property

   Public Property BackColorA() As Color
      Get
         BackColorA = _BackColor
      End Get
      Set(ByVal Value As Color)
         _BackColor = Value
         ' Sets the inherited back color as well, so the change shows at once. DrawItem's marker
         ' color rule reads Me.BackColor.
         MyBase.BackColor = Value
         Invalidate()
      End Set
   End Property

   Sub New()
      MyBase.New()

      With Me
         .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
         .Text = "Plan Item"
         .Refresh()
      End With
   End Sub

   ''' <summary>
   ''' Uses only the property values and does no row lookup.
   ''' </summary>
   Public Overloads Sub Put()
      PI_BeginDate = _BeginDate
      PI_EndDate = _EndDate
      PI_BeginDateLockStat = _BeginDateLockStat
      PI_EndDateLockStat = _EndDateLockStat

      ' Locking the whole item locks both ends for drawing and dragging; the lock properties
      ' themselves are unchanged.
      If _ItemLocked Then
         PI_BeginDateLockStat = True
         PI_EndDateLockStat = True
      End If

      ' These branches read PlanItemRow, so a label or color field name needs a row chosen by an
      ' earlier Put(DS, Index).
      If _NameLabel & "" <> "" Then
         Me.Text = CType(PlanItemRow(_NameLabel), String)
      End If

      If _NameBackColor & "" <> "" Then
         Me.BackColor = CType(PlanItemRow(_NameBackColor), Color)
      End If
      If _NameForeColor & "" <> "" Then
         Me.ForeColor = CType(PlanItemRow(_NameForeColor), Color)
      End If

      DrawItem()
   End Sub
   Private Sub temp()
      StartPoint = _XOffSet + (DateDiff(DateInterval.Hour, CType("1-1-2000", Date), PI_BeginDate) - _ZeroHour) / _HoursPerPoint
      EndPoint = _XOffSet + (DateDiff(DateInterval.Hour, CType("1-1-2000", Date), PI_EndDate) - _ZeroHour) / _HoursPerPoint
      With Me
         .Left = CInt(StartPoint)
         .Width = CInt(EndPoint - StartPoint)
         .Parent.Controls.Add(Me)
         .SendToBack()
      End With

      If PI_BeginDateLockStat Then
         Dim rtb1 As New RichTextBox
         With rtb1
            .Width = 5
            .Height = Me.Height + 10
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .ReadOnly = True
            If (Me.BackColor.R > 200 And Me.BackColor.G < 100 And Me.BackColor.B < 100) = True Then
               .BackColor = Color.White
            Else
               .BackColor = Color.Red

            End If
            .Top = 0
            .Left = 0
            .Visible = True
            .BringToFront()
         End With
         Me.Controls.Add(rtb1)
      End If

      If PI_EndDateLockStat Then
         Dim rtb2 As New RichTextBox
         With rtb2
            If Me.BorderStyle.Equals(System.Windows.Forms.BorderStyle.FixedSingle) Then
               .Width = 10
            Else
               .Width = 5
            End If
            .Height = Me.Height + 10
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            If (Me.BackColor.R > 200 And Me.BackColor.G < 100 And Me.BackColor.B < 100) = True Then
               .BackColor = Color.White
            Else
               .BackColor = Color.Red

            End If

            .Top = 0
            .Left = Me.Width - .Width
            .Visible = True
            .BringToFront()
         End With
         Me.Controls.Add(rtb2)
      End If

      'create a graphics object
      Dim grfx As System.Drawing.Graphics = Me.CreateGraphics
      Dim redPen As New System.Drawing.Pen(System.Drawing.Color.Red)
      redPen.Alignment = System.Drawing.Drawing2D.PenAlignment.Center
      redPen.Width = 5

      'optional: clear anything that was there
      grfx.Clear(Color.White)

      'draw the new line
      grfx.DrawLine(redPen, 0, 0, Me.Width, Me.Height)

      'dispose of the graphics object
      grfx.Dispose()
   End Sub

   ''' <summary>
   ''' Fills the working values from one DataSet row, falling back to the properties for any column
   ''' name left empty, then draws.
   ''' </summary>
   Public Overloads Sub Put(ByRef DS As System.Data.DataSet, ByVal Index As Integer)

      ' With DS Nothing, the row from an earlier call is reused.
      If Not DS Is Nothing Then
         Dim Selection As String
         ' With ItemsDatatableID "ID" and Index 7 the filter is "ID = 7". The first matching row
         ' is taken, and no match at all raises an index error.
         Selection = _ItemsID & " = " & Index
         PlanItemRow = DS.Tables(_Items).Select(Selection)(0)
      End If

      If _LowDateName & "" <> "" Then
         PI_BeginDate = CType(PlanItemRow(_LowDateName), Date)
      Else
         PI_BeginDate = _BeginDate
      End If

      If _HighDateName & "" <> "" Then
         PI_EndDate = CType(PlanItemRow(_HighDateName), Date)
      Else
         PI_EndDate = _EndDate
      End If

      If _NameBeginLockStat & "" <> "" Then
         PI_BeginDateLockStat = CType(PlanItemRow(_NameBeginLockStat), Boolean)
      Else
         PI_BeginDateLockStat = _BeginDateLockStat
      End If

      If _NameEndLockStat & "" <> "" Then
         PI_EndDateLockStat = CType(PlanItemRow(_NameEndLockStat), Boolean)
      Else
         PI_EndDateLockStat = _EndDateLockStat
      End If

      ' A row value of True locks both ends, while False leaves the end locks read above as they
      ' are. When a lock field is named, ItemLocked is not applied here, but MouseDown still
      ' checks it.
      If _NameLockStat & "" <> "" Then
         If PlanItemRow(_NameLockStat) = True Then
            PI_BeginDateLockStat = True
            PI_EndDateLockStat = True
         End If
      Else
         If _ItemLocked Then
            PI_BeginDateLockStat = True
            PI_EndDateLockStat = True
         End If
      End If

      If _NameLabel & "" <> "" Then
         Me.Text = CType(PlanItemRow(_NameLabel), String)
      End If

      If _NameBackColor & "" <> "" Then
         Me.BackColor = CType(PlanItemRow(_NameBackColor), Color)
      End If
      If _NameForeColor & "" <> "" Then
         Me.ForeColor = CType(PlanItemRow(_NameForeColor), Color)
      End If

      DrawItem()
   End Sub

   Private Sub DrawItem()
      ' With XOffSet 160, ZeroHour 1000 and HoursPerPoint 2, a begin date 1040 hours after
      ' 1-1-2000 gives 160 + 40 / 2 = 180. An end date at 1088 hours gives 204, so the bar is 24
      ' pixels wide.
      StartPoint = _XOffSet + (DateDiff(DateInterval.Hour, CType("1-1-2000", Date), PI_BeginDate) - _ZeroHour) / _HoursPerPoint
      EndPoint = _XOffSet + (DateDiff(DateInterval.Hour, CType("1-1-2000", Date), PI_EndDate) - _ZeroHour) / _HoursPerPoint
      With Me
         .Left = CInt(StartPoint)
         .Width = CInt(EndPoint - StartPoint)
         ' Requires Parent to be set. SendToBack keeps the date and name labels drawn above the
         ' bar.
         .Parent.Controls.Add(Me)
         .SendToBack()
      End With

      ' Lock markers from an earlier Put are removed before the current locks are drawn.
      For Each rtb As RichTextBox In Me.Controls.OfType(Of RichTextBox)().ToArray()
         rtb.Dispose()
      Next
      ' The begin marker is a 5 pixel strip at the left edge, 10 pixels taller than the bar. It is
      ' white on a strongly red back color and red otherwise, so it stays visible.
      If PI_BeginDateLockStat Then
         Dim rtb1 As New RichTextBox
         With rtb1
            .Width = 5
            .Height = Me.Height + 10
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .ReadOnly = True
            If (Me.BackColor.R > 200 And Me.BackColor.G < 100 And Me.BackColor.B < 100) = True Then
               .BackColor = Color.White
            Else
               .BackColor = Color.Red

            End If
            .Top = 0
            .Left = 0
            .Visible = True
            .BringToFront()
         End With
         Me.Controls.Add(rtb1)
      End If

      If PI_EndDateLockStat Then
         Dim rtb2 As New RichTextBox
         With rtb2
            ' The end marker is wider when the bar has a FixedSingle border, and its Left is set
            ' from its own width so it sits flush with the right edge.
            If Me.BorderStyle.Equals(System.Windows.Forms.BorderStyle.FixedSingle) Then
               .Width = 10
            Else
               .Width = 5
            End If
            .Height = Me.Height + 10
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            If (Me.BackColor.R > 200 And Me.BackColor.G < 100 And Me.BackColor.B < 100) = True Then
               .BackColor = Color.White
            Else
               .BackColor = Color.Red

            End If

            .Top = 0
            .Left = Me.Width - .Width
            .Visible = True
            .BringToFront()
         End With
         Me.Controls.Add(rtb2)
      End If
   End Sub

   ''' <summary>
   ''' Background erase messages are not passed to the base class, so the default erase is skipped.
   ''' All other messages go through normally.
   ''' </summary>
   Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
      Const WM_ERASEBKGND As Integer = &H14 ' 20

      If m.Msg = WM_ERASEBKGND Then
         Dim g As Graphics = Graphics.FromHdc(m.WParam)
         g.Dispose()
      Else
         MyBase.WndProc(m)
      End If
   End Sub

   ''' <summary>
   ''' Shows the begin date below the left edge and the end date below the right edge. The name is
   ''' shown above the bar only when the text does not fit inside it.
   ''' </summary>
   Private Sub PlanItem_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseHover
      'create 1st datumline mover

      Dim dist As Single

      Me.Parent.Controls.Add(lblDatIn)
      With lblDatIn
         .AutoSize = True
         .Top = Me.Top + Me.Height + 5
         .Height = Me.Height
         ' This is the inverse of DrawItem, plus one pixel. With Left 180, XOffSet 160, ZeroHour
         ' 1000 and HoursPerPoint 2, the label shows the date 1000 + 21 * 2 = 1042 hours after
         ' 1-1-2000. The format drops the time of day.
         .Text = Format(CType("1-1-2000", Date).AddHours(_ZeroHour + ((Me.Left - _XOffSet) + 1) * _HoursPerPoint), "dd-MM-yyyy")
         .BackColor = Color.Beige
         .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
         .Left = CInt(Me.Left - (.Width / 2))
         ' Keeps the begin label from sliding left of the axis start when it is centred on a bar
         ' near XOffSet.
         If .Left < _XOffSet Then
            .Left = CInt(_XOffSet + 1)
         End If
         .BringToFront()
         .Visible = True
      End With

      'create 2nt datumline mover
      Me.Parent.Controls.Add(lblDatOut)
      With lblDatOut
         .AutoSize = True
         .Top = Me.Top + Me.Height + 5
         .Height = Me.Height
         .Text = Format(CType("1-1-2000", Date).AddHours(_ZeroHour + ((Me.Left + Me.Width - _XOffSet) + 1) * _HoursPerPoint), "dd-MM-yyyy")
         .BackColor = Color.Beige
         .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
         .Left = CInt((Me.Left + Me.Width) - (.Width / 2))
         ' Keeps the end label inside the parent's width.
         If .Left + .Width > Me.Parent.Width Then
            .Left = Me.Parent.Width - 1 - .Width
         End If
         .BringToFront()
         .Visible = True
      End With


      ' Overlapping labels are pushed apart by half the overlap each. If the begin label spans 170
      ' to 230 and the end label starts at 210, dist is 10, so the begin label moves to 160 and
      ' the end label to 220.
      If lblDatOut.Left < (lblDatIn.Left + lblDatIn.Width) Then
         dist = ((lblDatIn.Left + lblDatIn.Width) - lblDatOut.Left) / 2
         lblDatIn.Left = CInt(lblDatIn.Left - dist)
         lblDatOut.Left = CInt(lblDatOut.Left + dist)

         If lblDatIn.Left < (dist) Then
            'links botsen tegen scherm kijken

         ElseIf (lblDatOut.Left + lblDatOut.Width) + dist > Me.Parent.Width Then
            'rechts botsen tegen scherm kijken


         End If

      End If

      'create name mover
      Me.Parent.Controls.Add(lblName)
      With lblName
         .AutoSize = True
         .Text = Me.Text
      End With

      ' The name label goes 28 pixels above the bar, centred, only when the bar is narrower than
      ' the text plus 10. Otherwise the bar's own text shows the name.
      If Me.Width < lblName.Width + 10 Then
         With lblName
            .Top = Me.Top - 28
            .Left = CInt(Me.Left + Me.Width / 2 - .Width / 2)

            .BackColor = Color.Beige
            .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            .BringToFront()
            .Visible = True
         End With
      Else
         lblName.Visible = False
      End If
   End Sub

   ''' <summary>
   ''' Hides all three labels and cancels any drag in progress. bMoved is kept, so a later MouseUp
   ''' can still save a drag that already moved the bar.
   ''' </summary>
   Private Sub PlanItem_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
      lblDatIn.Visible = False
      lblDatOut.Visible = False
      lblName.Visible = False

      bLeftMove = False
      bRightMove = False
      bMove = False
   End Sub
   ''' <summary>
   ''' MouseDown sets at most one of the first three flags. bMoved records that MouseMove changed
   ''' the bar since the last MouseDown.
   ''' </summary>
   Private bLeftMove As Boolean = False
   Private bRightMove As Boolean = False
   Private bMove As Boolean = False
   Private bMoved As Boolean = False
   Private MouseStart As Integer
   Private Sub PlanItem_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
      bLeftMove = False
      bRightMove = False
      bMove = False
      bMoved = False

      ' A 30 pixel bar gets a 10 pixel zone and a bar over 100 pixels gets 25. Widths from 50 to
      ' 100 keep the zone from the previous press.
      If Me.Width < 2 * _MouseDev Then
         '_MouseDev gebaseerd op 1/3 breedte van item indien 1/3 groter is dan 25 == min
         _MouseDev = CInt(Me.Width / 3)
      ElseIf Me.Width > 100 Then
         _MouseDev = 25
      End If
      MouseStart = e.X
      ' The left edge is tested first, then the right edge. Moving the whole bar needs neither
      ' end locked. These tests read the locks that Put drew, from the row or the properties.
      If MouseStart < _MouseDev And PI_BeginDateLockStat = False And _ItemLocked = False Then
         bLeftMove = True
         Cursor.Current = Cursors.PanWest
      ElseIf MouseStart > Me.Width - _MouseDev And PI_EndDateLockStat = False And _ItemLocked = False Then
         bRightMove = True
         Cursor.Current = Cursors.PanEast
      ElseIf _ItemLocked = False And Not PI_BeginDateLockStat And Not PI_EndDateLockStat Then
         bMove = True
         Cursor.Current = Cursors.Hand
      Else
         Cursor.Current = Cursors.Arrow
      End If
   End Sub

   Private Sub PlanItem_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
      Dim Dist As Integer
      Dim MinDist As Integer
      ' Movement under 3 pixels is ignored. From 3 to 10 pixels the bar steps 3, and beyond that
      ' it steps half the distance. A move of 20 pixels to the right gives Dist -20, then MinDist
      ' 10, so a body drag raises Left by 10.
      Dist = MouseStart - e.X
      If Dist > 10 Then
         MinDist = CInt(Dist / 2)
      ElseIf Dist < -10 Then
         MinDist = CInt(-Dist / 2)
      Else
         MinDist = 3
      End If
      If (Dist < 3) And (Dist > -3) Then
         Exit Sub
      End If

      If Dist > 0 Then
         Dist = MinDist
      ElseIf Dist < 0 Then
         Dist = -MinDist
      End If

      ' A left edge drag changes Left and Width together so the right edge stays where it was. A
      ' right edge drag changes only Width.
      If bLeftMove Then
         Me.Left = Me.Left - Dist
         Me.Width = Me.Width + Dist
      ElseIf bRightMove Then
         Me.Width = Me.Width - Dist
      ElseIf bMove Then
         Me.Left = Me.Left - Dist
      Else
         Exit Sub
      End If
      bMoved = True

      ' The labels get new text but keep the positions set on hover.
      Me.Parent.Controls.Add(lblDatIn)
      With lblDatIn
         .AutoSize = True
         .Text = Format(CType("1-1-2000", Date).AddHours(_ZeroHour + ((Me.Left - _XOffSet) + 1) * _HoursPerPoint), "dd-MM-yyyy")
         .BackColor = Color.Beige
         .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
         .BringToFront()
         .Visible = True
      End With

      Me.Parent.Controls.Add(lblDatOut)
      With lblDatOut
         .AutoSize = True
         .Text = Format(CType("1-1-2000", Date).AddHours(_ZeroHour + ((Me.Left + Me.Width - _XOffSet) + 1) * _HoursPerPoint), "dd-MM-yyyy")
         .BackColor = Color.Beige
         .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
         .BringToFront()
         .Visible = True
      End With
      ' The reference point is reset because e.X is measured from the bar, which may just have
      ' moved.
      MouseStart = e.X
   End Sub

   Private Sub PlanItem_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
      ' Flags are cleared before the save check, so every release ends the drag even when nothing
      ' is saved.
      bLeftMove = False
      bRightMove = False
      bMove = False
      If PlanItemRow Is Nothing Or Not bMoved Then Exit Sub
      With PlanItemRow
         ' The row gets dates parsed back from the label text with the pattern they were written
         ' with, so they carry no time of day. A click without a drag, or on a locked item, leaves
         ' the row as it is. Both date field names must be set.
         .Item(_LowDateName) = Date.ParseExact(lblDatIn.Text, "dd-MM-yyyy", Nothing)
         _BeginDate = Date.ParseExact(lblDatIn.Text, "dd-MM-yyyy", Nothing)
         .Item(_HighDateName) = Date.ParseExact(lblDatOut.Text, "dd-MM-yyyy", Nothing)
         _EndDate = Date.ParseExact(lblDatOut.Text, "dd-MM-yyyy", Nothing)
      End With

   End Sub

End Class
