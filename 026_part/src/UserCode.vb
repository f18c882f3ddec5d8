' Collects helper functions that each take a positional Args object array and return an Object,
' working against the shared application object OO_00oOO (its DataTables, Tables, Vars, Functions
' and FileSys). They cover serial numbering, adding tables and columns listed in a text file, grid
' styling and cell drawing, loading a two-level tree of houses, printing, and reading or writing
' settings kept either in a table or in a Config.txt file. In Config.txt, each setting sits
' between <name> and </name> tags on one line: the writer turns line breaks into "|" and the
' reader turns "|" back into line breaks. Option Compare Text makes every = and Like string test
' in the module case-insensitive.
Option Compare Text
Imports Microsoft.VisualBasic.FileIO
Imports Foxtable
Imports System.Text
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Module UserCode

    '生成下一个水费流水号
    Function AQ0Xq7gysxcgFFdc4(ByVal Args() As Object)
        ' Takes the largest Serial among the loaded Waterfee rows, adds one and pads it to seven
        ' digits, so a maximum of 41 gives "0000042".
        Return Format(OO_00oOO.DataTables("Waterfee").Compute("max(Serial)") + 1, "0000000")
    End Function

    '为表添加 列 后要执行的脚本
    Function Aq2bA62HhbEX8OnWu(ByVal Args() As Object)
        ' Each record in the file has the form Table/col(attr)|col(attr), for example
        ' "Fees/Amount(Double)|Note(String,50)".
        Dim filePath As String = OO_00oOO.ProjectPath & "Source\SysFile\AddTabCol.txt"
        ' The file is deleted once every record is processed, so the script acts once per file; an
        ' exception before that point leaves the file in place for the next call.
        If Not OO_00oOO.FileSys.FileExists(filePath) Then
            Return Nothing
        End If
        Dim fileText As String = OO_00oOO.FileSys.ReadAllText(filePath, Encoding.Default)
        ' Each CR ends a record, so a CRLF file gives one record per line (a final line break gives
        ' no empty one). The character from Chr(-23636) becomes a comma, which the String length
        ' split below depends on.
        fileText = fileText.Replace(vbLf, "").Replace(vbCr, ";").Replace(Chr(-23636), ",")
        ' RemoveEmptyEntries drops blank lines, so an empty record never reaches the split on "/".
        Dim txt() As String = fileText.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To txt.Length - 1
            ' tableParts(0) is the table name and tableParts(1) the column list, so every record
            ' must contain a "/".
            Dim tableParts() As String = txt(i).Split("/"c)
            Dim tab As ADOXBuilder = New ADOXBuilder("lorvedexData")
            ' A table is created in the database only when it is neither loaded nor already
            ' present on the connection; either way it is then loaded, which the DataCols check
            ' further down relies on.
            If Not OO_00oOO.DataTables.Contains(tableParts(0)) Then
                If Not OO_00oOO.Connections("lorvedexData").GetTableNames.Contains(tableParts(0)) Then
                    tab.Open()
                    Dim Tabl As ADOXTable = tab.NewTable(tableParts(0))
                    tab.AddTable(Tabl, True, True)
                    tab.Close()
                End If
                MessageBox.Show(1)
                OO_00oOO.DataTables.Load(tableParts(0))
            End If
            MessageBox.Show(2)
            ' A fresh builder is opened for the column changes, and each record gets its own open
            ' and close.
            tab = New ADOXBuilder("lorvedexData")
            tab.Open()
            Dim arrCol() As String = tableParts(1).Split("|"c)
            Dim addtabl As ADOXTable = tab.Tables(tableParts(0))
            For j As Integer = 0 To arrCol.Length - 1
                ' For "Note(String,50)" the name is "Note" and the attribute is "String,50".
                Dim colName As String = arrCol(j).Split("("c)(0)
                Dim colattr As String = arrCol(j).Split("("c)(1).Split(")"c)(0)
                ' Columns that already exist are skipped, so running the same record again adds
                ' nothing twice.
                If OO_00oOO.DataTables(tableParts(0)).DataCols.Contains(arrCol(j).Split("("c)(0)) Then
                    Continue For
                End If
                ' Thanks to Option Compare Text this also matches "string,50"; for that attribute
                ' the text after the comma, 50, becomes the column length, so a String attribute
                ' must carry a comma.
                If colattr Like "String*" Then
                    Dim colLength As Integer = colattr.Split(","c)(1)
                    addtabl.AddColumn(colName, ADOXType.String, colLength)
                Else
                    ' Every non-string type passes 16 as its size; an attribute matching no case
                    ' adds no column, because the Select has no Else.
                    Select Case colattr
                        Case "DateTime"
                            addtabl.AddColumn(colName, ADOXType.DateTime, 16)
                        Case "Byte"
                            addtabl.AddColumn(colName, ADOXType.Byte, 16)
                        Case "Short"
                            addtabl.AddColumn(colName, ADOXType.Short, 16)
                        Case "Integer"
                            addtabl.AddColumn(colName, ADOXType.Integer, 16)
                        Case "Single"
                            addtabl.AddColumn(colName, ADOXType.Single, 16)
                        Case "Double"
                            addtabl.AddColumn(colName, ADOXType.Double, 16)
                        Case "Decimal"
                            addtabl.AddColumn(colName, ADOXType.Decimal, 16)
                        Case "备注"
                            addtabl.AddColumn(colName, ADOXType.Memo, 16)
                        Case "Boolean"
                            addtabl.AddColumn(colName, ADOXType.Boolean, 16)
                    End Select

                End If
            Next
            addtabl = Nothing
            tab.Close()
            MessageBox.Show(tableParts(0))
            ' The table is filled again after the schema change so that the new columns show up in
            ' the loaded data.
            OO_00oOO.DataTables(tableParts(0)).Fill("Select  * From {" & tableParts(0) & "}", "", False)
        Next
        OO_00oOO.FileSys.DeleteFile(filePath, UIOption.OnlyErrorDialogs, RecycleOption.DeletePermanently)
        MessageBox.Show(4)
    End Function

    '绘制标签封面效果
    Function AjAde2EEIzDVxmYAr(ByVal Args() As Object)
        ' Args(0) is the late-bound draw event, Args(1) the image, Args(2) an optional y offset
        ' and Args(3) an optional x offset; group rows are left to default drawing.
        Dim e As Object = Args(0)
        If e.Row.IsGroup = False Then
            e.StartDraw()
            Dim x As Integer '启始x
            Dim y As Integer '启始y

            If Args.Length >= 3 Then
                y = Args(2)
            Else
                y = 4
            End If

            If Args.Length >= 4 Then
                x = Args(3)
            Else
                ' The default centres an image 56 pixels wide: a cell 120 wide gives 32, and one
                ' 121 wide gives 32.5, which becomes 32 on assignment to Integer because Visual
                ' Basic rounds halves to even.
                x = (e.width - 56) / 2
            End If

            If e.MouseHover = False Then
                e.Graphics.DrawImage(Args(1), e.x + x, e.y + y) '缩略图
            Else
                e.Graphics.DrawImage(Args(1), e.x + x, e.y + y) '缩略图
            End If
            ' Closes the StartDraw begun above, so custom drawing is bracketed only for non-group
            ' rows.
            e.EndDraw()
        End If
        Return Nothing
    End Function

    '设置表格的统一外观样式
    Function AqtX0dZ48a7c2TXcf(ByVal Args() As Object)
        ' Args(0) is the name of the table to style; the settings apply to its grid immediately.
        Dim t0 As Table = OO_00oOO.Tables(Args(0))
        With t0
            .UseVisualStyle = False
            .ListMode = True
            .FocusRect = False
            .Grid.ScrollBars = ScrollBars.Both
            .Grid.Styles.Normal.Border.Color = Color.Lavender
            .Grid.Styles.Normal.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Flat
            .Grid.Styles.Normal.Border.Width = 1
            .Grid.Styles.Normal.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Both
            .Grid.Styles.EmptyArea.Border.Style = C1.Win.C1FlexGrid.BorderStyleEnum.Double
            .Grid.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.FixedSingle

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

            .Font = New System.Drawing.Font("微软雅黑", 9)
            ' Sets the header row heights to 26 and 22 pixels, while data rows get 30 on the next
            ' line.
            .SetHeaderRowHeight(26, 22)
            .DefaultRowHeight = 30
            .ExtendLastCol = True
            .EnterKeyActionDown = True

            ' Only columns that exist at the time of the call are centred; columns added later
            ' keep their own alignment.
            For Each col As Col In .Cols
                col.TextAlign = TextAlignEnum.Center
                col.TextAlignFixed = TextAlignEnum.Center
            Next
        End With

        Return Nothing
    End Function

    '加载物业树的的自定义函数
    Function A7WNNftrlVpgEX14x(ByVal Args() As Object)
        ' Rows with fuID = 0 become top-level nodes and rows whose fuID equals a parent's ID
        ' become their children; only rows with usingState = 1 are shown, and row IDs serve as
        ' node keys.
        Dim t0 As Table = OO_00oOO.Tables("fangwuTable")
        Dim tree1 As Foxtable.WinForm.TreeView = Args(0)
        tree1.Nodes.Clear()
        Dim rootnode As Foxtable.WinForm.TreeNode = tree1.Nodes.Add("我的楼房", "我的物业", "Home.ico")
        ' With no rows the tree holds only the root node, and nothing is selected.
        If t0.DataTable.DataRows.Count = 0 Then
            Return Nothing
        End If
        tree1.StopRedraw()
        Dim iselected As Boolean '是否有节点被选中
        For Each r0 As DataRow In t0.DataTable.Select("[fuID] = 0 and usingState = 1", "ID")
            Dim n0 As Foxtable.WinForm.TreeNode = rootnode.Nodes.Add(r0("ID"), r0("fwName"), "Home.ico")
            For Each r1 As DataRow In t0.DataTable.Select("[fuID] = " & r0("ID") & " and usingState = 1", "ID")
                n0.Nodes.Add(r1("ID"), r1("fwName"), "Field.ico")
            Next
            ' If several top-level names match the nodsName variable, the last match stays
            ' selected, because each match assigns SelectedNode again.
            If r0("fwName") = OO_00oOO.Vars.Var("nodsName") Then
                tree1.SelectedNode = n0
                n0.ExpandAll()
                iselected = True
            End If
        Next
        ' With no active top-level row the root has no child, and nothing is selected.
        If iselected = False AndAlso tree1.Nodes(0).Nodes.Count > 0 Then
            ' With no matching name, the first top-level node is selected and expanded.
            tree1.SelectedNode = tree1.Nodes(0).Nodes(0)
            tree1.Nodes(0).Nodes(0).ExpandAll()
        End If
        tree1.ResumeRedraw()
        Return Nothing
    End Function

    Function AaZTd1sI0O4xLALd5(ByVal Args() As Object)
        Return Nothing
    End Function

    '获取 打印设置 参数项
    Function A3yzFjkAShmCS73Q9(ByVal Args() As Object)
        Dim dataT As Foxtable.DataTable = OO_00oOO.DataTables("打印设置")
        ' Quotes in the item name are doubled before it goes into the SQL filter; the stored 参数
        ' value is returned when a row is found, and Args(1) is returned as the default otherwise.
        Dim r1 As Foxtable.DataRow = dataT.SQLFind("项目 = '" & Replace(CStr(Args(0)), "'", "''") & "'", "", 0)
        If Not r1 Is Nothing Then
            Return r1("参数")
        Else
            Return Args(1)
        End If
    End Function

    '打印单据
    Function AXIMN4Gy2cOlf5yVY(ByVal Args() As Object)
        ' Args(1) chooses the output; a mode matching no case does nothing.
        Dim doc As PrintDoc = Args(0)
        Dim printMod As String = Args(1)
        Select Case printMod
            Case "基础预览"
                doc.Preview()
            Case "PDF预览"
                '保存为PDF文件
                Dim pdfDir As String = OO_00oOO.ProjectPath & "单据PDF文件\"
                If OO_00oOO.FileSys.DirectoryExists(pdfDir) Then
                    ' The folder is emptied on every call, so only the newest PDF is kept; the
                    ' timestamp in the file name has one-second resolution.
                    OO_00oOO.FileSys.DeleteDirectory(pdfDir, UIOption.OnlyErrorDialogs, RecycleOption.DeletePermanently)
                End If
                OO_00oOO.FileSys.CreateDirectory(pdfDir)
                Dim pdfFile As String = pdfDir & "费用单据-" & Format(Date.Now, "yyyy-MM-dd-HHmmss") & ".PDF"
                doc.SavePDF(pdfFile)
                ' The file is opened by starting a process on it, so it is shown in whatever
                ' application the system associates with PDF.
                If OO_00oOO.FileSys.FileExists(pdfFile) Then
                    Dim p As New Process()
                    p.File = pdfFile
                    p.Start()
                End If
            Case "自动打印"
                doc.Print()
        End Select
        Return Nothing
    End Function

    '获取 打印设置
    Function AP6WhrdcSd0Wju4HR(ByVal Args() As Object)
        ' Args(0) is the tag name and Args(1) the default; the first <name> and the first </name>
        ' in the file bound the value.
        Dim parNam As String = Args(0)
        Dim startTag As String = "<" & parNam & ">"
        Dim endTag As String = "</" & parNam & ">"
        Dim DefaultValue As String = Args(1)
        Dim filePath As String = OO_00oOO.Functions.Execute("SetFilePath", {"df", "SysFile"}) & "Config.txt"
        If Not OO_00oOO.FileSys.FileExists(filePath) Then
            Return DefaultValue
        End If
        Dim textStr As String = OO_00oOO.FileSys.ReadAllText(filePath, Encoding.Default)
        Dim startInfo As Integer = textStr.IndexOf(startTag)
        Dim lengthS As Integer = startTag.Length
        Dim lastInfo As Integer = textStr.IndexOf(endTag)
        If startInfo = -1 Or lastInfo = -1 Then
            Return DefaultValue
        ElseIf (startInfo + lengthS) = lastInfo Then
            ' An empty section such as "<A></A>" returns the default, just like a missing tag.
            Return DefaultValue
        Else
            Dim Parms As String = textStr.Substring(startInfo + lengthS, lastInfo - (startInfo + lengthS))
            ' For "<A>x|y</A>" the result is x and y on two lines.
            Parms = Parms.Replace("|", vbCrLf)
            Return Parms
        End If
    End Function

    '从参数表中获取参数值
    Function AbuaDTIFGBI2WfTVT(ByVal Args() As Object)
        ' Argument order is default value then name, the reverse of the writer below; Args(2) to
        ' Args(4) optionally override the table and its two column names.
        Dim defValue As String = Args(0)
        Dim paraName As String = Args(1)
        Dim paraT As Foxtable.Table
        Dim paraNa As String
        Dim paraVal As String
        If Args.Length >= 3 Then
            paraT = OO_00oOO.Tables(Args(2))
        Else
            paraT = OO_00oOO.Tables("parameter")
        End If
        If Args.Length >= 4 Then
            paraNa = Args(3)
        Else
            paraNa = "paraName"
        End If
        If Args.Length >= 5 Then
            paraVal = Args(4)
        Else
            paraVal = "paraValue"
        End If
        ' SQLFind queries the database for the first matching row, with quotes in the name
        ' doubled.
        Dim parRow As DataRow = paraT.DataTable.SQLFind(paraNa & " = '" & Replace(paraName, "'", "''") & "'", "", 0)
        If parRow Is Nothing Then
            Return defValue
        Else
            Return parRow(paraVal)
        End If
    End Function

    '实现 DB函数那样 向指定的文件里写文本的功能
    Function AhgGe6UN8NeKp1znt(ByVal Args() As Object)
        ' Args(0) is the tag and Args(1) the text; line breaks become "|" so that the whole
        ' section sits on one line of the file.
        Dim textTag As String = Args(0)
        Dim textTxt As String = Args(1)
        textTxt = textTxt.Trim(vbCrLf).Trim("|"c)
        textTxt = textTxt.Replace(vbCrLf, "|")
        Dim textStartTag As String = "<" & textTag & ">"
        ' The end tag carries a line break, so every section ends its line and lookups search for
        ' the tag together with that break.
        Dim textEndTag As String = "</" & textTag & ">" & vbCrLf
        Dim filePath As String = OO_00oOO.Functions.Execute("SetFilePath", {"df", "SysFile"}) & "Config.txt"
        Dim writeTextStr As String = textStartTag & textTxt & textEndTag
        Dim readTextStr As String
        If OO_00oOO.FileSys.FileExists(filePath) Then
            readTextStr = OO_00oOO.FileSys.ReadAllText(filePath, Encoding.Default)
            If readTextStr = "" Then
                ' A new or empty file starts with a timestamp line ahead of the first section.
                readTextStr = Date.Now & vbCrLf & writeTextStr
            Else
                Dim indexStart As Integer = readTextStr.IndexOf(textStartTag)
                Dim indexEndTag As Integer = readTextStr.IndexOf(textEndTag)
                ' When only one of the two tags is present, that stray tag is removed and a
                ' complete section is appended at the end.
                If indexStart = -1 And indexEndTag <> -1 Then
                    readTextStr = readTextStr.Replace(textEndTag, "")
                End If
                If indexStart <> -1 And indexEndTag = -1 Then
                    readTextStr = readTextStr.Replace(textStartTag, "")
                End If
                If indexStart = -1 Or indexEndTag = -1 Then
                    readTextStr = readTextStr.Insert(readTextStr.Length, writeTextStr)
                End If
                If indexStart <> -1 And indexEndTag <> -1 Then
                    ' When both tags are found, the span from the start tag through the end tag
                    ' and its line break is replaced; for example, "<A>old</A>" plus a line break
                    ' becomes "<A>new</A>" plus a line break.
                    Dim delStr As String = readTextStr.Substring(indexStart, indexEndTag + textEndTag.Length - indexStart)
                    readTextStr = readTextStr.Replace(delStr, writeTextStr)
                End If
            End If
        Else
            readTextStr = Date.Now & vbCrLf & writeTextStr
            OO_00oOO.FileSys.WriteAllText(filePath, readTextStr, False, Encoding.Default)
            readTextStr = OO_00oOO.FileSys.ReadAllText(filePath, Encoding.Default)
        End If
        OO_00oOO.FileSys.WriteAllText(filePath, readTextStr, False, Encoding.Default)
        Return Nothing
    End Function

    '向参数表中添加或者修改参数值
    Function ApFDVkVGCUaQzYKWU(ByVal Args() As Object)
        ' Args(0) is the value and Args(1) the name; an existing row is updated and saved, and
        ' otherwise a new row is added and saved.
        Dim paraVal As String = Args(0)
        Dim paraName As String = Args(1)
        Dim paraT As Foxtable.Table
        Dim paraNa As String
        Dim paraVa As String
        If Args.Length >= 3 Then
            paraT = OO_00oOO.Tables(Args(2))
        Else
            paraT = OO_00oOO.Tables("parameter")
        End If
        If Args.Length >= 4 Then
            paraNa = Args(3)
        Else
            paraNa = "paraName"
        End If
        If Args.Length >= 5 Then
            paraVa = Args(4)
        Else
            paraVa = "paraValue"
        End If
        Dim parRow As DataRow = paraT.DataTable.SQLFind(paraNa & " = '" & Replace(paraName, "'", "''") & "'", "", 0)
        If Not parRow Is Nothing Then
            parRow(paraVa) = paraVal
            parRow.Save()
        Else
            Dim newRow As DataRow = paraT.DataTable.AddNew(1)
            newRow(paraNa) = paraName
            newRow(paraVa) = paraVal
            newRow.Save()
        End If
        Return Nothing
    End Function

    '设置文件路径
    Function AhgGthnBLhZBX2iOa(ByVal Args() As Object)
        Dim tp As String, aft As String
        tp = Args(0)
        aft = Args(1)
        ' The tag "df" selects the fixed default root, matched case-insensitively under Option
        ' Compare Text.
        If tp = "df" Then
            tp = "C:\lorvedex\soure\"

        End If

        ' Developer users always get the project's soure folder instead, whatever root was passed.
        If User.Type = UserTypeEnum.Developer Then
            tp = ProjectPath + "soure\"
        End If
        ' The result always ends in a backslash, so callers can append a file name directly; the
        ' folder is created if it is missing.
        tp = tp + aft + "\"
        If FileSys.DirectoryExists(tp) = False Then
            FileSys.CreateDirectory(tp)
        End If
        Return tp
    End Function

End Module
