' Stand-in for C:\EDI\pcl2pdf32.exe, the Windows PCL-to-PDF converter that the service shells out to
' and that can't be had here. Usage: pcl2pdf32.exe <pcl> <pdf> [options]; the options are ignored.
' It drops the PCL escape sequences and writes the text as a plain PDF in Courier, one page per form feed.
Imports System.IO
Imports System.Text

Module Pcl2Pdf32

    Function Main(ByVal args() As String) As Integer
        Dim pcl() As Byte
        Try
            pcl = File.ReadAllBytes(args(0))
        Catch ex As Exception
            Console.Error.WriteLine("pcl2pdf32: " & ex.Message)
            Return 1
        End Try
        File.WriteAllBytes(args(1), Pdf(PlainText(pcl).TrimEnd(ChrW(12), ChrW(10)).Split(ChrW(12))))
        Return 0
    End Function

    ' ESC, then parameter characters up to an upper-case terminator; W announces that many data bytes.
    Function PlainText(ByVal pcl() As Byte) As String
        Dim text As New StringBuilder
        Dim i = 0
        While i < pcl.Length
            If pcl(i) = 27 Then
                Dim count = 0
                i += 1
                While i < pcl.Length AndAlso (pcl(i) < 64 OrElse pcl(i) > 94)
                    If pcl(i) >= 48 AndAlso pcl(i) <= 57 Then count = count * 10 + pcl(i) - 48 Else count = 0
                    i += 1
                End While
                If i < pcl.Length AndAlso pcl(i) = 87 Then i += count
            ElseIf pcl(i) <> 13 Then
                text.Append(ChrW(pcl(i)))
            End If
            i += 1
        End While
        Return text.ToString
    End Function

    Function Pdf(ByVal pages() As String) As Byte()
        Dim objects As New List(Of String)
        Dim kids As New StringBuilder
        For p = 0 To pages.Length - 1
            kids.Append((4 + 2 * p) & " 0 R ")
        Next
        objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
        objects.Add("<< /Type /Pages /Kids [" & kids.ToString & "] /Count " & pages.Length & " >>")
        objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Courier >>")
        For p = 0 To pages.Length - 1
            Dim content As New StringBuilder("BT /F1 10 Tf 12 TL 36 756 Td")
            For Each line In pages(p).Split(ChrW(10))
                content.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
            Next
            content.Append(" ET")
            objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * p) & " 0 R >>")
            objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString & vbLf & "endstream")
        Next
        Dim file As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For n = 0 To objects.Count - 1
            offsets.Add(file.Length)
            file.Append((n + 1) & " 0 obj" & vbLf & objects(n) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = file.Length
        file.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            file.Append(offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        file.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.GetEncoding(28591).GetBytes(file.ToString)
    End Function

End Module
