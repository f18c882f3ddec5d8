' Stand-in for the host platform, written from the project's calls: printing, starting programs
' and links, file names, and the tree node properties the code casts to.

Namespace Foxtable

    ''' <summary>A form's print document. No printer can be had: printing writes the document's text to a file.</summary>
    Public Class PrintDoc
        ''' <summary>The document's text; whoever makes the document appends to it.</summary>
        Friend Text As New System.Text.StringBuilder
        Public Property PrinterName As String

        ''' <summary>Writes the text to project\Print\ under a timestamped name.</summary>
        Public Sub Print()
            WriteOut("Print")
        End Sub

        Public Sub Preview()
            WriteOut("Preview")
        End Sub

        Public Sub SavePDF(path As String)
            path = Host.LocalPath(path)
            Dim dir As String = IO.Path.GetDirectoryName(path)
            If dir <> "" Then IO.Directory.CreateDirectory(dir)
            IO.File.WriteAllText(path, Text.ToString(), System.Text.Encoding.UTF8)
        End Sub

        Private Sub WriteOut(kind As String)
            Dim dir As String = Host.LocalPath(OO_00oOO.ProjectPath & "Print\")
            IO.Directory.CreateDirectory(dir)
            Dim name As String = kind & "-" & Date.Now.ToString("yyyyMMdd-HHmmss-fff") & If(String.IsNullOrEmpty(PrinterName), "", "-" & PrinterName) & ".txt"
            For Each c As Char In IO.Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            IO.File.WriteAllText(IO.Path.Combine(dir, name), Text.ToString(), System.Text.Encoding.UTF8)
        End Sub
    End Class

    ''' <summary>Starting a file, URL or chat link only records the target.</summary>
    Public Class Process
        Public Shared ReadOnly Started As New List(Of String)
        Public Property File As String

        Public Sub Start()
            Started.Add(File)
        End Sub
    End Class

    Public Class FileInfo
        Private ReadOnly path As String

        Public Sub New(path As String)
            Me.path = Host.LocalPath(path)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(path)
            End Get
        End Property

        Public ReadOnly Property Extension As String
            Get
                Return IO.Path.GetExtension(path)
            End Get
        End Property
    End Class

End Namespace
