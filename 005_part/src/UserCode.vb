' Event handlers keep yongliang equal to dushu minus dushu2 and block editing once the current row
' has a positive dushu.
Option Compare Text
Imports Foxtable


Public Module UserCode

    Public Sub PrepareEdit(e As RowColEventArgs)
        If e.Table.Current("dushu") > 0 Then
            e.Cancel = True
        End If
    End Sub


    Public Sub DataColChanged(e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "dushu2"
                ' With dushu 120 and new dushu2 100, yongliang becomes 20.
                e.DataRow("yongliang") = e.DataRow("dushu") - e.NewValue
            Case "dushu"
                e.DataRow("yongliang") = e.NewValue - e.DataRow("dushu2")
        End Select
    End Sub


    Public Sub AfterLoadTableSetting(e As TableEventArgs)
        ' Passes the loaded table's name to the function DrowTable.
        Foxtable.Functions.Execute("DrowTable", e.Table.Name)
    End Sub
End Module
