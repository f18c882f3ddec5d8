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
End Class
