' Handles Foxtable events for shared-usage cost rows. Direct cell edits are cancelled, derived
' usage and cost columns are recalculated when their inputs change, and confirmed rows are saved
' and locked.
Option Compare Text
Imports Foxtable
Imports Foxtable.Main

Public Module UserCode

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        e.Cancel = True
    End Sub


    Public Sub DataColChanged(e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "总表用量", "房间总用量"
                ' Shared usage is the meter total minus room usage, then split per household to 2
                ' decimals; for example, 500 minus 420 gives 80, and 80 over 4 households gives
                ' 20.
                e.DataRow("公摊总用量") = e.DataRow("总表用量") - e.DataRow("房间总用量")
                e.DataRow("每户用量") = Math.Round(e.DataRow("公摊总用量") / e.DataRow("公摊户数"), 2)
            Case "公摊总用量", "费用单价"
                e.DataRow("公摊总费用") = e.DataRow("公摊总用量") * e.DataRow("费用单价")
            Case "公摊总费用", "公摊户数"
                e.DataRow("每户用量") = Math.Round(e.DataRow("公摊总用量") / e.DataRow("公摊户数"), 2)
                ' Per-household cost is rounded to 1 decimal; for example, 80 units at 1.5 gives
                ' 120, and 120 over 4 gives 30.
                e.DataRow("每户费用") = Math.Round(e.DataRow("公摊总费用") / e.DataRow("公摊户数"), 1)
        End Select

    End Sub

    Public Sub DoubleClick(e As RowColEventArgs)
        If Forms("公摊管理").Opened = True Then
            Forms("公摊记录").Open()
        End If
    End Sub

    Public Sub Click(e As RowColEventArgs)
        If e.Col.Name = "确认" Then
            ' Already-confirmed rows return early, so the dialog is not shown again.
            If e.Row("确认") = True Then
                Return
            End If
            Dim dlgRe As DialogResult
            dlgRe = MessageBox.Show("是否确认公摊费用记录?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If dlgRe = DialogResult.Yes Then
                e.Row("确认") = True
                ' The row is saved before it is locked, so the confirmation is stored.
                e.Row.Save()
                e.Row.Locked = True
            End If
        End If
    End Sub


    Public Sub AfterLoadTableSetting(e As Foxtable.TableEventArgs)
        Functions.Execute("DrowTable", e.Table.Name)
    End Sub


End Module
