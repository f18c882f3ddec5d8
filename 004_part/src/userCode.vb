' Event handlers for Foxtable tables and forms. PrepareEdit blocks editing in two named tables,
' then reopens a few columns on rows whose Houston flag is False. DataColChanging copies each
' change on a summary row to every ChargeDetails row with the same Serial, then saves
' ChargeDetails. DataColChanged saves the row once its Houston flag has changed from False. Option
' Compare Text makes the table-name matches ignore case.
Option Compare Text

Imports Foxtable
Imports Foxtable.Web

Public Module UserCode
    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Table.Name
            Case "房间管理_freeTable"
                e.Cancel = True
            Case "收费详情_sfzongjiTab"
                e.Cancel = True
                ' Rows whose Houston flag is True stay locked in every column.
                If e.Row("Houston") = False Then
                    Select Case e.Col.Name
                        ' These two empty cases and the next one fall through to re-enable
                        ' editing; any other column exits with Cancel still True.
                        Case "paid", "payDate"
                        Case "payment"
                        Case Else
                            Exit Sub
                    End Select
                    e.Cancel = False
                End If
        End Select

    End Sub
    Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs)
        Dim btn As Foxtable.WinForm.Button
        Select Case e.DataCol.Name
            Case "Houston"
                ' During Changing the row still holds the old value, so this branch runs when
                ' Houston moves away from False.
                If e.DataRow("Houston") = False Then
                    DataTables("ChargeDetails").ReplaceFor("Houston", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'")
                    If Forms("日常管理").Opened Then
                        btn = Forms("日常管理").Controls("Btn_状态检查")
                        btn.PerformClick()
                    End If
                    DataTables("ChargeDetails").Save()
                    If Forms("收费详情").Opened Then
                        Forms("收费详情").Controls("beizhu").Enabled = False
                    End If
                Else
                    DataTables("ChargeDetails").ReplaceFor("Houston", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'")
                    DataTables("ChargeDetails").Save()
                End If

            Case "Arrears"
                ' Only detail rows whose freeType is 余额 take the new arrears as both price and
                ' xiaoji.
                DataTables("ChargeDetails").ReplaceFor("price", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'And freeType = '余额'")
                DataTables("ChargeDetails").ReplaceFor("xiaoji", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'And freeType = '余额'")
                DataTables("ChargeDetails").Save()
            Case "paid"
                '欠款同步
                e.DataRow("Arrears") = e.DataRow("Receivable") - e.NewValue
            Case "State"
                DataTables("ChargeDetails").ReplaceFor("State", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'")
                DataTables("ChargeDetails").Save()
            Case "payDate"
                ' The payment date is stored in the detail column addDate.
                DataTables("ChargeDetails").ReplaceFor("addDate", e.NewValue, "Serial = '" & e.DataRow("Serial") & "'")
                DataTables("ChargeDetails").Save()
        End Select

    End Sub
    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        ' A charge being posted is saved once its new flag applies (DataColChanging still sees the old one).
        If e.DataCol.Name = "Houston" AndAlso e.OldValue = False Then e.DataRow.Save()
    End Sub
End Module
