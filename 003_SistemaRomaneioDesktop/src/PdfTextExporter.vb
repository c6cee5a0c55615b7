' Writes plain text into a minimal PDF 1.4 file. The text is hard-wrapped at 132 columns and cut
' into pages of 48 lines, and each page becomes a page object plus a content stream drawing it in
' Courier. Objects are numbered 1 catalog, 2 pages root, 3 font, then page/content pairs 4/5, 6/7
' and so on. The file ends with a cross-reference table of each object's byte offset and a trailer
' that points at it.
Imports System.Globalization
Imports System.IO
Imports System.Text

Friend NotInheritable Class PdfTextExporter
    Private Const LinesPerPage As Integer = 48
    Private Const ColumnsPerLine As Integer = 132

    Private Sub New()
    End Sub

    Public Shared Sub SaveTextPdf(path As String, title As String, text As String)
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Caminho do PDF nao informado.", NameOf(path))
        End If

        Dim pages = BuildPages(If(text, ""))
        Dim objects As New List(Of Byte())
        Dim pageObjectNumbers As New List(Of Integer)

        objects.Add(ToAscii("<< /Type /Catalog /Pages 2 0 R >>"))
        ' Object 2 must list every page, so it holds an empty slot until the page numbers are
        ' known.
        objects.Add(Array.Empty(Of Byte)()) ' Pages root, filled after pages are known.
        objects.Add(ToAscii("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>"))

        For Each pageLines In pages
            ' Numbers are 1-based and taken before adding. For the first page Count is 3, so the
            ' page becomes object 4 and its content object 5.
            Dim contentObjectNumber = objects.Count + 2
            Dim pageObjectNumber = objects.Count + 1
            pageObjectNumbers.Add(pageObjectNumber)

            ' A MediaBox of 842 by 595 points is an A4 page in landscape.
            objects.Add(ToAscii($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 842 595] /Resources << /Font << /F1 3 0 R >> >> /Contents {contentObjectNumber} 0 R >>"))
            objects.Add(BuildContentStream(pageLines))
        Next

        Dim kids = String.Join(" ", pageObjectNumbers.Select(Function(n) $"{n} 0 R"))
        objects(1) = ToAscii($"<< /Type /Pages /Kids [{kids}] /Count {pageObjectNumbers.Count} >>")

        Using stream As New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None)
            WriteBytes(stream, ToAscii("%PDF-1.4" & vbLf & "% Sistema Romaneio" & vbLf))
            ' The leading 0 stands for the free object 0, so offsets(i) lines up with object
            ' number i.
            Dim offsets As New List(Of Long) From {0L}

            For i = 0 To objects.Count - 1
                offsets.Add(stream.Position)
                WriteBytes(stream, ToAscii($"{i + 1} 0 obj" & vbLf))
                WriteBytes(stream, objects(i))
                WriteBytes(stream, ToAscii(vbLf & "endobj" & vbLf))
            Next

            Dim xrefOffset = stream.Position
            WriteBytes(stream, ToAscii("xref" & vbLf & $"0 {objects.Count + 1}" & vbLf))
            ' Cross-reference entries must be exactly 20 bytes each, which is why these lines end
            ' in CRLF after the trailing space.
            WriteBytes(stream, ToAscii("0000000000 65535 f " & vbCrLf))
            For i = 1 To offsets.Count - 1
                WriteBytes(stream, ToAscii(offsets(i).ToString("0000000000") & " 00000 n " & vbCrLf))
            Next

            Dim escapedTitle = EscapePdfText(If(title, "Sistema Romaneio"))
            WriteBytes(stream, ToAscii("trailer" & vbLf))
            WriteBytes(stream, ToAscii($"<< /Size {objects.Count + 1} /Root 1 0 R /Info << /Title ({escapedTitle}) /Creator (Sistema Romaneio) >> >>" & vbLf))
            ' startxref must hold the byte position where "xref" begins, written with invariant
            ' digits.
            WriteBytes(stream, ToAscii("startxref" & vbLf & xrefOffset.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf))
        End Using
    End Sub

    Private Shared Function BuildPages(text As String) As List(Of List(Of String))
        Dim lines As New List(Of String)()
        ' CRLF and lone CR are turned into LF first, so every line break style splits the same
        ' way.
        Dim rawLines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))

        For Each rawLine In rawLines
            Dim current = If(rawLine, "")
            If current.Length = 0 Then
                lines.Add("")
                Continue For
            End If

            ' Long lines are cut, not word-wrapped. A 300-character line becomes pieces of 132,
            ' 132 and 36.
            While current.Length > ColumnsPerLine
                lines.Add(current.Substring(0, ColumnsPerLine))
                current = current.Substring(ColumnsPerLine)
            End While
            lines.Add(current)
        Next

        If lines.Count = 0 Then lines.Add("")

        Dim pages As New List(Of List(Of String))
        ' Fills pages of 48 lines each. For example, 100 lines give pages of 48, 48 and 4.
        For i = 0 To lines.Count - 1 Step LinesPerPage
            pages.Add(lines.Skip(i).Take(LinesPerPage).ToList())
        Next
        Return pages
    End Function

    Private Shared Function BuildContentStream(lines As List(Of String)) As Byte()
        Dim content As New StringBuilder()
        content.AppendLine("BT")
        content.AppendLine("/F1 8.5 Tf")
        content.AppendLine("10 TL")
        ' Text starts 36 points from the left and 560 points from the bottom. With a leading of
        ' 10, each T* drops 10 points, so the 48th line sits at 90.
        content.AppendLine("36 560 Td")
        For i = 0 To lines.Count - 1
            If i > 0 Then content.AppendLine("T*")
            content.Append("(").Append(EscapePdfText(lines(i))).AppendLine(") Tj")
        Next
        content.AppendLine("ET")

        ' Code page 28591 is Latin-1, so accented characters up to code 255 stay one byte each.
        ' The Length entry counts these bytes, not string characters.
        Dim contentBytes = Encoding.GetEncoding(28591).GetBytes(content.ToString())
        Dim header = ToAscii($"<< /Length {contentBytes.Length} >>" & vbLf & "stream" & vbLf)
        Dim trailer = ToAscii(vbLf & "endstream")
        Dim result(header.Length + contentBytes.Length + trailer.Length - 1) As Byte
        Buffer.BlockCopy(header, 0, result, 0, header.Length)
        Buffer.BlockCopy(contentBytes, 0, result, header.Length, contentBytes.Length)
        Buffer.BlockCopy(trailer, 0, result, header.Length + contentBytes.Length, trailer.Length)
        Return result
    End Function

    Private Shared Function EscapePdfText(value As String) As String
        ' Backslash is escaped first, so the backslashes added for the parentheses are not
        ' doubled. Tabs become four spaces.
        Return (If(value, "") _
            .Replace("\", "\\") _
            .Replace("(", "\(") _
            .Replace(")", "\)") _
            .Replace(vbTab, "    "))
    End Function

    ''' <summary>
    ''' Used for all structural text and for the title. Any non-ASCII character passed here is
    ''' written as '?'.
    ''' </summary>
    Private Shared Function ToAscii(value As String) As Byte()
        Return Encoding.ASCII.GetBytes(value)
    End Function

    Private Shared Sub WriteBytes(stream As Stream, bytes As Byte())
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Class
