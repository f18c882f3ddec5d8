' Handles Foxtable grid and column events for fee rows. DrawCell colours cells from each row's
' OKfree, selected and freeType values. The two column-change handlers treat a row with lfID 0 as
' a master for the rows whose lfID equals its roomID and whose senID matches. They copy edits from
' the master to those rows with ReplaceFor. Choosing a freeName fills in default units, billing
' type and meter fields. Option Compare Text makes every string comparison below ignore case.
Option Compare Text
Imports System.Drawing
Imports Foxtable

Public Module UserCode
    Public Sub DrawCell(ByVal e As DrawCellEventArgs)
        ' Rows of CostSetting return before StartDraw, so nothing here is painted for them.
        If e.Table.Name = "CostSetting" Then Exit Sub
        e.StartDraw()
        Dim row As Foxtable.DataRow
        Select Case e.Col.Name
            ' Each fill starts one pixel in from e.X and e.Y and is one pixel smaller, leaving the
            ' cell's top and left pixel unpainted.
            Case "Price", "freeName", "Unit", "IndSetting", "selected", "freeType", "chargeCycle", "sortID", "precision", "roomID"
                ' Example: on an OKfree, selected row, a Price of 0 paints Red and a Price of 12
                ' paints Gold; an unselected OKfree row paints Azure in every listed column.
                If e.Row("OKfree") = True Then
                    If e.Row("selected") = True Then
                        If (e.Col.Name = "Price" And e.Row("Price") > 0) Or e.Col.Name = "chargeCycle" Or e.Col.Name = "sortID" Or e.Col.Name = "precision" Then ''当选中的时候，默认设置栏位为这几个不能添加白色，不能更改，只添加金色框。
                            e.Graphics.FillRectangle(Brushes.Gold, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                        ElseIf e.Col.Name = "Price" And e.Row("Price") = 0 Then
                            e.Graphics.FillRectangle(Brushes.Red, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                        Else
                            e.Graphics.FillRectangle(Brushes.Bisque, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                        End If
                    Else
                        e.Graphics.FillRectangle(Brushes.Azure, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    End If
                ElseIf e.Row("OKfree") = False Then
                    e.Graphics.FillRectangle(Brushes.LimeGreen, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    If e.Row("freeName") <> "请选择" Then
                        e.Graphics.FillRectangle(Brushes.Khaki, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    End If
                End If
            Case "ybName", "公摊", "Rate"
                If e.Row("OKfree") = True Then
                    ' Only these three freeType values highlight the meter, 公摊 and Rate columns in
                    ' Gold; other OKfree rows get Bisque there.
                    If e.Row("freeType") = "用量计费" Or e.Row("freeType") = "限额计费" Or e.Row("freeType") = "阶梯计费" Then
                        e.Graphics.FillRectangle(Brushes.Gold, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    Else
                        e.Graphics.FillRectangle(Brushes.Bisque, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    End If
                Else
                    e.Graphics.FillRectangle(Brushes.LimeGreen, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                End If
            Case "OKfree"
                ' Lime shows an unchecked OKfree cell; a checked one is painted over with Bisque.
                e.Graphics.FillRectangle(Brushes.Lime, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                If e.Row("OKfree") Then
                    e.Graphics.FillRectangle(Brushes.Bisque, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                End If
        End Select

        ' In this table the roomID cell shows the matching fwName from fangwuTable; if no row has
        ' that ID, the raw number is shown.
        If e.Table.Name = "按房型设置单价_Table1" And e.Col.Name = "roomID" Then
            row = Foxtable.DataTables("fangwuTable").Find("ID = " & e.Row("roomID"), "", 0)
            If row IsNot Nothing Then e.Text = row("fwName")
        End If
        e.EndDraw()
    End Sub
    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        ' Only rows with lfID = 0 push edits out. The rows they update have lfID equal to this
        ' row's roomID and the same senID. A room row's IndSetting change marks its master rows.
        If e.DataRow("lfID") = 0 OrElse e.DataCol.Name = "IndSetting" Then
            Select Case e.DataCol.Name
                Case "selected", "freeName", "Price", "Rate", "freeType", "Unit", "OKfree", "Formula", "ybName", "chargeCycle", "sortID", "公摊", "precision"
                    If e.DataRow("IndSetting") = "1" Then ''独立设置更改时可更改完所有备用关键字，为否的时候只更改本条栏位。
                        ' Example: a master row with roomID 5, senID 2 and IndSetting 1 changes
                        ' Price to 30. Rows with lfID 5, senID 2 and IndSetting 0 get 30, while
                        ' rows with IndSetting 1 keep their own Price.
                        e.DataTable.ReplaceFor(e.DataCol.Name, e.NewValue, "lfID = " & e.DataRow("roomID") & "and senID = " & e.DataRow("senID") & "and IndSetting = 0 ")
                    Else
                        ' Here every matching room row is overwritten, including rows whose
                        ' IndSetting is 1.
                        e.DataTable.ReplaceFor(e.DataCol.Name, e.NewValue, "lfID = " & e.DataRow("roomID") & "and senID = " & e.DataRow("senID"))
                    End If
                Case "IndSetting"
                    If e.DataRow("lfID") <> 0 Then ''只有在独立设置改成是的时候更新所有备用的栏位，改成否的时候不处理。
                        If e.DataRow("IndSetting") = "1" Then
                            ' Switching one room row to independent sets IndSetting to 1 on all
                            ' master rows of that senID.
                            e.DataTable.ReplaceFor(e.DataCol.Name, 1, "lfID = 0 and  senID = " & e.DataRow("senID"))
                        ElseIf e.DataTable.Find("IndSetting = 1 and lfID <> 0 and senID = " & e.DataRow("senID"), "", 0) Is Nothing Then
                            e.DataTable.ReplaceFor(e.DataCol.Name, 0, "lfID = 0 and  senID = " & e.DataRow("senID"))
                        End If
                    End If

            End Select
        End If
        ' These defaults apply to master and room rows alike; a freeType not listed leaves
        ' chargeCycle unchanged.
        Select Case e.DataCol.Name
            Case "freeType"
                Select Case e.NewValue
                    Case "押金"
                        e.DataRow("chargeCycle") = 0
                    Case "按次计费", "预先充费", "滞纳金"
                        e.DataRow("chargeCycle") = 1
                    Case "按月计费", "用量计费", "面积计费", "限额计费", "阶梯计费", "按天计费", "按户计费", "" ''这些费用才能设置收费周期
                        e.DataRow("chargeCycle") = 1
                End Select
            Case "freeName"
                ' Known fee names set Unit, freeType and precision. The metered ones also set
                ' ybName and a Rate of 1, and 物业费 sets only Unit and freeType. Any other name
                ' changes nothing here.
                Select Case e.NewValue
                    Case "押金", "门匙押金"
                        e.DataRow("Unit") = "元"
                        e.DataRow("freeType") = "押金"
                        e.DataRow("precision") = 2
                    Case "租金", "网费", "卫生费", "电视费"
                        e.DataRow("Unit") = "元/月"
                        e.DataRow("freeType") = "按月计费"
                        e.DataRow("precision") = 2
                    Case "水费", "热水费"
                        e.DataRow("Unit") = "元/立方"
                        e.DataRow("freeType") = "用量计费"
                        If e.NewValue = "水费" Then
                            e.DataRow("ybName") = "水表"
                        Else
                            e.DataRow("ybName") = "热水表"
                        End If

                        e.DataRow("precision") = 2
                        e.DataRow("Rate") = 1
                    Case "电费"
                        e.DataRow("Unit") = "元/度"
                        e.DataRow("freeType") = "用量计费"
                        e.DataRow("ybName") = "电表"
                        e.DataRow("precision") = 2
                        e.DataRow("Rate") = 1
                    Case "燃气费"
                        e.DataRow("Unit") = "元/立方"
                        e.DataRow("freeType") = "用量计费"
                        e.DataRow("ybName") = "燃气表"
                        e.DataRow("precision") = 2
                        e.DataRow("Rate") = 1
                    Case "物业费"
                        e.DataRow("Unit") = "元/平方"
                        e.DataRow("freeType") = "面积计费"
                    Case "阶梯电费"
                        e.DataRow("Unit") = "元/度"
                        e.DataRow("freeType") = "阶梯计费"
                        e.DataRow("precision") = 2
                        e.DataRow("Rate") = 1
                    ' Clearing freeName blanks freeType and resets Unit and precision, but ybName
                    ' and Rate keep their old values.
                    Case ""
                        e.DataRow("Unit") = "元"
                        e.DataRow("freeType") = ""
                        e.DataRow("precision") = 2
                End Select
        End Select
        ' selected always mirrors OKfree, so unchecking OKfree also deselects the row, which
        ' DrawCell then paints LimeGreen or Khaki.
        If e.DataCol.Name = "OKfree" Then e.DataRow("selected") = e.DataRow("OKfree")
    End Sub
    Public Sub DataColChanging(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "freeType"
                ' The separator entry is rejected by restoring the old value, so it is not stored
                ' as a freeType.
                If e.NewValue = "--------" Then e.NewValue = e.OldValue
            ' Unlike DataColChanged, this runs for any row, not only masters, and copies OKfree
            ' before the new value is committed; for a master row the copy happens again after the
            ' change.
            Case "OKfree"
                If e.DataRow("IndSetting") = "1" Then ''当单行独立设置栏位为是的时候范围更改也会同步到所有备用的一行。
                    e.DataTable.ReplaceFor(e.DataCol.Name, e.NewValue, "lfID = " & e.DataRow("roomID") & "and senID = " & e.DataRow("senID") & "and IndSetting = 0 ")
                Else
                    e.DataTable.ReplaceFor(e.DataCol.Name, e.NewValue, "lfID = " & e.DataRow("roomID") & "and senID = " & e.DataRow("senID"))
                End If
        End Select
    End Sub
End Module
