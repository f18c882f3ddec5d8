' When a clicked row's paraName matches the seal parameter, copies a chosen image into a fixed
' folder and stores that copied path in paraValue; Option Compare Text makes that name match
' case-insensitive.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Sub Click(e As RowColEventArgs)
        If e.Row("paraName") = "印章" Then
            Dim ofd As New OpenFileDialog()
            ofd.Filter = "图片文件|*.jpg;*.png;*.gif"
            ofd.Title = "选择合同印章图片,建议使用 PNG 格式!"
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim baseDir As String = "C:\youfoe\soure\"
                Dim fileName As String = ofd.FileName.Split("\"c)(ofd.FileName.Split("\"c).Length - 1)

                ' A file of the same name already in the folder is kept and reused, not
                ' overwritten.
                If Not FileSys.FileExists(baseDir & fileName) Then
                    FileSys.CopyFile(ofd.FileName, baseDir & fileName, False)
                End If
                e.Row("paraValue") = baseDir & fileName
            End If
        End If
    End Sub
End Module
