Option Compare Text
Imports System.Drawing
Imports Foxtable

Public Module UserCode
        '请不要修改或删除事件函数的名字

        '移到准备编辑前
        Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
#Region "在这里写RowCol准备编辑事件代码"

            Select Case e.Col.Name
                Case "freeName", "Price", "Unit", "select"
                    ' The select column cannot be typed into; a click toggles it instead.
                    e.Cancel = True '取消单元格编辑
            End Select
#End Region
        End Sub

        '移到准备编辑后
        Public Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
#Region "在这里写RowCol编辑完成事件代码"
            Select Case e.Table.Name
                Case e.Form.Name & "_ChTable"
                    Select Case e.Col.Name
                        Case "freeName", "Price", "Unit"
                            e.Cancel = True '取消单元格编辑
                    End Select
            End Select
#End Region
        End Sub

        '数据列改变
        Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
#Region "在这里写数据列改变事件代码"
            Select Case e.DataCol.Name
                Case "shuliang"
                    ' The plain total is set first so it stays when the fee is not area-billed or
                    ' no room row matches.
                    e.DataRow("xiaoji") = e.NewValue * e.DataRow("price")
                    If e.DataRow("freeType") = "面积计费" Then
                        Dim fwRow As Foxtable.DataRow = DataTables("fangwuTable").Find("ID = " & e.DataRow("roomID"), "", 0)
                        If fwRow Is Nothing = False Then
                            ' Area-billed fees replace the plain total with price × area × months,
                            ' e.g. price 2, area 80, quantity 3 gives 480.
                            e.DataRow("xiaoji") = e.NewValue * e.DataRow("price") * fwRow("fwArea")
                            e.DataRow("beizhu") = e.DataRow("price") & " X " & fwRow("fwArea") & " ㎡ X " & e.NewValue & " 个月的" & e.DataRow("freeName")
                        End If
                    End If
                Case "select"
                    ' Both amount fields get the same sum of xiaoji over rows with select = 1.
                    e.Form.Controls("应收金额").Value = iif(e.DataTable.Compute("sum(xiaoji)", "select = 1") <> 0, e.DataTable.Compute("sum(xiaoji)", "select = 1"), 0)
                    e.Form.Controls("实收金额").Value = iif(e.DataTable.Compute("sum(xiaoji)", "select = 1") <> 0, e.DataTable.Compute("sum(xiaoji)", "select = 1"), 0)
            End Select
#End Region
        End Sub

        '重画单元格
        Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
#Region "在这里写DrawCell事件代码"
            Select Case e.Table.Name
                Case e.Form.Name & "_ChTable"
                    ' Fills are layered: ivory base, mint for the quantity, total and select
                    ' columns, then red when the total is zero; the 1-pixel inset keeps grid lines
                    ' visible.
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

        '点击单元格
        Public Sub Click(ByVal e As Foxtable.RowColEventArgs)
#Region "在这里写Click事件代码"
            If e.Col.Name = "select" Then
                e.Row("select") = Not e.Row("select")
            End If
#End Region
        End Sub

        '显示上下文菜单之前
        Public Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
            e.Cancel = True
        End Sub

End Module
