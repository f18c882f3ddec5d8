' Grid cell handlers: the "记账-收费" form opens only from the first row, the "dingwei" control's text
' tracks whether the pointer is over a cell, and the context menu is suppressed.
Option Compare Text

Public Module UserCode
    Public Sub DoubleClick(e As Foxtable.RowColEventArgs)
        'DoubleClick 事件在鼠标双击单元格时发生
        'e 为单元格事件对象

        If e.Row.Index >0 then
          MessageBox.Show("请按顺序收取费用","提示",MessageBoxButtons.OK,MessageBoxIcon.Error)
        Else

            FoxTable.Forms("记账-收费").Open()
        End if


    End Sub

    Public Sub Click(e As Foxtable.RowColEventArgs)
        'Click 事件在鼠标点击单元格时发生
        'e 为单元格事件对象
        e.Form.Controls("dingwei").Text = True
        If e.Col.Name="操作" Then

            ' Later rows return silently here, with no message.
            If e.Row.Index >0 Then Return
            FoxTable.Forms("记账-收费").Open()
        End If

    End Sub

    Public Sub MouseEnterCell(e As Foxtable.RowColEventArgs)
        'MouseEnterCell 事件在鼠标进入单元格时发生
        'e 为单元格事件对象
        e.Form.Controls("dingwei").Text = True
    End Sub

    Public Sub MouseLeaveCell(e As Foxtable.RowColEventArgs)
        'MouseLeaveCell 事件在鼠标离开单元格时发生
        'e 为单元格事件对象
        e.Form.Controls("dingwei").Text = False
    End Sub

    Public Sub BeforeShowContextMenu(e As Foxtable.BeforeShowContextMenuEventArgs)
        e.Cancel = True
    End Sub
End Module
