' Stand-in for the host platform, written from the project's calls: the globals that the
' project's code reaches unqualified, as Foxtable.X, OO_00oOO.X or ThisApplication.X.
Imports System.Windows.Forms

Namespace Foxtable

    Public Module OO_00oOO
        Public ReadOnly Property DataTables As New DataTableCollection
        Public ReadOnly Property Tables As New TableCollection
        Public ReadOnly Property Forms As New FormCollection
        Public ReadOnly Property Functions As New FunctionCollection
        Public ReadOnly Property Vars As New VarCollection
        Public ReadOnly Property FileSys As New FileSystem
        Public ReadOnly Property Connections As New ConnectionCollection
        Public ReadOnly Property ConfigBar As New ConfigBarItems
        Public ReadOnly Property User As New UserInfo
        Public Property ProjectPath As String = ""
        Public Property TableCaptionVisible As Boolean = True
        Public Property VisualStyle As VisualStyleEnum

        Public Property MainTable As Table
            Get
                Return Host.MainTable
            End Get
            Set(value As Table)
                Host.MainTable = value
                Dim w As MainWindow = TryCast(Host.MainWindow, MainWindow)
                If w IsNot Nothing AndAlso w.Tabs.TabPages.ContainsKey(value.Name) Then w.Tabs.SelectedTab = w.Tabs.TabPages(value.Name)
            End Set
        End Property

        Public ReadOnly Property CurrentTable As Table
            Get
                Return Host.MainTable
            End Get
        End Property

        ''' <summary>Milliseconds since the user last typed or moved the mouse in the program.</summary>
        Public ReadOnly Property LastInputTickCount As Integer
            Get
                Return Environment.TickCount - Host.LastInputTick
            End Get
        End Property

        Public ReadOnly Property ModifierKey As Keys
            Get
                Return If(Host.ModifierKeysOverride, Control.ModifierKeys)
            End Get
        End Property

        ''' <summary>
        ''' A fixed one-name list in this stub, whatever printers the machine has; the host gives
        ''' the names of the printers that are installed.
        ''' </summary>
        Public ReadOnly Property InstalledPrinters As List(Of String)
            Get
                Return New List(Of String) From {"PDF"}
            End Get
        End Property

        ''' <summary>Decodes nothing: the project's hidden strings stay hidden.</summary>
        Public Function DecryptText(text As Object, key1 As String, key2 As String) As String
            Return ""
        End Function

        Public Function Round2(value As Object, digits As Object) As Double
            Return Math.Round(CDbl(value), CInt(digits), MidpointRounding.AwayFromZero)
        End Function

        Public Function InputValue(ByRef value As Integer, title As String, prompt As String) As Boolean
            Dim s As String = Interaction.InputBox(prompt, title, value.ToString())
            If s = "" OrElse Not Integer.TryParse(s, value) Then Return False
            Return True
        End Function

        Public Function InputPassword(ByRef value As String, title As String, prompt As String) As Boolean
            Dim s As String = Interaction.InputBox(prompt, title, "")
            If s = "" Then Return False
            value = s
            Return True
        End Function

        Public Function GetImage(file As String) As Image
            Dim path As String = IO.Path.Combine(ProjectPath, "Images", file)
            If IO.File.Exists(path) Then Return Image.FromFile(path)
            Return New Bitmap(16, 16)
        End Function
    End Module

    ''' <summary>Another name for the globals, as the project's older code reaches them.</summary>
    Public NotInheritable Class ThisApplication
        Public Shared ReadOnly Property Forms As FormCollection
            Get
                Return OO_00oOO.Forms
            End Get
        End Property
        Public Shared ReadOnly Property Tables As TableCollection
            Get
                Return OO_00oOO.Tables
            End Get
        End Property
        Public Shared ReadOnly Property DataTables As DataTableCollection
            Get
                Return OO_00oOO.DataTables
            End Get
        End Property
        Public Shared ReadOnly Property Functions As FunctionCollection
            Get
                Return OO_00oOO.Functions
            End Get
        End Property
        Public Shared ReadOnly Property Vars As VarCollection
            Get
                Return OO_00oOO.Vars
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Items found by name, case ignored (DataTables, Tables, Forms): the item of a name (an error
    ''' if none), Contains, and For Each over a copy, so the loop may change the collection.
    ''' </summary>
    Public Class NamedCollection(Of T As Class)
        Implements IEnumerable(Of T)
        Friend ReadOnly list As New List(Of T)
        Private ReadOnly kind As String
        Private ReadOnly itemName As Func(Of T, String)

        ''' <param name="kind">What the items are, for the error ("table", "form").</param>
        ''' <param name="itemName">An item's name.</param>
        Friend Sub New(kind As String, itemName As Func(Of T, String))
            Me.kind = kind
            Me.itemName = itemName
        End Sub

        ''' <summary>True for the items of that name.</summary>
        Friend Function Named(name As String) As Predicate(Of T)
            Return Function(x) itemName(x).Equals(name, StringComparison.OrdinalIgnoreCase)
        End Function

        Default Public ReadOnly Property Item(name As Object) As T
            Get
                Dim n As String = CStr(name)
                Dim found As T = list.Find(Named(n))
                If found Is Nothing Then Throw New ArgumentException("No " & kind & " named " & n)
                Return found
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return list.Exists(Named(name))
        End Function

        Friend Overridable Sub Add(item As T)
            list.Add(item)
        End Sub

        Friend Sub Clear()
            list.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class VarCollection
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                values(name) = value
            End Set
        End Property
        Public Property Var(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property
    End Class

    ''' <summary>The project's global functions, run by the names the project gives them.</summary>
    Public Class FunctionCollection
        Public Function Execute(name As String, ParamArray args() As Object) As Object
            ' A single Object() or String() argument is the argument list itself.
            If args IsNot Nothing AndAlso args.Length = 1 AndAlso TypeOf args(0) Is Array AndAlso Not TypeOf args(0) Is Byte() Then
                Dim a As Array = DirectCast(args(0), Array)
                args = New Object(a.Length - 1) {}
                a.CopyTo(args, 0)
            End If
            Return Host.CallFunction(name, args)
        End Function
    End Class

    Public Class UserInfo
        Public Property Name As String = "admin"
        Public Property Type As UserTypeEnum = UserTypeEnum.User
    End Class

    Public Class ConfigBarItems
        Public ReadOnly Property Items(name As String) As ToolStripItem
            Get
                Return Host.FindMenuItem(name)
            End Get
        End Property
    End Class

    Public Class Syscmd
        Public Shared ReadOnly Property Project As New ProjectCommands
        Public Shared ReadOnly Property Table As New TableCommands

        Public Class ProjectCommands
            Public Sub Save()
                For Each dt As DataTable In OO_00oOO.DataTables
                    If dt.HasChanges Then dt.Save()
                Next
            End Sub
            ''' <summary>Reopens the project.</summary>
            Public Sub Load()
                Host.Reload()
            End Sub
            ''' <summary>No update server can be had: there is never a newer version.</summary>
            Public Function Update(silent As Boolean, force As Boolean) As Boolean
                Return False
            End Function
            Public Sub [Exit](Optional save As Boolean = True)
                Host.ExitProject()
            End Sub
        End Class

        Public Class TableCommands
            Public Sub ModifyUserCellStyle()
            End Sub
        End Class
    End Class

    Public Class FileSystem
        Public Function FileExists(path As String) As Boolean
            Return IO.File.Exists(Host.LocalPath(path))
        End Function
        Public Function DirectoryExists(path As String) As Boolean
            Return IO.Directory.Exists(Host.LocalPath(path))
        End Function
        Public Sub CreateDirectory(path As String)
            IO.Directory.CreateDirectory(Host.LocalPath(path))
        End Sub
        ''' <summary>
        ''' The ui and recycle arguments are ignored here. The directory and everything under it are
        ''' always deleted for good, with no dialog. Microsoft.VisualBasic.FileIO would show the
        ''' chosen UI and could send the directory to the recycle bin.
        ''' </summary>
        Public Sub DeleteDirectory(path As String, ui As FileIO.UIOption, recycle As FileIO.RecycleOption)
            IO.Directory.Delete(Host.LocalPath(path), True)
        End Sub
        ''' <summary>
        ''' As with DeleteDirectory, ui and recycle are ignored, so the file is always deleted
        ''' permanently and never goes to the recycle bin as RecycleOption.SendToRecycleBin would
        ''' send it.
        ''' </summary>
        Public Sub DeleteFile(path As String, Optional ui As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs, Optional recycle As FileIO.RecycleOption = FileIO.RecycleOption.DeletePermanently)
            IO.File.Delete(Host.LocalPath(path))
        End Sub
        Public Function ReadAllText(path As String, Optional encoding As Text.Encoding = Nothing) As String
            Return IO.File.ReadAllText(Host.LocalPath(path), If(encoding, System.Text.Encoding.Default))
        End Function
        Public Sub WriteAllText(path As String, text As String, append As Boolean, Optional encoding As Text.Encoding = Nothing)
            path = Host.LocalPath(path)
            If append Then
                IO.File.AppendAllText(path, text, If(encoding, System.Text.Encoding.Default))
            Else
                IO.File.WriteAllText(path, text, If(encoding, System.Text.Encoding.Default))
            End If
        End Sub
        Public Sub CopyFile(source As String, target As String, Optional overwrite As Boolean = False)
            IO.File.Copy(Host.LocalPath(source), Host.LocalPath(target), overwrite)
        End Sub
        Public Function GetFiles(path As String) As List(Of String)
            Return IO.Directory.GetFiles(Host.LocalPath(path)).ToList()
        End Function
    End Class

End Namespace
