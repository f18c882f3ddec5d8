''' <summary>Buildings, floors and rooms: 基础设置's tree and menu, 编辑楼房, the batch edit grid.</summary>
Public Class RoomsTests

    Private Shared Function Form(name As String) As WinForm.Form
        Return OO_00oOO.Forms(name)
    End Function

    Private Shared Function Tree() As WinForm.TreeView
        Return Form("基础设置").Controls("fwTree")
    End Function

    Private Shared Function Rows(filter As String) As List(Of DataRow)
        Return OO_00oOO.DataTables("fangwuTable").Select(filter, "ID")
    End Function

    <Fact>
    Public Sub AddsABuildingWithItsFeeItemsAndFloorsAndRefusesADuplicateName()
        Run(Sub()
                OpenProject()
                Form("基础设置").Open()
                Form("基础设置").Controls("新增楼房").PerformClick()
                Dim edit As WinForm.Form = Form("编辑楼房")
                Assert.Equal("新增楼房", edit.Text)
                Assert.Equal("在【我的楼房】下添加楼房", edit.Controls("shuoming").Text)
                Type("3")
                edit.Controls("btn_free").PerformClick()
                edit.Controls("TextName").Value = "A座"
                edit.Controls("确定").PerformClick()
                Assert.False(edit.Opened)

                Dim building As DataRow = Rows("fuID = 0").Single()
                Assert.Equal("A座", building("fwName"))
                Assert.Equal("楼房", building("levelType"))
                Dim fees As List(Of DataRow) = OO_00oOO.DataTables("CostSetting").Select("roomID = " & building("ID"), "senID")
                Assert.Equal({1, 2, 3}, fees.Select(Function(r) CInt(r("senID"))))
                Assert.All(fees, Sub(r) Assert.Equal(0, CInt(r("lfID"))))

                Given.Floor(CInt(building("ID")), "1层")
                Given.Floor(CInt(building("ID")), "2层")
                Dim node As WinForm.TreeNode = Tree().Nodes(0).Nodes(0)
                Assert.Equal("A座", node.Text)
                Assert.Equal({"1层", "2层"}, node.Nodes.Select(Function(n) n.Text))
                Assert.Equal({"1层", "2层"}, Rows("fuID = " & building("ID")).Select(Function(r) CStr(r("fwName"))))
                Assert.All(Rows("fuID = " & building("ID")), Sub(r) Assert.Equal(building("ID"), r("louID")))

                ' The same names again: the building and the floor are refused, nothing is added.
                Form("基础设置").Controls("新增楼房").PerformClick()
                edit.Controls("TextName").Value = "A座"
                edit.Controls("确定").PerformClick()
                Assert.Equal("已经存在相同名称的楼房了,请使用其他名字!", Messages.Last())
                edit.Close()
                Given.SelectNode(CInt(building("ID")))
                Form("基础设置").Controls("新增楼层").PerformClick()
                Assert.Equal("在【 A座 】添加楼层", edit.Controls("shuoming").Text)
                edit.Controls("TextName").Value = "1层"
                edit.Controls("确定").PerformClick()
                Assert.Equal("已经存在相同名称的楼层了,请使用其他名字!", Messages.Last())
                edit.Close()
                Assert.Equal(3, Rows("").Count)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub RoomsOfTheSelectedFloorAreListedWithTheirAreaAndType()
        Run(Sub()
                OpenProject()
                Dim b As Integer = Given.Building("A座", 0)
                Dim f1 As Integer = Given.Floor(b, "1层")
                Dim f2 As Integer = Given.Floor(b, "2层")
                Dim basic As WinForm.Form = Form("基础设置")

                ' 新增房间 wants a floor; on a floor it opens 编辑房间 in that mode.
                Given.SelectNode(b)
                basic.Controls("新增房间").PerformClick()
                Assert.Equal("请选择要新增房间的楼层!", Messages.Last())
                Given.SelectNode(f1)
                basic.Controls("新增房间").PerformClick()
                Assert.True(Form("编辑房间").Opened)
                Assert.Equal("新增房间", basic.Controls("btn_sx").Text)
                Form("编辑房间").Controls("btnReturn").PerformClick()
                Assert.False(Form("编辑房间").Opened)

                Given.Rooms(b, f1, 25.5, "单间", "101", "102")
                Given.Rooms(b, f2, 40, "一房一厅", "201")
                basic.Controls("Tab_loufang").SelectedIndex = 1
                Dim pigai As WinForm.ListBox = basic.Controls("Pigai")
                Dim grid As Table = OO_00oOO.Tables("基础设置_TablePigai")
                Assert.Equal("房间名字", pigai.Value)
                pigai.Value = "房间面积"
                Assert.Equal({"101", "102"}, grid.Rows.Select(Function(r) CStr(r("fwName"))))
                Assert.All(grid.Rows, Sub(r) Assert.Equal(25.5, CDbl(r("fwArea"))))
                Assert.True(grid.Cols("fwArea").Visible)
                Assert.False(grid.Cols("housingType").Visible)
                pigai.Value = "房间类型"
                Assert.True(grid.Cols("housingType").Visible)
                Assert.All(grid.Rows, Sub(r) Assert.Equal("单间", r("housingType")))
                Given.SelectNode(f2)
                Assert.Equal({"201"}, grid.Rows.Select(Function(r) CStr(r("fwName"))))
                Assert.Equal("一房一厅", grid.Rows(0)("housingType"))
                CloseProject()
            End Sub)
    End Sub
End Class
