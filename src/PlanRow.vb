''' <summary>
''' Draws one row of a plan board on a Panel: a caption label at the left and one
''' PlanBoardClass.PlanItem for each item record that belongs to the row. The properties only store
''' settings (table and column names, sizes, colors, lock flags, time scale), and none of the
''' setters checks its value. Show reads those settings together with the DataSet passed to it, so
''' Parent, the row and item table names and RowsDataTableIndex must be set before it is called.
''' Each item gets the same schema names, geometry and time scale, and is then placed by its own Put
''' call.
''' </summary>
Public Class PlanRow
    ''' <summary>
    ''' Row position on the board; it multiplies the row pitch to give the vertical position of both
    ''' the label and the items.
    ''' </summary>
    Private _RowIndex As Integer = 1
    Private _Parent As Panel
    Private _RowHeight As Integer = 10
    Private _Spacer As Integer = 2
    ''' <summary>
    ''' Stored as Single but exposed as Integer through XOffSet; Show passes the Single value on to
    ''' each item.
    ''' </summary>
    Private _XOffset As Single = 160
    Private _ObjectName As String = "Row"
    ''' <summary>
    ''' Internal table holder filled by the constructor; Show does not read it and works only on the
    ''' DataSet passed in.
    ''' </summary>
    Private dsPlanRow As New DataSet
    Private dtPlanItems As DataTable

    ''' <summary>
    ''' Set through DataSource; Show takes its data from its ds argument instead of this field.
    ''' </summary>
    Private _DataSet As DataSet
    ''' <summary>
    ''' Name of the table that holds one record per row; Show looks up the caption and the row id in
    ''' it.
    ''' </summary>
    Private _Rows As String = "dtPlanRow"
    Private _RowsID As String = "PlanRowID"
    Private _RowsIndex As Integer = 1
    Private _RowsName As String = ""

    ''' <summary>
    ''' Name of the item table; besides its own columns, it must have a column named like
    ''' RowsDataTableID so items can be filtered by row.
    ''' </summary>
    Private _Items As String = "dtPlanItems"
    Private _ItemsID As String = "dtPlanItemsID"
    Private _LowDateName As String = "LowDate"
    Private _HighDateName As String = "HighDate"
    Private _ItemName As String = "Name"

    ''' <summary>
    ''' Default lock flags, used only when no status column name is set for them.
    ''' </summary>
    Private _ItemLockBeginDate As Boolean = False
    Private _ItemLockEndDate As Boolean = False
    Private _ItemLocked As Boolean = False

    Private _ItemForeColor As Color = Color.Blue
    Private _ItemBackColor As Color = Color.White

    ''' <summary>
    ''' Optional column names; when they are empty, Show uses the fixed ItemsForeColor and
    ''' ItemsBackColor instead.
    ''' </summary>
    Private _ItemForeColorFieldName As String = ""
    Private _ItemBackColorFieldName As String = ""

    ''' <summary>
    ''' Optional column names whose cell values decide per item whether it is locked; an empty name
    ''' falls back to the Boolean flags above.
    ''' </summary>
    Private _ItemStartDateStatusFieldName As String = ""
    Private _ItemEndDateStatusFieldName As String = ""
    Private _ItemStatusFieldName As String = ""

    ''' <summary>
    ''' Set through DataSet and DataTable; Show does not read them.
    ''' </summary>
    Private _dsRef As DataSet
    Private _dtRef As DataTable
    ''' <summary>
    ''' Time scale settings that are copied unchanged to every item Show creates.
    ''' </summary>
    Private _ZeroHour As Single
    Private _HoursPerPoint As Single

    ''' <summary>
    ''' With the default Spacer of 2, the label spans x = 2 to 152, which ends before the default
    ''' x-offset of 160.
    ''' </summary>
    Private Const LabelWidth As Integer = 150

    Public Sub New()
        ' Field initializers run before this body, so the table always gets the default name
        ' "dtPlanItems"; setting ItemsDatatable later does not rename it.
        dtPlanItems = dsPlanRow.Tables.Add(_Items)
        Dim dc As DataColumn
        With dtPlanItems
            ' The table was created on the line above, so this branch adds both bookkeeping
            ' columns.
            If .Columns.Contains("ControlName") = False Then
                dc = New DataColumn("ControlName", GetType(System.String))
                .Columns.Add(dc)
                dc = New DataColumn("Index", GetType(System.Int32))
                .Columns.Add(dc)
                dc.Dispose()
            End If
        End With
    End Sub
    Public Property RowHeight() As Integer
        Get
            Return _RowHeight
        End Get
        Set(NewValue As Integer)
            _RowHeight = NewValue
        End Set
    End Property
    Public Property Spacer() As Integer
        Get
            Return _Spacer
        End Get
        Set(NewValue As Integer)
            _Spacer = NewValue
        End Set
    End Property
    Public Property XOffSet() As Integer
        Get
            ' CInt rounds, but the setter only accepts Integer values, so the stored value is
            ' always whole unless the 160 default is changed.
            Return CInt(_XOffset)
        End Get
        Set(NewValue As Integer)
            _XOffset = NewValue
        End Set
    End Property
    Public Property ZeroHour() As Single
        Get
            Return _ZeroHour
        End Get
        Set(NewValue As Single)
            _ZeroHour = NewValue
        End Set
    End Property
    Public Property HoursPerPoint() As Single
        Get
            Return _HoursPerPoint
        End Get
        Set(NewValue As Single)
            _HoursPerPoint = NewValue
        End Set
    End Property
    Public Property ObjectName() As String
        Get
            Return _ObjectName
        End Get
        Set(NewValue As String)
            _ObjectName = NewValue
        End Set
    End Property
    Public Property DataSource() As DataSet
        Get
            Return _DataSet
        End Get
        Set(NewValue As DataSet)
            _DataSet = NewValue
        End Set
    End Property
    Public Property RowsDataTable() As String
        Get
            Return _Rows
        End Get
        Set(NewValue As String)
            _Rows = NewValue
        End Set
    End Property
    Public Property RowsDataTableID() As String
        Get
            Return _RowsID
        End Get
        Set(NewValue As String)
            _RowsID = NewValue
        End Set
    End Property
    ''' <summary>
    ''' Value of the row id to show; Show finds the row-table record whose RowsDataTableID column
    ''' equals this number.
    ''' </summary>
    Public Property RowsDataTableIndex() As Integer
        Get
            Return _RowsIndex
        End Get
        Set(NewValue As Integer)
            _RowsIndex = NewValue
        End Set
    End Property
    ''' <summary>
    ''' Column holding the caption text; when it is empty or Nothing, the label shows ObjectName
    ''' instead.
    ''' </summary>
    Public Property RowsFieldName() As String
        Get
            Return _RowsName
        End Get
        Set(NewValue As String)
            _RowsName = NewValue
        End Set
    End Property
    Public Property ItemsDatatable() As String
        Get
            Return _Items
        End Get
        Set(NewValue As String)
            _Items = NewValue
        End Set
    End Property
    Public Property ItemsDatatableID() As String
        Get
            Return _ItemsID
        End Get
        Set(NewValue As String)
            _ItemsID = NewValue
        End Set
    End Property
    Public Property ItemsFieldName() As String
        Get
            Return _ItemName
        End Get
        Set(NewValue As String)
            _ItemName = NewValue
        End Set
    End Property
    Public Property ItemsLowDate() As String
        Get
            Return _LowDateName
        End Get
        Set(NewValue As String)
            _LowDateName = NewValue
        End Set
    End Property
    Public Property ItemsHighDate() As String
        Get
            Return _HighDateName
        End Get
        Set(NewValue As String)
            _HighDateName = NewValue
        End Set
    End Property
    Public Property ItemsLockBeginDate() As Boolean
        Get
            Return _ItemLockBeginDate
        End Get
        Set(NewValue As Boolean)
            _ItemLockBeginDate = NewValue
        End Set
    End Property
    Public Property ItemsLockEndDate() As Boolean
        Get
            Return _ItemLockEndDate
        End Get
        Set(NewValue As Boolean)
            _ItemLockEndDate = NewValue
        End Set
    End Property
    Public Property ItemsLocked() As Boolean
        Get
            Return _ItemLocked
        End Get
        Set(NewValue As Boolean)
            _ItemLocked = NewValue
        End Set
    End Property
    Public Property ItemsForeColor() As Color
        Get
            Return _ItemForeColor
        End Get
        Set(NewValue As Color)
            _ItemForeColor = NewValue
        End Set
    End Property
    Public Property ItemsBackColor() As Color
        Get
            Return _ItemBackColor
        End Get
        Set(NewValue As Color)
            _ItemBackColor = NewValue
        End Set
    End Property
    Public Property ItemsStartDateStatusField() As String
        Get
            Return _ItemStartDateStatusFieldName
        End Get
        Set(NewValue As String)
            _ItemStartDateStatusFieldName = NewValue
        End Set
    End Property
    Public Property ItemsEndDateStatusField() As String
        Get
            Return _ItemEndDateStatusFieldName
        End Get
        Set(NewValue As String)
            _ItemEndDateStatusFieldName = NewValue
        End Set
    End Property
    Public Property ItemsStatusField() As String
        Get
            Return _ItemStatusFieldName
        End Get
        Set(NewValue As String)
            _ItemStatusFieldName = NewValue
        End Set
    End Property
    Public Property ItemsForeColorFieldName() As String
        Get
            Return _ItemForeColorFieldName
        End Get
        Set(NewValue As String)
            _ItemForeColorFieldName = NewValue
        End Set
    End Property
    Public Property ItemsBackColorFieldName() As String
        Get
            Return _ItemBackColorFieldName
        End Get
        Set(NewValue As String)
            _ItemBackColorFieldName = NewValue
        End Set
    End Property
    ''' <summary>
    ''' Zero-based or one-based alike: index 0 puts the row at Top 0, and with default sizes index 1
    ''' gives Top 12.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _RowIndex
        End Get
        Set(NewValue As Integer)
            _RowIndex = NewValue
        End Set
    End Property
    Public Property Parent() As Panel
        Get
            Return _Parent
        End Get
        Set(NewValue As Panel)
            _Parent = NewValue
        End Set
    End Property
    Public Property DataSet() As DataSet
        Get
            Return _dsRef
        End Get
        Set(NewValue As DataSet)
            _dsRef = NewValue
        End Set
    End Property
    Public Property DataTable() As DataTable
        Get
            Return _dtRef
        End Get
        Set(NewValue As DataTable)
            _dtRef = NewValue
        End Set
    End Property
    Public Sub AddItem()
    End Sub
    ''' <summary>
    ''' Builds the caption label and the item controls for this row; it adds them to Parent and does
    ''' not remove controls from earlier calls.
    ''' </summary>
    Public Sub Show(ByRef ds As DataSet, Optional ByVal bReadOnly As Boolean = False)
        Dim lblObject As Label
        Dim dt As DataTable = ds.Tables(_Rows)

        If _Parent Is Nothing Then

        End If
        lblObject = New Label
        With lblObject
            .Width = LabelWidth
            .Height = _RowHeight
            .Left = _Spacer
            ' Row pitch is height plus spacer, for example index 3 with the defaults gives 3 * (10
            ' + 2) = 36.
            .Top = _RowIndex * (_RowHeight + _Spacer)
            Dim RowFilter As String
            ' Appending "" turns Nothing into an empty string, so both Nothing and "" choose the
            ' ObjectName caption.
            If _RowsName & "" <> "" Then
                ' Finds the first row record whose id equals RowsDataTableIndex and rebuilds a
                ' filter from that id, for example "PlanRowID = 3"; if no record matches, indexing
                ' the empty result with (0) throws IndexOutOfRangeException.
                RowFilter = _RowsID & " = " & dt.Select(_RowsID & " = " & _RowsIndex)(0)(_RowsID)
                .Text = dt.Select(RowFilter)(0)(_RowsName)
            Else
                .Text = _ObjectName
            End If
        End With
        _Parent.Controls.Add(lblObject)
        ' The same row filter is applied to the item table, so a matching row record is required
        ' even when no caption column is set.
        Dim SelectFilter As String = _RowsID & " = " & dt.Select(_RowsID & " = " & _RowsIndex)(0)(_RowsID)
        ' Items are created in ascending order of their low date column, so later ones are added
        ' to the panel after earlier ones.
        For Each dr As DataRow In ds.Tables(_Items).Select(SelectFilter, _LowDateName & " ASC")
            Dim ItemObject As New PlanBoardClass.PlanItem
            With ItemObject
                .DataSource = ds
                .ItemsDatatable = _Items
                .ItemsDatatableID = _ItemsID
                .ItemsHighDate = _HighDateName
                .ItemsLowDate = _LowDateName

                ' The item id is passed both here and to Put below, so the item table's id column
                ' must be filled for every record.
                .ItemsIndex = dr(_ItemsID)
                .ItemsName = _ItemName

                ' Items share the label's Top, so a row's label and its items line up vertically.
                .Top = _RowIndex * (_RowHeight + _Spacer)
                If _LowDateName & "" <> "" Then
                Else
                End If
                If _HighDateName & "" <> "" Then
                Else
                End If
                ' Lock rules are tried in order: read-only mode locks everything, then the status
                ' column, then the ItemsLocked flag; only when none of these applies are the begin
                ' and end locks set separately.
                If bReadOnly Then
                    .ItemLocked = True
                Else
                    If _ItemStatusFieldName & "" <> "" Then
                        ' The cell value is converted implicitly to Boolean, so the column must
                        ' hold a value that converts.
                        .ItemLocked = dr(_ItemStatusFieldName)
                    Else
                        ' When ItemsLocked is False, ItemLocked is not assigned here and the item
                        ' keeps whatever value it already has.
                        If _ItemLocked Then
                            .ItemLocked = _ItemLocked
                        Else
                            If _ItemStartDateStatusFieldName & "" <> "" Then
                                .LockBeginDate = dr(_ItemStartDateStatusFieldName)
                            Else
                                .LockBeginDate = _ItemLockBeginDate
                            End If
                            If _ItemEndDateStatusFieldName & "" <> "" Then
                                .LockEndDate = dr(_ItemEndDateStatusFieldName)
                            Else
                                .LockEndDate = _ItemLockEndDate
                            End If
                        End If
                    End If
                End If
                .Height = _RowHeight
                .Parent = _Parent
                .XOffSet = _XOffset
                .ZeroHour = _ZeroHour
                .HoursPerPoint = _HoursPerPoint
                ' Appending "" turns a Nothing name into empty text.
                .Text = dr(_ItemName) & ""
                .TextAlign = HorizontalAlignment.Center
                If _ItemForeColorFieldName & "" = "" Then
                    .ForeColor = _ItemForeColor
                Else
                    ' The cell must hold a Color value, because it is assigned directly to
                    ' ForeColor; the same holds for the back color column.
                    .ForeColor = dr(_ItemForeColorFieldName)
                End If
                If _ItemBackColorFieldName & "" = "" Then
                    .BackColor = _ItemBackColor
                Else
                    .BackColor = dr(_ItemBackColorFieldName)
                End If
                ' Called last so that every setting above is already on the item when it places
                ' itself.
                .Put(ds, dr(_ItemsID))
            End With
        Next
    End Sub
End Class
