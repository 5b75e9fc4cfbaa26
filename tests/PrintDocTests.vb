Imports System.IO
Imports System.Text
Imports Xunit
Imports PrintOnDemand.PrintOnDemandShared

''' <summary>
''' The Word path (PrintDOC) as PrintItem takes it: the mail saved as MHTML and a text attachment
''' printed through Word, with the mailbox owner's name on top of an attached mail, the page number
''' in the header or footer to the left, middle or right as set, and margins, copies and collate from
''' the saved page settings or, without them, from the module's settings. Every print lands as a job
''' file in a spool folder of the test's own; Word lays a page out at 10 characters and 6 lines to
''' the inch.
''' </summary>
Public Class PrintDocTests
    Inherits SpoolTestBase

    ' Word's default page: Letter with one-inch margins, so the text starts 10 characters in and is
    ' 65 characters wide.
    Private Const DefaultIndent As Integer = 10
    Private Const DefaultWidth As Integer = 65
    Private Const BodyText As String = "Please print this mail and its notes."
    Private Const NotesText As String = "Notes for the meeting on Monday."

    Private ReadOnly m_savedFiles As New Dictionary(Of String, Byte())

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {
                   {"PrintWithOutlook", "0"}, {"ExceptionsList", Nothing}, {"PauseForSeconds", "0"}, {"NumberOfCopies", Nothing},
                   {"Collate", Nothing}, {CPrintItem.m_prefPageNumberPosition, Nothing}, {CPrintItem.m_prefPageNumberAlignment, Nothing}})
        ' No saved page settings unless a test writes them.
        For Each name As String In {"EmailPageSettings.xml", "PageSettings.xml"}
            Dim settingsPath As String = SettingsFile(name)
            If File.Exists(settingsPath) Then
                m_savedFiles(settingsPath) = File.ReadAllBytes(settingsPath)
                File.Delete(settingsPath)
            End If
        Next
    End Sub

    Public Overrides Sub Dispose()
        For Each name As String In {"EmailPageSettings.xml", "PageSettings.xml"}
            File.Delete(SettingsFile(name))
        Next
        For Each pair In m_savedFiles
            File.WriteAllBytes(pair.Key, pair.Value)
        Next
        MyBase.Dispose()
    End Sub

    Private Shared Function SettingsFile(ByVal name As String) As String
        Return ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder(False) & name
    End Function

    Private Shared Function NotesAttachment() As Tuple(Of String, String, Byte())
        Return Tuple.Create("notes.txt", "text/plain", Encoding.UTF8.GetBytes(NotesText))
    End Function

    ''' <summary>A job file: its header (Source, Printer, Copies, Collate, Pages) and its pages' lines.</summary>
    Private Class PrintJob
        Public ReadOnly Header As New Dictionary(Of String, String)
        Public ReadOnly Pages As New List(Of String())

        Public Sub New(ByVal jobPath As String)
            Dim text As String = File.ReadAllText(jobPath)
            Dim bodyStart As Integer = text.IndexOf("----")
            For Each line As String In text.Substring(0, bodyStart).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Header(line.Substring(0, line.IndexOf(":"))) = line.Substring(line.IndexOf(":") + 1).Trim()
            Next
            Dim body As String = text.Substring(bodyStart + 4).TrimStart(ChrW(13)).Substring(1)
            For Each page As String In body.Split(ChrW(12))
                Pages.Add(page.Split({vbCrLf}, StringSplitOptions.None))
            Next
        End Sub

        Public ReadOnly Property Source As String
            Get
                Return Header("Source")
            End Get
        End Property

        ''' <summary>The rows of a page that hold text other than the page number.</summary>
        Public Function TextRows(ByVal page As Integer) As List(Of Integer)
            Dim lines As String() = Pages(page - 1)
            Return Enumerable.Range(0, lines.Length).Where(Function(i) lines(i).Trim() <> "" AndAlso lines(i).Trim() <> CStr(page)).ToList()
        End Function

        Public Function NumberRow(ByVal page As Integer) As Integer
            Return Array.FindIndex(Pages(page - 1), Function(l) l.Trim() = CStr(page))
        End Function

        Public Function Line(ByVal page As Integer, ByVal row As Integer) As String
            Return Pages(page - 1)(row)
        End Function

        Public Function AllText() As String
            Return String.Join(vbCrLf, Pages.SelectMany(Function(p) p))
        End Function
    End Class

    Private Shared Shadows Function Jobs() As List(Of PrintJob)
        Return JobFiles().Select(Function(f) New PrintJob(f)).ToList()
    End Function

    Private Shared Function Indent(ByVal line As String) As Integer
        Return line.Length - line.TrimStart().Length
    End Function

    <Theory>
    <InlineData("Top", "Left")>
    <InlineData("Top", "Center")>
    <InlineData("Top", "Right")>
    <InlineData("Bottom", "Left")>
    <InlineData("Bottom", "Center")>
    <InlineData("Bottom", "Right")>
    Public Sub PrintItem_MailPrintsThroughWord_WithoutOwnerName_PageNumberWhereSet(ByVal position As String, ByVal alignment As String)
        SaveSetting(AppTitle(), Section, CPrintItem.m_prefPageNumberPosition, position)
        SaveSetting(AppTitle(), Section, CPrintItem.m_prefPageNumberAlignment, alignment)
        Dim mailPath As String = WriteMail("Page numbers " & position & " " & alignment, BodyText)

        Assert.True(PrinterFor(mailPath, True, False, False).PrintItem())

        Dim job As PrintJob = Jobs().Single()
        Assert.Matches("\.(mhtml|html)$", job.Source)
        Assert.Contains("Page numbers " & position & " " & alignment, job.AllText())
        Assert.Contains(BodyText, job.AllText())
        Assert.DoesNotContain("___", job.AllText())
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("PrintDOC") OrElse t.Contains("AddBasicPageNumbers"))

        Dim textRows As List(Of Integer) = job.TextRows(1)
        Dim numberRow As Integer = job.NumberRow(1)
        Assert.True(numberRow >= 0, "no page number on page 1")
        If position = "Top" Then
            Assert.True(numberRow < textRows.First(), "the page number is not above the text")
        Else
            Assert.True(numberRow > textRows.Last(), "the page number is not below the text")
        End If
        Dim textIndent As Integer = textRows.Min(Function(r) Indent(job.Line(1, r)))
        Assert.Equal(DefaultIndent, textIndent)
        Dim expectedColumn As Integer
        Select Case alignment
            Case "Left"
                expectedColumn = DefaultIndent
            Case "Right"
                expectedColumn = DefaultIndent + DefaultWidth - 1
            Case Else
                expectedColumn = DefaultIndent + (DefaultWidth - 1) \ 2
        End Select
        Assert.Equal(expectedColumn, Indent(job.Line(1, numberRow)))
    End Sub

    <Fact>
    Public Sub PrintItem_AttachedMailPrintsUnderTheMailboxOwnersName_TheMailItselfWithoutIt()
        Dim inner As Byte() = File.ReadAllBytes(WriteMail("Forwarded minutes", BodyText))
        Dim mailPath As String = WriteMail("Outer mail", BodyText, Tuple.Create("minutes.eml", "application/octet-stream", inner))
        Dim printer As CPrintItem = PrinterFor(mailPath, True, True, True)
        Dim owner As String = printer.ProcessInfo.RdoSession.CurrentUser.Name
        Assert.False(String.IsNullOrEmpty(owner))

        Assert.True(printer.PrintItem())

        Dim all As List(Of PrintJob) = Jobs()
        Assert.Equal(2, all.Count)
        Dim outer As PrintJob = all.Single(Function(j) j.AllText().Contains("Outer mail"))
        Dim attached As PrintJob = all.Single(Function(j) j.AllText().Contains("Forwarded minutes"))

        ' The mail itself: no name, no line; its first text is the mail's own.
        Dim outerFirst As String = outer.Line(1, outer.TextRows(1).First()).Trim()
        Assert.NotEqual(owner, outerFirst)
        Assert.DoesNotContain("___", outer.AllText())

        ' The attached mail: the owner's name first, a line under it across the text's width, then the mail.
        Dim rows As List(Of Integer) = attached.TextRows(1)
        Assert.Equal(owner, attached.Line(1, rows(0)).Trim())
        Assert.Equal(rows(0) + 1, rows(1))
        Assert.Equal(New String("_"c, DefaultWidth), attached.Line(1, rows(1)).Trim())
        Assert.Equal(DefaultIndent, Indent(attached.Line(1, rows(1))))
        Assert.Contains(BodyText, attached.AllText())
        Assert.True(attached.AllText().IndexOf(owner) < attached.AllText().IndexOf("Forwarded minutes"))
    End Sub

    <Fact>
    Public Sub PrintItem_SavedPageSettingsServeTheMail_TheAttachmentWithoutThemTakesCopiesAndCollateFromSettings()
        ' Half-inch margins for mails only; nothing saved for attachments.
        File.WriteAllText(SettingsFile("EmailPageSettings.xml"),
            "<?xml version=""1.0""?>" & vbCrLf &
            "<PageSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" &
            "<Margins><Left>50</Left><Right>50</Right><Top>50</Top><Bottom>50</Bottom></Margins></PageSettings>")
        SaveSetting(AppTitle(), Section, "NumberOfCopies", "3")
        SaveSetting(AppTitle(), Section, "Collate", "True")
        Dim mailPath As String = WriteMail("Margins and copies", BodyText, NotesAttachment())
        Dim hasPrinter As Boolean = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0

        Assert.True(PrinterFor(mailPath, True, True, False).PrintItem())

        Dim all As List(Of PrintJob) = Jobs()
        Assert.Equal(2, all.Count)
        Dim mailJob As PrintJob = all.Single(Function(j) j.AllText().Contains("Margins and copies"))
        Dim notesJob As PrintJob = all.Single(Function(j) j.Source.EndsWith(".txt"))
        Assert.Contains(NotesText, notesJob.AllText())

        ' The mail: its saved page settings, with their own printer settings (one copy, not the three set).
        Assert.Equal("1", mailJob.Header("Copies"))
        Dim mailIndent As Integer = mailJob.TextRows(1).Min(Function(r) Indent(mailJob.Line(1, r)))
        If hasPrinter Then
            Assert.Equal(5, mailIndent)
        Else
            ' Without a printer, System.Drawing (Mono) cannot give the saved margins: ChangeMargins
            ' says why and Word keeps its own.
            Assert.Contains(BoxCloser.Shown(), Function(t) t.Contains("PrintOnDemand.ChangeMargins"))
            Assert.Equal(DefaultIndent, mailIndent)
        End If

        ' The attachment: no saved page settings; without a printer, copies and collate as set.
        If Not hasPrinter Then
            Assert.Equal("3", notesJob.Header("Copies"))
            Assert.Equal("True", notesJob.Header("Collate"))
        End If
        Assert.Equal(DefaultIndent, notesJob.TextRows(1).Min(Function(r) Indent(notesJob.Line(1, r))))
        Assert.Equal("all", notesJob.Header("Pages"))
    End Sub
End Class
