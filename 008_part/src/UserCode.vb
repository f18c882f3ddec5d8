' Fills device rows from the 设备参数 table when a name is chosen and keeps zongjia equal to price
' times shuliang. A click on 删除 deletes the current shebei row after confirmation, and a click on
' shebeiName limits its drop-down to names of the row's shebeiType.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode

    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "shebeiName"
                ' Single quotes are doubled so that a name containing an apostrophe still forms a
                ' valid filter. If no row matches, the row is left unchanged.
                Dim row As Foxtable.DataRow = DataTables("设备参数").Find("名称 = '" & Convert.ToString(e.DataRow("shebeiName")).Replace("'", "''") & "'", "", 0)
                If Not row Is Nothing Then
                    e.DataRow("price") = row("价格")
                    e.DataRow("useState") = True
                    e.DataRow("shuliang") = 1
                    e.DataRow("poto") = row("图片")
                End If

            Case "price", "shuliang"
                ' For example, a price of 250 and a shuliang of 2 give a zongjia of 500.
                e.DataRow("zongjia") = e.DataRow("price") * e.DataRow("shuliang")
        End Select
    End Sub

    Public Sub [Click](ByVal e As RowColEventArgs)

        If e.Col.Name = "删除" Then
            Dim dr As DialogResult = MessageBox.Show("您确认要删除该设备吗? 删除后数据不可恢复,请谨慎操作!", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
            If (dr = DialogResult.Yes) Then
                Tables("shebei").Current.Delete()
                MessageBox.Show("删除成功!", "提示")
            End If
        End If

        If e.Col.Name = "shebeiName" Then
            ' The list is rebuilt on each click, so it follows the shebeiType of the clicked row.
            e.Table.Cols("shebeiName").ComboList = DataTables("设备参数").GetComboListString("名称", "类型 = '" & Convert.ToString(e.Row("shebeiType")).Replace("'", "''") & "'", "")
        End If

    End Sub

End Module
