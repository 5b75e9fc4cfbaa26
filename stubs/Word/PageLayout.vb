' Part of the Word stand-in (Microsoft.Office.Interop.Word): lays a document's text out on pages as a
' line printer prints, 10 characters and 6 lines to the inch (Courier 12 pt). The margins become
' blank lines above and below the text and spaces to its left, paragraphs wrap at the right margin,
' a line shape becomes a row of underscores under the first line of its anchor's paragraph, and the
' page numbers stand in the header or footer, to the left, in the middle or to the right. The same
' pages make the PDF that SaveAs writes.
Namespace Microsoft.Office.Interop.Word
    Friend Module PageLayout
        Private Const m_charWidth As Single = 7.2F
        Private Const m_lineHeight As Single = 12.0F
        ' Word puts the header and the footer half an inch (three lines) from the page's edge.
        Private Const m_edgeLines As Integer = 3

        ''' <summary>The pages, each as its lines, every line ended by vbCrLf.</summary>
        Friend Function Render(ByVal doc As Document) As List(Of String)
            Dim setup As PageSetup = doc.PageSetup
            Dim left As Integer = CInt(Math.Round(setup.LeftMargin / m_charWidth))
            Dim width As Integer = Math.Max(1, CInt(Math.Round((setup.PageWidth - setup.LeftMargin - setup.RightMargin) / m_charWidth)))
            Dim topLines As Integer = Math.Max(1, CInt(Math.Round(setup.TopMargin / m_lineHeight)))
            Dim bottomLines As Integer = Math.Max(1, CInt(Math.Round(setup.BottomMargin / m_lineHeight)))
            Dim bodyLines As Integer = Math.Max(1, CInt(Math.Floor((setup.PageHeight - setup.TopMargin - setup.BottomMargin) / m_lineHeight)))

            ' The text in rows, and for each paragraph its first character and first row.
            Dim rows As New List(Of String)
            Dim paragraphs As New List(Of KeyValuePair(Of Integer, Integer))
            Dim text As String = doc.Content
            If text.EndsWith(vbCr) Then
                text = text.Substring(0, text.Length - 1)
            End If
            Dim position As Integer = 0
            For Each paragraph As String In text.Split(ChrW(13))
                paragraphs.Add(New KeyValuePair(Of Integer, Integer)(position, rows.Count))
                rows.AddRange(Wrap(paragraph, width))
                position += paragraph.Length + 1
            Next

            For Each line As Shape In doc.Shapes.Items
                If line.Line.Visible Then
                    Dim anchorStart As Integer = If(line.Anchor Is Nothing, 0, line.Anchor.Start)
                    Dim row As Integer = paragraphs.Last(Function(p) p.Key <= anchorStart).Value + 1
                    Dim length As Integer = If(line.WidthRelative > 0, CInt(width * line.WidthRelative / 100), CInt(line.Width / m_charWidth))
                    While rows.Count <= row
                        rows.Add("")
                    End While
                    Dim drawn As Char() = rows(row).PadRight(length).ToCharArray()
                    For i As Integer = 0 To length - 1
                        If drawn(i) = " "c Then drawn(i) = "_"c
                    Next
                    rows(row) = New String(drawn)
                End If
            Next

            Dim header As PageNumbers = doc.Sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
            Dim footer As PageNumbers = doc.Sections(1).Footers(WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
            Dim pageCount As Integer = Math.Max(1, CInt(Math.Ceiling(rows.Count / bodyLines)))
            Dim pages As New List(Of String)
            For page As Integer = 1 To pageCount
                Dim lines As New List(Of String)
                For i As Integer = 1 To topLines
                    lines.Add("")
                Next
                If header.Added AndAlso (page > 1 OrElse header.FirstPage) Then
                    lines(Math.Min(m_edgeLines, topLines - 1)) = PageNumberLine(page, header.Alignment, left, width)
                End If
                For i As Integer = (page - 1) * bodyLines To page * bodyLines - 1
                    lines.Add(If(i < rows.Count AndAlso rows(i) <> "", Space(left) & rows(i), ""))
                Next
                For i As Integer = 1 To bottomLines
                    lines.Add("")
                Next
                If footer.Added AndAlso (page > 1 OrElse footer.FirstPage) Then
                    lines(topLines + bodyLines + Math.Max(0, bottomLines - 1 - m_edgeLines)) = PageNumberLine(page, footer.Alignment, left, width)
                End If
                pages.Add(String.Join("", lines.Select(Function(l) l.TrimEnd() & vbCrLf)))
            Next
            Return pages
        End Function

        ''' <summary>A paragraph's rows: tabs stop every 8 characters, a line break (Chr 11) starts a row, long lines break at a space.</summary>
        Private Function Wrap(ByVal paragraph As String, ByVal width As Integer) As List(Of String)
            Dim rows As New List(Of String)
            For Each part As String In paragraph.Split(ChrW(11))
                Dim sb As New System.Text.StringBuilder
                For Each c As Char In part
                    If c = vbTab Then
                        sb.Append(" "c, 8 - sb.Length Mod 8)
                    Else
                        sb.Append(c)
                    End If
                Next
                Dim line As String = sb.ToString()
                Dim start As Integer = 0
                While line.Length - start > width
                    Dim cut As Integer = line.LastIndexOf(" "c, start + width, width + 1)
                    If cut <= start Then
                        rows.Add(line.Substring(start, width))
                        start += width
                    Else
                        rows.Add(line.Substring(start, cut - start))
                        start = cut + 1
                    End If
                End While
                rows.Add(line.Substring(start))
            Next
            Return rows
        End Function

        Private Function PageNumberLine(ByVal page As Integer, ByVal alignment As WdPageNumberAlignment, ByVal left As Integer, ByVal width As Integer) As String
            Dim number As String = CStr(page)
            Dim column As Integer
            Select Case alignment
                Case WdPageNumberAlignment.wdAlignPageNumberLeft
                    column = 0
                Case WdPageNumberAlignment.wdAlignPageNumberRight
                    column = width - number.Length
                Case Else
                    column = (width - number.Length) \ 2
            End Select
            Return Space(left + Math.Max(0, column)) & number
        End Function

        ''' <summary>Writes the pages as a PDF, each line in Courier 12 pt where the page put it.</summary>
        Friend Sub WritePdf(ByVal path As String, ByVal pages As List(Of String), ByVal setup As PageSetup)
            Dim objects As New List(Of String)
            Dim kids As New List(Of String)
            For i As Integer = 0 To pages.Count - 1
                kids.Add((4 + 2 * i) & " 0 R")
            Next
            objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objects.Add("<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & pages.Count & " >>")
            objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>")
            For i As Integer = 0 To pages.Count - 1
                Dim content As New System.Text.StringBuilder("BT /F1 12 Tf 12 TL 0 " & CInt(setup.PageHeight - 10) & " Td" & vbLf)
                For Each line As String In pages(i).Split({vbCrLf}, StringSplitOptions.None)
                    content.Append("(" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                content.Append("ET")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & CInt(setup.PageWidth) & " " & CInt(setup.PageHeight) & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
                objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
            Next

            ' WinAnsi is one byte a character, so offsets are counted in characters.
            Dim pdf As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            System.IO.File.WriteAllBytes(path, System.Text.Encoding.GetEncoding(1252).GetBytes(pdf.ToString()))
        End Sub
    End Module
End Namespace
