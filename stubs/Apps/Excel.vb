' Stand-in for Microsoft Excel's object model (Microsoft.Office.Interop.Excel): only the members the
' module calls. A workbook is the file it was opened from; PrintOutEx sends one job to the printer
' stand-in (PrintSpool) with the sheet's content as text where it can be read plainly.
Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        ''' <summary>
        ''' These flags only store their values and change nothing here. A real Excel instance
        ''' started through automation also starts hidden, whereas Visible starts True in this stub.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public Property ShowStartupDialog As Boolean = True
        Public Property ShowWindowsInTaskbar As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property Visible As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
            For Each book As Workbook In Workbooks.OpenBooks.ToArray()
                book.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly OpenBooks As New List(Of Workbook)

        Public ReadOnly Property Count As Integer
            Get
                Return OpenBooks.Count
            End Get
        End Property

        ' The arguments in Excel's order, as far as the module passes them.
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                             Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing,
                             Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                             Optional ByVal AddToMru As Object = Nothing) As Workbook
            ' Every argument but Filename is ignored, so ReadOnly, Password and UpdateLinks have
            ' no effect. A missing file raises FileNotFoundException, while real Excel raises a
            ' COMException.
            If Not System.IO.File.Exists(Filename) Then
                Throw New System.IO.FileNotFoundException("Excel cannot find the file.", Filename)
            End If
            Dim book As New Workbook(Me, Filename)
            OpenBooks.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_books As Workbooks
        Private ReadOnly m_path As String
        Private ReadOnly m_text As String

        Public Property DoNotPromptForConvert As Boolean
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal books As Workbooks, ByVal path As String)
            m_books = books
            m_path = path
            m_text = ReadContent(path)
        End Sub

        ''' <summary>
        ''' Preview, PrintToFile, PrToFileName and IgnorePrintAreas are ignored here; real Excel
        ''' would write to a file when PrintToFile is True.
        ''' </summary>
        Public Sub PrintOutEx(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing,
                              Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                              Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
            Dim pages As String = ""
            If From IsNot Nothing AndAlso CInt(From) > 0 Then
                pages = CInt(From) & "-" & If([To] IsNot Nothing AndAlso CInt([To]) >= CInt(From), CStr(CInt([To])), "")
            End If
            Dim count As Integer = If(Copies Is Nothing, 1, CInt(Copies))
            Dim doCollate As Boolean = If(Collate Is Nothing, True, CBool(Collate))
            PrintSpool.Spool.Submit(m_path, CStr(ActivePrinter), count, doCollate, pages, m_text)
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and nothing is ever written, while real Excel saves the workbook
        ''' when it is True.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_books.OpenBooks.Remove(Me)
        End Sub

        ' A text file (CSV) prints as its text; an Open XML workbook as its cells, a row a line,
        ' cells separated by tabs; anything else by its name only.
        Private Shared Function ReadContent(ByVal path As String) As String
            Dim ext As String = System.IO.Path.GetExtension(path).ToLowerInvariant()
            If ext = ".csv" OrElse ext = ".txt" Then Return System.IO.File.ReadAllText(path)
            If Ionic.Zip.ZipFile.IsZipFile(path) Then
                Try
                    Return ReadOpenXml(path)
                Catch ex As Exception
                End Try
            End If
            Return System.IO.Path.GetFileName(path)
        End Function

        Private Shared Function ReadOpenXml(ByVal path As String) As String
            Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Dim strings As New List(Of String)
            Dim sheets As New List(Of XDocument)
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(path)
                For Each entry As Ionic.Zip.ZipEntry In zip.Entries
                    Dim name As String = entry.FileName.ToLowerInvariant()
                    If name = "xl/sharedstrings.xml" Then
                        For Each si As XElement In LoadXml(entry).Root.Elements(ns + "si")
                            strings.Add(String.Concat(si.Descendants(ns + "t").Select(Function(t) t.Value)))
                        Next
                    ElseIf name.StartsWith("xl/worksheets/") AndAlso name.EndsWith(".xml") Then
                        sheets.Add(LoadXml(entry))
                    End If
                Next
            End Using
            Dim sb As New System.Text.StringBuilder
            For Each sheet As XDocument In sheets
                For Each row As XElement In sheet.Descendants(ns + "row")
                    Dim cells As New List(Of String)
                    For Each c As XElement In row.Elements(ns + "c")
                        Dim value As String = String.Concat(c.Elements(ns + "v").Select(Function(v) v.Value))
                        If CStr(c.Attribute("t")) = "s" AndAlso value <> "" Then
                            value = strings(CInt(value))
                        ElseIf CStr(c.Attribute("t")) = "inlineStr" Then
                            value = String.Concat(c.Descendants(ns + "t").Select(Function(t) t.Value))
                        End If
                        cells.Add(value)
                    Next
                    sb.AppendLine(String.Join(vbTab, cells))
                Next
            Next
            Return sb.ToString()
        End Function

        Private Shared Function LoadXml(ByVal entry As Ionic.Zip.ZipEntry) As XDocument
            Using stream As New System.IO.MemoryStream
                entry.Extract(stream)
                stream.Position = 0
                Return XDocument.Load(stream)
            End Using
        End Function
    End Class
End Namespace
