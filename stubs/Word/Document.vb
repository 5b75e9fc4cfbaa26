' Stand-in for a Word document (Microsoft.Office.Interop.Word.Document) and the parts of it the
' module calls: ranges, sentences, page setup, the first section's headers and footers with their
' page numbers, line shapes, and the (always empty) inline shapes and tables, since a document here
' holds only the text of the file it was opened from. PrintOut lays the text out on pages (see
' PageLayout) and sends them as one job to the printer stand-in; SaveAs writes them as a PDF.
Namespace Microsoft.Office.Interop.Word
    Public Class Document
        Private ReadOnly m_documents As Documents
        Private ReadOnly m_ranges As New List(Of Range)
        Friend ReadOnly FullPath As String
        ''' <summary>The text, each paragraph ended by vbCr, as Word keeps it.</summary>
        Friend Content As String

        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property ActiveWindow As New Window
        Public ReadOnly Property Shapes As New Shapes
        Public ReadOnly Property InlineShapes As New InlineShapes
        Public ReadOnly Property Tables As New Tables
        Public ReadOnly Property Sections As New Sections
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal documents As Documents, ByVal path As String)
            m_documents = documents
            FullPath = path
            Content = DocumentFile.ReadText(path)
        End Sub

        Public ReadOnly Property Sentences As Sentences
            Get
                Return New Sentences(Me)
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Return NewRange(If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, Content.Length, CInt([End])))
        End Function

        ''' <summary>Would select the parts a protected document lets the user edit; nothing here is protected or shown.</summary>
        Public Sub SelectAllEditableRanges()
        End Sub

        Public Sub SaveAs(ByVal FileName As Object, Optional ByVal FileFormat As Object = Nothing, Optional ByVal LockComments As Object = Nothing,
                          Optional ByVal Password As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing)
            If FileFormat Is Nothing OrElse CInt(FileFormat) <> WdSaveFormat.wdFormatPDF Then
                Throw New NotSupportedException("The Word stand-in saves only as PDF.")
            End If
            PageLayout.WritePdf(CStr(FileName), PageLayout.Render(Me), PageSetup)
        End Sub

        ' Only the arguments the module passes, by name. The job is sent before PrintOut returns.
        Public Sub PrintOut(Optional ByVal Background As Object = Nothing, Optional ByVal Range As Object = Nothing,
                            Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing,
                            Optional ByVal Copies As Object = Nothing, Optional ByVal Collate As Object = Nothing)
            Dim pages As List(Of String) = PageLayout.Render(Me)
            Dim pageRange As String = ""
            If Range IsNot Nothing AndAlso CInt(Range) = WdPrintOutRange.wdPrintFromTo Then
                Dim first As Integer = Math.Max(1, CInt(From))
                Dim last As Integer = Math.Min(pages.Count, CInt([To]))
                pages = pages.GetRange(first - 1, Math.Max(0, last - first + 1))
                pageRange = CStr(From) & "-" & CStr([To])
            End If
            PrintSpool.Spool.Submit(FullPath, "", If(Copies Is Nothing, 1, CInt(Copies)), If(Collate Is Nothing, True, CBool(Collate)),
                                    pageRange, String.Join(vbFormFeed, pages))
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_documents.OpenDocuments.Remove(Me)
        End Sub

        Friend Function NewRange(ByVal start As Integer, ByVal [end] As Integer) As Range
            Dim r As New Range(Me, start, [end])
            m_ranges.Add(r)
            Return r
        End Function

        ''' <summary>
        ''' Puts text in place of [start, end) and moves the other ranges as Word does; the caller
        ''' sets its own range. Returns the length of the text put in (line ends become vbCr).
        ''' </summary>
        Friend Function Replace(ByVal edited As Range, ByVal start As Integer, ByVal [end] As Integer, ByVal text As String) As Integer
            text = text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            Content = Content.Substring(0, start) & text & Content.Substring([end])
            Saved = False
            For Each r As Range In m_ranges
                If r IsNot edited Then
                    r.Start = Moved(r.Start, start, [end], text.Length)
                    r.End = Math.Max(r.Start, Moved(r.End, start, [end], text.Length))
                End If
            Next
            Return text.Length
        End Function

        Private Shared Function Moved(ByVal position As Integer, ByVal start As Integer, ByVal [end] As Integer, ByVal length As Integer) As Integer
            If position >= [end] Then
                Return position + length - ([end] - start)
            ElseIf position > start Then
                Return start
            End If
            Return position
        End Function
    End Class

    Public Class Range
        Private ReadOnly m_doc As Document
        Friend Start As Integer
        Friend [End] As Integer

        Public Property Font As New Font

        Friend Sub New(ByVal doc As Document, ByVal start As Integer, ByVal [end] As Integer)
            m_doc = doc
            Me.Start = start
            Me.End = [end]
        End Sub

        Public Property Text As String
            Get
                Return m_doc.Content.Substring(Start, [End] - Start)
            End Get
            Set(ByVal value As String)
                [End] = Start + m_doc.Replace(Me, Start, [End], value)
            End Set
        End Property

        Public Sub InsertAfter(ByVal Text As String)
            [End] += m_doc.Replace(Me, [End], [End], Text)
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub

        ''' <summary>Would make the range Word's selection; nothing here shows or reads a selection.</summary>
        Public Sub [Select]()
        End Sub

        Public Sub Delete()
            m_doc.Replace(Me, Start, [End], "")
            [End] = Start
        End Sub
    End Class

    Public Class Font
        Public Property Name As String = "Times New Roman"
        Public Property Bold As Boolean
        Public Property Size As Single = 12
    End Class

    ''' <summary>The document's sentences when asked for: each ends after . ! or ? and its spaces, or after a paragraph mark.</summary>
    Public Class Sentences
        Private ReadOnly m_items As New List(Of Range)

        Friend Sub New(ByVal doc As Document)
            Dim text As String = doc.Content
            Dim start As Integer = 0
            While start < text.Length
                Dim i As Integer = start
                Do While i < text.Length
                    Dim c As Char = text(i)
                    i += 1
                    If c = vbCr Then
                        Exit Do
                    End If
                    If ".!?".Contains(c) AndAlso i < text.Length AndAlso text(i) = " "c Then
                        Do While i < text.Length AndAlso text(i) = " "c
                            i += 1
                        Loop
                        Exit Do
                    End If
                Loop
                m_items.Add(doc.NewRange(start, i))
                start = i
            End While
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Return m_items(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>Sizes in points; Letter paper with Word's one-inch margins until set.</summary>
    Public Class PageSetup
        Public Property TopMargin As Single = 72
        Public Property BottomMargin As Single = 72
        Public Property LeftMargin As Single = 72
        Public Property RightMargin As Single = 72
        Public Property PageWidth As Single = 612
        Friend PageHeight As Single = 792
    End Class

    Public Class Window
        Public ReadOnly Property View As New View
    End Class

    Public Class View
        Public Property ReadingLayout As Boolean
    End Class

    ''' <summary>A document here has one section.</summary>
    Public Class Sections
        Private ReadOnly m_items As New List(Of Section) From {New Section}

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Section
            Get
                Return m_items(Index - 1)
            End Get
        End Property
    End Class

    Public Class Section
        Public ReadOnly Property Headers As New HeadersFooters
        Public ReadOnly Property Footers As New HeadersFooters
    End Class

    Public Class HeadersFooters
        Private ReadOnly m_items As New Dictionary(Of WdHeaderFooterIndex, HeaderFooter)

        Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                If Not m_items.ContainsKey(Index) Then
                    m_items(Index) = New HeaderFooter
                End If
                Return m_items(Index)
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Public Property LinkToPrevious As Boolean
        Public ReadOnly Property PageNumbers As New PageNumbers
    End Class

    ''' <summary>The page number field of a header or footer, once added.</summary>
    Public Class PageNumbers
        Friend Added As Boolean
        Friend Alignment As WdPageNumberAlignment
        Friend FirstPage As Boolean

        Public Sub Add(Optional ByVal PageNumberAlignment As Object = Nothing, Optional ByVal FirstPage As Object = Nothing)
            Added = True
            Alignment = If(PageNumberAlignment Is Nothing, WdPageNumberAlignment.wdAlignPageNumberRight, CType(PageNumberAlignment, WdPageNumberAlignment))
            Me.FirstPage = If(FirstPage Is Nothing, True, CBool(FirstPage))
        End Sub
    End Class

    Public Class Shapes
        Friend ReadOnly Items As New List(Of Shape)

        Public Function AddLine(ByVal BeginX As Single, ByVal BeginY As Single, ByVal EndX As Single, ByVal EndY As Single,
                                Optional ByVal Anchor As Object = Nothing) As Shape
            Dim line As New Shape(CType(Anchor, Range), Math.Abs(EndX - BeginX))
            Items.Add(line)
            Return line
        End Function
    End Class

    ''' <summary>A line drawn below the top of its anchor's paragraph.</summary>
    Public Class Shape
        Friend ReadOnly Anchor As Range
        Friend ReadOnly Width As Single

        Public Property RelativeVerticalPosition As WdRelativeVerticalPosition
        Public Property TopRelative As Single
        Public Property RelativeHorizontalSize As WdRelativeHorizontalSize
        Public Property RelativeHorizontalPosition As WdRelativeHorizontalPosition
        Public Property LeftRelative As Single
        ''' <summary>Percent of the width between the margins; 0 keeps the width the line was drawn with.</summary>
        Public Property WidthRelative As Single
        Public ReadOnly Property Line As New LineFormat

        Friend Sub New(ByVal anchor As Range, ByVal width As Single)
            Me.Anchor = anchor
            Me.Width = width
        End Sub
    End Class

    Public Class LineFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Property Style As Microsoft.Office.Core.MsoLineStyle = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
        Public Property Weight As Single = 0.75
        Public Property Visible As Boolean = True
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    ''' <summary>Pictures in the text; a document here holds text only, so there are none.</summary>
    Public Class InlineShapes
        Private ReadOnly m_items As New List(Of InlineShape)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As InlineShape
            Get
                Return m_items(Index - 1)
            End Get
        End Property
    End Class

    Public Class InlineShape
        Public Property Width As Single
        Public Property ScaleWidth As Single
    End Class

    ''' <summary>Tables in the text; a document here holds text only, so there are none.</summary>
    Public Class Tables
        Private ReadOnly m_items As New List(Of Table)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Table
            Get
                Return m_items(Index - 1)
            End Get
        End Property
    End Class

    Public Class Table
        Public Property PreferredWidthType As WdPreferredWidthType
        Public Property PreferredWidth As Single

        ''' <summary>Would make the table Word's selection; nothing here shows or reads a selection.</summary>
        Public Sub [Select]()
        End Sub
    End Class
End Namespace
