' Event handlers for a meter-reading grid. Selecting or double-clicking a row moves "fangwuTable"
' to the room whose ID matches the row's roomID, and a double-click then opens the "临时抄表" form.
' Month columns are painted wheat, and turn red when "yibiao" holds several readings for that
' row's freeID and roomID in that month of the year chosen in "comb_xnf". Hovering over a month
' cell lists that month's readings as a tooltip.
Option Compare Text
Imports Foxtable
Imports Foxtable.Web
Imports Foxtable.Web.UI
Imports Foxtable.WinForm
Imports Foxtable.Util
Public Module UserCode
    Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        If Not e.Table.Current Is Nothing Then
            Dim fangwutable As Foxtable.Table = Tables("fangwuTable")
            Dim fwRow As Foxtable.DataRow = fangwutable.DataTable.Find("ID = " & e.Table.Current("roomID"))
            Tables("fangwuTable").Position = Tables("fangwuTable").FindRow(fwRow)
            fangwutable = Nothing
        End If
    End Sub

    Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        ' The wheat fill comes before the early returns, so every cell gets it, not only month
        ' cells.
        e.Graphics.FillRectangle(Brushes.Wheat, e.X, e.Y, e.Width - 1, e.Height - 1)

        ' Only month columns go on: numeric ones named by a number, not the numeric ID columns.
        If Not e.Col.IsNumeric OrElse Not IsNumeric(e.Col.Name) Then
            Return
        End If

        Dim cmx_xnf As ComboBox = e.Form.Controls("comb_xnf")

        If cmx_xnf.Value = "" Then Return
        If e.Row.IsGroup Then Return

        ' Year 2023 with column "2" gives a range from 2023-02-01 to 2023-02-28.
        Dim dts As DateTime = New DateTime(cmx_xnf.Value, e.Col.Name, 1)
        Dim dte As DateTime = New DateTime(cmx_xnf.Value, e.Col.Name, DateTime.DaysInMonth(cmx_xnf.Value, e.Col.Name))

        Dim drf As List(Of Foxtable.DataRow) = New List(Of Foxtable.DataRow)
        drf = DataTables("yibiao").Select("freeID = " & e.Row("freeID") & "and roomID = " & e.Row("roomID") & " and [addDate] >= #" & dts & "# and [addDate] <= #" & dte & "#")
        ' A single reading leaves the cell wheat; it turns red only from two readings up.
        If drf.Count > 1 Then
            e.Graphics.FillRectangle(Brushes.Red, e.X + 1, e.Y + 1, e.Width - 1, e.Height - 1)
        End If
    End Sub


    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Dim fangwutable As Foxtable.Table = Tables("fangwuTable")
        Dim fwRow As Foxtable.DataRow = fangwutable.DataTable.Find("ID = " & e.Table.Current("roomID"))
        Tables("fangwuTable").Position = Tables("fangwuTable").FindRow(fwRow)
        fangwutable = Nothing
        Forms("临时抄表").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Sub Click(ByVal e As Foxtable.RowColEventArgs)
        If e.Table.Rows.Count > 0 Then
            '这是鼠标左键点击事件
            Dim strp As Strip = e.Form.Strips("抄表管理")

            ' The strip is attached only while the table has rows.
            e.Form.Controls("抄表统计").ContextStrip = strp
        End If
    End Sub

    Sub MouseEnterCell(ByVal e As Foxtable.RowColEventArgs)

        If Not e.Col.IsNumeric OrElse Not IsNumeric(e.Col.Name) Then
            Return
        End If

        Dim tstr As String
        Dim yibiaotabs As Foxtable.DataTable = DataTables("yibiao")
        Dim drf As List(Of Foxtable.DataRow) = New List(Of Foxtable.DataRow)
        ' Sorting by addDate, then dushu, lists the tooltip lines in date order.
        drf = yibiaotabs.Select("freeID = " & e.Row("freeID") & "and roomID = " & e.Row("roomID"), "addDate ,dushu")
        Dim dat As DateTime
        For Each dr As Foxtable.DataRow In drf
            dat = dr("addDate")
            ' Only the month is compared, so readings from every year in that month are listed.
            If dat.Month = e.Col.Name Then
                tstr = tstr & "   抄表日期: " & dr("addDate") & "   读数: " & dr("dushu") & "   " & dr("gl") & "  " & vbCrLf
            End If
        Next

        e.Table.ShowToolTip(tstr, e.Row, e.Col)
    End Sub
    Sub MouseLeaveCell(ByVal e As Foxtable.RowColEventArgs)
        e.Table.HideToolTip()
    End Sub


    Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
        ' The built-in context menu is cancelled every time.
        e.Cancel = True
    End Sub

End Module
