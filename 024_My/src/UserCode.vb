' Cancels edits to some columns before they start, and after an edit copies listed setting columns
' to linked rows; text comparison makes the list-box check case-insensitive.
Option Compare Text
Imports Foxtable
Public Module UserCode

    Sub PrepareEdit(ByVal e As RowColEventArgs)
        Select Case e.Table.Name
            Case "基础设置_TablePigai"
                Dim pig As Foxtable.WinForm.ListBox = Foxtable.Forms("基础设置").Controls("Pigai")
                ' fwName stays editable only while the Pigai list box selects 房间名字.
                If pig.Value <> "房间名字" And e.Col.Name = "fwName" Then
                    e.Cancel = True
                End If
            Case "管理房间_Table1"
                If e.Col.Name = "rentalState" Then e.Cancel = True
        End Select
    End Sub

    Sub AfterEdit(ByVal e As RowColEventArgs)
        Select Case e.Col.Name
            Case "housingType", "chargeCycle", "remindDate", "fwArea", "roompic", "tiqianDay", "reminderMode", "IsCheck", "Remindcycle"
                ' Writes the new value into rows whose louID equals this row's ID and whose
                ' IndSetting is 0.
                e.Table.DataTable.ReplaceFor(e.Col.Name, e.Row(e.Col.Name), "louID = " & e.Row("ID") & "and IndSetting = 0")
        End Select

    End Sub

End Module
