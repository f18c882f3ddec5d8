Option Compare Text
Imports Foxtable

Public Module UserCode

    Function AjAde2EEIzDVxmYAr(ByVal Args() As Object)
        '测试版按原图片大小加入页面
        Dim gp As Object = Args(0)
        ' Group rows are left unpainted. Args(2) and Args(3) are offsets from the cell's top-left
        ' corner.
        If gp.Row.IsGroup = False Then

            gp.StartDraw()
            Dim MyX As Integer = Args(2)
            Dim MyY As Integer = Args(3)
            If gp.MouseHover = False Then
                gp.Graphics.DrawImage(Args(1), gp.x + MyX, gp.y + MyY)
            Else
                gp.Graphics.DrawImage(Args(1), gp.x + MyX, gp.y + MyY)
            End If
            gp.EndDraw()

        End If
    End Function
    Function AqtX0dZ48a7c2TXcf(ByVal Args() As Object)
        With Tables(Args(0))
            .UseVisualStyle = False
            .ListMode = True
            .FocusRect = False
            .Grid.ScrollBars = Windows.Forms.ScrollBars.Both
            .Grid.Styles.Normal.Border.Color = Color.Lavender
            .Grid.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Flat
            .Grid.Styles.Normal.Border.Width = 1
            .Grid.Styles.Normal.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Both
            .Grid.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Double
            .Grid.Styles("UnchangedRowHeader").ForeColor = Color.Black
            .Grid.Styles("UnchangedRowHeader").BackColor = Color.White
            .Grid.Styles("AddedRowHeader").ForeColor = Color.DarkGray
            .Grid.Styles("AddedRowHeader").BackColor = Color.White
            .Grid.Styles("Fixed").ForeColor = Color.Black
            .Grid.Styles("Fixed").BackColor = Color.Gainsboro
            .Grid.Styles("Alternate").BackColor = Color.WhiteSmoke
            .Grid.Styles("Normal").BackColor = Color.White
            .Grid.Styles("Normal").ForeColor = Color.Black
            .Grid.Styles("EmptyArea").BackColor = Color.White
            .Grid.Styles("GrandTotal").BackColor = Color.PaleGreen
            .Grid.Styles("CurrentRow").BackColor = Color.NavajoWhite
            .Grid.Styles("CurrentRow").ForeColor = Color.Black

            .Font = New Font("微软雅黑", 9)
            ' Sets two header rows, 26 and 22 pixels high.
            .SetHeaderRowHeight(New Integer() {26, 22})
            .DefaultRowHeight = 26

            .ExtendLastCol = True
            .EnterKeyActionDown = True
            Dim Col As Col
            ' Only columns that exist now are centred. Columns added later keep the default
            ' alignment.
            For Each Col In .Cols
                Col.TextAlign = TextAlignEnum.Center
                Col.TextAlignFixed = TextAlignEnum.Center
            Next
        End With
    End Function


    '----------------导入设置-begin----------------
    '读取配置文件的function
    Function AP6WhrdcSd0Wju4HR(ByVal Args() As Object)
        Dim tStr As String, fpname As String, xmlpath As String
        Dim txt As String, tag As String
        Dim begin As Integer, length As Integer, Last As Integer, Content As String
        tag = Args(0)
        tStr = "<" + tag + ">"   '"<path>"
        fpname = "</" + tag + ">"   '"</path>"
        txt = Args(1)
        xmlpath = Functions.Execute("SetFilePath", "df", "SysFile") & "Config.txt"    '与系统文件同目录
        If FileSys.FileExists(xmlpath) Then
            ' The file is read and written with Encoding.Default, the system ANSI code page, so
            ' both sides must keep the same encoding.
            Content = FileSys.ReadAllText(xmlpath, System.Text.Encoding.Default)
            begin = Content.IndexOf(tStr)
            length = tStr.Length
            Last = Content.IndexOf(fpname)
            ' Args(1) is returned whenever there is no file, either tag is missing, or the tag is
            ' empty, so callers always get a usable default.
            If begin = -1 Or Last = -1 Then  'tag标签缺少任一
                Return txt
            ElseIf (begin + length = Last) Then  'tag中内容为空
                Return txt
            Else
                ' For example, with tag "path" and content "<path>D:\x</path>", begin is 0, length
                ' is 6 and Last is 10, so Substring(6, 4) gives "D:\x".
                Content = Content.Substring(begin + length, Last - (begin + length))
                Return Content
            End If
        Else
            Return txt
        End If
    End Function

    '写入配置文件的function
    Function AhgGe6UN8NeKp1znt(ByVal Args() As Object)
        Dim txt As String, tStr As String, result As String, fpname As String, xmlpath As String
        Dim tag As String
        Dim begin As Integer, length As Integer, Last As Integer, Content As String
        tag = Args(0)
        txt = Args(1)

        tStr = "<" + tag + ">"   '"<path>"
        fpname = "</" + tag + ">"   '"</path>"
        xmlpath = Functions.Execute("SetFilePath", "df", "SysFile") & "Config.txt"    '与系统文件同目录

        result = tStr & txt & fpname
        If FileSys.FileExists(xmlpath) Then    '如果xml文件已经存在，读取原内容并且添加新节点，否则增加新的xml文件
            result = FileSys.ReadAllText(xmlpath, System.Text.Encoding.Default)
            If (result = "") Then
                result = tStr & txt & fpname
            End If
        Else
            ' A new file briefly holds only the current time. The write at the end overwrites it
            ' with result, which at this point is just the single tag pair.
            Dim cont As String = DateTime.Now
            FileSys.WriteAllText(xmlpath, cont, False, System.Text.Encoding.Default)
        End If
        begin = result.IndexOf(tStr)
        Last = result.IndexOf(fpname)

        If begin = -1 And Last <> -1 Then '当tag标签已经存在且缺少始或者终标签时，删掉已有标签
            result = result.Replace(fpname, "del")
            result = result.Replace(txt & "del", "")
        End If
        If begin <> -1 And Last = -1 Then
            result = result.Replace(tStr, "del")
            result = result.Replace("del" & txt, "")
        End If

        ' A tag pair missing either half is appended on a new line at the end of the file, so the
        ' file can end up holding more than one pair for the same tag.
        If begin = -1 Or Last = -1 Then  'tag标签少任一则添加
            '保证换行没有bug
            txt = tStr & txt & fpname
            result = result.Insert(result.Length, vbCrLf)
            result = result.Insert(result.Length, txt)

        ElseIf begin <> -1 And Last <> -1 Then  'tag标签都存在且未删除，进行替换操作
            length = tStr.Length
            If (begin + length = Last) Then  'tag中内容为空
                result = vbCrLf & result.Insert(begin + length, txt)
            Else
                Content = result.Substring(begin + length, Last - (begin + length))
                ' Only the text between the first opening tag and the first closing tag is
                ' replaced. The rest of the file is written back unchanged.
                result = result.Remove(begin + length, Content.Length).Insert(begin + length, txt)
            End If
        End If

        FileSys.WriteAllText(xmlpath, result, False, System.Text.Encoding.Default)

    End Function
    '----------------导入设置-end------------------

    '设置文件路径
    Function AhgGthnBLhZBX2iOa(ByVal Args() As Object)
        Dim result As String, tp As String, aft As String
        tp = Args(0)
        aft = Args(1)
        If tp = "df" Then
            tp = "C:\lorvedex\soure\"

        End If

        ' For developer users, ProjectPath replaces any base folder, including one passed in by
        ' the caller.
        If User.Type = UserTypeEnum.Developer Then
            tp = ProjectPath + "soure\"
        End If
        ' The result always ends in "\" so callers can append a file name directly. Calling this
        ' creates the folder, even from the read function.
        tp = tp + aft + "\"
        If FileSys.DirectoryExists(tp) = False Then
            FileSys.CreateDirectory(tp)
        End If
        result = tp
        Return result
    End Function

End Module
