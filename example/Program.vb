Imports PlanBoardClass

' Starts a form holding a PlanBoard filled from a small DataSet.
Module Program
    Sub Main()
        ' The table and column names below are the ones the tests also build, and the two table
        ' names are passed to DrawPlanning at the end of Main.
        Dim ds As New DataSet
        With ds.Tables.Add("dtPlanBoard")
            .Columns.Add("PlanBoardID", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Rows.Add(1, "Crane")
            .Rows.Add(2, "Excavator")
            .Rows.Add(3, "Truck")
        End With
        With ds.Tables.Add("dtPlanItems")
            .Columns.Add("dtPlanItemsID", GetType(Integer))
            .Columns.Add("PlanBoardID", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("LowDate", GetType(Date))
            .Columns.Add("HighDate", GetType(Date))
            ' Each item's second value is the PlanBoardID of the machine row it belongs to, so
            ' every machine gets two bars, and the dates give the range the board spreads over its
            ' width.
            .Rows.Add(1, 1, "Foundation", #3/2/2026#, #3/9/2026#)
            .Rows.Add(2, 1, "Roof", #3/16/2026#, #3/23/2026#)
            .Rows.Add(3, 2, "Trench", #3/1/2026#, #3/6/2026#)
            .Rows.Add(4, 2, "Drainage", #3/10/2026#, #3/20/2026#)
            .Rows.Add(5, 3, "Delivery", #3/5/2026#, #3/12/2026#)
            .Rows.Add(6, 3, "Removal", #3/24/2026#, #3/29/2026#)
        End With

        Dim frm As New Form
        frm.Text = "PlanBoard example"
        frm.Width = 900
        frm.Height = 400
        Dim board As New PlanBoard
        ' Set before DrawPlanning, so the rows and bars are laid out at this height.
        board.RowHeight = 20
        frm.Controls.Add(board)
        ' After the board is on the form: with the default scale the board takes the parent's size
        ' less 6 px on each side, as the tests check.
        board.FitParent(frm)
        board.DrawPlanning(ds, "dtPlanBoard", "dtPlanItems")
        ' Blocks until the form is closed.
        Application.Run(frm)
    End Sub
End Module
