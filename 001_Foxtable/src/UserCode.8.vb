Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Foxtable.Database
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Module UserCode

    ''' <summary>
    ''' Acts on whichever row is current in each of the four tables, so the caller must have this
    ''' booking's rows current. Each Save is separate, so a failure part way leaves the earlier
    ''' tables saved.
    ''' </summary>
    Sub ACmey8qhiIZNVLjEs(ByVal e As ControlEventArgs)
        Dim dr As DialogResult = MessageBox.Show("您确认进行违约处理吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If dr = DialogResult.Yes Then
            With Tables("RentManagement")
                .Current("ContractStatus") = "违约"
                .Current("yajin") = "转违约金"
                .Current("outDate") = Date.Today
                .Current("RentalRemarks") = e.Form.Controls("beizhu").Value
                .Current.Save()
            End With
            With Tables("Waterfee")
                .Current("ChargeType") = "违约金"
                .Current("beizhu") = "订金转违约金"
                .Current.Save()
            End With
            With Tables("ChargeDetails")
                .Current("freeName") = "违约金"
                .Current("beizhu") = "订金转违约金"
                .Current.Save()
            End With
            With Tables("fangwuTable")
                .Current("IsBook") = False
                .Current.Save()
            End With
            ' Runs only after all saves, so the refresh on the booking form picks up the new
            ' state.
            Dim btn As Foxtable.WinForm.Button = Forms("订房管理").Controls("刷新")
            btn.PerformClick()
            MessageBox.Show("处理完成!", "提示")
            e.Form.Close()
        End If

    End Sub
    Sub Av0NdLnLHT9Qc2kOT(ByVal e As ControlEventArgs)
        e.Form.Controls("签字区面板").Visible = e.Sender.Checked
    End Sub

    ''' <summary>
    ''' 窗体_加载前
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub A55RRUT38GmkhbdQF(ByVal e As FormEventArgs)
        Dim cbo As Foxtable.WinForm.ComboBox = Forms("基础设置").Controls("freeloufang")
        Dim row As DataRow = cbo.SelectedItem
        ' With no building selected, both lists keep their previous contents.
        If row Is Nothing Then Return
        Dim lb As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        ' The ID is joined in unquoted, so it must be numeric; ID 3 gives "louID = 3".
        lb.ComboList = DataTables("fangwuTable").GetComboListString("housingType", "louID = " & row("ID"))
        If lb.Items.Count > 0 Then
            lb.SelectedIndex = 0
        End If
        Dim lb2 As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox2")
        ' Leaves out the placeholder entry and any fee not marked OKfree = 1.
        lb2.ComboList = DataTables("CostSetting").GetComboListString("freeName", "freeName <> '请选择' and OKfree = 1 and lfID = " & row("ID"))
        If lb2.Items.Count > 0 Then
            lb2.SelectedIndex = 0
        End If

    End Sub
    Sub AlRYMEMb0AyAZj6Wp(ByVal e As FormEventArgs)


    End Sub

    ''' <summary>
    ''' 取消_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub AcXCaaEP7OM828Zq0(ByVal e As ControlEventArgs)

        ' Drops unsaved edits before closing so they do not stay in the table.
        Tables("fangwuTable").Current.Reject()
        e.Form.Close()

    End Sub
    ''' <summary>
    ''' 保存_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub AA3mYpyuG6KiLXPox(ByVal e As ControlEventArgs)
        ' Saves before the refresh click so the list shows the stored row.
        Tables("fangwuTable").Current.Save()
        Dim btn As Foxtable.WinForm.Button = Forms("日常管理").Controls("btn_bgsx")
        btn.PerformClick()
        MessageBox.Show("保存成功!", "提示")
        e.Form.Close()
    End Sub

    Sub A9UjMJJXxHe8RKrd4(ByVal e As ControlEventArgs)
        Forms("订房登记").Open()
    End Sub
    ''' <summary>
    ''' 关闭_点击
    ''' </summary>
    ''' <param name="e">有关事件的参数</param>
    Sub ASB1cTMN9rucAme8L(ByVal e As ControlEventArgs)

        e.Form.Close()

    End Sub

End Module
