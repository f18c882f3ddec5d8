Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens a fresh copy of project/ through the host on one UI thread, and answers message boxes as a user does.</summary>
Public Module Harness
    Private uiThread As Thread
    Private invoker As Control
    Private ReadOnly answers As New Queue(Of DialogResult)
    Private ReadOnly inputs As New Queue(Of String)
    ''' <summary>The text of every message box shown since the project was opened.</summary>
    Public ReadOnly Messages As New List(Of String)

    ''' <summary>Runs the steps on the program's UI thread and waits for them.</summary>
    Public Sub Run(steps As Action)
        If uiThread Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            uiThread = New Thread(Sub()
                                      invoker = New Control()
                                      invoker.CreateControl()
                                      Dim answerer As New System.Windows.Forms.Timer With {.Interval = 50}
                                      AddHandler answerer.Tick, AddressOf AnswerDialogs
                                      answerer.Start()
                                      ready.Set()
                                      Application.Run()
                                  End Sub)
            uiThread.SetApartmentState(ApartmentState.STA)
            uiThread.IsBackground = True
            uiThread.Start()
            ready.WaitOne()
        End If
        Dim failure As Exception = Nothing
        invoker.Invoke(Sub()
                           Try
                               steps()
                           Catch ex As Exception
                               failure = ex
                           End Try
                       End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.ToString(), failure)
    End Sub

    ''' <summary>Opens a fresh copy of project/ as the start does; the copy's folder is returned.</summary>
    Public Function OpenProject() As String
        Dim source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "project")
        Dim folder As String = Path.Combine(Path.GetTempPath(), "project-" & Guid.NewGuid().ToString("N"))
        CopyFolder(source, folder)
        answers.Clear()
        inputs.Clear()
        Messages.Clear()
        Host.ThrowErrors = True
        Host.Open(folder)
        Host.MainWindow.Show()
        Return folder
    End Function

    Private Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>The next message boxes are answered with these buttons, in turn (OK where none is queued).</summary>
    Public Sub Answer(ParamArray buttons() As DialogResult)
        For Each b As DialogResult In buttons
            answers.Enqueue(b)
        Next
    End Sub

    ''' <summary>The next input boxes are answered with these texts, in turn.</summary>
    Public Sub Type(ParamArray texts() As String)
        For Each t As String In texts
            inputs.Enqueue(t)
        Next
    End Sub

    ''' <summary>Closes the open message box or input box with the queued answer, noting its text.</summary>
    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f.GetType().Name = "MessageBoxForm" Then
                Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", flags).GetValue(f)))
                Dim wanted As DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.OK)
                Dim buttons() As Button = DirectCast(f.GetType().GetField("buttons", flags).GetValue(f), Button())
                Dim b As Button = buttons.First(Function(x) x IsNot Nothing AndAlso x.Text.Replace("&", "") = wanted.ToString())
                b.PerformClick()
                Exit Sub
            ElseIf f.Modal AndAlso inputs.Count > 0 AndAlso f.Controls.OfType(Of TextBox)().Any() Then
                f.Controls.OfType(Of TextBox)().First().Text = inputs.Dequeue()
                f.AcceptButton.PerformClick()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Lets the program's timers and messages run for a while.</summary>
    Public Sub Wait(milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Lets the program run until the condition holds, five seconds at most.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(5)
        While Not condition() AndAlso Now < until
            Wait(50)
        End While
    End Sub

    Public Sub CloseProject()
        Host.Close()
    End Sub
End Module
