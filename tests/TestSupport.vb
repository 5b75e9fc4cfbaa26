Imports System.IO
Imports System.Text
Imports PrintOnDemand.PrintOnDemandShared

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the test classes share: a temp folder of the test's own with the print spool in it, the
''' module's settings given for the test and restored after it, the boxes shown, the spool's jobs, and
''' mails made and set up for a print as the module sets them up.
''' </summary>
Public MustInherit Class SpoolTestBase
    Implements IDisposable

    Protected Const Section As String = "PrintOnDemand"
    Protected ReadOnly m_dir As String
    Private ReadOnly m_saved As New Dictionary(Of String, String)

    ''' <summary>Each setting is saved for Dispose to restore, then cleared, then set when given a value.</summary>
    Protected Sub New(ByVal settings As Dictionary(Of String, String))
        m_dir = Path.Combine(Path.GetTempPath(), Me.GetType().Name & "-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dir)
        Environment.SetEnvironmentVariable("PRINTONDEMAND_SPOOL", Path.Combine(m_dir, "spool"))
        For Each pair In settings
            m_saved(pair.Key) = GetSetting(AppTitle(), Section, pair.Key, "")
            ClearSetting(pair.Key)
            If pair.Value IsNot Nothing Then SaveSetting(AppTitle(), Section, pair.Key, pair.Value)
        Next
        BoxCloser.Reset()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each pair In m_saved
            If pair.Value = "" Then
                ClearSetting(pair.Key)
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

    Private Shared Sub ClearSetting(ByVal key As String)
        Try
            DeleteSetting(AppTitle(), Section, key)
        Catch ex As Exception
        End Try
    End Sub

    Protected Shared Function AppTitle() As String
        Return ElnetoShared.CYSUtil.YSUtil_GetAppTitle()
    End Function

    ''' <summary>The job files in the spool, oldest first.</summary>
    Protected Shared Function JobFiles() As List(Of String)
        Return Directory.GetFiles(PrintSpool.Spool.Folder()).OrderBy(Function(f) f).ToList()
    End Function

    ''' <summary>The jobs in the spool, each as its whole file text.</summary>
    Protected Shared Function Jobs() As List(Of String)
        Return JobFiles().Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    ''' <summary>The first line of a job: "Source: " and the printed file.</summary>
    Protected Shared Function Source(ByVal job As String) As String
        Return job.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0)
    End Function

    ''' <summary>A mail file with the given body and attachments (file name, content type, bytes).</summary>
    Protected Function WriteMail(ByVal subject As String, ByVal body As String, ByVal ParamArray attachments As Tuple(Of String, String, Byte())()) As String
        Dim sb As New StringBuilder
        sb.Append("From: Ann Sender <ann@example.com>" & vbCrLf)
        sb.Append("To: Bob Reader <bob@example.com>" & vbCrLf)
        sb.Append("Subject: " & subject & vbCrLf)
        sb.Append("Date: Mon, 02 Jun 2025 10:00:00 +0000" & vbCrLf)
        sb.Append("Message-ID: <" & Guid.NewGuid().ToString("N") & "@example.com>" & vbCrLf)
        sb.Append("MIME-Version: 1.0" & vbCrLf)
        sb.Append("Content-Type: multipart/mixed; boundary=""part-boundary""" & vbCrLf & vbCrLf)
        sb.Append("--part-boundary" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf)
        sb.Append(body & vbCrLf)
        For Each a In attachments
            sb.Append("--part-boundary" & vbCrLf)
            sb.Append("Content-Type: " & a.Item2 & "; name=""" & a.Item1 & """" & vbCrLf)
            sb.Append("Content-Disposition: attachment; filename=""" & a.Item1 & """" & vbCrLf)
            sb.Append("Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
            sb.Append(Convert.ToBase64String(a.Item3, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
        Next
        sb.Append("--part-boundary--" & vbCrLf)
        Dim mailPath As String = Path.Combine(m_dir, Guid.NewGuid().ToString("N") & ".eml")
        File.WriteAllText(mailPath, sb.ToString())
        Return mailPath
    End Function

    ''' <summary>
    ''' A CPrintItem set up as the module sets it up for a print of this mail (none when Nothing), on an
    ''' Outlook whose mailbox owner is the one given, if any.
    ''' </summary>
    Protected Shared Function PrinterFor(ByVal mailPath As String, ByVal emailWanted As Boolean, ByVal attachmentsWanted As Boolean,
                                         ByVal everything As Boolean, Optional ByVal ownerName As String = Nothing) As CPrintItem
        Dim app As New Microsoft.Office.Interop.Outlook.Application
        If ownerName IsNot Nothing Then app.GetNamespace("MAPI").CurrentUserName = ownerName
        Dim session As Redemption.RDOSession = CreateObject("SSOutlook.SSRDOSession")
        session.MAPIOBJECT = app.GetNamespace("MAPI").MAPIOBJECT
        Dim printer As New CPrintItem
        printer.ProcessInfo.olApp = app
        printer.ProcessInfo.RdoSession = session
        If mailPath IsNot Nothing Then printer.ProcessInfo.RDOMail = session.GetRDOObjectFromOutlookObject(New Microsoft.Office.Interop.Outlook.MailItem(mailPath))
        printer.ProcessInfo.PrintEverything = everything
        printer.ProcessInfo.TheOptions.WhatToPrintEmailWanted = emailWanted
        printer.ProcessInfo.TheOptions.WhatToPrintAttachmentsWanted = attachmentsWanted
        printer.ProcessInfo.TheOptions.WhatToPrintAttachmentsFilter = "*"
        Return printer
    End Function
End Class
