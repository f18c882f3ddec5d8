''' <summary>
''' Sets the Receivable and paid fields of the form's _tfzongjiTab current row to the sum of xiaoji
''' in its _tfTable.
''' </summary>
Public Module UserCode

Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs) '在编辑窗口打开时发生 

' Both table names start with the form's name, so each form needs its own _tfzongjiTab and
' _tfTable.
Foxtable.Tables(e.Form.Name & "_tfzongjiTab").Current("Receivable")=Foxtable.Tables(e.Form.Name & "_tfTable").Compute("sum(xiaoji)")'应收

' paid gets the same sum of xiaoji as Receivable.
Foxtable.Tables(e.Form.Name & "_tfzongjiTab").Current("paid")=Foxtable.Tables(e.Form.Name & "_tfTable").Compute("sum(xiaoji)")'已收

 
End Sub

End Module
