Option Compare Text

Imports System.Drawing
Imports Foxtable

Public Module UserCode

#Region "表控件的事件"

    '表控件的绘制单元格的事件
    Sub DrawCell(ByVal e As DrawCellEventArgs)
        If e.Col.Caption.Contains("操作") Then
            ' Inset by one pixel on each side so the fill stays inside the cell and leaves its
            ' grid lines unpainted.
            e.Graphics.FillRectangle(Brushes.WhiteSmoke, e.X + 1, e.Y + 1, e.Width - 2, e.Height - 2)
        End If
    End Sub

    '表控件的单元格双击的事件
    Sub DoubleClick(ByVal e As RowColEventArgs)
        ' A double-click on any cell runs the same action as the form's 查找记录 button.
        Dim btn As Foxtable.WinForm.Button = e.Form.Controls("查找记录")
        btn.PerformClick()
    End Sub

    '表控件的单元格单击的事件
    Sub Click(ByVal e As RowColEventArgs)
        '判断用户点击的列是否是我们指定的布尔列
        If e.Col.Name = "收费确认" Then
            '切换单元格的值
            e.Row("收费确认") = Not e.Row("收费确认")
        End If
    End Sub

    '表控件的在弹出右键菜单之前的事件
    Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
        '阻止弹出右键菜单
        e.Cancel = True
    End Sub

#End Region

End Module
