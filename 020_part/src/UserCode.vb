' Event handlers for a form's charge grid that keep row subtotals, the form's total fields and its
' date range in step with what the user checks or enters. Cells are made read-only in PrepareEdit,
' so "select" changes only through Click toggling it. Each toggle or subtotal change then makes
' DataColChanged re-sum the checked rows and move the date fields. Option Compare Text makes
' string comparisons, such as the Select Case on column names, case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Scripts
Imports System
Imports Foxtable.Sys.Info
Imports System.Collections.Generic
Imports Foxtable.DataCalculator
Imports System.Security.Cryptography
Partial Public Module UserCode
        
    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Col.Name
            ' "select" is blocked from typing here because Click flips it instead.
            Case "freeName", "Price", "Unit", "select" '单位设置
                e.Cancel = True '单元格禁用
         End Select
    End Sub

    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "shuliang"
                ' The subtotal is quantity times price, rounded with Round2 to the row's own
                ' precision column.
                e.DataRow("xiaoji") = Round2(e.NewValue * e.DataRow("price"),e.DataRow("precision"))
                If e.DataRow("freeType") = "面积计费" Then
                    ' For area billing the house row is looked up by roomID, and the plain
                    ' subtotal above is overwritten only if that row exists.
                    Dim fwRow As DataRow = DataTables("fangwuTable").Find("ID = " & e.DataRow("roomID"), "", 0)
                    If fwRow IsNot Nothing Then
                        ' For example, price 2, area 50 and quantity 3 give a subtotal of 300 and
                        ' a note of "2 X 50 ㎡ X 3 个月的" plus the fee name.
                        e.DataRow("xiaoji") = Round2(e.NewValue * e.DataRow("price") * fwRow("fwArea"),e.DataRow("precision"))
                        e.DataRow("beizhu") = e.DataRow("price") & " X " & fwRow("fwArea") & " ㎡ X " & e.NewValue & " 个月的" & e.DataRow("freeName")
                    End If
                End If
            Case "select","xiaoji"
            ' Both amount fields get the sum of "xiaoji" over checked rows only, and fall back to
            ' 0 when that sum is zero.
            e.Form.Controls("应收金额").Value = IIf(e.DataTable.Compute("sum(xiaoji)", "select = 1") <> 0, e.DataTable.Compute("sum(xiaoji)", "select = 1"), 0)
            e.Form.Controls("实收金额").Value = IIf(e.DataTable.Compute("sum(xiaoji)", "select = 1") <> 0, e.DataTable.Compute("sum(xiaoji)", "select = 1"), 0)
            If e.DataCol.Name = "select" Then
                If e.DataRow("select") Then
                    e.Form.Controls("stardate").Value = e.DataRow("Startdate")
                    e.Form.Controls("enddate").Value = e.DataRow("Enddate")
                    Dim rows As List(Of DataRow) = e.DataTable.Select("select = 1")
                    ' "全选" is ticked only once every row in the table is checked.
                    If rows.Count = e.DataTable.DataRows.Count Then
                        e.Form.Controls("全选").Checked = True
                    End If
                Else
                    ' After unchecking, the dates shown come from the checked row with the latest
                    ' enddate. If no row is still checked, the dates are cleared and "全选" is
                    ' unticked.
                    Dim row As DataRow = e.DataTable.Find("select = 1", "enddate DESC", 0)
                    If row IsNot Nothing Then
                        e.Form.Controls("stardate").Value = row("Startdate")
                        e.Form.Controls("enddate").Value = row("Enddate")
                    Else
                        e.Form.Controls("stardate").Value = Nothing
                        e.Form.Controls("enddate").Value = Nothing
                        e.Form.Controls("全选").Checked = False
                    End If
                End If

            End If
        End Select
    End Sub

    '重画单元格
    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
#Region "在这里写DrawCell事件代码"
        Select Case e.Table.Name
            Case e.Form.Name & "_ChTable"
                ' The fills are layered: ivory for every cell, then mint for the three editable
                ' columns, then red over those when the subtotal is zero.
                e.Graphics.FillRectangle(Brushes.Ivory, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                If e.Col.Name = "xiaoji" Or e.Col.Name = "select" Or e.Col.Name = "shuliang" Then
                    e.Graphics.FillRectangle(Brushes.MintCream, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    If e.Row("xiaoji") = 0 Then
                        e.Graphics.FillRectangle(Brushes.Red, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
                    End If
                End If
        End Select
#End Region
    End Sub

    Sub Click(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "select" Then
            e.Row("select") = Not e.Row("select")
        End If

        Select Case e.Col.Name
            Case "beizhu"
                ' Only usage-billed rows open the meter-reading form. The clicked row and its
                ' senID are handed over through Vars.
                If e.Row("freeType")="用量计费" Then
                    '设置临时变量
                    Vars.Var("currentRow") = e.Row
                    Vars.Var("sID") = e.Row("senID")

                    '将待编辑的数据行保存到临时变量,并发送到目标窗体
                    Forms("临时抄表").Open(Integer.MaxValue, Integer.MaxValue)
                End If
        End Select
    End Sub

    Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Table.Name
            Case e.Form.Name & "_ChTable"
                Select Case e.Col.Name
                    Case "freeName", "Price", "Unit" '单位设置
                        e.Cancel = True '单元格禁用
                End Select
        End Select
    End Sub

    Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
        ' No context menu is ever shown.
        e.Cancel = True
    End Sub

    
End Module
