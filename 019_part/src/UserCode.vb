' Handles grid events: DrawCell colours a cell from its row's 状态, DoubleClick toggles TextBox1,
' and Click opens 回挂管理 for a 回挂 cell not marked 已处理. Option Compare Text makes these string tests
' case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Events
Imports System.Drawing
Imports System.Data.SqlClient
Imports Foxtable.SendEmail
Imports Foxtable.WinForm

Public Module UserCode
  Public Sub DrawCell(e As DrawCellEventArgs)
    e.Graphics.FillRectangle(Brushes.White, e.X, e.Y, e.Width - 1, e.Height - 1)
    ' The two name columns always keep the plain white fill.
    If e.Col.Name <> "房间名称" And e.Col.Name <> "租客名称" Then
      ' 状态 holds one value, so at most one colour covers the white.
      If e.Row("状态") = "回收" Then
        e.Graphics.FillRectangle(Brushes.Gainsboro, e.X, e.Y, e.Width - 1, e.Height - 1)
      End If
      If e.Row("状态") = "损坏" Then
        e.Graphics.FillRectangle(Brushes.DeepSkyBlue, e.X, e.Y, e.Width - 1, e.Height - 1)
      End If
      If e.Row("状态") = "挂失" Then
        e.Graphics.FillRectangle(Brushes.Red, e.X, e.Y, e.Width - 1, e.Height - 1)
      End If
    End If
    ' 将要重绘的单元格填充为白色，否则在合并区域中有可能会看到重复的内容。
  End Sub

  Public Sub DoubleClick(e As RowColEventArgs)
    Dim 双击 As WinForm.TextBox
    双击 = e.Form.Controls("TextBox1")
    ' Double-clicking a row whose tenant is already shown clears the box instead.
    If 双击.Value = e.Row("租客名称") Then
      双击.Value = ""
    Else
      双击.Value = e.Row("租客名称")
    End If
  End Sub

  Public Sub Click(e As RowColEventArgs)
    If e.Col.Name = "回挂" Then
      If e.Row.Item("回挂") <> "已处理" Then
        Forms("回挂管理").Open(Integer.MaxValue, Integer.MaxValue)
      End If
    End If
  End Sub
End Module
