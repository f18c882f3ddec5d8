Imports System.Reflection

''' <summary>Fee settings and parameters: the parameter grids, print settings, the fee grids.</summary>
Public Class FeesTests

    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>Clicks a cell of a grid as the mouse does.</summary>
    Private Shared Sub ClickCell(t As Table, row As Integer, col As String)
        Dim cell As New DataGridViewCellEventArgs(t.Cols(col).Index, row)
        GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(t.Grid, {cell})
    End Sub

    ''' <summary>Starts typing into a cell; False where the grid refuses the edit.</summary>
    Private Shared Function CanEdit(t As Table, row As Integer, col As String) As Boolean
        t.Select(row, t.Cols(col).Index)
        t.StartEditing()
        Dim editing As Boolean = t.Grid.IsCurrentCellInEditMode
        t.Grid.CancelEdit()
        t.Grid.EndEdit()
        Return editing
    End Function

    <Fact>
    Public Sub ParameterGridsGiveValueListsLockNamesAndTrimUses()
        Run(Sub()
                OpenProject()
                OO_00oOO.ConfigBar.Items("系统设置").PerformClick()
                Dim t As Table = OO_00oOO.Tables("系统设置_Table1")
                Assert.Equal(3, t.Rows.Count)
                Dim lists As String(,) = {{"小数处理", "正常计算|四舍五入|小数抹零|小数进位"}, {"保留小数位数", "2 位|1 位|0 位|不处理"}, {"默认收费方式", "现金|转账|微信|支付宝"}}
                For i As Integer = 0 To 2
                    Dim r As Integer = t.FindRow("paraName = '" & lists(i, 0) & "'")
                    ClickCell(t, r, "paraValue")
                    Assert.Equal(lists(i, 1), t.Cols("paraValue").ComboList)
                Next
                Assert.False(CanEdit(t, 0, "paraName"))
                Assert.False(CanEdit(t, 0, "moren"))
                Assert.True(CanEdit(t, 0, "paraValue"))
                t.Rows(t.FindRow("paraName = '默认收费方式'"))("paraValue") = "微信"
                Assert.Equal("微信", OO_00oOO.DataTables("parameter").Find("paraName = '默认收费方式'")("paraValue"))

                ' The main parameter table leaves the names editable; a use loses its outer dashes.
                Dim main As Table = OO_00oOO.Tables("parameter")
                Assert.True(CanEdit(main, main.FindRow("paraName = '房屋用途'"), "paraName"))
                main.Rows(main.FindRow("paraName = '房屋用途'"))("paraValue") = "--商铺-住宅-"
                Assert.Equal("商铺-住宅", OO_00oOO.DataTables("parameter").Find("paraName = '房屋用途'")("paraValue"))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub PrintSettingsListPrintersAndPresetsFillSizes()
        Run(Sub()
                OpenProject()
                OO_00oOO.Forms("打印设置").Open()
                ' The installed printers are listed; the stored (empty) printer name replaces the first.
                Assert.Equal(1, Control("打印设置", "PrinterName").Items.Count)
                Assert.Equal("PDF", Control("打印设置", "PrinterName").Items(0))
                Assert.Null(Control("打印设置", "PrinterName").Value)
                Control("打印设置", "PrinterName").Value = "PDF"
                Assert.Equal(210.6, Control("打印设置", "Width").Value)
                Assert.True(Control("打印设置", "Rad_纵向").Checked)
                Control("打印设置", "纸张").Value = "三等份"
                Assert.Equal({241.0, 93.0, 16.0, 15.0, 2.0, 0.0}, {"Width", "Height", "LeftMargin", "RightMargin", "TopMargin", "BottomMargin"}.Select(Function(n) CDbl(Control("打印设置", n).Value)).ToArray())
                Assert.False(Control("打印设置", "Width").Enabled)
                Control("打印设置", "纸张").Value = "自定义"
                Assert.True(Control("打印设置", "Width").Enabled)
                CloseProject()
            End Sub)
    End Sub
End Class
