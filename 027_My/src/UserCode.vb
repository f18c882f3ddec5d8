' Toggles a clicked row's select flag, then copies the new value to rows with the same fee name in
' the form's Table2.
Option Compare Text

Public Module UserCode
	Public Sub Click(ByVal e As Foxtable.RowColEventArgs)
		If e.Col.Name = "select" Then
			e.Row("select") =Not e.Row("select")
			Dim tb=Foxtable.Tables(e.Form.Name &"_Table2")
			' Single quotes are doubled so the fee name stays a valid quoted literal in the filter
			' expression.
			tb.DataTable.ReplaceFor("select",e.Row("select"),"freeName = '"&Replace(e.Row("费用名称")&"","'","''")&"'")
		End If
	End Sub
End Module
