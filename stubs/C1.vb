' Stand-in for the host platform, written from the project's calls: the few grid and tab types
' the code names from the host's grid and docking libraries. Their styles only change the looks,
' so they are plain settable properties.
Imports System.Drawing

Namespace C1.Win.C1FlexGrid

    Public Class C1FlexGrid
        Inherits System.Windows.Forms.DataGridView

        Public Shadows Property BorderStyle As Util.BaseControls.BorderStyleEnum
        Public ReadOnly Property Styles As New CellStyleCollection
    End Class

    Public Class CellStyleCollection
        Private ReadOnly styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As CellStyle
            Get
                If Not styles.ContainsKey(name) Then styles(name) = New CellStyle
                Return styles(name)
            End Get
        End Property

        Public ReadOnly Property Normal As CellStyle
            Get
                Return Item("Normal")
            End Get
        End Property

        Public ReadOnly Property EmptyArea As CellStyle
            Get
                Return Item("EmptyArea")
            End Get
        End Property
    End Class

    Public Class CellStyle
        Public Property ForeColor As Color
        Public Property BackColor As Color
        Public ReadOnly Property Border As New CellBorder
    End Class

    Public Class CellBorder
        Public Property Color As Color
        Public Property Style As BorderStyleEnum
        Public Property Width As Integer
        Public Property Direction As BorderDirEnum
    End Class

    Public Enum BorderStyleEnum
        None
        Flat
        [Double]
    End Enum

    Public Enum BorderDirEnum
        Both
    End Enum

End Namespace

Namespace C1.Win.C1FlexGrid.Util.BaseControls

    Public Enum BorderStyleEnum
        None
        FixedSingle
    End Enum

End Namespace

Namespace C1.Win.C1Command

    Public Class C1DockingTabPage
        Inherits System.Windows.Forms.TabPage
    End Class

End Namespace
