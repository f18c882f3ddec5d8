' Stand-in for the host platform, written from the project's calls: the event arguments the host
' passes to the project's handlers. The host fills them with New X With {...}.
Imports SWF = System.Windows.Forms

Namespace Foxtable

    '--- Table and data events ---

    Public Class RowColEventArgs
        Public Property Table As Table
        Public Property Row As Row
        Public Property Col As Col
        Public Property Form As WinForm.Form
        Public Property Cancel As Boolean
    End Class

    Public Class DataColEventArgs
        Public Property DataTable As DataTable
        Public Property DataRow As DataRow
        Public Property DataCol As DataCol
        Public Property NewValue As Object
        Public Property OldValue As Object
        Public Property Cancel As Boolean
        Public Property Form As WinForm.Form

        Public Sub New()
        End Sub

        ''' <summary>OldValue is the row's value of the column at this moment.</summary>
        Public Sub New(dt As DataTable, row As DataRow, col As DataCol, newValue As Object)
            DataTable = dt
            DataRow = row
            DataCol = col
            Me.NewValue = If(IsDBNull(newValue), Nothing, newValue)
            OldValue = row(col.Name)
        End Sub
    End Class

    Public Class DataRowEventArgs
        Public Property DataTable As DataTable
        Public Property DataRow As DataRow

        Public Sub New()
        End Sub

        Public Sub New(dt As DataTable, row As DataRow)
            DataTable = dt
            DataRow = row
        End Sub
    End Class

    Public Class DrawCellEventArgs
        Public Property Table As Table
        Public Property Row As Row
        Public Property Col As Col
        Public Property Form As WinForm.Form
        Public Property Graphics As System.Drawing.Graphics
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Text As String
        Public Property MouseHover As Boolean

        ' The grid paints the cell around the handler: nothing to begin or end here.
        Public Sub StartDraw()
        End Sub
        Public Sub EndDraw()
        End Sub
    End Class

    Public Class DrawRowEventArgs
        Public Property Table As Table
        Public Property Height As Integer
    End Class

    Public Class KeyPressEditEventArgs
        Public Property Table As Table
        Public Property Col As Col
        Public Property Cancel As Boolean
    End Class

    Public Class KeyEventArgs
        Public Property Table As Table
        Public Property KeyCode As SWF.Keys
    End Class

    Public Class BeforeShowContextMenuEventArgs
        Public Property Table As Table
        Public Property Cancel As Boolean
    End Class

    Public Class TableEventArgs
        Public Property Table As Table
    End Class

    '--- Form and control events ---

    Public Class FormEventArgs
        Public Property Form As WinForm.Form
    End Class

    Public Class ControlEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
    End Class

    Public Class ControlKeyEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property KeyCode As SWF.Keys
        Public Property Cancel As Boolean
    End Class

    Public Class ControlKeyPressEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
    End Class

    Public Class ControlMouseEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Button As SWF.MouseButtons
        Public Property X As Integer
        Public Property Y As Integer
    End Class

    Public Class FormattingEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Value As Object
        Public Property Text As String
    End Class

    Public Class DropDownClosedEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Selected As Boolean
    End Class

    Public Class TreeViewEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Node As WinForm.TreeNode
    End Class

    Public Class TreeNodeEditEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Node As WinForm.TreeNode
        Public Property NewText As String
        Public Property Cancel As Boolean
    End Class

    Public Class TabPageChangingEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property NewIndex As Integer
        Public Property Cancel As Boolean
    End Class

    Public Class StripItemEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Strip As WinForm.Strip
        Public Property StripItem As WinForm.StripItem
    End Class

    Public Class TopicLinkEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
        Public Property Link As WinForm.TopicLink
    End Class

    Public Class ListViewRowEventArgs
        Public Property Form As WinForm.Form
        Public Property Sender As Object
    End Class

    Public Class BeforeGetImageEventArgs
        Public Property File As String
    End Class

    Public Class RibbonButtonEventArgs
    End Class

    Public Class RibbonSplitButtonEventArgs
    End Class

    '--- Project events ---

    Public Class BeforeConnectOuterDataSourceEventArgs
        Public ReadOnly Property Name As String
        Public ReadOnly Property ProjectPath As String
        Public Property ConnectionString As String

        Public Sub New(name As String, projectPath As String)
            Me.Name = name
            Me.ProjectPath = projectPath
        End Sub

        ''' <summary>Asks the user for the connection string, as the host's connection dialog does.</summary>
        Public Sub EditConnectionString()
            Dim s As String = Interaction.InputBox("Connection string of the data source " & Name & ":", Name, ConnectionString)
            If s <> "" Then ConnectionString = s
        End Sub
    End Class

    Public Class BeforeLoadInnerTableEventArgs
        Public ReadOnly Property DataTableName As String
        Public Property Filter As String

        Public Sub New(dataTableName As String)
            Me.DataTableName = dataTableName
        End Sub
    End Class

    Public Class BeforeLoadOuterTableEventArgs
    End Class

    Public Class BeforeCloseProjectEventArgs
    End Class

End Namespace
