''' <summary>Daily management: 日常管理's room list, the status check, 房间管理, 待办提醒, driven through their forms.</summary>
Public Class DailyTests

    Private Shared Function Control(form As String, name As String) As Object
        Return OO_00oOO.Forms(form).Controls(name)
    End Function

    ''' <summary>The texts of fwLvw's rooms with their icon keys ("101:key").</summary>
    Private Shared Function Listed() As String()
        Dim lvw As WinForm.ListView = Control("日常管理", "fwLvw")
        Return lvw.Rows.Select(Function(r) r.Text & ":" & r.ImageKey).ToArray()
    End Function

    <Fact>
    Public Sub RoomListShowsTheChosenBuildingAndFloorWithStatusesAndSearches()
        Run(Sub()
                OpenProject()
                Dim a As Integer = Given.Building("A栋", 2)
                Dim floors As Integer() = OO_00oOO.DataTables("fangwuTable").Select("fuID = " & a, "ID").Select(Function(r) CInt(r("ID"))).ToArray()
                Dim rooms As Integer() = Given.Rooms(a, floors(0), 20, "单间", "101", "102")
                Given.Rooms(a, floors(1), 30, "套间", "201")
                Given.Rooms(Given.Building("B栋", 1), OO_00oOO.DataTables("fangwuTable").Find("fwName = '1层'", "ID DESC")("ID"), 20, "单间", "B101")
                Given.Tenant(rooms(0), "张三", "13911112222")

                OO_00oOO.Forms("Top").Controls("Btn_日常管理").PerformClick()
                Assert.Equal("A栋", Control("日常管理", "fwLouFang").Value)
                Assert.Equal({"101:", "102:wz", "201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "2层"
                Control("日常管理", "Btn_状态检查").PerformClick()
                Control("日常管理", "展示样式").PerformClick()
                Assert.Equal({"201:wz"}, Listed())

                Control("日常管理", "fwLouCeng").Value = "全部"
                Control("日常管理", "Btn_状态检查").PerformClick()
                Control("日常管理", "TextBox1").Text = "1391111"
                Assert.Equal({"101:"}, Listed())
                Control("日常管理", "TextBox1").Text = "C9"
                Assert.Empty(Listed())
                Assert.Equal("C9找到 【0】 间房屋", Control("日常管理", "选择说明").Text)
                CloseProject()
            End Sub)
    End Sub
End Class
