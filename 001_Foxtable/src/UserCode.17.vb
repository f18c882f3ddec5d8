' Event handlers for forms over a building, floor and room hierarchy held in fangwuTable. The
' top-level rows (fuID = 0) are buildings, their children are floors, and the floors' children are
' rooms. One handler joins equipment rows from shebei to that hierarchy to fill a merged,
' subtotalled statistics grid. Another builds a building, floor and room tree filtered by rental
' state, and a form-load handler builds a twelve-month meter table. Several handlers do their work
' by calling PerformClick on other buttons, so they depend on those buttons' click handlers.
' Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports Foxtable.WinForm
Imports System.Linq
Imports System.Windows.Forms
Imports Foxtable.Lib
Imports C1.Win.C1Command

Partial Module UserCode

    ''' <summary>
    ''' Rebuilds the grid in three steps: it defines the columns, configures merging from the
    ''' checked radio button, then adds one row for each shebei row whose roomID resolves to a room.
    ''' After that it shows either plain grand totals or nested subtotal groups.
    ''' </summary>
    Public Sub Af0hS3btu8ARPNKc2(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As New Foxtable.DataTableBuilder("家具统计")
        Dim ct As Foxtable.WinForm.ComboBox = e.Form.Controls("Com_lf")
        ' Returning here leaves the grid untouched, so it keeps its previous data and layout.
        If ct.SelectedValue Is Nothing Then
            Return
        End If

        With dt
            .AddDef("lf", GetType(String), "", "楼房")
            .AddDef("lc", GetType(String), "", "楼层")
            .AddDef("roomN", GetType(String), "", "房间")
            .AddDef("shebeiType", GetType(String), "", "设备类型")
            .AddDef("shebeiName", GetType(String), "", "设备名称")
            .AddDef("shuliang", GetType(Integer), "", "数量")

            .AddDef("zongjia", GetType(Double), "", "总价")
        End With

        Dim t As Foxtable.Table = Tables(e.Form.Name & "_Table1")
        t.DataSource = dt.BuildDataSource
        Dim c As Foxtable.Col

        For Each c In t.Cols
            c.TextAlign = TextAlignEnum.Center
        Next
        With t
            .MergeMode = Foxtable.MergeModeEnum.Always
            .MergeCols.Clear()
            ' If none of the three radio buttons is checked, the merge columns stay cleared and
            ' the column layout is not changed.
            If e.Form.Controls("rad_按家电类型").Checked Then
                t.SetColVisibleWidth("shebeiType|160|shebeiName|160|roomN|160|shuliang|160|zongjia|160")
                .MergeCols.Add("shebeiType")
                .MergeCols.Add("shebeiName")

                .MergeSort = "shebeiType,shebeiName"
            ElseIf e.Form.Controls("rad_按房间统计").Checked Or e.Form.Controls("rad_不统计").Checked Then

                ' Only the all-buildings choice shows the building column and merges on it; a
                ' single building would merge into one block anyway.
                If ct.SelectedValue = "全部楼房" Then
                    t.SetColVisibleWidth("lf|160|lc|160|roomN|160|shebeiType|160|shebeiName|160|shuliang|160|zongjia|160")
                    .MergeCols.Add("lf")
                Else
                    t.SetColVisibleWidth("lc|160|roomN|160|shebeiType|160|shebeiName|160|shuliang|160|zongjia|160")
                End If

                .MergeCols.Add("lc")
                .MergeCols.Add("roomN")

                .MergeSort = "lf,lc,roomN"
            End If

            .AllowMerge = True
        End With

        Dim sb As Foxtable.Table = Tables("shebei")
        ' This return happens after the new empty data source has been bound, so the grid is left
        ' empty but keeps its new layout.
        If DataTables("fangwuTable").DataRows.Count = 0 Then
            Return
        End If
        Dim d As Foxtable.DataTable = DataTables("fangwuTable")
        Dim dr, drf, bd, drs As Foxtable.DataRow
        Dim r As Foxtable.Row
        Dim dl As List(Of Foxtable.DataRow)
        dl = New List(Of Foxtable.DataRow)
        Dim dl1 As List(Of Foxtable.DataRow)
        dl1 = New List(Of Foxtable.DataRow)
        t.DataTable.DataRows.Clear(True)
        ' Redraw stays suspended while the rows are added and is resumed after both branches.
        t.StopRedraw()
        If ct.SelectedValue = "全部楼房" Then

            For Each drf In sb.DataTable.DataRows

                ' The roomID value is concatenated into the filter, so it must be numeric.
                ' Equipment rows whose room is not found are skipped.
                bd = d.Find("ID = " & drf.Item("roomID"))
                If Not bd Is Nothing Then
                    r = t.AddNew()

                    ' The room's louID points to its building row and its fuID to its floor row.
                    ' For example, a room with louID 1 and fuID 5 takes lf from row 1 and lc from
                    ' row 5.
                    r.Item("lf") = d.Find("ID = " & bd.Item("louID"))("fwName")
                    r.Item("lc") = d.Find("ID = " & bd.Item("fuID"))("fwName")
                    r.Item("roomN") = bd.Item("fwName")
                    r.Item("shebeiType") = drf.Item("shebeiType")
                    r.Item("shebeiName") = drf.Item("shebeiName")
                    r.Item("shuliang") = drf.Item("shuliang")
                    r.Item("zongjia") = drf.Item("zongjia")

                End If
            Next
        Else
            For Each drs In sb.DataTable.DataRows
                bd = d.Find("ID = " & drs.Item("roomID"))

                If Not bd Is Nothing Then

                    ' Only a top-level row (fuID = 0) with the room's louID is looked up. The row
                    ' is kept only when that building's name equals the selected combo value.
                    dr = d.Find("ID = " & bd.Item("louID") & "and fuID = 0")
                    If dr.Item("fwName") = ct.SelectedValue Then
                        r = t.AddNew()
                        r.Item("lf") = d.Find("ID = " & bd.Item("louID"))("fwName")
                        r.Item("lc") = d.Find("ID = " & bd.Item("fuID"))("fwName")
                        r.Item("roomN") = bd.Item("fwName")
                        r.Item("shebeiType") = drs.Item("shebeiType")
                        r.Item("shebeiName") = drs.Item("shebeiName")
                        r.Item("shuliang") = drs.Item("shuliang")
                        r.Item("zongjia") = drs.Item("zongjia")
                    End If
                End If
            Next
        End If
        t.ResumeRedraw()

        ' In the no-statistics mode only quantity and total price get a grand total, and no
        ' subtotal groups are built.
        If e.Form.Controls("rad_不统计").Checked Then
            With t
                .Cols("shuliang").GrandTotal = True
                .Cols("zongjia").GrandTotal = True
                .GrandTotal = True
            End With
            Return

        End If


        ' Looked up by a fixed name rather than by the form name used for t above.
        Dim ntt As Foxtable.Table = Tables("家具统计_Table1")
        ntt.SubtotalGroups.Clear()
        ' Subtotal rows appear below the data rows they summarise.
        ntt.GroupAboveData = False
        ntt.TreeVisible = True
        ntt.SpillNode = True
        Dim sg As Foxtable.SubtotalGroup

        ' Groups are added from the innermost level outward. By room over all buildings this gives
        ' room, floor, building and then the grand total. By equipment type it gives name, type
        ' and then the grand total.
        sg = New Foxtable.SubtotalGroup
        sg.Aggregate = Foxtable.AggregateEnum.Sum

        sg.GroupOn = IIf(e.Form.Controls("rad_按家电类型").Checked, "shebeiName", "roomN")

        sg.TotalOn = "shuliang,zongjia"
        ' "{0}" shows the group value alone, while the outer levels append 小计 to it.
        sg.Caption = "{0}"

        ntt.SubtotalGroups.Add(sg)


        sg = New Foxtable.SubtotalGroup
        sg.Aggregate = Foxtable.AggregateEnum.Sum
        sg.GroupOn = IIf(e.Form.Controls("rad_按家电类型").Checked, "shebeiType", "lc")
        sg.TotalOn = "shuliang,zongjia"
        sg.Caption = "{0} 小计"
        ntt.SubtotalGroups.Add(sg)

        If ct.SelectedValue = "全部楼房" And e.Form.Controls("rad_按家电类型").Checked = False Then
            sg = New Foxtable.SubtotalGroup
            sg.Aggregate = Foxtable.AggregateEnum.Sum
            sg.GroupOn = "lf"
            sg.TotalOn = "shuliang,zongjia"
            sg.Caption = "{0} 小计"

            ntt.SubtotalGroups.Add(sg)
        End If

        sg = New Foxtable.SubtotalGroup
        sg.Aggregate = Foxtable.AggregateEnum.Sum
        ' "*" groups every row together, giving the single overall total row.
        sg.GroupOn = "*"
        sg.TotalOn = "shuliang,zongjia"
        sg.Caption = "总计"

        ntt.SubtotalGroups.Add(sg)

        ntt.Subtotal(False)

    End Sub

    Public Sub APx1Q8bN6X8XG1PMW(ByVal e As Foxtable.ControlEventArgs)

        Dim bt As Foxtable.WinForm.Button = e.Form.Controls("btn_chaxun")
        ' Reruns whatever the query button's click handler does.
        bt.PerformClick()

    End Sub
    '菜单树
    Public Sub AeJIptm1XYjUxeSOM(ByVal e As Foxtable.ControlEventArgs)
        Dim ft As Foxtable.Table = Tables("fangwuTable") '房屋信息表
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1") '树形控件

        ' The tree is cleared before the empty-data check, so with no rows it stays empty.
        tree.Nodes.Clear()
        Dim cdr, sfdr As Foxtable.WinForm.TreeNode
        Dim tj As String
        Dim dr, drf, bd As Foxtable.DataRow
        If ft.DataTable.DataRows.Count = 0 Then
            Return
        End If
        tree.StopRedraw()
        Dim txt As Object = e.Sender.Text
        ' If the sender text matches none of the three options, tj stays Nothing, which
        ' concatenates as an empty string and so behaves like 全部.
        If txt = "未租" Then
            tj = " and rentalState = 0"

        ElseIf txt = "已租" Then
            tj = " and rentalState = 1"
        ElseIf txt = "全部" Then
            tj = ""
        End If

        ' All three levels require usingState = 1 and IsBook = 0, but the rental filter tj applies
        ' only at room level.
        For Each dr In ft.DataTable.Select("[fuID] = 0 And usingState = 1 and IsBook = 0")

            cdr = tree.Nodes.Add(dr("ID"), dr("fwName"), "Home.ico")
            For Each drf In ft.DataTable.Select("[fuID] = " & dr("ID") & " And usingState = 1 and IsBook = 0")

                sfdr = cdr.Nodes.Add(drf("ID"), drf("fwName"), "Home.ico")

                For Each bd In ft.DataTable.Select("[fuID] = " & drf("ID") & " and usingState = 1 and IsBook = 0" & tj)
                    sfdr.Nodes.Add(bd("ID"), bd("fwName"), "Field.ico")

                Next
                ' Floors left with no matching rooms are removed, but buildings stay even when all
                ' their floors are removed.
                If sfdr.Nodes.Count = 0 Then
                    sfdr.Delete()
                End If
            Next
            cdr.Expand()
        Next
        tree.ResumeRedraw()
    End Sub

    Public Sub ALHEiCKDF6cqgKlTs(ByVal e As Foxtable.ControlEventArgs)

        ' This is set on every page change, before the empty-data check.
        Tables("基础设置_FreeTable").ExtendLastCol = True

        Dim fwt As Foxtable.DataTable = DataTables("fangwuTable")
        If fwt.DataRows.Count = 0 Then
            Return
        End If
        ' The page caption decides which page-specific setup runs.
        Dim p As Object = e.Sender.SelectedPage.Text
        If p = "楼房管理" Then
            Dim bd As Foxtable.WinForm.Button = CType(e.Form.Controls("btn_tree"), Foxtable.WinForm.Button)
            bd.PerformClick()
        ElseIf p = "费用管理" Then
            Dim com As Foxtable.WinForm.ComboBox = e.Form.Controls("freeloufang")
            com.SelectedIndex = 0
        ElseIf p = "个性设置" Then
            Dim dl As New List(Of Foxtable.DataRow)
            ' Each parameter row flagged 个性设置 = 1 names a control through paraName, and rows with
            ' no such control are ignored.
            dl = DataTables("parameter").Select("个性设置 = 1")
            Dim dr As Foxtable.DataRow
            For Each dr In dl
                If e.Form.Controls.Contains(dr("paraName")) Then
                    ' The control name picks the target property. 印章 gets an image file from
                    ' paraValue, the two checkbox controls get moren, and every other control gets
                    ' Value from paraValue.
                    If e.Form.Controls(dr("paraName")).Name = "印章" Then
                        e.Form.Controls(dr("paraName")).Imagefile = dr("paraValue")
                    ElseIf e.Form.Controls(dr("paraName")).Name = "打印签名印章" Then
                        e.Form.Controls(dr("paraName")).Checked = dr("moren")
                    ElseIf e.Form.Controls(dr("paraName")).Name = "票据印章" Then
                        e.Form.Controls(dr("paraName")).Checked = dr("moren")
                    Else
                        e.Form.Controls(dr("paraName")).Value = dr("paraValue")
                    End If

                End If

            Next

        End If
    End Sub

    Public Sub AC287c85fq5MPfEp7(ByVal e As Foxtable.ControlEventArgs)
        ' Replaces the box's text with the clipboard's text content.
        e.Form.Controls("TextBox2").Text = Clipboard.GetText()
    End Sub

    Public Sub AtlfjQKIk19iCaqe0(ByVal e As Foxtable.ControlEventArgs)
        Dim b As Foxtable.WinForm.Button
        With Tables("批量审查打单_Table_shenhe")
            ' Moves to the next row, then the 填数据 button refills the form from it; the handler at
            ' 274 does the same.
            .Position = .Position + 1
        End With
        b = e.Form.Controls("填数据")
        b.PerformClick()
    End Sub

    Public Sub AB9QseMN60qApNVGZ(ByVal e As Foxtable.ControlEventArgs)
        Dim b As Foxtable.WinForm.Button
        With Tables("批量审查打单_Table_shenhe")
            .Position = .Position + 1
        End With
        b = e.Form.Controls("填数据")
        b.PerformClick()
    End Sub


    ''' <summary>
    ''' On load, builds the meter statistics table: ID columns, name columns and twelve month
    ''' columns named "1" to "12". It then selects the first building if one exists.
    ''' </summary>
    Public Sub AqEWrtcyW6LLbWMYF(ByVal e As Foxtable.FormEventArgs)
        Dim t As Foxtable.Table
        t = Tables(e.Form.Name & "_" & "抄表统计")
        Dim dtB As New Foxtable.DataTableBuilder("抄表统计")
        With dtB
            .AddDef("roomID", GetType(Integer), "", "房间ID")
            .AddDef("freeID", GetType(Integer), "", "费用ID")
            .AddDef("senID", GetType(Integer), "", "费用ID")

            .AddDef("LCName", GetType(String), 32, "", "楼层名称")
            .AddDef("fwName", GetType(String), 32, "", "房间名称")
            .AddDef("freeName", GetType(String), 32, "", "费用名称")

            Dim i As Integer
            For i = 1 To 12
                Select Case i
                    Case 1, 2, 3
                        ' Captions group the months by quarter, so column "5" is captioned 二季度_5月.
                        .AddDef("" & i, GetType(Double), "", "一季度_" & i & "月")
                    Case 4, 5, 6
                        .AddDef("" & i, GetType(Double), "", "二季度_" & i & "月")
                    Case 7, 8, 9
                        .AddDef("" & i, GetType(Double), "", "三季度_" & i & "月")
                    Case 10 To 12
                        .AddDef("" & i, GetType(Double), "", "四季度_" & i & "月")
                End Select
            Next
            .Build(True)

            Dim str As String
            Dim j As Integer
            For j = 1 To 12
                ' str starts as Nothing, which concatenates as empty. The loop yields
                ' "1|100|2|100|…|12|100|", and the Trim drops the trailing pipe so each month
                ' column is 100 wide.
                str += "" & j & "|100|"
            Next j
            str = str.Trim("|"c)
            With t
                .DataSource = dtB.BuildDataSource
                .SetColVisibleWidth("LCName|100|fwName|120|freeName|120|" & str)
                .AllowResizeColumn = False
                .GrandTotal = True
                Dim c As Foxtable.Col
                For Each c In .Cols
                    c.TextAlign = TextAlignEnum.Center
                    ' Only the month columns have numeric names, so only they get grand totals;
                    ' roomID and the other ID columns do not.
                    If IsNumeric(c.Name) Then
                        .Cols(c.Name).GrandTotal = True
                    End If
                Next
                Call Functions.Execute("DrowTable", .Name)
            End With
        End With
        Dim combo As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_选楼房")
        ' SelectedIndex is only set when at least one top-level building row exists.
        If DataTables("fangwuTable").Select("fuID = 0").Count > 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    Public Sub A9zgnGbp4ZWElZYBy(ByVal e As Foxtable.StripItemEventArgs)
        ' The clicked menu item's name chooses which form to open.
        Select Case e.StripItem.Name
            Case "水电分析"

                Forms("单房水电分析").Open()

            Case "抄表明细"


                Forms("临时抄表").Open()

        End Select
    End Sub

    Public Sub AWoZemBjbiEEl8OCw(ByVal e As Foxtable.ControlEventArgs)
        ' Single quotes in the typed name are doubled so they cannot break the filter string. The
        ' dropdown opens only when an exact customer name is found.
        Dim dr As Foxtable.DataRow = DataTables("customerInfo").Find("customerName = '" & Replace(e.Sender.Text, "'", "''") & "'")
        If dr Is Nothing = False Then
            e.Sender.OpenDropDown()
        End If
    End Sub

    '增加新记录
    Public Sub AxdTE9youMVtDFxKD(ByVal e As Foxtable.ControlEventArgs)
        ' Adds a refund row with default values for the current room, then refreshes the summary
        ' record from the refund rows.
        Dim wt As Foxtable.Table = Tables("Waterfee")
        Dim ft As Foxtable.Table = Tables("fangwuTable")
        Dim rt As Foxtable.Table = Tables("RentManagement")
        With Tables(e.Form.Name & "_tfTable")

            .AddNew()
            .Current("freeName") = "请选择费用."
            .Current("Unit") = "元"
            ' The room comes from whatever row is current in fangwuTable.
            .Current("roomID") = ft.Current.Item("ID")
            .Current("Price") = .Current("xiaoji")
            .Current("shuliang") = 1
            .Current("freeType") = "退费"
            .GrandTotal = True
            .Cols("xiaoji").GrandTotal = True
        End With
        If Tables(e.Form.Name & "_tfTable").Rows.Count > 0 Then
            With Tables(e.Form.Name & "_tfzongjiTab")

                ' The serial is the Waterfee row count plus one, padded to seven digits, so 41
                ' rows give "0000042".
                .Current("Serial") = Format(DataTables("Waterfee").DataRows.Count + 1, "0000000")
                .Current("payDate") = Date.Today
                .Current("payment") = "现金"
                .Current("Receivable") = Tables(e.Form.Name & "_tfTable").Compute("sum(xiaoji)")
                ' Receivable and paid both start as the sum of xiaoji, so Arrears starts at zero.
                .Current("paid") = Tables(e.Form.Name & "_tfTable").Compute("sum(xiaoji)")
                .Current("Arrears") = .Current("Receivable") - .Current("paid")
            End With
        End If

    End Sub


    '保存
    Public Sub A49RWGw0LboHqUSEx(ByVal e As Foxtable.ControlEventArgs)

        ' Saving happens before the refreshes, so both forms reload the saved data.
        DataTables("fangwuTable").Save()

        Dim btf As Foxtable.WinForm.Button = e.Form.Controls("btn_sx")
        btf.PerformClick()

        ' The other form's refresh button is clicked only when that form is open.
        If Forms("日常管理").Opened = True Then
            Dim btn As Foxtable.WinForm.Button = Forms("日常管理").Controls("fw_sx_cz")
            btn.PerformClick()
        End If

        MessageBox.Show("保存成功!", "提示")

    End Sub


End Module
