' Event handlers for Foxtable grids. They lock some columns against editing, tint cells by the
' row's paraType, suppress context menus, trim dashes from one parameter's value and set a fixed
' row height for one table. Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports Foxtable
Imports Foxtable.Controls
Imports Foxtable.Commands

Public Module UserCode
    Public Sub PrepareEdit(ByVal e As RowColEventArgs)
        ' The empty branch leaves every column of the parameter table editable. In other tables,
        ' editing paraName, paraType or moren is cancelled.
        If e.Table.Name = "parameter" Then
        Else
            Select Case e.Col.Name
                Case "paraName", "paraType"
                    e.Cancel = True
                Case "moren"
                    e.Cancel = True
            End Select
        End If
    End Sub

    Public Sub DrawCell(ByVal e As DrawCellEventArgs)
        ' The fill starts one pixel in from the cell's top-left corner. A paraType with no
        ' matching Case keeps the default background.
        Select Case e.Row("paraType")
            Case "合同打印"
                e.Graphics.FillRectangle(Brushes.Bisque, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
            Case "票据打印"
                e.Graphics.FillRectangle(Brushes.LightSkyBlue, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
            Case "收费备注"
                e.Graphics.FillRectangle(Brushes.LemonChiffon, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
            Case "收费设置"
                e.Graphics.FillRectangle(Brushes.Bisque, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
            Case "合同设置"
                e.Graphics.FillRectangle(Brushes.AliceBlue, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
        End Select
    End Sub

    Public Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
        ' Cancelling here suppresses the context menu in every table.
        e.Cancel = True
    End Sub

    Public Sub KeyPressEdit(ByVal e As KeyPressEditEventArgs)
        ' Keystrokes typed while editing paraValue are rejected.
        If e.Col.Name = "paraValue" Then
            e.Cancel = True
        End If
    End Sub

    Public Sub DataColChanging(ByVal e As DataColEventArgs)

        Select Case e.DataCol.Name
            Case "paraValue"
                ' Only rows whose paraName equals 房屋用途 get the dash trimming.
                If e.DataRow("paraName") = "房屋用途" Then
                    Dim text As String = e.NewValue
                    ' Trim removes dashes only at both ends and keeps inner ones, so "--shop-a-"
                    ' becomes "shop-a". A cleared cell stays empty.
                    If text IsNot Nothing Then e.NewValue = text.Trim("-"c)
                End If
        End Select
    End Sub

    Public Sub BeforeDrawRow(ByVal e As DrawRowEventArgs)
        ' Only rows of this table are drawn 300 pixels high.
        If e.Table.Name = "收费备注_Table1" Then
            e.Height = 300
        End If
    End Sub
End Module
