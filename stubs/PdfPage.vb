' Stand-in helper shared by the stand-ins in stubs/ (the Stimulsoft report stand-in and the GLS
' stand-in): writes lines of text as a plain one-page PDF, Helvetica on an A4 page.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Module PdfPage
    Public Function Write(lines As IEnumerable(Of String), output As Stream) As Byte()
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim text As New StringBuilder("BT /F1 12 Tf 50 790 Td 16 TL")
        For Each line In lines
            text.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
        Next
        text.Append(" ET")
        Dim objects = New String() {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & latin1.GetByteCount(text.ToString()) & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            offsets.Add(latin1.GetByteCount(pdf.ToString()))
            pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = latin1.GetByteCount(pdf.ToString())
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Dim bytes = latin1.GetBytes(pdf.ToString())
        If output IsNot Nothing Then output.Write(bytes, 0, bytes.Length)
        Return bytes
    End Function
End Module
