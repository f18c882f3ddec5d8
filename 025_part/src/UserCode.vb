' Keeps table yibiao on the row matching the event table's current row, and copies a
' double-clicked row's values into a row stored earlier in Vars before closing the form.
Option Compare Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports Foxtable
Imports Foxtable.Controls
Imports Foxtable.Controls.Scheduler
Imports Foxtable.Controls.ExcelGrid
Imports Foxtable.Chart
Imports Foxtable.Report
Imports Foxtable.Export
Imports Foxtable.DateTimeEditorForm
Imports Foxtable.SelectImageForm
Imports System.Web


Public Module UserCode

    Public Sub CurrentChanged(ByVal e As TableEventArgs)
        '自动跟踪关联表当前行
        If Not e.Table.Current Is Nothing Then
            Tables("yibiao").Position = Tables("yibiao").FindRow(e.Table.Current.DataRow)
        End If
    End Sub

    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        '将双击行的数据值传到上一个页面对应的字段
        Dim row As Row
        ' Vars("currentRow") must already hold a Row when this handler runs.
        row = Vars("currentRow")
        row("shuliang") = e.Row("yongliang")
        row("Startdate") = e.Row("starDate")
        row("Enddate") = e.Row("endate")
        ' For dushu 120 and dushu2 100, beizhu becomes "本次:120  上次:100".
        row("beizhu") = "本次:" & e.Row("dushu") & "  上次:" & e.Row("dushu2")

        e.Form.Close()
    End Sub
End Module
