Imports System.IO
Imports System.Text
Imports Xunit
Imports PrintOnDemand.PrintOnDemandShared

''' <summary>
''' Attachments printed by type through the module's own code: a zip's entries (encrypted ones and
''' folders skipped), Excel and Publisher files, and the "Attachments count = 0" box with its
''' don't-show-again check. Every print lands as a job file in a spool folder of the test's own.
''' </summary>
Public Class AttachmentTests
    Inherits SpoolTestBase

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {
                   {"SuppressZeroNotifications", "0"}, {"ExceptionsList", ""}, {"PrintWithOutlook", "0"}, {"PauseForSeconds", "0"}})
    End Sub

    Private Shared Function JobFor(ByVal jobs As List(Of String), ByVal extension As String) As String
        Return jobs.Single(Function(j) Source(j).EndsWith(extension, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Const CsvText As String = "Item,Qty" & vbCrLf & "Paper,500" & vbCrLf
    Private Const TxtText As String = "Meeting notes: bring the printed report."
    Private Const SecretText As String = "Top secret figures"
    Private Const InnerCsvText As String = "Region,Sales" & vbCrLf & "North,42" & vbCrLf

    ''' <summary>A zip with a CSV, a text file, a folder, an encrypted entry and a zip inside it.</summary>
    Private Shared Function BuildZip() As Byte()
        Dim inner As New MemoryStream
        Using z As New Ionic.Zip.ZipFile
            z.AddEntry("inner.csv", InnerCsvText)
            z.Save(inner)
        End Using
        Using z As New Ionic.Zip.ZipFile, output As New MemoryStream
            z.AddEntry("report.csv", CsvText)
            z.AddDirectoryByName("docs")
            z.AddEntry("docs/notes.txt", TxtText)
            z.AddEntry("nested.zip", inner.ToArray())
            z.Password = "secret"
            z.AddEntry("secret.csv", SecretText)
            z.Save(output)
            Return output.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub PrintZip_PrintsEachPlainEntryByType_SkipsEncryptedEntriesAndFolders()
        Dim zipPath As String = Path.Combine(m_dir, "bundle.zip")
        File.WriteAllBytes(zipPath, BuildZip())
        Dim printer As New CPrintItem

        Dim printed As Boolean = printer.PrintZip(zipPath, False)

        Assert.True(printed)
        Dim all As List(Of String) = Jobs()
        Assert.Equal(3, all.Count)
        ' report.csv and nested.zip's inner.csv through Excel, notes.txt through Word.
        Dim csvJobs = all.Where(Function(j) Source(j).EndsWith(".csv")).ToList()
        Assert.Equal(2, csvJobs.Count)
        Assert.Contains(csvJobs, Function(j) j.Contains("Paper,500"))
        Assert.Contains(csvJobs, Function(j) j.Contains("North,42"))
        Assert.Contains(TxtText, JobFor(all, ".txt"))
        Assert.DoesNotContain(all, Function(j) j.Contains(SecretText))
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("PrintZip"))
    End Sub

    Private Const MailText As String = "Please print what is attached."
    Private Const Binary As String = "application/octet-stream"

    ''' <summary>A CPrintItem set up as the module sets it up for Print Attachments on this mail.</summary>
    Private Shared Function AttachmentsOnly(ByVal mailPath As String) As CPrintItem
        Return PrinterFor(mailPath, False, True, False)
    End Function

    <Fact>
    Public Sub PrintItem_PrintsSpreadsheetPublisherAndZipAttachmentsEachByItsApplication_AndQuitsPublisher()
        Dim publishersRunning As Integer = Microsoft.Office.Interop.Publisher.Application.Running
        Dim mailPath As String = WriteMail("Quarterly papers", MailText,
                                           Tuple.Create("sales.csv", Binary, Encoding.UTF8.GetBytes(CsvText)),
                                           Tuple.Create("flyer.pub", Binary, New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0, 0, 0, 0}),
                                           Tuple.Create("bundle.zip", Binary, BuildZip()))

        Dim printed As Boolean = AttachmentsOnly(mailPath).PrintItem()

        Assert.True(printed)
        Dim all As List(Of String) = Jobs()
        ' sales.csv, flyer.pub, and from bundle.zip: report.csv, notes.txt, inner.csv.
        Assert.Equal(5, all.Count)
        Assert.Contains("Publisher document: flyer", JobFor(all, ".pub"))
        Assert.Equal(publishersRunning, Microsoft.Office.Interop.Publisher.Application.Running)
        Assert.Contains(all, Function(j) j.Contains("Paper,500") AndAlso j.Contains("sales"))
        Assert.Contains(all, Function(j) j.Contains(TxtText))
        Assert.DoesNotContain(all, Function(j) j.Contains(SecretText))
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("Attachments count = 0"))
    End Sub

    <Fact>
    Public Sub PrintItem_MailWithoutAttachments_ShowsZeroBoxUntilItsCheckBoxIsTicked()
        Dim mailPath As String = WriteMail("Nothing attached", MailText)
        Dim zeroBoxes = Function() BoxCloser.Shown().Where(Function(t) t.Contains("Attachments count = 0")).Count()

        ' Shown, closed without the tick: it keeps coming.
        AttachmentsOnly(mailPath).PrintItem()
        Assert.Equal(1, zeroBoxes())
        Assert.Equal("0", GetSetting(AppTitle(), Section, "SuppressZeroNotifications", "0"))

        ' Shown, ticked: the setting remembers it.
        BoxCloser.Reset()
        BoxCloser.TickCheckBoxes = True
        AttachmentsOnly(mailPath).PrintItem()
        Assert.Equal(1, zeroBoxes())
        Assert.Equal("1", GetSetting(AppTitle(), Section, "SuppressZeroNotifications", "0"))

        ' From then on the box stays away.
        BoxCloser.Reset()
        AttachmentsOnly(mailPath).PrintItem()
        Assert.Equal(0, zeroBoxes())
        Assert.Empty(Jobs())
    End Sub
End Class
