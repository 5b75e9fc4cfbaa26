' Part of the Word stand-in (Microsoft.Office.Interop.Word): reads the text of the file a document
' is opened from, as Word would show it without its formatting. HTML loses its markup, MHTML is
' read as MIME and its HTML (or plain) body used, .docx gives word/document.xml's paragraphs, RTF
' loses its control words, and anything else gives its printable characters.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Word
    ''' <summary>
    ''' Turns the file a document is opened from into plain text, choosing a reader by extension and
    ''' ending with vbCr; Word keeps formatting, pictures and tables, which are all lost here.
    ''' </summary>
    Friend Module DocumentFile
        ''' <summary>The file's text with paragraphs ended by vbCr, the last one included.</summary>
        Friend Function ReadText(ByVal path As String) As String
            Dim text As String
            Select Case System.IO.Path.GetExtension(path).ToLowerInvariant()
                Case ".txt"
                    text = System.IO.File.ReadAllText(path)
                Case ".htm", ".html"
                    text = HtmlToText(System.IO.File.ReadAllText(path))
                Case ".mht", ".mhtml"
                    Dim message As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(path)
                    If message.HtmlBody IsNot Nothing Then
                        text = HtmlToText(message.HtmlBody)
                    Else
                        text = If(message.TextBody, "")
                    End If
                Case ".docx", ".docm", ".dotx", ".dotm"
                    text = DocxToText(path)
                Case ".rtf"
                    text = RtfToText(System.IO.File.ReadAllText(path, System.Text.Encoding.GetEncoding(1252)))
                Case Else
                    ' Any other extension, binary .doc files included, gives only its printable
                    ' code page 1252 characters here, while Word opens such a file as a real
                    ' document.
                    text = Regex.Replace(System.IO.File.ReadAllText(path, System.Text.Encoding.GetEncoding(1252)), "[^\t\r\n\x20-\x7E\xA0-\xFF]", "")
            End Select
            text = text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            If Not text.EndsWith(vbCr) Then
                text &= vbCr
            End If
            Return text
        End Function

        Private Function HtmlToText(ByVal html As String) As String
            Dim text As String = Regex.Replace(html, "<(head|script|style)\b.*?</\1\s*>|<!--.*?-->", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "\s+", " ")
            text = Regex.Replace(text, "</?(br|p|div|tr|li|h[1-6]|table|blockquote|pre|hr)\b[^>]*>", vbCr, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<(td|th)\b[^>]*>", vbTab, RegexOptions.IgnoreCase)
            text = System.Net.WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))
            ' Trim each line, and let no more than one empty line stand between two others.
            text = Regex.Replace(text, "[ \t]*\r[ \t]*", vbCr).Replace(ChrW(160), " ")
            Return Regex.Replace(text, "\r{3,}", vbCr & vbCr).Trim(ChrW(13), " "c)
        End Function

        Private Function DocxToText(ByVal path As String) As String
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim sb As New System.Text.StringBuilder
            Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(path)
                Using stream As System.IO.Stream = zip.GetEntry("word/document.xml").Open()
                    For Each paragraph As XElement In XDocument.Load(stream).Descendants(w + "p")
                        For Each part As XElement In paragraph.Descendants()
                            If part.Name = w + "t" Then
                                sb.Append(part.Value)
                            ElseIf part.Name = w + "tab" Then
                                sb.Append(vbTab)
                            ElseIf part.Name = w + "br" Then
                                ' A manual line break becomes a paragraph mark here, splitting the
                                ' paragraph, where Word's text holds it as Chr(11) inside one.
                                sb.Append(vbCr)
                            End If
                        Next
                        sb.Append(vbCr)
                    Next
                End Using
            End Using
            Return sb.ToString()
        End Function

        ' A control word with its number and the space that ends it, a character in hex, or a control symbol.
        Private ReadOnly m_rtfControl As New Regex("\G(?:([a-zA-Z]+)(-?\d+)? ?|'([0-9a-fA-F]{2})|(.))", RegexOptions.Singleline)

        Private Function RtfToText(ByVal rtf As String) As String
            ' Groups that hold no text of the document.
            Dim destinations As String() = {"fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "listtable", "listoverridetable", "themedata", "colorschememapping", "latentstyles", "datastore", "xmlnstbl", "rsidtbl", "generator"}
            Dim sb As New System.Text.StringBuilder
            Dim groups As New Stack(Of Boolean)
            Dim skipping As Boolean = False
            Dim i As Integer = 0
            While i < rtf.Length
                Dim c As Char = rtf(i)
                i += 1
                If c = "{"c Then
                    groups.Push(skipping)
                ElseIf c = "}"c Then
                    If groups.Count > 0 Then skipping = groups.Pop()
                ElseIf c = "\"c AndAlso i < rtf.Length Then
                    Dim m As Match = m_rtfControl.Match(rtf, i)
                    i += m.Length
                    If m.Groups(1).Success Then
                        Dim word As String = m.Groups(1).Value
                        If destinations.Contains(word) Then
                            skipping = True
                        ElseIf Not skipping Then
                            Select Case word
                                ' Here \line ends a paragraph, and cells and rows become tabs and
                                ' paragraph marks, whereas Word keeps Chr(11) for a line break and
                                ' opens the table as a table.
                                Case "par", "line", "sect", "row"
                                    sb.Append(vbCr)
                                Case "tab", "cell"
                                    sb.Append(vbTab)
                                Case "u"
                                    sb.Append(ChrW(CInt(m.Groups(2).Value) And &HFFFF))
                                    If i < rtf.Length AndAlso rtf(i) <> "\"c AndAlso rtf(i) <> "{"c AndAlso rtf(i) <> "}"c Then i += 1
                            End Select
                        End If
                    ElseIf m.Groups(3).Success Then
                        If Not skipping Then sb.Append(System.Text.Encoding.GetEncoding(1252).GetString({Convert.ToByte(m.Groups(3).Value, 16)}))
                    ElseIf m.Groups(4).Value = "*" Then
                        skipping = True
                    ElseIf Not skipping Then
                        Select Case m.Groups(4).Value
                            Case "\", "{", "}"
                                sb.Append(m.Groups(4).Value)
                            Case "~"
                                sb.Append(" ")
                            Case vbCr, vbLf
                                sb.Append(vbCr)
                        End Select
                    End If
                ElseIf c <> vbCr AndAlso c <> vbLf AndAlso Not skipping Then
                    sb.Append(c)
                End If
            End While
            Return sb.ToString()
        End Function
    End Module
End Namespace
