' Stand-in for the Stimulsoft report engine (a commercial renderer that no registry serves), with
' only the members that Freight.vb calls. The template is plain text: Render fills each {name}
' with the dictionary's variables, and ExportDocument writes the lines as a one-page PDF or as a
' PNG drawn with System.Drawing.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports Stimulsoft.Report.Dictionary

Namespace Stimulsoft.Report
    Public Enum StiExportFormat
        Pdf
        ImagePng
    End Enum

    Public Class StiReport
        Private template As String = ""
        Private lines As New List(Of String)
        Public ReadOnly Property Dictionary As New StiDictionary

        Public Sub Load(path As String)
            template = File.ReadAllText(path)
        End Sub

        Public Sub Render()
            Dim text = template
            For Each variable In Dictionary.Variables.All
                text = text.Replace("{" & variable.Name & "}", If(variable.Value, "").ToString())
            Next
            lines = New List(Of String)(text.Replace(vbCr, "").TrimEnd(ChrW(10)).Split(ChrW(10)))
        End Sub

        Public Sub ExportDocument(format As StiExportFormat, stream As Stream)
            If format = StiExportFormat.Pdf Then
                PdfPage.Write(lines, stream)
                Return
            End If
            Using font As New Font(FontFamily.GenericMonospace, 14), image As New Bitmap(600, 40 + 24 * lines.Count)
                Using g = Graphics.FromImage(image)
                    g.Clear(Color.White)
                    For i = 0 To lines.Count - 1
                        g.DrawString(lines(i), font, Brushes.Black, 20, 20 + 24 * i)
                    Next
                End Using
                image.Save(stream, Imaging.ImageFormat.Png)
            End Using
        End Sub
    End Class
End Namespace

Namespace Stimulsoft.Report.Dictionary
    Public Class StiDictionary
        Public ReadOnly Property Databases As New List(Of StiSqlDatabase)
        Public ReadOnly Property Variables As New StiVariablesCollection
    End Class

    Public Class StiSqlDatabase
        Public ReadOnly Property Name As String
        Public ReadOnly Property ConnectionString As String
        Public Sub New(name As String, connectionString As String)
            Me.Name = name
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class StiVariable
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class StiVariablesCollection
        Public ReadOnly Property All As New List(Of StiVariable)
        Default Public ReadOnly Property Item(name As String) As StiVariable
            Get
                Dim found = All.Find(Function(v) v.Name = name)
                If found Is Nothing Then
                    found = New StiVariable With {.Name = name}
                    All.Add(found)
                End If
                Return found
            End Get
        End Property
    End Class
End Namespace
