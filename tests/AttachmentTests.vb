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
    Implements IDisposable

    Private Const Section As String = "PrintOnDemand"
    Private ReadOnly m_dir As String
    Private ReadOnly m_saved As New Dictionary(Of String, String)

    Public Sub New()
        m_dir = Path.Combine(Path.GetTempPath(), "AttachmentTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dir)
        Environment.SetEnvironmentVariable("PRINTONDEMAND_SPOOL", Path.Combine(m_dir, "spool"))
        For Each key As String In {"SuppressZeroNotifications", "ExceptionsList", "PrintWithOutlook", "PauseForSeconds"}
            m_saved(key) = GetSetting(AppTitle(), Section, key, "")
        Next
        SaveSetting(AppTitle(), Section, "SuppressZeroNotifications", "0")
        SaveSetting(AppTitle(), Section, "ExceptionsList", "")
        SaveSetting(AppTitle(), Section, "PrintWithOutlook", "0")
        SaveSetting(AppTitle(), Section, "PauseForSeconds", "0")
        BoxCloser.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pair In m_saved
            If pair.Value = "" Then
                Try
                    DeleteSetting(AppTitle(), Section, pair.Key)
                Catch ex As Exception
                End Try
            Else
                SaveSetting(AppTitle(), Section, pair.Key, pair.Value)
            End If
        Next
        BoxCloser.Reset()
        Environment.SetEnvironmentVariable("PRINTONDEMAND_SPOOL", Nothing)
        Try
            Directory.Delete(m_dir, True)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function AppTitle() As String
        Return ElnetoShared.CYSUtil.YSUtil_GetAppTitle()
    End Function

    ''' <summary>The jobs in the spool, each as its whole file text.</summary>
    Private Shared Function Jobs() As List(Of String)
        Return Directory.GetFiles(PrintSpool.Spool.Folder()).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    Private Shared Function JobFor(ByVal jobs As List(Of String), ByVal extension As String) As String
        Return jobs.Single(Function(j) j.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0).EndsWith(extension, StringComparison.OrdinalIgnoreCase))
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
        Dim csvJobs = all.Where(Function(j) j.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0).EndsWith(".csv")).ToList()
        Assert.Equal(2, csvJobs.Count)
        Assert.Contains(csvJobs, Function(j) j.Contains("Paper,500"))
        Assert.Contains(csvJobs, Function(j) j.Contains("North,42"))
        Assert.Contains(TxtText, JobFor(all, ".txt"))
        Assert.DoesNotContain(all, Function(j) j.Contains(SecretText))
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("PrintZip"))
    End Sub

    ''' <summary>A mail file with the given attachments (name, bytes).</summary>
    Private Function WriteMail(ByVal name As String, ByVal ParamArray attachments As Tuple(Of String, Byte())()) As String
        Dim sb As New StringBuilder
        sb.Append("From: Ann Sender <ann@example.com>" & vbCrLf)
        sb.Append("To: Bob Reader <bob@example.com>" & vbCrLf)
        sb.Append("Subject: " & name & vbCrLf)
        sb.Append("Date: Mon, 02 Jun 2025 10:00:00 +0000" & vbCrLf)
        sb.Append("Message-ID: <" & Guid.NewGuid().ToString("N") & "@example.com>" & vbCrLf)
        sb.Append("MIME-Version: 1.0" & vbCrLf)
        sb.Append("Content-Type: multipart/mixed; boundary=""part-boundary""" & vbCrLf & vbCrLf)
        sb.Append("--part-boundary" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf)
        sb.Append("Please print what is attached." & vbCrLf)
        For Each a In attachments
            sb.Append("--part-boundary" & vbCrLf)
            sb.Append("Content-Type: application/octet-stream; name=""" & a.Item1 & """" & vbCrLf)
            sb.Append("Content-Disposition: attachment; filename=""" & a.Item1 & """" & vbCrLf)
            sb.Append("Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
            sb.Append(Convert.ToBase64String(a.Item2, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
        Next
        sb.Append("--part-boundary--" & vbCrLf)
        Dim mailPath As String = Path.Combine(m_dir, name & ".eml")
        File.WriteAllText(mailPath, sb.ToString())
        Return mailPath
    End Function

    ''' <summary>A CPrintItem set up as the module sets it up for Print Attachments on this mail.</summary>
    Private Shared Function AttachmentsOnly(ByVal mailPath As String) As CPrintItem
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        Dim session As Redemption.RDOSession = CreateObject("SSOutlook.SSRDOSession")
        session.MAPIOBJECT = app.GetNamespace("MAPI").MAPIOBJECT
        Dim mail As New Microsoft.Office.Interop.Outlook.MailItem(mailPath)
        Dim printer As New CPrintItem
        printer.ProcessInfo.olApp = app
        printer.ProcessInfo.RdoSession = session
        printer.ProcessInfo.RDOMail = session.GetRDOObjectFromOutlookObject(mail)
        printer.ProcessInfo.PrintEverything = False
        printer.ProcessInfo.TheOptions.WhatToPrintEmailWanted = False
        printer.ProcessInfo.TheOptions.WhatToPrintAttachmentsWanted = True
        printer.ProcessInfo.TheOptions.WhatToPrintAttachmentsFilter = "*"
        Return printer
    End Function

    <Fact>
    Public Sub PrintItem_PrintsSpreadsheetPublisherAndZipAttachmentsEachByItsApplication()
        Dim mailPath As String = WriteMail("Quarterly papers",
                                           Tuple.Create("sales.csv", Encoding.UTF8.GetBytes(CsvText)),
                                           Tuple.Create("flyer.pub", New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0, 0, 0, 0}),
                                           Tuple.Create("bundle.zip", BuildZip()))

        Dim printed As Boolean = AttachmentsOnly(mailPath).PrintItem()

        Assert.True(printed)
        Dim all As List(Of String) = Jobs()
        ' sales.csv, flyer.pub, and from bundle.zip: report.csv, notes.txt, inner.csv.
        Assert.Equal(5, all.Count)
        Assert.Contains("Publisher document: flyer", JobFor(all, ".pub"))
        Assert.Contains(all, Function(j) j.Contains("Paper,500") AndAlso j.Contains("sales"))
        Assert.Contains(all, Function(j) j.Contains(TxtText))
        Assert.DoesNotContain(all, Function(j) j.Contains(SecretText))
        Assert.DoesNotContain(BoxCloser.Shown(), Function(t) t.Contains("Attachments count = 0"))
    End Sub

    <Fact>
    Public Sub PrintItem_MailWithoutAttachments_ShowsZeroBoxUntilItsCheckBoxIsTicked()
        Dim mailPath As String = WriteMail("Nothing attached")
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
