' Event handlers for the rental program's Foxtable forms: switching the daily-management page, a
' meter-reading dialog and its close, a monthly charge summary per building, a caption toggle and
' a batch meter-reading save. They share data through named tables. The batch table
' 批量抄表_chaobiaoTable feeds both the dialog handler and the save handler, and both add rows to
' yibiao. The close handler discards whatever yibiao changes are still unsaved. The caption of
' button btn_sx picks the dialog's mode, and clicking it again after a save refreshes the batch
' list. Option Compare Text makes every string comparison in the module case-insensitive.
Option Compare Text

Imports Foxtable.Util
Imports Foxtable.Json
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Windows.Forms

Partial Public Module UserCode


    '页面切换事件
    Public Sub AgMkUMosTNI3OAA1n(ByVal e As Foxtable.ControlEventArgs)
        ' PerformClick runs the status-check button's click code at once, so status is refreshed
        ' before the rest of the page setup.
        Dim myButton_状态检查 As Foxtable.WinForm.Button = Foxtable.Forms("日常管理").Controls("Btn_状态检查")
        myButton_状态检查.PerformClick()

        Dim myButton As Foxtable.WinForm.Button = Foxtable.Forms("日常管理").Controls("操作按钮")

        ' Only these two node names show the action button, and it takes the node name as its
        ' caption; selecting 门匙管理 shows a button labelled 门匙管理.
        If e.Sender.SelectedNode.Name = "订房管理" Or e.Sender.SelectedNode.Name = "门匙管理" Then
            myButton.Visible = True
            myButton.Text = e.Sender.SelectedNode.Name
        Else
            myButton.Visible = False
        End If



        '初始化查询条件
        Select Case e.Sender.SelectedNode.Name
            ' These two nodes need nothing opened here; the other two listed nodes each open their
            ' own form.
            Case "订房管理"
            Case "门匙管理"

            Case "使用情况统计"

                Foxtable.Forms("家具统计").Open()

            Case "欠费催租短信"

                Foxtable.Forms("短信管理").Open()

        End Select


        '初始化标记
        If e.Sender.SelectedNode.Name.Contains("=") = False Then
            Foxtable.Forms("日常管理").Controls("选择说明").Text = e.Sender.SelectedNode.Text
        Else
            Foxtable.Forms("日常管理").Controls("选择说明").Text = ""
        End If

        ' The search box is reset to its hint text on every page switch.
        Foxtable.Forms("日常管理").Controls("TextBox1").Text = "输入房号,租客姓名或电话查找"


    End Sub

    'form抄表
    Public Sub AO9pfK5BA1ZnVrJr2(ByVal e As Foxtable.FormEventArgs)

        Dim table_chaobiaoTable As Foxtable.Table = Foxtable.Tables("批量抄表_chaobiaoTable")

        Dim myButton As Foxtable.WinForm.Button = Foxtable.Forms("批量抄表").Controls("btn_sx")
        ' The dialog title copies btn_sx's caption, and the Select below branches on that title,
        ' so the button text decides which mode the dialog runs in.
        e.Form.Text = myButton.Text

        '获取一表列row
        Dim table_yibiao As Foxtable.Table = Foxtable.Tables("yibiao")
        Dim rowChat As Foxtable.Row = Foxtable.Tables("批量抄表_chaobiaoTable").Current
        ' The matching meter row is the one whose ID equals cbID of the current batch row (none
        ' where the row has no cbID, as rows not read this month).
        Dim findRow As Foxtable.DataRow = table_yibiao.DataTable.Find("ID = " & Val(rowChat("cbID")))

        ' Binding the two text boxes to the batch table makes them show the room and meter names
        ' of the current batch row.
        e.Form.Controls("房间名称").BindingField = "批量抄表_chaobiaoTable.roomName"
        e.Form.Controls("仪表名称").BindingField = "批量抄表_chaobiaoTable.ybName"

        Select Case e.Form.Text

            Case "更正"

                ' 更正 moves the yibiao cursor to the matched reading and marks it 更正, unless it is
                ' already 换表, so a meter-change record keeps its type.
                table_yibiao.Position = table_yibiao.FindRow(findRow)
                If table_yibiao.Current("gl") <> "换表" Then

                    table_yibiao.Current("gl") = "更正"

                End If


            Case "补录", "换表", "单个录入"

                ' The three entry modes add a new yibiao row that copies the IDs, names and price
                ' from the current batch row and dates it with riqi. The mode is kept in gl, which
                ' is left empty for 单个录入.
                Dim rowNew As Foxtable.Row
                rowNew = table_yibiao.AddNew()
                rowNew("ID") = rowNew("_Identify")
                rowNew("roomID") = rowChat("roomID")
                rowNew("lfID") = rowChat("lfID")
                rowNew("freeID") = rowChat("freeID")
                rowNew("senID") = rowChat("senID")

                rowNew("freeName") = rowChat("freeName")
                rowNew("freeType") = rowChat("freeType")
                rowNew("addDate") = rowChat("riqi")
                rowNew("ybName") = rowChat("ybName")
                rowNew("Price") = rowChat("Price")

                Select Case e.Form.Text

                    Case "补录"
                        rowNew("gl") = "补录"

                    Case "单个录入"
                        rowNew("gl") = ""

                    Case "换表"
                        rowNew("gl") = "换表"

                End Select


            ' 删除 only moves the yibiao cursor onto the matched reading.
            Case "删除"
                table_yibiao.Position = table_yibiao.FindRow(findRow)

        End Select


    End Sub


    'form关闭
    Public Sub AoWWLKvTAFEMpVu3D(ByVal e As Foxtable.FormEventArgs)
        ' Closing discards every yibiao change not yet saved, including rows added or marked by
        ' the dialog's open handler.
        DataTables("yibiao").RejectChanges()

    End Sub

    '格式化
    Public Sub AMc4VeRLDyq0Z3QZm(ByVal e As Foxtable.FormattingEventArgs)
        ' Shows the raw value as text, without any formatting.
        e.Text = e.Value
    End Sub

    '选择设定日期
    Public Sub AA2GFatnTVk2QV7Qt(ByVal e As Foxtable.ControlEventArgs)
        ' Choosing a date clears both the remark text and the second drop box.
        e.Form.Controls("Text_tfbz").Text = ""
        e.Form.Controls("DropBox2").Text = ""
    End Sub

    '本月收费情况
    Public Sub AmVZ0OMF9SwaVhh0m(ByVal e As Foxtable.ControlEventArgs)


        Dim myTable_fangwu As Foxtable.Table = Foxtable.Tables("fangwuTable")
        Dim myTable_receiptList As Foxtable.Table = Foxtable.Tables("ChargeDetails")

        Dim monthTable As Foxtable.Table = Foxtable.Tables("财务中心_Table_本月情况")

        '获取控件
        Dim myComb_bylf As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_bylf")
        Dim myComb_bynf As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_bynf")
        Dim myComb_byyf As Foxtable.WinForm.ComboBox = e.Form.Controls("Comb_byyf")

        '获取条件
        Dim rows_louItem As List(Of Foxtable.DataRow) = New List(Of Foxtable.DataRow)
        Dim rows_receiptOnDateItem As List(Of Foxtable.DataRow) = New List(Of Foxtable.DataRow)
        Dim lieName As String


        Dim row_louItem As Foxtable.DataRow = myComb_bylf.SelectedItem

        ' Choosing 全部楼房 skips the whole body, so the summary table is neither cleared nor rebuilt.
        If myComb_bylf.Value = "全部楼房" Then
        Else
            If row_louItem IsNot Nothing Then
                ' The rooms taken are those of the selected building that are in use and have
                ' levelType 房间. With no selected item, the list stays empty and the table is
                ' simply cleared.
                rows_louItem = myTable_fangwu.DataTable.Select("louID = " & row_louItem("ID") & " and usingState = 1 and levelType = '房间'")
            End If

            '获取年月数
            Dim nian As Integer
            Dim yue As Integer
            Dim yearMonth As DateTime
            Dim LastYearMonth As DateTime
            nian = CInt(myComb_bynf.Value)
            yue = CInt(myComb_byyf.Value)
            ' The range runs from day 1 to the month's last day; month 2 of a leap year gives days
            ' 1 to 29.
            yearMonth = New DateTime(nian, yue, 1)
            LastYearMonth = New DateTime(nian, yue, Date.DaysInMonth(nian, yue))



            ' Redraw stays off while all rows are deleted and rebuilt, and it is resumed after the
            ' room loop.
            monthTable.StopRedraw()
            monthTable.DataTable.DeleteFor("")


            '根据楼栋遍历房间
            For Each row_fangjian As Foxtable.DataRow In rows_louItem

                'row_fangjian 根据楼栋 房间
                '找到房间对应的收费记录
                rows_receiptOnDateItem = myTable_receiptList.DataTable.Select("roomID = " & row_fangjian("ID") & " And Houston = 1 and State = '正常' And addDate >= #" & yearMonth & "# and addDate <= #" & LastYearMonth & "#")

                ' The receipts fetched just above are the room's 正常 records with Houston = 1 that
                ' are dated inside the month. Each room gets one summary row.
                Dim monthRow As Foxtable.Row
                monthRow = monthTable.AddNew()


                Dim row_fangwu As Foxtable.DataRow
                Dim row_kehu As Foxtable.DataRow
                Dim totalHjNian As Double

                ' The floor name comes from the room's parent row, found through fuID.
                row_fangwu = myTable_fangwu.DataTable.Find("ID = " & row_fangjian("fuID"))
                If row_fangwu IsNot Nothing Then
                    monthRow.Item("所在楼层") = row_fangwu("fwName")
                End If
                monthRow.Item("房间名称") = row_fangjian("fwName")

                row_kehu = DataTables("RentManagement").Find("roomID = " & row_fangjian("ID"))
                ' A room with no rent record keeps only its floor and room names, and its charge
                ' columns and 合计 are left unset.
                If row_kehu Is Nothing Then
                    Continue For
                End If

                ' The variable is reused: the rent row gives customerID, which then finds the
                ' customer row.
                row_kehu = DataTables("customerInfo").Find("ID = " & row_kehu("customerID"))
                If row_kehu IsNot Nothing Then
                    monthRow.Item("当前住户") = row_kehu("customerName")
                End If

                totalHjNian = 0

                '遍历列
                '比对每一列所对应的收费记录的总数
                '找到收费类型

                For Each myColNian As Foxtable.Col In monthTable.Cols


                    '列所对应的收费类型
                    If myColNian.IsNumeric = False Then
                        ' Only numeric columns hold charges, and each column name must equal a
                        ' receipt's freeName.
                        Continue For
                    End If

                    '遍历每一行
                    For Each row_receiptOnDateItem As Foxtable.DataRow In rows_receiptOnDateItem
                        '相等赋值 monthRow< row_receiptDate
                        If row_receiptOnDateItem("opType") = "收费" And row_receiptOnDateItem("freeName") = myColNian.Name Then
                            ' Each 收费 receipt whose freeName matches the column adds xiaoji both
                            ' to the cell and to the room total. Receipts of 30 and 20 for one fee
                            ' give 50. lieName gains the column name on each hit, so a name can
                            ' repeat.
                            monthRow.Item(myColNian.Name) = monthRow.Item(myColNian.Name) + row_receiptOnDateItem("xiaoji")
                            totalHjNian = totalHjNian + row_receiptOnDateItem("xiaoji")
                            lieName = lieName + myColNian.Name + ","
                        End If

                        '是否含"."（水表情况)
                        If myColNian.Name.Contains(".") Then
                            ' A column name containing "." gathers 退费 receipts whose freeName
                            ' equals the column name with its leading and trailing dots trimmed.
                            If row_receiptOnDateItem("opType") = "退费" And row_receiptOnDateItem("freeName") = myColNian.Name.Trim("."c) Then
                                monthRow.Item(myColNian.Name) = monthRow.Item(myColNian.Name) + row_receiptOnDateItem("xiaoji")
                                totalHjNian = totalHjNian + row_receiptOnDateItem("xiaoji")
                                lieName = lieName + myColNian.Name + ","
                            End If
                        End If

                    Next

                    If monthRow.Item(myColNian.Name) = 0 Then
                        monthRow.Item(myColNian.Name) = 0
                    End If


                Next

                ' 合计 is the sum of every xiaoji added for the room, whether from a charge or a
                ' refund.
                monthRow.Item("合计") = totalHjNian
            Next

            ' lieName now lists every column that received a value, followed by 合计, and both
            ' subtotal groups total these columns.
            lieName = lieName + "合计"
            monthTable.ResumeRedraw()

            Dim myCheck_Month As Foxtable.WinForm.CheckBox
            myCheck_Month = e.Form.Controls("Check_本月筛选")
            ' When the box is checked, rooms whose total is zero are hidden.
            If myCheck_Month.Checked Then
                Tables("财务中心_Table_本月情况").Filter = "合计 <> 0"
            Else
                Tables("财务中心_Table_本月情况").Filter = ""
            End If


            Dim myTable As Foxtable.Table = Foxtable.Tables("财务中心_Table_本月情况")
            ' Old groups are cleared first. One group subtotals per floor with a caption such as
            ' "X 小计", and a second group on "*" adds the 总计 grand total.
            myTable.SubtotalGroups.Clear()

            myTable.GroupAboveData = e.Form.Controls("IsAbove_本月情况").Checked
            myTable.TreeVisible = True
            myTable.SpillNode = True


            Dim group As New Foxtable.SubtotalGroup
            group.Aggregate = Foxtable.AggregateEnum.Sum
            group.GroupOn = "所在楼层"
            group.TotalOn = lieName
            group.Caption = "{0} 小计"
            myTable.SubtotalGroups.Add(group)
            group = New Foxtable.SubtotalGroup
            group.Aggregate = Foxtable.AggregateEnum.Sum
            group.GroupOn = "*"
            group.TotalOn = lieName
            group.Caption = "总计"
            myTable.SubtotalGroups.Add(group)



            myTable.Subtotal(False)
        End If

    End Sub

    '显示光标位置
    Public Sub AB2jVY9Ru3en92rxW(ByVal e As Foxtable.ControlEventArgs)
        ' Shows the caret index of the sending text box.
        e.Form.Controls("光标位置").Text = e.Sender.SelectionStart
    End Sub

    Public Sub A39KntAWamWuHpAEy(ByVal e As Foxtable.ControlMouseEventArgs)

    End Sub

    '隐藏列表标题
    Public Sub ApGWuffKj2ibDY8vQ(ByVal e As Foxtable.ControlEventArgs)
        Dim ps As String
        ' Developers toggle the captions directly. Other users can do so only while holding
        ' Control and entering the fixed password; a cancel or a wrong password does nothing.
        If Foxtable.User.Type = Foxtable.UserTypeEnum.Developer Then
            Foxtable.TableCaptionVisible = Not Foxtable.TableCaptionVisible  '隐藏列表标题
        ElseIf Foxtable.ModifierKey = Keys.Control Then
            If Foxtable.InputPassword(ps, "提示", "请输入密码:") Then
                If ps = "YOUR_PASSWORD" Then
                    Foxtable.TableCaptionVisible = Not Foxtable.TableCaptionVisible  '隐藏列表标题
                End If
            End If
        End If
    End Sub


    '批量抄表
    Public Sub AZ3y46pQOVSI0RtzF(ByVal e As Foxtable.ControlEventArgs)

        'yibiao
        Dim myTable_yibiao As Foxtable.DataTable
        myTable_yibiao = DataTables("yibiao")

        Dim myTable_CostSetting As Foxtable.DataTable
        myTable_CostSetting = DataTables("CostSetting")

        Dim myTable_chaobiaoTable As Foxtable.DataTable
        ' The batch table is named after the form plus _chaobiaoTable, so the handler follows
        ' whichever form raised it.
        myTable_chaobiaoTable = DataTables(e.Form.Name + "_chaobiaoTable")

        '抄表申报单判断是否存在
        '判断申报日期的小于当前日期min判断

        If myTable_chaobiaoTable.DataRows.Count = 0 Then
            ' With no batch rows at all, nothing is checked and nothing is saved.
            MessageBox.Show("当前没选择任何数据!")
            Exit Sub
        End If

        Dim row_tempDushu As Foxtable.DataRow
        Dim date_riqi As Date

        ' The first pass only validates the selected rows. The first row that fails shows its
        ' message and exits before any row is added.
        For Each row_tempDushu In myTable_chaobiaoTable.Select("xuan = 1")

            ' A reading dated in the current month is refused when yibiao has no earlier reading
            ' for the same room and fee; the base reading must first be entered with an earlier
            ' date.
            date_riqi = row_tempDushu("riqi")

            '读数比对
            If myTable_yibiao.Find("roomID = " & row_tempDushu("roomID") & "and freeName = '" & row_tempDushu("freeName") & "'") Is Nothing And date_riqi.Month = Date.Today.Month Then
                MessageBox.Show(row_tempDushu("roomName") & "  未录入表底读数!请先录入表底读数!" & vbCrLf & "操作步骤:" & vbCrLf & _
                "1.将抄表日期设置未本月之前任何月份:" & vbCrLf & _
                "2.录入表底读数,点击保存即可!")

                Exit Sub
            End If

            If row_tempDushu.IsNull("dushu") Then
                MessageBox.Show(row_tempDushu("roomName") & "  未录入本月读数!请输入数值!")
                Exit Sub
            End If

            ' A reading below the previous one is refused, as 120 after 150; an equal reading
            ' passes.
            If row_tempDushu("dushu") < row_tempDushu("preDushu") Then
                MessageBox.Show(row_tempDushu("roomName") & "  的本月读数小于上月读数!请重新输入数值!")
                Exit Sub
            End If

            ' And binds tighter than Or, so this refuses a later year, or the current year with a
            ' later month.
            If date_riqi.Year > Date.Today.Year Or date_riqi.Year = Date.Today.Year And date_riqi.Month > Date.Today.Month Then
                MessageBox.Show(row_tempDushu("roomName") & "  的抄表日期似乎大于当前日期!请重新输入数值!")
                Exit Sub
            End If

        Next


        Dim Result As DialogResult

        Result = MessageBox.Show("您确认保持抄表数据吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)


        ' Any answer other than Yes shows a notice and leaves without writing.
        If Result = DialogResult.Yes Then
        Else
            MessageBox.Show("未保持抄表数据!", "提示")
            Exit Sub
        End If

        Dim rowNew As Foxtable.DataRow
        Dim row_ChaoBiao As Foxtable.DataRow

        ' The second pass adds one yibiao row per selected batch row, carrying its reading and
        ' date. Save then stores them, and clicking btn_sx refreshes the list.
        For Each row_ChaoBiao In myTable_chaobiaoTable.Select("xuan = 1")
            rowNew = myTable_yibiao.AddNew()
            rowNew("ID") = rowNew("_Identify")
            rowNew("roomID") = row_ChaoBiao("roomID")
            rowNew("senID") = row_ChaoBiao("senID")
            rowNew("rentID") = row_ChaoBiao("rentID")
            rowNew("freeID") = row_ChaoBiao("freeID")
            rowNew("ybName") = row_ChaoBiao("ybName")
            rowNew("freeName") = row_ChaoBiao("freeName")
            rowNew("freeType") = row_ChaoBiao("freeType")
            rowNew("lfID") = row_ChaoBiao("lfID")
            rowNew("Price") = row_ChaoBiao("Price")
            rowNew("dushu") = row_ChaoBiao("dushu")
            rowNew("addDate") = row_ChaoBiao("riqi")

        Next


        myTable_yibiao.Save()

        MessageBox.Show("抄表成功!")
        Dim myButton As Foxtable.WinForm.Button = e.Form.Controls("btn_sx")
        myButton.PerformClick()


    End Sub

    '抄表格式化
    Public Sub AZ5BFjvOEni4UxwGU(ByVal e As Foxtable.FormattingEventArgs)

        ' Dates are shown as year, month and day with two-digit month and day, followed by the
        ' Chinese unit characters.
        e.Text = Format(e.Value, "yyyy年MM月dd日")

    End Sub


End Module
