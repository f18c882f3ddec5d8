' Paints cells in grid rows, filling each cell white and then marking action columns gold, or red
' when the linked room's rentalState is True or the planned check-in date has passed. It also
' blocks every right-click menu. Option Compare Text makes the column-name cases ignore letter
' case.
Option Compare Text
Imports System.Drawing
Imports PublicClass
Imports Foxtable

Public Module UserCode
'此文件存放一些常用代码常式,以供随时在模块或窗口中调用.
'请将常用代码写在这个文件里,以方便调用.关于如何调用,可已查阅"编程参考"中的"代码重用"章节.


'DrawCell事件，在此设置单元格形状，颜色，文本，图像，Tip等
Sub DrawCell(ByVal e As DrawCellEventArgs)

    '创建背景
    e.Graphics.FillRectangle(Brushes.White, e.X, e.Y, e.Width - 1, e.Height - 1)   '填充背景色

    '在特定的列上绘制矩形
    Select Case e.Col.Name
        Case "打印收据", "违约"
            '创建一个黄色的矩形
            e.Graphics.FillRectangle(Brushes.Gold, e.X + 6, e.Y + 3, e.Width - 12, e.Height - 6)

        Case "入住"
            '创建一个黄色的矩形
            e.Graphics.FillRectangle(Brushes.Gold, e.X + 6, e.Y + 3, e.Width - 12, e.Height - 6)
            '获取对应行
            Dim row As DataRow = OO_00oOO.DataTables("fangwuTable").Find("ID = " & e.Row("房间ID"))
            ' If no room matches, the cell stays gold.
            If Not row Is Nothing Then
                ' The red rectangle uses the same inset, so it fully covers the gold one.
                If row("rentalState") = True Then
                    '创建一个红色的矩形
                    e.Graphics.FillRectangle(Brushes.Red, e.X + 6, e.Y + 3, e.Width - 12, e.Height - 6)
                End If
            End If
        ' Here red uses a 1-pixel inset; for an 80-pixel-wide cell, gold spans 68 pixels and red
        ' spans 78.
        Case "延期"
            '创建一个黄色的矩形
            e.Graphics.FillRectangle(Brushes.Gold, e.X + 6, e.Y + 3, e.Width - 12, e.Height - 6)
            '获取预住
            If e.Row("预计入住日期") < Date.Today Then
                '创建一个红色的矩形
                e.Graphics.FillRectangle(Brushes.Red, e.X + 1, e.Y + 1, e.Width - 2, e.Height - 2)
            End If


    End Select

End Sub

''' <summary>
''' Canceling this event stops the context menu from ever appearing on the grid.
''' </summary>
Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs) '禁止右键菜单
    '在当前上下文中显示右键菜单之前发生
    e.Cancel = True                         '取消右键菜单的显示


End Sub


End Module
