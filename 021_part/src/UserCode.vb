' Grid event handlers that show names in place of stored IDs, and keep all checked rows on one
' customer.
Option Compare Text
Imports Foxtable


Public Module UserCode

	Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
		Dim r As Foxtable.DataRow
		Select Case e.Col.Name
			Case "房屋名称"
				r = DataTables("fangwuTable").Find("ID = " & e.Row("房屋名称"), "", 0)
				e.Text = r("fwName")
				' A second lookup by louID finds the parent row, so the text becomes "parent
				' fwName - own fwName".
				r = DataTables("fangwuTable").Find("ID = " & r("louID"), "", 0)
				e.Text = r("fwName") & " - " & e.Text
			Case "客户名称"
				r = DataTables("customerInfo").Find("ID = " & e.Row("客户名称"), "", 0)
				e.Text = r("customerName")
		End Select
	End Sub

	Public Sub BeforeCheckRow(ByVal e As Foxtable.RowColEventArgs)
		Dim row As Foxtable.Row
		For Each row In e.Table.GetCheckedRows
			' If any checked row has a different customer, the new check is cancelled.
			If row("客户名称") <> e.Row("客户名称") Then
				e.Cancel = True
				Exit For
			End If
		Next
	End Sub

End Module
