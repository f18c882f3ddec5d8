Imports System.IO
Imports System.Drawing

''' <summary>The start: opening project/, the main window, closing; the config store; DrowTable.</summary>
Public Class StartTests

    <Fact>
    Public Sub OpensEveryTableThroughTheFallbackConnectionAndSavesOnClose()
        Run(Sub()
                ' OpenProject returns the project folder. The data file beside it is read as XML
                ' with its schema, which gives the baseline table and row counts.
                Dim folder As String = OpenProject()
                Dim file As String = Path.Combine(folder, "Source", "Data", "lorvedexData.mdb")
                Dim ds As New System.Data.DataSet
                ds.ReadXml(file, System.Data.XmlReadMode.ReadSchema)
                ' The project carries no Cstr.txt. Each table in the file must still appear both
                ' as a data table and as a tab page of the main window.
                Assert.False(IO.File.Exists(Path.Combine(folder, "Source", "Data", "Cstr.txt")))
                Assert.Equal(ds.Tables.Count, OO_00oOO.DataTables.Count())
                Dim tabs As TabControl = Host.MainWindow.Controls.OfType(Of TabControl)().Single()
                Assert.Equal(ds.Tables.Count, tabs.TabPages.Count)
                Assert.Equal("Login", tabs.TabPages("Login").Text)

                ' An edit left unsaved is saved by BeforeCloseProject.
                OO_00oOO.DataTables("工作备忘").AddNew()
                ' Closing is the only save step here. The re-read file must hold one more 工作备忘 row
                ' than the baseline.
                CloseProject()
                Dim after As New System.Data.DataSet
                after.ReadXml(file, System.Data.XmlReadMode.ReadSchema)
                Assert.Equal(ds.Tables("工作备忘").Rows.Count + 1, after.Tables("工作备忘").Rows.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub ANewRowIsSavedAndTakesItsCounterAsIDThroughTheSharedHandlers()
        Run(Sub()
                Dim folder As String = OpenProject()
                Dim row As DataRow = OO_00oOO.DataTables("customerInfo").AddNew()
                ' The new row's ID is expected to equal its _Identify counter as soon as AddNew
                ' returns.
                Assert.Equal(row("_Identify"), row("ID"))
                Dim saved As New System.Data.DataSet
                saved.ReadXml(Path.Combine(folder, "Source", "Data", "lorvedexData.mdb"), System.Data.XmlReadMode.ReadSchema)
                ' No Save is called, yet the file read straight after AddNew must already hold
                ' exactly one customerInfo row.
                Assert.Equal(1, saved.Tables("customerInfo").Rows.Count)
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub ConfigValuesAreStoredUnderTheirTagAndReadBack()
        Run(Sub()
                OpenProject()
                ' A fresh GUID tag cannot already be in the config, so the getter returns the
                ' default given. The two sets that follow must leave the second value readable.
                Dim tag As String = "T" & Guid.NewGuid().ToString("N")
                Assert.Equal("默认", OO_00oOO.Functions.Execute("GetConfigInfo", tag, "默认"))
                OO_00oOO.Functions.Execute("SetConfigInfo", tag, "值一")
                OO_00oOO.Functions.Execute("SetConfigInfo", tag, "值二")
                Assert.Equal("值二", OO_00oOO.Functions.Execute("GetConfigInfo", tag, "默认"))
                ' The config file path is the SetFilePath result for the system folder plus
                ' Config.txt. Each value sits in that file between tags named after its tag.
                Dim config As String = OO_00oOO.Functions.Execute("SetFilePath", "df", "SysFile") & "Config.txt"
                Assert.Contains("<" & tag & ">值二</" & tag & ">", OO_00oOO.FileSys.ReadAllText(config))
                CloseProject()
            End Sub)
    End Sub

    <Fact>
    Public Sub DrowTableStylesTheTablesWhosePartCallsItOnLoad()
        Run(Sub()
                OpenProject()
                ' yibiao is expected in list mode with a NavajoWhite current-row style.
                ' customerInfo is the contrast and stays out of list mode.
                Dim t As Table = OO_00oOO.Tables("yibiao")
                Assert.True(t.ListMode)
                Assert.Equal(Color.NavajoWhite, t.Grid.Styles("CurrentRow").BackColor)
                Assert.False(OO_00oOO.Tables("customerInfo").ListMode)
                CloseProject()
            End Sub)
    End Sub
End Class
