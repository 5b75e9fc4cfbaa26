Option Explicit On

Imports System.Text
Imports Redemption
Imports C1.C1Zip
Imports System.Drawing.Printing
Imports Microsoft.Office.Core
Imports ElnetoShared
Imports ElnetoShared.CYSUtil

Namespace PrintOnDemandShared
''' <summary>
''' Prints an Outlook message held in ProcessInfo together with its attachments. The message body
''' goes through Word. Each attachment is saved to the user temp folder and routed by its extension
''' to Word, Excel, Publisher, an external helper executable or the shell print verb. Nested mails
''' and zip archives come back through this class recursively. Callers fill ProcessInfo, call
''' PrintItem, then call Dispose to release any Word instance still held.
''' </summary>
Public Class CPrintItem
    ''' <summary>
    ''' Per-run choices from the caller. PassProcessStruct.PrintEverything overrides both flags when
    ''' PrintItem decides what to print, but the ExceptionsList setting can still veto any
    ''' attachment.
    ''' </summary>
    Public Structure Options
        Public WhatToPrintEmailWanted As Boolean
        Public WhatToPrintAttachmentsWanted As Boolean
        ''' <summary>
        ''' Pattern that CheckPrintAttachmentsWanted hands to YSUtil_Compare along with each
        ''' attachment's leaf name. It is consulted only when WhatToPrintAttachmentsWanted is True
        ''' and PrintEverything is False.
        ''' </summary>
        Public WhatToPrintAttachmentsFilter As String
    End Structure

    ''' <summary>
    ''' State shared between the caller and the print routines. RDOMail, olApp, RdoSession,
    ''' TheOptions and PrintEverything are inputs. PrintFileName is the input of PrintPDF and is
    ''' overwritten before each PDF job. success and AttachmentEmail are written back while
    ''' PrintItem runs.
    ''' </summary>
    Public Structure PassProcessStruct
        Public TheOptions As Options
        ''' <summary>
        ''' PrintPDF takes no arguments and prints whatever path is stored here, so each caller
        ''' assigns it immediately before calling PrintPDF.
        ''' </summary>
        Public PrintFileName As String
        Public Engine As ElnetoInterfaceEngine.IEngineAPI
        ''' <summary>
        ''' Used to create the blank mail items into which .msg, .eml and .tnef files are imported.
        ''' RemoveEmailHeader also reads the Outlook user-interface language from it.
        ''' </summary>
        Public olApp As Microsoft.Office.Interop.Outlook.Application
        ''' <summary>
        ''' Wraps those blank Outlook items as RDO mails so Import can fill them. It also supplies
        ''' CurrentUser to FetchMailboxOwnerName.
        ''' </summary>
        Public RdoSession As RDOSession
        Public RDOMail As RDOMail
        Public PrintEverything As Boolean
        Public LangStrings As Dictionary(Of String, String)
        ''' <summary>
        ''' Set from the final result at the end of PrintItem's normal path. An early return or the
        ''' error handler leaves it as it was.
        ''' </summary>
        Public success As Boolean
        ''' <summary>
        ''' Holds the most recent mail imported from an attachment of the top-level item or from a
        ''' zip archive. Mails imported inside PrintItemAttachment's own attachment loop do not
        ''' update it.
        ''' </summary>
        Public AttachmentEmail As RDOMail
        Public ErrorText As String
    End Structure


    ''' <summary>
    ''' Registry value names, under the PrintOnDemand section, that AddBasicPageNumbers reads for
    ''' the header/footer choice and the alignment of page numbers.
    ''' </summary>
    Public Const m_prefPageNumberPosition As String = "PageNumberPosition"
    Public Const m_prefPageNumberAlignment As String = "PageNumberAlignment"

    Private Const PROCESS_ALL_ACCESS As Integer = &H1F0000 Or &H100000 Or &HFFF

    Private m_tempPath As String

    Private Const MAPI_TO As Integer = &H1
    'see here for file errorcodes: http://msdn.microsoft.com/en-gb/library/windows/desktop/ms681382(v=vs.85).aspx#system_error_codes
    Private Const SE_ERR_FNF As Integer = 2&              'file not found.
    Private Const SE_ERR_PNF As Integer = 3&              'path not found.
    Private Const SE_ERR_ACCESSDENIED As Integer = 5&     'access denied.
    Private Const SE_ERR_OOM As Integer = 8&             'out of memory.
    ''' <summary>
    ''' GetFileError turns the codes without an inline note into text, together with the annotated
    ''' codes above.
    ''' </summary>
    Private Const SE_ERR_DLLNOTFOUND As Integer = 32&
    Private Const SE_ERR_SHARE As Integer = 26&
    Private Const SE_ERR_ASSOCINCOMPLETE As Integer = 27&
    Private Const SE_ERR_DDETIMEOUT As Integer = 28&
    Private Const SE_ERR_DDEFAIL As Integer = 29&
    Private Const SE_ERR_DDEBUSY As Integer = 30&
    Private Const SE_ERR_NOASSOC As Integer = 31&
    Private Const ERROR_BAD_FORMAT As Integer = 11&

    ''' <summary>
    ''' Late-bound object. Cleanup calls FinishPrinting on it only when it is not Nothing.
    ''' </summary>
    Private m_printPDF As Object
    ''' <summary>
    ''' Default printer name captured by StoreDefaultPrinter at the start of PrintItem.
    ''' RestoreDefaultPrinter compares the current default against it at the end of the normal path
    ''' and puts it back if they differ.
    ''' </summary>
    Private m_originalDefaultPrinter As String
    ''' <summary>
    ''' Current Word automation instance. OpenWord replaces it with a new instance and CloseWord
    ''' quits and releases it; PrintDOC does both around every document. PrintHTML opens one only
    ''' when none exists and leaves it open, so Dispose may still find it running.
    ''' </summary>
    Private m_myWordApp As Microsoft.Office.Interop.Word.Application
    Private WithEvents m_ie As WebBrowser

    ''' <summary>
    ''' Cleanup run by Dispose. Word is quit only when it has no open documents; otherwise only this
    ''' class's reference is dropped and the instance keeps running. On Error Resume Next lets every
    ''' release step run even if an earlier one fails.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

        If Not m_myWordApp Is Nothing Then
            If m_myWordApp.Documents.Count = 0 Then
                m_myWordApp.Quit(False)
                Call YSUtil_DestroyComObject(m_myWordApp)
                WriteToLog("Terminate", "Released Word App")
            End If
            m_myWordApp = Nothing
        End If


        m_ie = Nothing

        If Not m_printPDF Is Nothing Then
            m_printPDF.FinishPrinting()
            m_printPDF = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Call once printing is finished. Its main effect is to end a Word instance that PrintHTML
    ''' left open.
    ''' </summary>
    Public Sub Dispose()
        Call Class_Terminate_Renamed()
    End Sub


    ''' <summary>
    ''' Assigning Nothing to a structure resets every field to its default. Callers must therefore
    ''' fill at least RDOMail, olApp, RdoSession and TheOptions before calling PrintItem. Because it
    ''' is a structure, copying it into another variable produces an independent copy, and changes
    ''' to that copy do not reach this field.
    ''' </summary>
    Public ProcessInfo As PassProcessStruct = Nothing

    ''' <summary>
    ''' Prints the top-level mail and then each qualifying attachment. Returns rtn from the last
    ''' print step attempted, or False when nothing was printed. The default printer is saved first
    ''' and restored only on the normal exit. lineNumber is a progress marker set between steps; the
    ''' error message shows it.
    ''' </summary>
    Public Function PrintItem() As Boolean
        Dim result As Boolean
        Dim attachmentCount As Integer
        Dim theNewAttachment As RDOAttachment
        Dim rtn As Boolean
        Dim printAttachment As Boolean
        Dim printEmail As Boolean

        Dim attachmentFileName As String

        Dim formattedFileName As String
        Dim intLastDot As Integer
        Dim strExtension As String
        Dim myEmailFormat As String
        Dim foundAttachmentToPrint As Boolean
        Dim lineNumber As Integer

        Dim mhtPath As String = String.Empty

        On Error GoTo ErrHandler

        ' Must run before any print engine starts, so that RestoreDefaultPrinter has a name to
        ' compare against later.
        StoreDefaultPrinter()

        lineNumber = 1

        ' First, let's print the email itself, save RDO email to MHT or HTML and send to Word

        myEmailFormat = ""
        rtn = False
        result = False
        ' A missing mail is only logged, and execution continues regardless.
        If ProcessInfo.RDOMail Is Nothing Then
            WriteToLog("PrintItem", "Print Candidate: Nothing")
        End If

        lineNumber = 4
        'Does the email itself need to be printed?
        If ProcessInfo.PrintEverything Then
            printEmail = True
        Else
            printEmail = ProcessInfo.TheOptions.WhatToPrintEmailWanted
        End If

        lineNumber = 6
        'Yes, convert and prepare the item for printing.
        If printEmail Then
            Dim printWithOutlook As Integer
            lineNumber = 8
            ' PrintWithOutlook comes from the registry with default 0, and CInt turns it into a
            ' number. A nonzero value hands the message to Redemption's own PrintOut and counts it
            ' as printed without waiting. With 0 the body is saved to a file and printed through
            ' Word.
            printWithOutlook = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintWithOutlook", 0))
            If printWithOutlook Then
                'Print email and forget
                ProcessInfo.RDOMail.PrintOut()
                rtn = True
            Else
                Dim oSaveAs As rdoSaveAsType
                Dim bPrintDOC As Boolean

                lineNumber = 120
                ' Takes a fresh temp name, deletes any file already at that path, and swaps the
                ' .tmp suffix for .mhtml. For example, X.tmp becomes X.mhtml, which Word then
                ' opens as a web archive.
                mhtPath = YSUtil_GetTempFileName("PrintOnDemand")
                lineNumber = 121
                MyDeleteFile(mhtPath)
                lineNumber = 122
                mhtPath = mhtPath.Replace(".tmp", ".mhtml")
                oSaveAs = rdoSaveAsType.olMHTMLWithAddresses
                WriteToLog("PrintItem", "Preparing recipient names and email addresses")
                ' Errors are trapped inline here so that a failed MHTML save can fall back to
                ' plain HTML instead of jumping to ErrHandler. The normal handler is restored
                ' right after.
                On Error Resume Next
                lineNumber = 124
                Err.Clear()
                ProcessInfo.RDOMail.SaveAs(mhtPath, oSaveAs)
                If Err.Number Then
                    Err.Clear()
                    ' Fallback: X.mhtml becomes X.html and the message is saved again as plain
                    ' HTML.
                    mhtPath = mhtPath.Replace(".mhtml", ".html")
                    ProcessInfo.RDOMail.SaveAs(mhtPath, rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If
                On Error GoTo ErrHandler
                lineNumber = 125
                bPrintDOC = True
                ' Passing True makes PrintDOC fetch the mail-specific page and printer settings.
                ' At this top level an empty account name is passed, so no name banner is added.
                rtn = PrintDOC(mhtPath, bPrintDOC, "")
                myEmailFormat = ProcessInfo.RDOMail.BodyFormat.ToString
            End If
            If rtn Then
                lineNumber = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myEmailFormat & " format)")
                ' Waits for Word to release the temp copy and then deletes it. See Pause for the
                ' timeout rules.
                Pause(mhtPath)
            Else
                ' A failed body print ends the run here, so no attachment is looked at.
                result = False
                Return result
            End If
        End If

        'Let's see what real attachments we have to deal with
        lineNumber = 20
        ' CRealAttachments decides which attachments count for the PrintOnDemand section. Only its
        ' Count and its 0-based Item are used below.
        Dim rAttachments As New CRealAttachments
        rAttachments.Section = "PrintOnDemand"
        rAttachments.olApp = ProcessInfo.olApp
        lineNumber = 21
        Dim numberOfRealAttachments As Integer = rAttachments.Count(ProcessInfo.RDOMail)
        lineNumber = 22
        WriteToLog("PrintItem", "Number Of Real Attachments: " & numberOfRealAttachments)

        ' Shows a notice only when the user asked for attachments alone and there are none. The
        ' test reads TheOptions directly, so PrintEverything does not affect it. VB's And
        ' evaluates all three operands.
        If Not ProcessInfo.TheOptions.WhatToPrintEmailWanted And ProcessInfo.TheOptions.WhatToPrintAttachmentsWanted And numberOfRealAttachments = 0 Then
            ' Any nonzero SuppressZeroNotifications value hides the notice. Ticking the dialog's
            ' checkbox stores 1, so the notice stops appearing on later runs.
            Dim skipZeroMessage As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "SuppressZeroNotifications", "0"))
            If skipZeroMessage = 0 Then
                Dim dontShowAgain As System.Windows.Forms.CheckState = Windows.Forms.CheckState.Unchecked
                Call InfoBox.InformationBox.Show("Attachments count = 0", dontShowAgain, "Print On Demand", New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\Images\ElnetoSoftware.ico"), InfoBox.InformationBoxCheckBox.Show, InfoBox.InformationBoxOrder.TopMost)
                If dontShowAgain = Windows.Forms.CheckState.Checked Then
                    Call SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "SuppressZeroNotifications", "1")
                End If
            End If
        End If


        If numberOfRealAttachments > 0 Then
            Dim tempPath As String

            'Yes, we've got some attachments to analyze and maybe print.

            lineNumber = 24
            ' Every attachment is saved into this one folder, which is why name clashes are
            ' resolved further down.
            tempPath = YSUtil_GetUserTempFolder(False)

            lineNumber = 26
            For attachmentCount = 0 To numberOfRealAttachments - 1
                lineNumber = 28
                theNewAttachment = rAttachments.Item(attachmentCount)
                lineNumber = 30
                ' OLE attachments are neither saved nor printed. They still reach the release step
                ' at the bottom of the loop.
                If theNewAttachment.Type = rdoAttachmentType.olOLE Then
                    'entirely skip OLE!!!!!!!

                Else
                    lineNumber = 32
                    If theNewAttachment.FileName <> "" Then
                        attachmentFileName = theNewAttachment.FileName
                    Else
                        attachmentFileName = theNewAttachment.DisplayName
                    End If
                    ' Keeps only the text after the last slash or backslash. For example,
                    ' "docs\q3/report.pdf" becomes "report.pdf".
                    attachmentFileName = AttachmentLeafName(attachmentFileName)
                    formattedFileName = tempPath & attachmentFileName
                    lineNumber = 34
                    ' The extension is everything after the last dot, in upper case:
                    ' "C:\Temp\Report.v2.Pdf" gives "PDF". With no dot, InStrRev returns 0, so the
                    ' whole uppercased path becomes the extension and only the final shell-print
                    ' branch can match it.
                    intLastDot = InStrRev(formattedFileName, ".")
                    strExtension = UCase(Mid$(formattedFileName, intLastDot + 1))

                    ' With PrintEverything, every non-OLE attachment is a candidate; otherwise the
                    ' user's filter decides. The exceptions check below can still turn either
                    ' result off.
                    If ProcessInfo.PrintEverything Then
                        printAttachment = True
                    Else
                        printAttachment = CheckPrintAttachmentsWanted(attachmentFileName)
                    End If

                    lineNumber = 35

                    ' ExceptionsList is a semicolon-separated setting that is read again for every
                    ' attachment. A match vetoes printing even under PrintEverything.
                    Dim allExceptions As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "ExceptionsList", "")
                    Dim hasExceptions As Boolean
                    If allExceptions <> "" Then
                        hasExceptions = CheckForExceptions(attachmentFileName, allExceptions)
                        If hasExceptions = True Then
                            printAttachment = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & allExceptions)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & printAttachment)

                    If printAttachment Then
                        'print the attachment.  We need to store it as a file first, with a name that is not taken yet.
                        formattedFileName = tempPath & attachmentFileName
                        ' Unique-name search. While a file with the candidate name exists, a
                        ' counter is inserted before the last dot: report.pdf becomes
                        ' report-0.pdf, then report-1.pdf. A path without a dot gets the suffix
                        ' appended, as in notes-0. fileAdd has no initializer, so VB keeps its
                        ' value across loop iterations and later attachments continue the count.
                        attachmentFileName = formattedFileName
                        Dim fileAdd As Integer
                        Dim namePart As String
                        Dim extensionPart As String
                        While Dir(attachmentFileName) <> ""
                            intLastDot = InStrRev(formattedFileName, ".")

                            If intLastDot = 0 Then
                                attachmentFileName = formattedFileName & "-" & fileAdd
                            Else
                                namePart = Mid(formattedFileName, 1, intLastDot - 1)
                                extensionPart = Mid(formattedFileName, intLastDot, Len(formattedFileName) - intLastDot + 1)
                                attachmentFileName = namePart & "-" & fileAdd & extensionPart
                            End If
                            fileAdd = fileAdd + 1
                        End While
                        formattedFileName = attachmentFileName

                        ' The attachment is written to disk first because every engine below works
                        ' on a file path.
                        theNewAttachment.SaveAsFile(formattedFileName)

                        lineNumber = 36
                        foundAttachmentToPrint = True
                        WriteToLog("CheckEmailFilters", "Printing attachment " & attachmentCount & ": " & formattedFileName)

                        ' Routing uses the extension taken from the original leaf name. The
                        ' counter suffix sits before the dot, so it never changes that extension.
                        If IsImage(strExtension) Then
                            lineNumber = 38
                            rtn = PrintImage(formattedFileName)
                            If rtn Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExtension & " print job")
                            End If
                        ElseIf UCase(strExtension) = "HTML" Or UCase(strExtension) = "HTM" Or
                            UCase(strExtension) = "MHT" Or UCase(strExtension) = "MHTML" Or UCase(strExtension) = "XML" Or UCase(strExtension) = "TXT" Then
                            ' Text-like attachments go directly to Word when PrintWithOutlook is
                            ' 0. Otherwise PrintHTML handles them, which in that setting converts
                            ' them to PDF through Word.
                            lineNumber = 40
                            Dim printWithOutlook As Integer = 0
                            printWithOutlook = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintWithOutlook", 0))
                            If printWithOutlook = 0 Then
                                rtn = PrintDOC(formattedFileName, False, "")
                            Else
                                rtn = PrintHTML(formattedFileName)
                            End If

                        ElseIf UCase(strExtension) = "DOC" Or UCase(strExtension) = "DOCM" Or UCase(strExtension) = "DOCX" Or
                            UCase(strExtension) = "DOTX" Or UCase(strExtension) = "RTF" Or UCase(strExtension) = "DAT" Or UCase(strExtension) = "DOTM" Then

                            ' DAT files go to Word only when GetFileTextUnicode returns False,
                            ' meaning the sampled bytes read as plain ASCII. Otherwise a message
                            ' box appears and rtn keeps the value from the previous step.
                            If UCase(strExtension) = "DAT" Then
                                If GetFileTextUnicode(formattedFileName) = False Then
                                    rtn = PrintDOC(formattedFileName, False, "")
                                Else
                                    Call YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "PrintOnDemand.PrintItem")
                                End If
                            Else
                                rtn = PrintDOC(formattedFileName, False, "")
                            End If

                        ElseIf UCase(strExtension) = "XLS" Or UCase(strExtension) = "CSV" Or UCase(strExtension) = "XLSM" Or UCase(strExtension) = "XLSX" Or UCase(strExtension) = "XLTX" Or UCase(strExtension) = "XLTM" Then
                            rtn = PrintXLS(formattedFileName)
                        ElseIf UCase(strExtension) = "PDF" Then
                            ' PrintPDF reads its input from ProcessInfo.PrintFileName, so the path
                            ' is stored there first.
                            ProcessInfo.PrintFileName = formattedFileName
                            rtn = PrintPDF()
                        ElseIf UCase(strExtension) = "PUB" Then
                            rtn = PrintPub(formattedFileName)
                        ElseIf UCase(strExtension) = "ZIP" Then
                            ' The archive is unpacked and each entry printed by PrintZip, which
                            ' may recurse into nested zips and mails.
                            rtn = PrintZip(formattedFileName, ProcessInfo.PrintEverything)
                        ElseIf UCase(strExtension) = "MSG" Or UCase(strExtension) = "EML" Or UCase(strExtension) = "TNEF" Then
                            'If the attachment is an email, print it and its own attachments
                            lineNumber = 46
                            Dim objOLMail As Microsoft.Office.Interop.Outlook.MailItem
                            Dim objRDOMail As Redemption.RDOMail

                            ' A blank Outlook mail item is created and wrapped as an RDO mail so
                            ' the attached message file can be imported into it. The format code
                            ' passed to Import depends on the extension.
                            objOLMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            objRDOMail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(objOLMail)
                            lineNumber = 47
                            If UCase(strExtension) = "MSG" Then
                                objRDOMail.Import(formattedFileName, 3)
                            ElseIf UCase(strExtension) = "EML" Then
                                objRDOMail.Import(formattedFileName, 1024)
                            ElseIf UCase(strExtension) = "TNEF" Then
                                objRDOMail.Import(formattedFileName, 1025)
                            End If
                            lineNumber = 48

                            ' The imported mail is recorded in ProcessInfo and then printed
                            ' through PrintItemAttachment, which handles its body and its own
                            ' attachments with the same options.
                            ProcessInfo.AttachmentEmail = objRDOMail
                            rtn = PrintItemAttachment(objRDOMail, ProcessInfo.PrintEverything)
                            If rtn Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExtension & " print job")
                            End If
                            foundAttachmentToPrint = False
                            objOLMail = Nothing
                            objRDOMail = Nothing
                        Else
                            lineNumber = 50
                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & formattedFileName)
                            ' Unknown types: wait until the saved file is available, then ask the
                            ' shell to print it with the type's registered print verb.
                            ' ProcessStartPrint returns as soon as the process starts.
                            GlobalShared.WaitForFile(formattedFileName, "PrintOnDemand", "Print On Demand")
                            If ProcessStartPrint(formattedFileName, True) Then
                                rtn = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & System.IO.Path.GetExtension(formattedFileName) & " print job")
                            End If
                        End If
                        ' A failure only skips this attachment and the loop goes on. The method's
                        ' final result is rtn from the last attempted print.
                        If rtn = False Then
                            lineNumber = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & formattedFileName)
                            Call YSUtil_DestroyComObject(theNewAttachment)
                            theNewAttachment = Nothing
                            Continue For
                        Else
                            lineNumber = 52
                            If foundAttachmentToPrint = True Then
                            End If
                        End If
                    End If
                End If

                ' Each attachment COM object is released at the end of its iteration, including
                ' OLE ones and ones that were not printed.
                Call YSUtil_DestroyComObject(theNewAttachment)
                theNewAttachment = Nothing
            Next
        End If
        ' Only this normal exit restores the default printer and writes ProcessInfo.success.
        result = rtn
        RestoreDefaultPrinter()
        ProcessInfo.success = rtn
        Return result
        Exit Function

' result receives its final value only on the normal path, so this handler returns False after
' showing the message with the progress marker.
ErrHandler:
        Dim errName As String = ""
        errName = Err.Description
        Dim errTempPath As String = YSUtil_GetUserTempFolder(False)
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & errName, MsgBoxResult.Ok, "PrintOnDemand.PrintItem")
        Return result

    End Function

    ''' <summary>
    ''' Prints a file through the shell. It first checks that the file exists and that one of the
    ''' verbs registered for its type contains "print"; the check is case-sensitive, so "print" and
    ''' "printto" both qualify. It then starts the "print" verb hidden. Returns True as soon as the
    ''' process starts, without waiting for the job. Returns False, after a message box, when no
    ''' such verb exists or the start throws.
    ''' </summary>
    Private Function ProcessStartPrint(ByRef fn As String, ByRef Hidden As Boolean) As Boolean
        Dim workingDir As String = String.Empty
        Dim fileName As String = String.Empty
        Dim quote As String = """"
        Dim i As Integer

        Dim foundPrint As Boolean = False
        Dim info As New ProcessStartInfo(fn)
        Dim proc As New Process()

        If System.IO.File.Exists(fn) Then
            i = 0
            ' Reading Verbs queries the registered file association for the type. The list is also
            ' echoed to the console.
            For Each verb As String In info.Verbs
                Console.WriteLine("  {0}. {1}", i.ToString(), verb)
                If verb.Contains("print") Then
                    foundPrint = True
                End If
                i += 1
            Next
        End If

        If foundPrint = True Then

            ' The printing application is started in the file's own folder.
            Call PathParsing(fn, workingDir, fileName)

            Try

                info.FileName = fn
                info.WorkingDirectory = workingDir
                info.WindowStyle = ProcessWindowStyle.Hidden
                info.Verb = "print"
                ' A Verb is honoured only when UseShellExecute is True. ErrorDialog asks the shell
                ' to show its own dialog if the start fails.
                info.UseShellExecute = True
                info.ErrorDialog = True
                proc.StartInfo = info
                proc.Start()

            Catch ex1 As Exception
                Call YSUtil_MsgBox("Error occurred.  Reason: " + ex1.Message, MsgBoxResult.Ok, "PrintOnDemand.ProcessStart")
                Return False
            End Try
            Return True

        Else
            Call YSUtil_MsgBox("Error occurred.  Reason: Print verb is not for this filetype. ", MsgBoxResult.Ok, "PrintOnDemand.ProcessStart")
            Return False
        End If

    End Function
    ''' <summary>
    ''' Captures the current default printer for RestoreDefaultPrinter. An empty name makes the
    ''' later restore do nothing.
    ''' </summary>
    Public Sub StoreDefaultPrinter()

        m_originalDefaultPrinter = GetTheDefaultPrinter()
        WriteToLog("GetDefaultPrinter", "Getting default printer: " & m_originalDefaultPrinter)

    End Sub
    ''' <summary>
    ''' Asks the spooler for the default printer's name using a 256-character buffer. If the call
    ''' fails, for example because no default printer exists or the name does not fit, the builder
    ''' stays empty and "" is returned.
    ''' </summary>
    Private Function GetTheDefaultPrinter() As String
        On Error GoTo ErrHandler
        Dim myDef As String
        Dim bufferSize As Integer

        ' Allocate a sufficiently large buffer.
        Dim output As New StringBuilder(256)
        bufferSize = output.Capacity
        SafeNativeMethods.GetDefaultPrinter(output, bufferSize)
        Return output.ToString()

        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "PrintOnDemand.GetTheDefaultPrinter")
        Return myDef
    End Function

    ''' <summary>
    ''' Puts back the printer captured by StoreDefaultPrinter, but only when the stored and current
    ''' names are both non-empty and differ. Returns True whenever no error is raised, whether or
    ''' not anything changed.
    ''' </summary>
    Public Function RestoreDefaultPrinter() As Boolean
        On Error GoTo ErrHandler
        Dim currentDefaultPrinter As String
        Dim result As Boolean = False

        'get the current default printer
        currentDefaultPrinter = GetTheDefaultPrinter()

        'Only restore when a printer was stored before
        If Not m_originalDefaultPrinter = "" Then
            If Not currentDefaultPrinter = "" Then
                If Not currentDefaultPrinter = m_originalDefaultPrinter Then
                    WriteToLog("SetDefaultPrinter", "Setting default printer back from " & currentDefaultPrinter)
                    SafeNativeMethods.SetDefaultPrinter(m_originalDefaultPrinter)
                End If
            End If
        End If

        Return True
        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "PrintOnDemand.PrintItem.RestoreDefaultPrinter")
        Return result
    End Function


    ''' <summary>
    ''' Throttles between jobs using the PauseForSeconds setting (default 0). If the file still
    ''' exists, it polls every 200 ms until the file can be opened exclusively and then deletes it.
    ''' The poll budget is PauseForSeconds × 15, three times the setting in seconds: a setting of 2
    ''' allows 30 polls, about 6 s. On timeout the file is left in place. With 0, the first failed
    ''' poll already ends the wait.
    ''' </summary>
    Private Sub Pause(ByVal FilePath As String)
        Dim i As Integer
        Dim PauseTime As Integer

        i = 0

        ' This fixed delay and message pump run before any check, even when the setting is 0.
        System.Threading.Thread.Sleep(200)
        PauseTime = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PauseForSeconds", 0))
        System.Windows.Forms.Application.DoEvents()

        If System.IO.File.Exists(FilePath) = True Then
            'wait until the file is no longer in use, or until the timeout
            i = PauseTime * 15
            Do While IsDone(FilePath) = False
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                i = i - 1
                If i <= 0 Then
                    WriteToLog("PrinterPause", "Max timeout hit on " & FilePath)
                    Exit Sub
                End If
            Loop
            MyDeleteFile(FilePath)

        Else
            ' The file is already gone, so a plain wait runs instead. For example, 3 gives 15
            ' steps of 200 ms, about 3 s; 0 gives no wait.
            PauseTime = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PauseForSeconds", 0))
            'five steps of 200 ms per second
            i = PauseTime * 5
            While i
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                i -= 1
            End While
            WriteToLog("PrinterPause", "File not found " & FilePath & " running PauseForSeconds")
        End If
    End Sub

    ''' <summary>
    ''' Treats the file as released when it can be opened for reading with FileShare.None, which
    ''' fails while any other handle is open. Any exception, including a missing file, yields False.
    ''' </summary>
    Public Function IsDone(ByVal ThePath As String) As Boolean
        Try
            ' Attempts to open a file and returns file thats no longer in use.
            ' This essentially determines if a file in no longer being used
            ' by anoter prcess.
            Dim fs As System.IO.FileStream = System.IO.File.Open(ThePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            fs.Close()
        Catch ioe As System.IO.IOException
            Return False
        Catch ex As System.Exception
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Example: "C:\Temp\a.txt" gives strPath "C:\Temp\" and strName "a.txt". The function always
    ''' returns True.
    ''' </summary>
    Public Shared Function PathParsing(ByRef Path As String, ByRef strPath As String, ByRef strName As String) As Boolean
        'Splits a full file name into its folder (with the ending slash) and its name
        Dim i As Integer
        Dim j As Integer
        'The loop looks for the last slash in the path
        j = Len(Path) - 1

        ' Walks backwards from the last character. Exit For leaves i on the separator's index,
        ' which the two Substring calls below split around.
        For i = j To 1 Step -1
            If Path.Substring(i, 1) = "/" Or Path.Substring(i, 1) = "\" Then
                'Found the last \ in the path variable
                Exit For
            End If
        Next

        strPath = Path.Substring(0, i + 1)

        Try
            strName = Path.Substring(i + 1)

        Catch ex As Exception
            strName = ""
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Expects an uppercased extension without the dot, as PrintItem and PrintItemAttachment
    ''' supply. This list is wider than the image list PrintZip uses for archive entries.
    ''' </summary>
    Private Function IsImage(ByVal fileExt As String) As Boolean

        If fileExt = "BMP" Or fileExt = "EMF" Or fileExt = "GIF" Or fileExt = "JPEG" Or fileExt = "JPG" Or fileExt = "PNG" Or fileExt = "TIFF" Or fileExt = "TIF" Or fileExt = "TGA" Or fileExt = "TLA" Or fileExt = "WBMP" Or fileExt = "WMF" Then
            IsImage = True
        Else
            IsImage = False
        End If

    End Function

    ''' <summary>
    ''' Maps a shell or system error code to a message. Codes not listed produce "Unknown error: "
    ''' plus the number, so 99 gives "Unknown error: 99". No return type is declared, so the result
    ''' is an Object holding a String.
    ''' </summary>
    Private Function GetFileError(ByVal result As Integer)
        Select Case result
            Case SE_ERR_FNF : GetFileError = "File not found"
            Case SE_ERR_PNF : GetFileError = "Path not found"
            Case SE_ERR_ACCESSDENIED : GetFileError = "Access Denied"
            Case SE_ERR_OOM : GetFileError = "Out of memory"
            Case SE_ERR_DLLNOTFOUND : GetFileError = "DLL not found"
            Case SE_ERR_SHARE : GetFileError = "A sharing violation occurred"
            Case SE_ERR_ASSOCINCOMPLETE : GetFileError = "Incomplete or invalid file association"
            Case SE_ERR_DDETIMEOUT : GetFileError = "DDE Time out"
            Case SE_ERR_DDEFAIL : GetFileError = "DDE transaction failed"
            Case SE_ERR_DDEBUSY : GetFileError = "DDE busy"
            Case SE_ERR_NOASSOC : GetFileError = "No association for file extension"
            Case ERROR_BAD_FORMAT : GetFileError = "Invalid EXE file or error in EXE image"
            Case Else : GetFileError = "Unknown error: " & result
        End Select
    End Function


    ''' <summary>
    ''' Decides, when PrintEverything is off, whether an attachment passes the user's filter.
    ''' Callers pass the attachment's leaf name as fileExt, and YSUtil_Compare matches it against
    ''' WhatToPrintAttachmentsFilter. When attachments are not wanted at all, the function is never
    ''' assigned and returns False.
    ''' </summary>
    Private Function CheckPrintAttachmentsWanted(ByVal fileExt As String) As Boolean
        Dim PrintAttachmentsFilter As String
        Dim PrintAttachmentsWanted As Boolean
        Dim myCompare As Integer

        PrintAttachmentsWanted = ProcessInfo.TheOptions.WhatToPrintAttachmentsWanted

        WriteToLog("CheckPrintAttachmentsWanted", "PrintAttachmentsWanted: " & PrintAttachmentsWanted)

        If PrintAttachmentsWanted Then
            PrintAttachmentsFilter = ProcessInfo.TheOptions.WhatToPrintAttachmentsFilter

            Dim Compare As String

            Compare = Left$(fileExt, 1)
            If Compare <> "." Then
                Compare = "."
            Else
                Compare = ""
            End If

            myCompare = YSUtil_Compare(fileExt, PrintAttachmentsFilter)
            WriteToLog("CheckPrintAttachmentsWanted", "FilterAttachmentsText comparison: " & PrintAttachmentsFilter & " vs " & fileExt & " = " & myCompare & " (False = 0, anything else True)")

            ' vbFalse is 0, so any nonzero comparison result counts as a match.
            If myCompare <> vbFalse Then
                CheckPrintAttachmentsWanted = True
            Else
                CheckPrintAttachmentsWanted = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns True as soon as any phrase of the semicolon-delimited list matches the attachment
    ''' name under YSUtil_Compare. Returns False when none match, and also after showing a message
    ''' when an error is trapped.
    ''' </summary>
    Private Function CheckForExceptions(ByVal attachmentName As String, ByVal exceptionsList As String) As Boolean
        On Error GoTo ErrHandler
        Dim rtn As Boolean = False
        Dim keywords As New CKeywords
        keywords.KeywordListDelimiter = ";"
        keywords.KeywordList = exceptionsList
        Dim y As Integer
        Dim myException As String
        Dim myCompare As Integer
        Dim myCount As Integer = keywords.PhraseCount()
        For y = 0 To myCount - 1
            myException = keywords.PhraseItem(y)
            myCompare = YSUtil_Compare(attachmentName, myException)
            If myCompare Then
                Return True
            End If
        Next
        Return rtn
        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.CheckforExceptions")
        Return rtn
    End Function

    'Input: filename at the setting.
    Public Function PrintPub(ByVal strPath As String) As Boolean
        ' Publisher path. A new Publisher instance opens the file, which is printed with the
        ' copies, collation and page range from FetchPrinterSettings(False), then closed before
        ' Publisher quits. No printer name is passed to PrintOutEx, so the job goes to Publisher's
        ' current printer. result turns True only after PrintOutEx returns; a thrown exception
        ' shows a message and leaves it False.
        Dim mypubApplication As Microsoft.Office.Interop.Publisher.Application
        Dim mypubDocument As Microsoft.Office.Interop.Publisher.Document
        Dim mycPrinterSettings As CPrinterSettings
        Dim mydrawPrintersettings As PrinterSettings
        Dim mycollate As Boolean
        Dim mycopies As Short
        Dim myfromPage As Integer
        Dim mytoPage As Integer
        Dim mystrprintername As String


        Dim result As Boolean = False
        ' Passed as Nothing for PrintOutEx's PrintToFile argument.
        Dim strPath1 As Object = Nothing
        Dim lineNumber As Integer
        Try

            WriteToLog("PrintPub", "Entering to print the Publisher File")

            lineNumber = 2
            mypubApplication = New Microsoft.Office.Interop.Publisher.Application()
            ' Opened read-only, not added to recent files, and set to discard changes when closed.
            mypubDocument = mypubApplication.Open(strPath, True, False, Microsoft.Office.Interop.Publisher.PbSaveOptions.pbDoNotSaveChanges)
            lineNumber = 4
            If mypubDocument IsNot Nothing Then
                lineNumber = 6
                mycPrinterSettings = New CPrinterSettings()
                mydrawPrintersettings = mycPrinterSettings.FetchPrinterSettings(False)
                mycPrinterSettings = Nothing

                mycollate = mydrawPrintersettings.Collate
                mycopies = mydrawPrintersettings.Copies
                myfromPage = mydrawPrintersettings.FromPage
                mytoPage = mydrawPrintersettings.ToPage
                mystrprintername = mydrawPrintersettings.PrinterName
                lineNumber = 8
                mypubDocument.PrintOutEx(myfromPage, mytoPage, strPath1, mycopies, mycollate, Microsoft.Office.Interop.Publisher.PbPrintStyle.pbPrintStyleDefault)
                result = True
                WriteToLog("PrintPub", "result" & result)
                mypubDocument.Close()
            End If
            mypubApplication.Quit()
        Catch ex As Exception
            Call YSUtil_MsgBox("Error occurred at Line: " & lineNumber & ".  Reason: " & ex.GetBaseException.ToString, MsgBoxResult.Ok, "PrintOnDemand.PrintPub")
        End Try
        WriteToLog("PrintPub", "Successfully Printed Publisher File")
        Return result

    End Function

    ''' <summary>
    ''' Prints ProcessInfo.PrintFileName through an external helper executable in the application
    ''' folder. It writes a small XML request to a unique temp file, starts the helper with that
    ''' path, and polls the process list until the helper exits. A PrintError setting of "Error"
    ''' after the run triggers one retry with the other print style and helper. The method returns
    ''' False only if PrintError still reads "Error" at the end.
    ''' </summary>
    Public Function PrintPDF() As Boolean

        On Error GoTo ErrHandler
        Dim result As Boolean = False

        Dim procHelper As CProcessList
        Dim bIsAlreadyRunning As Boolean

        Dim sMsg As String

        Dim pdfWriter As System.IO.StreamWriter
        Dim pdfXMLPath As String
        Dim printStyle As String
        Dim PDF_DPI As String = "200"
        Dim lineNumber As Integer
        Dim printError As String

        ' PrintStyle "BuiltIn", the default, selects one helper executable; any other value
        ' selects the other.
        Dim printStyleString As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
        Dim printProc As String
        If printStyleString = "BuiltIn" Then
            'Gnostice PDF Reader
            printProc = "PrintHelperGnostice"
        Else
            'Atalasoft PDF Reader
            printProc = "PrintHelperAtalasoft"
        End If

        procHelper = New CProcessList
        ' A helper still running from an earlier job is reported to the user, but printing
        ' continues anyway.
        bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)

        If bIsAlreadyRunning Then
            sMsg = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."

            Call YSUtil_MsgBox(sMsg, , "PrintOnDemand.PrintItem")
        End If

        procHelper = Nothing

        pdfXMLPath = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()
        pdfWriter = New System.IO.StreamWriter(pdfXMLPath, False)

        ' The request holds the section, friendly name, print style, DPI (PDF_DPI setting, default
        ' 200), an empty password and the file path. In the path only & is escaped, so "A&B.pdf"
        ' is written as "A&amp;B.pdf".
        pdfWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        pdfWriter.WriteLine("<PrinterRequest>")
        pdfWriter.WriteLine("<Section>PrintOnDemand</Section>")
        pdfWriter.WriteLine("<FriendlyName>Print On Demand</FriendlyName>")

        printStyle = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
        pdfWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

        PDF_DPI = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PDF_DPI", "200")
        pdfWriter.WriteLine("<PDF_DPI>" & PDF_DPI & "</PDF_DPI>")

        pdfWriter.WriteLine("<Password></Password>")

        Dim xmlFileName As String = ProcessInfo.PrintFileName.Replace("&", "&amp;")

        WriteToLog("PrintItem", "New strPath: " & xmlFileName)
        pdfWriter.WriteLine("<FileToPrint>CDATA[" & xmlFileName & "]</FileToPrint>")
        pdfWriter.WriteLine("</PrinterRequest>")

        pdfWriter.Flush()
        pdfWriter.Close()
        pdfWriter.Dispose()
        pdfWriter = Nothing

        WriteToLog("PrintItem", "Preparing PDF at " & ProcessInfo.PrintFileName)
        ' Waits until the PDF itself is available before the helper is launched.
        GlobalShared.WaitForFile(ProcessInfo.PrintFileName, "PrintOnDemand", "Print On Demand")

        'Call the application to print and wait for it to exit
        Call SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & printProc & ".exe """, """" & pdfXMLPath & """", "", AppWinStyle.Hide)
        ' ShellExecute returns at once, so the loop polls a fresh process list every 200 ms
        ' instead. x starts at 600, which ends the wait after at most 601 polls, about 120 s. If
        ' the helper is not yet listed at the first check, no wait happens at all.
        procHelper = New CProcessList
        bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
        Dim x As Integer = 600
        While bIsAlreadyRunning
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            procHelper = New CProcessList
            bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
            If x = 0 Then
                bIsAlreadyRunning = False
            Else
                x = x - 1
            End If
        End While

        WriteToLog("PrintItem", "Successfully submitted PDF print job")

        printError = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintError", "")
        ' Retry switches the style: "Basic" moves to "BuiltIn" and its helper, and anything else
        ' moves to "Basic" and the other helper. PrintError is cleared first so the retry's own
        ' outcome can be read afterwards.
        If printError = "Error" Then
            'Change Launch method and Relaunch Application
            If printStyle = "Basic" Then
                printStyle = "BuiltIn"
                printProc = "PrintHelperGnostice"
                WriteToLog("PrintItem", "Retry = Gnostice")
            Else
                printStyle = "Basic"
                printProc = "PrintHelperAtalasoft"
                WriteToLog("PrintItem", "Retry = Basic")
            End If

            SaveSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintError", "")

            pdfXMLPath = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()
            pdfWriter = New System.IO.StreamWriter(pdfXMLPath, False)

            pdfWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            pdfWriter.WriteLine("<PrinterRequest>")
            pdfWriter.WriteLine("<Section>PrintOnDemand</Section>")
            pdfWriter.WriteLine("<FriendlyName>Print On Demand</FriendlyName>")
            pdfWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")
            PDF_DPI = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PDF_DPI", "200")
            pdfWriter.WriteLine("<PDF_DPI>" & PDF_DPI & "</PDF_DPI>")
            pdfWriter.WriteLine("<Password></Password>")

            xmlFileName = ProcessInfo.PrintFileName.Replace("&", "&amp;")

            WriteToLog("PrintItem", "New strPath: " & xmlFileName)
            pdfWriter.WriteLine("<FileToPrint>CDATA[" & xmlFileName & "]</FileToPrint>")
            pdfWriter.WriteLine("</PrinterRequest>")

            pdfWriter.Flush()
            pdfWriter.Close()
            pdfWriter.Dispose()
            pdfWriter = Nothing

            WriteToLog("PrintItem", "Preparing PDF at " & ProcessInfo.PrintFileName)

            GlobalShared.WaitForFile(ProcessInfo.PrintFileName, "PrintOnDemand", "Print On Demand")

            'Call the application to print and wait for it to exit
            Call SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & printProc & ".exe """, """" & pdfXMLPath & """", "", AppWinStyle.Hide)
            procHelper = New CProcessList
            bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
            x = 600
            While bIsAlreadyRunning
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                procHelper = New CProcessList
                bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
                If x = 0 Then
                    bIsAlreadyRunning = False
                Else
                    x = x - 1
                End If
            End While
        End If

        ' The return value depends only on this setting: True unless PrintError reads "Error" now.
        printError = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintError", "")
        If printError = "Error" Then
            Return False
        Else
            Return True
        End If
        Exit Function

' Any trapped error shows a message and returns False.
ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ". Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintPDF")
        Return result
    End Function

    ''' <summary>
    ''' Rewrites a text file with FindText replaced. The Contains test is case-sensitive, but once
    ''' it passes, Replace with vbTextCompare also replaces differently cased copies: with FindText
    ''' "abc" and ReplaceText "X", "ABC abc" becomes "X X". The file is written back only when
    ''' something was replaced. The function returns True on every path that reaches its end.
    ''' </summary>
    Private Function ReplaceTextInFile(ByVal FilePath As String, ByVal FindText As String, ByVal ReplaceText As String) As Boolean
        Dim myFile As String = ""
        Dim fso As Scripting.FileSystemObject
        Dim tsIn As Scripting.TextStream
        Dim tsOut As Scripting.TextStream
        Dim result As Boolean = False

        fso = New Scripting.FileSystemObject

        If fso.FileExists(FilePath) Then
            tsIn = fso.OpenTextFile(FilePath, Scripting.IOMode.ForReading)
            myFile = tsIn.ReadAll
            tsIn.Close()
            tsIn = Nothing
        Else
            myFile = ""
        End If

        Try
            If myFile.Contains(FindText) Then
                myFile = Replace(myFile, FindText, ReplaceText, , , vbTextCompare)
                result = True
            End If

            ' Write the file back.
            If result Then
                If fso.FileExists(FilePath) Then
                    tsOut = fso.OpenTextFile(FilePath, Scripting.IOMode.ForWriting)
                    tsOut.Write(myFile)
                    tsOut.Close()
                End If
            End If
        Catch ex As Exception

        End Try

        fso = Nothing
        result = True
        Return result
    End Function

    ''' <summary>
    ''' Copies margins from a PageSettings onto the Word document. Those margins are in hundredths
    ''' of an inch, so each is divided by 100 and then converted with InchesToPoints: 100 gives 1
    ''' inch, which is 72 points. Needs m_myWordApp to be open. On failure it shows a message and
    ''' returns False.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document, ByVal myPageSettings As PageSettings) As Boolean
        Try
            myWordDoc.PageSetup.TopMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Top / 100)
            myWordDoc.PageSetup.LeftMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Left / 100)
            myWordDoc.PageSetup.RightMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Right / 100)
            myWordDoc.PageSetup.BottomMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Bottom / 100)
        Catch ex As Exception
            Call YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.ChangeMargins")
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Starts a new Word instance in m_myWordApp, replacing any reference already there, and makes
    ''' it silent: macros off, alerts off, background spelling and grammar off. Up to 10 creation
    ''' attempts are made, each failure showing a message. An "RPC server is unavailable" failure
    ''' first waits one second and forces a full garbage collection. Errors while applying the
    ''' settings are shown but still count as success.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim result As Boolean
        Dim lineNumber As Integer
        Dim attemptCount As Integer = 0
        result = False

        lineNumber = 10
        While (Not result) And (attemptCount < 10)
            Try
                m_myWordApp = New Microsoft.Office.Interop.Word.Application
                lineNumber = 20
                Try
                    m_myWordApp.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityForceDisable
                    lineNumber = 22
                    m_myWordApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone
                    m_myWordApp.Options.CheckSpellingAsYouType = False
                    m_myWordApp.Options.CheckGrammarAsYouType = False
                    m_myWordApp.Options.CheckGrammarWithSpelling = False
                Catch ex As Exception
                    Call YSUtil_MsgBox("Error occurred at " & lineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.OpenWord")
                End Try
                result = True
            Catch ex As Exception
                If ex.Message.Contains("The RPC server is unavailable") Then
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    System.GC.Collect(System.GC.MaxGeneration)
                End If
                Call YSUtil_MsgBox("Error occurred at " & lineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.OpenWord")
                attemptCount = attemptCount + 1
            End Try
        End While
        Return result
    End Function

    ''' <summary>
    ''' Restores Word's options from m_WordSetting, quits without saving, then releases the COM
    ''' object and forces a collection. The three steps sit in separate Try blocks, so a failure in
    ''' one still lets the next run. The return value reflects only the release step.
    ''' </summary>
    Private Function CloseWord() As Boolean
        Dim result As Boolean

        Dim lineNumber As Integer = 0
        lineNumber = 2
        Try
            m_myWordApp.AutomationSecurity = m_WordSetting.wordAppAutomationSecurity
            m_myWordApp.DisplayAlerts = m_WordSetting.wordAppDisplayAlerts
            m_myWordApp.Options.CheckSpellingAsYouType = m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            m_myWordApp.Options.CheckGrammarAsYouType = m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            m_myWordApp.Options.CheckGrammarWithSpelling = m_WordSetting.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
        End Try

        lineNumber = 4
        Try
            m_myWordApp.Quit(False, False, False)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
        End Try


        lineNumber = 6
        Try
            Call YSUtil_DestroyComObject(m_myWordApp)
            m_myWordApp = Nothing
            lineNumber = 8
            System.GC.Collect(GC.MaxGeneration)
            result = True
        Catch ex As Exception
            Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & ex.Message, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes the header block at the top of a converted message. The labels come from Outlook's
    ''' UI language, and unlisted languages use the English ones. If the first sentence starts with
    ''' the From label and contains the Subject label, only that sentence is removed. Otherwise at
    ''' most the first nine sentences are scanned for one starting with the Subject label, and that
    ''' sentence and all before it are deleted.
    ''' </summary>
    Private Sub RemoveEmailHeader(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        On Error GoTo ErrHandler
        Dim mySentences As Microsoft.Office.Interop.Word.Sentences
        Dim eachSentence As Microsoft.Office.Interop.Word.Range
        Dim sentenceText As String
        Dim i As Integer
        Dim maxLines As Integer
        Dim fromLabel As String
        Dim subjectLabel As String

        ' LanguageID with msoLanguageIDExeMode gives the locale ID of Outlook's user interface.
        ' Each Case groups the locale IDs for the language named in its comment.
        Select Case ProcessInfo.olApp.LanguageSettings.LanguageID(MsoAppLanguageID.msoLanguageIDExeMode)
            Case 1033, 2057, 3081, 4105, 5129, 6153, 7177, 8201, 9225, 10249, 11273, 12297, 13321, 14345 'English
                fromLabel = "From:"
                subjectLabel = "Subject:"
            Case 1031, 3079, 4103, 5127 'German
                fromLabel = "Von:"
                subjectLabel = "Betreff:"
            Case 1034, 3082, 4106, 5130, 6154, 7178, 8202, 9226, 10250, 11274, 12298, 13322, 14346, 15370, 16394, 18442, 19466, 20490 'Spanish
                fromLabel = "De:"
                subjectLabel = "Asunto:"
            Case 2070 'Portuguese
                fromLabel = "De:"
                subjectLabel = "Assunto:"
            Case 1036, 3084, 5132, 6156, 7180, 8204, 9228, 10252, 11276, 12300, 13324, 14348, 15372 'French
                fromLabel = "De:"
                subjectLabel = "Objet:"
            Case 1049, 2073 'Russian
                fromLabel = "Ot:"
                subjectLabel = "Тема:"
            Case 1030 'Danish
                fromLabel = "Fra:"
                subjectLabel = "Emne:"
            Case 1044, 2068 'Norwegian
                fromLabel = "Fra:"
                subjectLabel = "Emnet:"
            Case 1053, 2077 'Swedish
                fromLabel = "Från:"
                subjectLabel = "Ämne:"
            Case 1040 'Italian
                fromLabel = "Da:"
                subjectLabel = "Oggetto:"
            Case 1078 'Dutch
                fromLabel = "Van:"
                subjectLabel = "Onderwerp:"
            Case 1045 'Polish
                fromLabel = "Z:"
                subjectLabel = "Temat:"
            Case 1032 'Greek
                fromLabel = "Θέμα:"
                subjectLabel = "Από:"
            Case Else
                fromLabel = "From:"
                subjectLabel = "Subject:"
        End Select

        maxLines = 0
        mySentences = myWordDoc.Sentences
        If Not mySentences Is Nothing Then
            WriteToLog("RemoveEmailHeader", "Number of lines: " & mySentences.Count)
            ' Word's Sentences collection is 1-based, so Item(1) is the first sentence of the
            ' document.
            eachSentence = mySentences.Item(1)
            sentenceText = eachSentence.Text
            WriteToLog("RemoveEmailHeader", "Checking line: " & sentenceText)
            If sentenceText.StartsWith(fromLabel) And (sentenceText.Contains(subjectLabel)) Then
                WriteToLog("RemoveEmailHeader", "Removing " & eachSentence.Text)
                eachSentence.Delete()
                eachSentence = Nothing
            Else
                For i = 1 To mySentences.Count
                    eachSentence = myWordDoc.Sentences(i)
                    If Not eachSentence Is Nothing Then
                        sentenceText = eachSentence.Text
                        WriteToLog("RemoveEmailHeader", "Checking line: " & sentenceText)
                        If sentenceText.StartsWith(subjectLabel) Then
                            maxLines = i
                            Exit For
                        End If
                    End If
                    eachSentence = Nothing
                    If i > 8 Then
                        Exit For
                    End If
                Next
                If maxLines > 0 Then
                    WriteToLog("RemoveEmailHeader", "Removing the first " & maxLines & " lines")
                    ' Deleting from the highest index down keeps the indexes of the sentences not
                    ' yet deleted unchanged. A Subject line found as sentence 4 removes sentences
                    ' 4, 3, 2 and 1 in that order.
                    For i = maxLines To 1 Step -1
                        eachSentence = myWordDoc.Sentences(i)
                        WriteToLog("RemoveEmailHeader", "Removing " & eachSentence.Text)
                        eachSentence.Delete()
                        eachSentence = Nothing
                    Next
                End If
            End If
        End If

        Exit Sub
ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.RemoveEmailHeader")
    End Sub

    ''' <summary>
    ''' Inserts the mailbox owner's name at the very start of the document in bold 12-point Segoe
    ''' UI, followed by a space, a line break and a new paragraph. It then draws a 3-point black
    ''' rule anchored to that text. An empty name leaves the document untouched. In this class only
    ''' PrintItemAttachment's mail path passes a non-empty name.
    ''' </summary>
    Private Sub PrependAccountName(ByVal mailboxOwnerName As String, ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        On Error GoTo ErrHandler

        Dim myWordRange As Microsoft.Office.Interop.Word.Range
        Dim line As Microsoft.Office.Interop.Word.Shape
        Dim lf As Microsoft.Office.Interop.Word.LineFormat
        Dim lineNumber As Integer = 2
        Dim newRange As Microsoft.Office.Interop.Word.Range
        Dim myDocWindow As Microsoft.Office.Interop.Word.Window
        Dim myView As Microsoft.Office.Interop.Word.View
        Dim myFont As Microsoft.Office.Interop.Word.Font


        'Put the account name on top of the document, underlined by a line
        If Not mailboxOwnerName = "" Then

            WriteToLog("PrependAccountName", "Word Version: " & m_myWordApp.Version)
            lineNumber = 4
            myDocWindow = myWordDoc.ActiveWindow
            With myDocWindow
                myView = .View
                myView.ReadingLayout = False
            End With
            myView = Nothing
            myDocWindow = Nothing

            lineNumber = 400
            myWordDoc.SelectAllEditableRanges()
            lineNumber = 40
            ' An empty range at position 0 places the insertion before all existing content.
            newRange = myWordDoc.Range(0, 0)
            lineNumber = 41
            newRange.Select()
            lineNumber = 42
            myWordRange = newRange
            If myWordRange.Font Is Nothing Then
                lineNumber = 43
                myFont = New Microsoft.Office.Interop.Word.Font
                lineNumber = 44
                myWordRange.Font = myFont
            Else
                lineNumber = 45
                myFont = myWordRange.Font
            End If
            myFont.Name = "Segoe UI"
            myFont.Bold = True
            myFont.Size = 12
            lineNumber = 46
            myWordRange.Text = mailboxOwnerName
            lineNumber = 48
            myWordRange.InsertAfter(" " & vbCrLf)
            lineNumber = 49
            myWordRange.InsertParagraphAfter()

            lineNumber = 6
            ' AddLine gives a 300-point horizontal line. The settings below then place it 2 points
            ' relative to its anchoring paragraph and stretch it to 100 % of the margin width.
            line = myWordDoc.Shapes.AddLine(0, 0, 300, 0, myWordRange)
            With line
                .RelativeVerticalPosition = Microsoft.Office.Interop.Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
                .TopRelative = 2
                .RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                .RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                .LeftRelative = 0
                .WidthRelative = 100
                lf = .Line
                lf.ForeColor.RGB = RGB(0, 0, 0)
                lf.Style = MsoLineStyle.msoLineSingle
                lf.Weight = 3
                lf.Visible = True
            End With

            myWordRange = Nothing
        End If

        Exit Sub
ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrependAccountName")
    End Sub

    ''' <summary>
    ''' Chooses the name printed above a nested mail. For an item in a delegate Exchange mailbox
    ''' this is the mailbox owner's name; otherwise it is the session's current user. On error it
    ''' returns the current user's name if that was read before the failure. Setting the ByVal
    ''' parameter to Nothing clears only the local reference, not the caller's.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As Redemption.RDOMail) As String
        On Error GoTo ErrHandler
        Dim account As String
        Dim myRDOStore As Redemption.RDOStore
        Dim myRDOExchangeMailboxStore As Redemption.RDOExchangeMailboxStore
        Dim myRDOAddressEntry As Redemption.RDOAddressEntry
        Dim ownerName As String
        Dim lineNumber As Integer = 4

        myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
        account = myRDOAddressEntry.Name
        myRDOAddressEntry = Nothing
        lineNumber = 6
        myRDOStore = myRDOMail.Store
        If (myRDOStore.StoreKind = TxStoreKind.skDelegateExchangeMailbox) Then
            lineNumber = 8
            myRDOExchangeMailboxStore = myRDOStore
            myRDOAddressEntry = myRDOExchangeMailboxStore.Owner
            ownerName = myRDOAddressEntry.Name
            myRDOAddressEntry = Nothing
            myRDOExchangeMailboxStore = Nothing
        Else
            lineNumber = 10
            myRDOAddressEntry = ProcessInfo.RdoSession.CurrentUser
            ownerName = myRDOAddressEntry.Name
            myRDOAddressEntry = Nothing
        End If
        myRDOStore = Nothing
        myRDOMail = Nothing
        Return ownerName
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.FetchMailboxOwnerName")
        Return account
    End Function

    ''' <summary>
    ''' Adds page numbers to the primary header or footer of the first section only.
    ''' PageNumberPosition "Top" selects the header and anything else the footer. Alignment "Left"
    ''' or "Right" is honoured and any other value centres. The True passed to Add also numbers the
    ''' first page.
    ''' </summary>
    Private Function AddBasicPageNumbers(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean
        On Error GoTo ErrHandler
        Dim result As Boolean = False
        Dim lineNumber As Integer

        Dim myPageNumberPosition As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", m_prefPageNumberPosition, "Bottom")
        Dim myPageNumberAlignment As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", m_prefPageNumberAlignment, "Center")
        WriteToLog("AddBasicPageNumbers", "Adding page numbers to the " & myPageNumberAlignment & " " & myPageNumberPosition)

        Dim docSection As Microsoft.Office.Interop.Word.Section
        Dim docHeaderFooter As Microsoft.Office.Interop.Word.HeadersFooters

        'set variable for the first section of the document
        docSection = myWordDoc.Sections(1)

        'use the header or the footer, as set
        If myPageNumberPosition = "Top" Then
            docHeaderFooter = docSection.Headers
        Else
            docHeaderFooter = docSection.Footers
        End If

        docHeaderFooter(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = True

        With docHeaderFooter(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
            If myPageNumberAlignment = "Left" Then
                .Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberLeft, True)
            ElseIf myPageNumberAlignment = "Right" Then
                .Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberRight, True)
            Else
                .Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberCenter, True)
            End If
        End With

        docHeaderFooter = Nothing
        docSection = Nothing

        Return True

        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.AddBasicPageNumbers")
        Return result

    End Function

    'Input: filename at the setting.  Prints the file through Word, the mail (isTheMail) with its own page settings.
    Public Function PrintDOC(ByVal strPath As String, ByVal isTheMail As Boolean, ByVal mailboxOwnerName As String) As Boolean
        ' Prints a file through a fresh Word instance. OpenWord runs first, then the file opens
        ' invisibly, the account name is prepended and margins and page numbers applied. After
        ' printing, the document is closed and CloseWord runs. isTheMail selects the mail-specific
        ' page and printer settings from CPrinterSettings. Returns True once PrintOut returns, and
        ' False if Word cannot start, the file does not open, or an error is trapped.
        Dim myDocs As Microsoft.Office.Interop.Word.Documents
        Dim myWordDoc As Microsoft.Office.Interop.Word.Document
        Dim mycPrinterSettings As CPrinterSettings
        Dim myPageSettings As PageSettings
        Dim mydrawPrintersettings As PrinterSettings

        Dim result As Boolean = False
        Dim lineNumber As Integer
        On Error GoTo ErrHandler
        WriteToLog("PrintDOC", "Preparing to print " & strPath)

        lineNumber = 2
        If Not OpenWord() Then
            Return result
        End If

        lineNumber = 4
        myDocs = m_myWordApp.Documents
        ' Open is called with ConfirmConversions False, ReadOnly True, AddToRecentFiles False and
        ' Visible False. Word therefore converts HTML, MHTML, text or RTF without prompting, and
        ' the file on disk is opened read-only.
        myWordDoc = myDocs.Open(strPath, False, True, False, , , , , , , , False)

        If Not myWordDoc Is Nothing Then
            lineNumber = 6
            PrependAccountName(mailboxOwnerName, myWordDoc)

            lineNumber = 8
            mycPrinterSettings = New CPrinterSettings()
            myPageSettings = mycPrinterSettings.FetchPageSettings(isTheMail)
            ' A Nothing page setting keeps the document's own margins.
            If Not myPageSettings Is Nothing Then
                ChangeMargins(myWordDoc, myPageSettings)
            End If

            lineNumber = 10
            AddBasicPageNumbers(myWordDoc)

            lineNumber = 12
            mydrawPrintersettings = mycPrinterSettings.FetchPrinterSettings(isTheMail)
            mycPrinterSettings = Nothing
            ' SomePages limits output to FromPage through ToPage, and any other range prints the
            ' whole document. Background:=False makes PrintOut return only after Word has spooled
            ' the job, which has to finish before the document is closed and Word quit.
            If mydrawPrintersettings.PrintRange = PrintRange.SomePages Then
                myWordDoc.PrintOut(Background:=False, Range:=Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintFromTo,
                                   From:=CStr(mydrawPrintersettings.FromPage), To:=CStr(mydrawPrintersettings.ToPage),
                                   Copies:=mydrawPrintersettings.Copies, Collate:=mydrawPrintersettings.Collate)
            Else
                myWordDoc.PrintOut(Background:=False, Range:=Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintAllDocument,
                                   Copies:=mydrawPrintersettings.Copies, Collate:=mydrawPrintersettings.Collate)
            End If
            result = True
            WriteToLog("PrintDOC", "Successfully submitted Word print job")

            lineNumber = 14
            ' Marking the document saved and closing with False discards the added name, margins
            ' and page numbers without a save prompt.
            myWordDoc.Saved = True
            myWordDoc.Close(False)
            Call YSUtil_DestroyComObject(myWordDoc)
            myWordDoc = Nothing
        End If
        myDocs = Nothing

        lineNumber = 16
        CloseWord()

        Return result
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintDOC")
        Return result
    End Function

    'Input: filename at the setting.
    Public Function PrintXLS(ByVal strPath As String) As Boolean
        ' Prints a workbook through a new hidden, non-interactive Excel instance. The workbook is
        ' printed with the copies, collation and printer name from FetchPrinterSettings(False),
        ' then closed unsaved. Excel quits only when no workbooks remain open in that instance,
        ' and also quits when an error is trapped.
        Dim mySpreadsheetApplication As Microsoft.Office.Interop.Excel.Application
        Dim mySpreadsheetWorkbooks As Microsoft.Office.Interop.Excel.Workbooks
        Dim mySpreadsheetWorkbook As Microsoft.Office.Interop.Excel.Workbook

        Dim mycPrinterSettings As CPrinterSettings
        Dim mydrawPrintersettings As PrinterSettings
        Dim mycollate As Boolean
        Dim mycopies As Short
        Dim myfromPage As Integer
        Dim mytoPage As Integer
        Dim mystrprintername As String
        Dim strPath1 As Object = Nothing
        Dim updateLinks As Integer = 2


        Dim result As Boolean = False
        On Error GoTo ErrHandler
        result = False
        WriteToLog("PrintXLS", "Preparing to print " & strPath)


        Dim lineNumber As Integer = 2
        'Open the XLS file in Excel
        mySpreadsheetApplication = New Microsoft.Office.Interop.Excel.Application

        'Keep Excel quiet and hidden while printing
        mySpreadsheetApplication.DisplayAlerts = False
        mySpreadsheetApplication.ShowStartupDialog = False
        mySpreadsheetApplication.ShowWindowsInTaskbar = False
        mySpreadsheetApplication.AskToUpdateLinks = False
        mySpreadsheetApplication.Interactive = False
        mySpreadsheetApplication.Visible = False

        lineNumber = 4
        mySpreadsheetWorkbooks = mySpreadsheetApplication.Workbooks

        ' Opened read-only with updateLinks as the UpdateLinks argument, and with AddToMru False
        ' so it stays out of the recent-files list.
        mySpreadsheetWorkbook = mySpreadsheetWorkbooks.Open(strPath, updateLinks, True, , , , , , , , , , False)

        If mySpreadsheetWorkbook IsNot Nothing Then
            lineNumber = 6
            mySpreadsheetWorkbook.DoNotPromptForConvert = True
            mycPrinterSettings = New CPrinterSettings()
            mydrawPrintersettings = mycPrinterSettings.FetchPrinterSettings(False)

            mycollate = mydrawPrintersettings.Collate
            mycopies = mydrawPrintersettings.Copies
            myfromPage = mydrawPrintersettings.FromPage
            mytoPage = mydrawPrintersettings.ToPage
            mystrprintername = mydrawPrintersettings.PrinterName
            lineNumber = 8
            ' From and To are omitted, so the whole workbook prints. The fetched printer name is
            ' passed as ActivePrinter, and IgnorePrintAreas False keeps any print areas defined in
            ' the file.
            mySpreadsheetWorkbook.PrintOutEx(, , mycopies, strPath1, mystrprintername, strPath1, mycollate, strPath1, False)
            lineNumber = 10
            mySpreadsheetWorkbook.Saved = True
            mySpreadsheetWorkbook.Close(False)
            Call YSUtil_DestroyComObject(mySpreadsheetWorkbook)

        End If

        lineNumber = 12
        ' Quitting only when the Workbooks collection is empty leaves Excel running if anything
        ' else is still open in it.
        If mySpreadsheetWorkbooks.Count = 0 Then
            'No workbooks left open, close Excel to release the memory
            mySpreadsheetApplication.Quit()
        End If

        result = True

        mySpreadsheetWorkbook = Nothing
        mySpreadsheetWorkbooks = Nothing
        mySpreadsheetApplication = Nothing

        Return result

        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintXLS")
        If Not mySpreadsheetApplication Is Nothing Then mySpreadsheetApplication.Quit()

        Return result
    End Function

    'Input: filename at the setting.
    Public Function PrintHTML(ByVal strPath As String) As Boolean

        ' Prints an HTML-like file in one of two ways, chosen by the PrintWithOutlook setting.
        ' When it is nonzero, Word (opened here if needed and left open) saves the file as PDF,
        ' and PrintPDF prints that PDF and supplies the result. When it is 0, the helper chosen by
        ' PrintStyle receives an XML request like PrintPDF's but with the PrintStyleHTML setting
        ' (default "Native") and a fixed 300 DPI. That branch returns True after the wait.
        On Error GoTo ErrHandler
        Dim result As Boolean = False

        Dim procHelper As CProcessList
        Dim bIsAlreadyRunning As Boolean

        Dim sMsg As String

        Dim pdfWriter As System.IO.StreamWriter
        Dim pdfXMLPath As String
        Dim printStyle As String
        Dim lineNumber As Integer
        Dim myNewFileName As String

        Dim printStyleString As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
        Dim printProc As String
        If printStyleString = "BuiltIn" Then
            printProc = "PrintHelperGnostice"
        Else
            printProc = "PrintHelperAtalasoft"
        End If

        Dim printWithOutlook As Integer
        printWithOutlook = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintWithOutlook", 0))

        WriteToLog("PrintHTML", "printWithOutlook: " & printWithOutlook)

        If printWithOutlook Then
            If m_myWordApp Is Nothing Then
                Call OpenWord()
            End If
            WriteToLog("PrintHTML", "Typename(wordApp): " & TypeName(m_myWordApp))

            If Not m_myWordApp Is Nothing Then
                lineNumber = 8
                ' SaveDOCAsPDF returns the new PDF path, which becomes PrintPDF's input through
                ' ProcessInfo.PrintFileName.
                myNewFileName = SaveDOCAsPDF(m_myWordApp, strPath)
                WriteToLog("PrintHTML", "myNewFileName: " & myNewFileName)
                lineNumber = 10
                ProcessInfo.PrintFileName = myNewFileName
                result = PrintPDF()
                WriteToLog("PrintHTML", "Printed: " & result)
            End If
        Else
            procHelper = New CProcessList
            bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)

            If bIsAlreadyRunning Then
                sMsg = "Error occurred.  Trying to print a new file before the previous one has fully exited.  Increase the delay between print jobs.  Continuing anyway..."
                Call YSUtil_MsgBox(sMsg, , "PrintOnDemand.PrintHTML")
            End If

            procHelper = Nothing

            pdfXMLPath = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()
            pdfWriter = New System.IO.StreamWriter(pdfXMLPath, False)

            pdfWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            pdfWriter.WriteLine("<PrinterRequest>")
            pdfWriter.WriteLine("<Section>PrintOnDemand</Section>")
            pdfWriter.WriteLine("<FriendlyName>Print On Demand</FriendlyName>")
            printStyle = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyleHTML", "Native")
            pdfWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

            WriteToLog("PrintItem", "New strPath: " & strPath)
            pdfWriter.WriteLine("<PDF_DPI>300</PDF_DPI>")
            pdfWriter.WriteLine("<Password></Password>")

            Dim xmlPath As String = strPath.Replace("&", "&amp;")
            pdfWriter.WriteLine("<FileToPrint>CDATA[" & xmlPath & "]</FileToPrint>")
            pdfWriter.WriteLine("</PrinterRequest>")

            pdfWriter.Flush()
            pdfWriter.Close()
            pdfWriter.Dispose()
            pdfWriter = Nothing

            WriteToLog("PrintItem", "Preparing HTML at " & strPath)
            GlobalShared.WaitForFile(strPath, "PrintOnDemand", "Print On Demand")

            'Call the application to print and wait for it to exit
            Call SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & printProc & ".exe """, """" & pdfXMLPath & """", "", AppWinStyle.Hide)
            procHelper = New CProcessList
            bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
            ' A start value of 300 allows at most 301 polls of 200 ms, about 60 s, half of
            ' PrintPDF's limit.
            Dim x As Integer = 300
            While bIsAlreadyRunning
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                procHelper = New CProcessList
                bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
                If x = 0 Then
                    bIsAlreadyRunning = False
                Else
                    x = x - 1
                End If
            End While

            WriteToLog("PrintItem", "Successfully submitted HTML print job")

            Return True
        End If
        Return result
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ". Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintHTML")
        Return result
    End Function

    ''' <summary>
    ''' Opens the file in the given Word instance read-only and visible, shrinks oversized pictures,
    ''' sets every table to a percentage width, and saves a PDF next to the source. Returns the PDF
    ''' path, or "" if the document did not open or an error was trapped.
    ''' </summary>
    Private Function SaveDOCAsPDF(ByVal wordApp As Microsoft.Office.Interop.Word.Application, ByVal wordDocFileName As String) As String
        On Error GoTo ErrHandler

        Dim result As String = ""
        Dim myDocs As Microsoft.Office.Interop.Word.Documents
        Dim oDoc As Microsoft.Office.Interop.Word.Document
        Dim oFormat As Microsoft.Office.Interop.Word.WdSaveFormat
        Dim newwidth As Single
        Dim tables As Microsoft.Office.Interop.Word.Tables
        Dim table As Microsoft.Office.Interop.Word.Table

        'Open the HTML File in Word
        myDocs = wordApp.Documents

        oDoc = myDocs.Open(wordDocFileName, False, True, False, , , , , , , , True)

        If Not oDoc Is Nothing Then
            ' The output name replaces the first matching extension form with .pdf. The tests are
            ' case-sensitive and run in the order HTML, html, HTM, htm, so "C:\Temp\page.html"
            ' becomes "C:\Temp\page.pdf".
            If wordDocFileName.Contains("HTML") Then
                wordDocFileName = wordDocFileName.Replace(".HTML", ".pdf")
            ElseIf wordDocFileName.Contains("html") Then
                wordDocFileName = wordDocFileName.Replace(".html", ".pdf")
            ElseIf wordDocFileName.Contains("HTM") Then
                wordDocFileName = wordDocFileName.Replace(".HTM", ".pdf")
            ElseIf wordDocFileName.Contains("htm") Then
                wordDocFileName = wordDocFileName.Replace(".htm", ".pdf")
            End If


            Dim nLen As Integer
            Dim m As Integer
            Dim shape As Microsoft.Office.Interop.Word.InlineShape

            nLen = oDoc.InlineShapes.Count
            For m = 1 To nLen
                On Error Resume Next
                shape = oDoc.InlineShapes(m)

                ' Pictures wider than the page are scaled to the printable width. A 612-point page
                ' with 72-point margins leaves 468 points, so a 936-point picture gets ScaleWidth
                ' 468 / 936 × 100 = 50. Errors on a single shape are cleared and the loop
                ' continues.
                If shape.Width > oDoc.PageSetup.PageWidth Then
                    newwidth = ((oDoc.PageSetup.PageWidth - oDoc.PageSetup.RightMargin - oDoc.PageSetup.LeftMargin) / shape.Width) * 100
                    shape.ScaleWidth = newwidth

                    WriteToLog("SaveDOCAsPDF", "ScaleWidth: " & newwidth)
                End If

                shape = Nothing
                Err.Clear()
                On Error GoTo ErrHandler
            Next m

            tables = oDoc.Tables
            Dim iTable As Integer
            If tables.Count > 0 Then
                For iTable = 1 To tables.Count
                    On Error Resume Next

                    table = tables.Item(iTable)
                    table.Select()
                    table.PreferredWidthType = Microsoft.Office.Interop.Word.WdPreferredWidthType.wdPreferredWidthPercent
                    ' Every table gets the PreferredWidth setting, default 100, as a percentage
                    ' width. Errors on a single table are skipped.
                    table.PreferredWidth = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PreferredWidth", 100)

                    table = Nothing
                    Err.Clear()
                    On Error GoTo ErrHandler
                Next iTable
            End If
            tables = Nothing

            oFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatPDF

            ' SaveAs with wdFormatPDF writes the PDF. The source document is then closed without
            ' saving, and its COM object is released.
            oDoc.SaveAs(wordDocFileName, oFormat, , , False)
            oDoc.Saved = True
            oDoc.Close(False)
            Call YSUtil_DestroyComObject(oDoc)
            oDoc = Nothing
            result = wordDocFileName
        End If
        Return result
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.SaveDOCAsPDF")
        Return result

    End Function

    'Input: filename at the setting.
    Public Function PrintImage(ByRef strPath As String) As Boolean
        ' Sends an image to the helper executable chosen by PrintStyle, using the same XML request
        ' as PrintPDF but with a fixed 300 DPI. It waits up to about 60 s for the helper to exit
        ' and then returns True. Unlike PrintPDF, it does not read PrintError or retry. strPath is
        ' ByRef but only read.
        On Error GoTo ErrHandler
        Dim result As Boolean = False

        Dim procHelper As CProcessList
        Dim bIsAlreadyRunning As Boolean

        Dim sMsg As String

        Dim pdfWriter As System.IO.StreamWriter
        Dim pdfXMLPath As String
        Dim printStyle As String
        Dim lineNumber As Integer

        Dim printStyleString As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
        Dim printProc As String
        If printStyleString = "BuiltIn" Then
            'Gnostice PDF Reader
            printProc = "PrintHelperGnostice"
        Else
            'Atalasoft PDF Reader
            printProc = "PrintHelperAtalasoft"
        End If

        procHelper = New CProcessList
        bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)

        If bIsAlreadyRunning Then
            sMsg = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."

            Call YSUtil_MsgBox(sMsg, , "PrintOnDemand.PrintItem")
        End If

        procHelper = Nothing

        pdfXMLPath = YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()
        pdfWriter = New System.IO.StreamWriter(pdfXMLPath, False)

        pdfWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        pdfWriter.WriteLine("<PrinterRequest>")
        pdfWriter.WriteLine("<Section>PrintOnDemand</Section>")
        pdfWriter.WriteLine("<FriendlyName>Print On Demand</FriendlyName>")

        printStyle = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintStyle", "BuiltIn")
        pdfWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

        pdfWriter.WriteLine("<PDF_DPI>300</PDF_DPI>")
        pdfWriter.WriteLine("<Password></Password>")

        Dim xmlPath As String = strPath.Replace("&", "&amp;")
        WriteToLog("PrintItem", "New strPath: " & xmlPath)

        pdfWriter.WriteLine("<FileToPrint>CDATA[" & xmlPath & "]</FileToPrint>")
        pdfWriter.WriteLine("</PrinterRequest>")

        pdfWriter.Flush()
        pdfWriter.Close()
        pdfWriter.Dispose()
        pdfWriter = Nothing

        WriteToLog("PrintItem", "Preparing image at " & strPath)
        GlobalShared.WaitForFile(strPath, "PrintOnDemand", "Print On Demand")

        'Call the application to print and wait for it to exit
        Call SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\" & printProc & ".exe """, """" & pdfXMLPath & """", "", AppWinStyle.Hide)
        procHelper = New CProcessList
        bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)

        Dim x As Integer = 300
        While bIsAlreadyRunning
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            procHelper = New CProcessList
            bIsAlreadyRunning = procHelper.IsProcessRunning(printProc)
            If x = 0 Then
                bIsAlreadyRunning = False
            Else
                x = x - 1
            End If
        End While

        WriteToLog("PrintItem", "Successfully submitted image print job")

        Return True
        Exit Function

ErrHandler:
        Call YSUtil_MsgBox("Error occurred printing image at line " & lineNumber & "; Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintImage")
        Return result
    End Function

    ''' <summary>
    ''' Prints the contents of a zip archive in two passes. The first pass extracts each eligible
    ''' entry to its own temp file. The second routes every extracted file by lowercase extension to
    ''' the same engines used for attachments, recursing for nested zips and mails. Printing stops
    ''' at the first entry whose engine reports False. The return value is that of the last engine
    ''' called, or False if nothing was extracted.
    ''' </summary>
    Public Function PrintZip(ByVal strPath As String, ByVal printEverything As Boolean) As Boolean
        Dim rtn As Boolean
        On Error GoTo ErrHandler
        Dim result As Boolean = False

        Dim zipFile As String

        Dim zipMyC1ZipFile As C1ZipFile
        Dim zipMyC1ZipEntry As C1ZipEntry
        Dim zipMyC1ZipEntryCollection As C1ZipEntryCollection
        Dim zipIndex As Integer
        Dim fileAttachment As String
        Dim myDestFileName As String
        Dim myDestFileExtension As String
        Dim myFileNames As ArrayList
        Dim objRDOMail As Redemption.RDOMail
        Dim objOLMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim lineNumber As Integer = 2

        myFileNames = New ArrayList()

        zipFile = strPath

        lineNumber = 4
        ' Files that are not zip archives extract nothing, so the print loop is empty and the
        ' method returns False.
        If C1.C1Zip.C1ZipFile.IsZipFile(zipFile) Then
            zipMyC1ZipFile = New C1ZipFile(zipFile)
            zipMyC1ZipEntryCollection = zipMyC1ZipFile.Entries
            lineNumber = 6
            WriteToLog("PrintZip", "Count of Attachments: " & zipMyC1ZipEntryCollection.Count)


            For zipIndex = 0 To zipMyC1ZipEntryCollection.Count - 1
                lineNumber = 8
                zipMyC1ZipEntry = zipMyC1ZipEntryCollection.Item(zipIndex)
                WriteToLog("PrintZip", "zipIndex " & zipIndex)

                If Not (zipMyC1ZipEntry Is Nothing) Then
                    lineNumber = 10
                    ' An entry counts as a file when its attributes include Normal or Archive or
                    ' are zero. Anything else is skipped, for example an entry carrying only the
                    ' Directory attribute.
                    If (zipMyC1ZipEntry.Attributes And System.IO.FileAttributes.Normal) > 0 Or
                       (zipMyC1ZipEntry.Attributes And System.IO.FileAttributes.Archive) > 0 Or
                       (zipMyC1ZipEntry.Attributes = 0) Then
                        'Refer to http://www.componentone.com/SuperProducts/StudioWinforms/Help/Html/P_C1_C1Zip_C1ZipEntry_Attributes.htm

                        'Encrypted entries are skipped
                        If Not (zipMyC1ZipEntry.IsEncrypted) Then
                            lineNumber = 12
                            ' Each entry gets a fresh temp name whose .tmp suffix is swapped for
                            ' the entry's own extension: X.tmp and entry "docs/report.docx" give
                            ' X.docx. The original entry name is not kept, so equal names in
                            ' different archive folders do not collide.
                            fileAttachment = YSUtil_GetTempFileName("PrintOnDemand")
                            myDestFileName = zipMyC1ZipEntry.FileName
                            lineNumber = 14
                            myDestFileExtension = System.IO.Path.GetExtension(myDestFileName)
                            lineNumber = 16
                            myDestFileName = fileAttachment.Replace(".tmp", myDestFileExtension)
                            lineNumber = 18
                            zipMyC1ZipEntry.Extract(myDestFileName)
                            lineNumber = 20
                            myFileNames.Add(myDestFileName)
                        End If
                    End If
                End If
                zipMyC1ZipEntry = Nothing
            Next zipIndex
            zipMyC1ZipEntryCollection = Nothing
            zipMyC1ZipFile.Close()
            zipMyC1ZipFile = Nothing
        End If

        lineNumber = 22
        ' Archive contents bypass the attachment filter and the exceptions list; every extracted
        ' file is sent to print.
        For zipIndex = 0 To myFileNames.Count - 1
            lineNumber = 21
            WriteToLog("PrintZip", "zipIndex :" & zipIndex)

            myDestFileName = myFileNames.Item(zipIndex)

            lineNumber = 24
            fileAttachment = "Zipped Attachment: " & myDestFileName
            WriteToLog("PrintZip", "Working On Filename: " & fileAttachment)

            myDestFileExtension = System.IO.Path.GetExtension(myDestFileName)
            'do we need to print this type of file?

            myDestFileExtension = myDestFileExtension.ToLower
            WriteToLog("PrintZip", "myDestFileExtension: " & myDestFileExtension)

            lineNumber = 26
            ' This image list (jpg, jpeg, gif, tif, tiff, png, bmp) is narrower than IsImage's.
            ' txt, htm and html go straight to Word here whatever PrintWithOutlook says.
            If myDestFileExtension = ".pdf" Then
                ProcessInfo.PrintFileName = myDestFileName
                rtn = PrintPDF()
                lineNumber = 28
            ElseIf myDestFileExtension = ".doc" Or myDestFileExtension = ".rtf" Or myDestFileExtension = ".dot" Or
                    myDestFileExtension = ".dotm" Or myDestFileExtension = ".docm" Or myDestFileExtension = ".dotx" Or
                    myDestFileExtension = ".dat" Or myDestFileExtension = ".docx" Then
                If UCase(myDestFileExtension) = ".DAT" Then
                    If GetFileTextUnicode(myDestFileName) = False Then
                        rtn = PrintDOC(myDestFileName, False, "")
                    Else
                        Call YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "PrintOnDemand.PrintItem")
                    End If
                Else
                    rtn = PrintDOC(myDestFileName, False, "")
                End If
                lineNumber = 30

            ElseIf myDestFileExtension = ".xls" Or myDestFileExtension = ".csv" Or myDestFileExtension = ".xlsm" Or myDestFileExtension = ".xlsx" Or myDestFileExtension = ".xltx" Or myDestFileExtension = ".xltm" Then
                rtn = PrintXLS(myDestFileName)
                lineNumber = 32
            ElseIf myDestFileExtension = ".jpg" Or myDestFileExtension = ".jpeg" Or myDestFileExtension = ".gif" Or
                    myDestFileExtension = ".tif" Or myDestFileExtension = ".tiff" Or myDestFileExtension = ".png" _
                   Or myDestFileExtension = ".bmp" Then
                rtn = PrintImage(myDestFileName)
                lineNumber = 34
            ElseIf myDestFileExtension = ".txt" Or myDestFileExtension = ".htm" Or myDestFileExtension = ".html" Then
                rtn = PrintDOC(myDestFileName, False, "")
                lineNumber = 36
            ElseIf myDestFileExtension = ".msg" Or myDestFileExtension = ".eml" Or myDestFileExtension = ".tnef" Then
                objOLMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                objRDOMail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(objOLMail)
                If myDestFileExtension = ".msg" Then
                    objRDOMail.Import(myDestFileName, 3)
                ElseIf myDestFileExtension = ".eml" Then
                    objRDOMail.Import(myDestFileName, 1024)
                ElseIf myDestFileExtension = ".tnef" Then
                    objRDOMail.Import(myDestFileName, 1025)
                End If
                ProcessInfo.AttachmentEmail = objRDOMail
                rtn = PrintItemAttachment(objRDOMail, ProcessInfo.PrintEverything)
                If rtn Then
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & myDestFileName & " print job")
                End If
                objOLMail = Nothing
                objRDOMail = Nothing
                lineNumber = 38
            ElseIf myDestFileExtension = ".zip" Then
                ' Nested archives recurse with the same printEverything flag and append nothing to
                ' this call's file list.
                rtn = PrintZip(myDestFileName, printEverything)
            Else
                lineNumber = 40
                If ProcessStartPrint(myDestFileName, True) Then
                    rtn = True
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & System.IO.Path.GetExtension(myDestFileName) & " print job")
                End If
            End If
            ' The first failure ends the loop, so later entries stay unprinted and their temp
            ' files stay in place.
            If rtn = False Then
                Exit For
            End If
            ' Pause throttles between entries and deletes the printed file once no other process
            ' holds it.
            Pause(myDestFileName)
        Next zipIndex

        PrintZip = rtn
        Exit Function
ErrHandler:
        Call YSUtil_MsgBox("Error occurred at line: " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintZip")
        ' Closes the archive if the error arrived while it was open, then returns False.
        If Not zipMyC1ZipFile Is Nothing Then zipMyC1ZipFile.Close()
        Return result

    End Function

    ''' <summary>
    ''' Prints a mail imported from an attachment or an archive, following PrintItem's steps with
    ''' the given mail and printEverything flag. The differences: the body carries the mailbox
    ''' owner's name on top, there is no zero-attachment notice, and the default printer is neither
    ''' stored nor restored. ProcessInfo.success is not written. A mail found among this mail's
    ''' attachments is printed by calling this method again, so nesting depth follows the data.
    ''' </summary>
    Public Function PrintItemAttachment(ByVal myRDOEmail As Redemption.RDOMail, ByVal printEverything As Boolean) As Boolean
        Dim result As Boolean
        Dim attachmentCount As Integer
        Dim theNewAttachment As RDOAttachment
        Dim rtn As Boolean
        Dim printAttachment As Boolean
        Dim printEmail As Boolean

        Dim attachmentFileName As String

        Dim formattedFileName As String
        Dim intLastDot As Integer
        Dim strExtension As String
        Dim myEmailFormat As String
        Dim foundAttachmentToPrint As Boolean
        Dim lineNumber As Integer

        Dim mhtPath As String = String.Empty

        On Error GoTo ErrHandler

        lineNumber = 1

        myEmailFormat = ""
        rtn = False
        result = False
        If myRDOEmail Is Nothing Then
            WriteToLog("PrintItem", "Print Candidate: Nothing")
        End If

        lineNumber = 4
        'Does the email itself need to be printed?
        If printEverything Then
            printEmail = True
        Else
            printEmail = ProcessInfo.TheOptions.WhatToPrintEmailWanted
        End If

        lineNumber = 6
        If printEmail Then
            Dim printWithOutlook As Integer
            lineNumber = 8
            printWithOutlook = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintWithOutlook", 0))
            If printWithOutlook Then
                'Print email and forget
                myRDOEmail.PrintOut()
                rtn = True
            Else
                Dim oSaveAs As rdoSaveAsType
                Dim bPrintDOC As Boolean
                Dim mailboxOwnerName As String

                lineNumber = 120
                mhtPath = YSUtil_GetTempFileName("PrintOnDemand")
                lineNumber = 121
                MyDeleteFile(mhtPath)
                lineNumber = 122
                mhtPath = mhtPath.Replace(".tmp", ".mhtml")
                oSaveAs = rdoSaveAsType.olMHTMLWithAddresses
                WriteToLog("PrintItem", "Preparing recipient names and email addresses")
                On Error Resume Next
                lineNumber = 124
                Err.Clear()
                myRDOEmail.SaveAs(mhtPath, oSaveAs)
                If Err.Number Then
                    Err.Clear()
                    mhtPath = mhtPath.Replace(".mhtml", ".html")
                    myRDOEmail.SaveAs(mhtPath, rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If
                On Error GoTo ErrHandler
                lineNumber = 125
                ' Only this path fetches an owner name, so only nested mails get the banner from
                ' PrependAccountName.
                mailboxOwnerName = FetchMailboxOwnerName(myRDOEmail)
                lineNumber = 126
                bPrintDOC = True
                rtn = PrintDOC(mhtPath, bPrintDOC, mailboxOwnerName)
                myEmailFormat = myRDOEmail.BodyFormat.ToString
            End If
            If rtn Then
                lineNumber = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myEmailFormat & " format)")
                Pause(mhtPath)
            Else
                result = False
                Return result
            End If
        End If

        'Let's see what real attachments we have to deal with
        lineNumber = 20
        Dim rAttachments As New CRealAttachments
        rAttachments.Section = "PrintOnDemand"
        rAttachments.olApp = ProcessInfo.olApp
        lineNumber = 21
        Dim numberOfRealAttachments As Integer = rAttachments.Count(myRDOEmail)
        lineNumber = 22
        WriteToLog("PrintItem", "Number Of Real Attachments: " & numberOfRealAttachments)

        If numberOfRealAttachments > 0 Then
            Dim tempPath As String

            lineNumber = 24
            tempPath = YSUtil_GetUserTempFolder(False)

            lineNumber = 26
            ' Same per-attachment routing as in PrintItem. The printEverything argument replaces
            ' ProcessInfo.PrintEverything throughout, while the filter still reads
            ' ProcessInfo.TheOptions.
            For attachmentCount = 0 To numberOfRealAttachments - 1
                lineNumber = 28
                theNewAttachment = rAttachments.Item(attachmentCount)
                lineNumber = 30
                If theNewAttachment.Type = rdoAttachmentType.olOLE Then
                    'entirely skip OLE!!!!!!!

                Else
                    lineNumber = 32
                    If theNewAttachment.FileName <> "" Then
                        attachmentFileName = theNewAttachment.FileName
                    Else
                        attachmentFileName = theNewAttachment.DisplayName
                    End If
                    attachmentFileName = AttachmentLeafName(attachmentFileName)
                    formattedFileName = tempPath & attachmentFileName
                    lineNumber = 34
                    intLastDot = InStrRev(formattedFileName, ".")
                    strExtension = UCase(Mid$(formattedFileName, intLastDot + 1))

                    If printEverything Then
                        printAttachment = True
                    Else
                        printAttachment = CheckPrintAttachmentsWanted(attachmentFileName)
                    End If

                    lineNumber = 35

                    Dim allExceptions As String = GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "ExceptionsList", "")
                    Dim hasExceptions As Boolean
                    If allExceptions <> "" Then
                        hasExceptions = CheckForExceptions(attachmentFileName, allExceptions)
                        If hasExceptions = True Then
                            printAttachment = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & allExceptions)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & printAttachment)

                    If printAttachment Then
                        'print the attachment.  We need to store it as a file first, with a name that is not taken yet.
                        formattedFileName = tempPath & attachmentFileName
                        attachmentFileName = formattedFileName
                        Dim fileAdd As Integer
                        Dim namePart As String
                        Dim extensionPart As String
                        While Dir(attachmentFileName) <> ""
                            intLastDot = InStrRev(formattedFileName, ".")

                            If intLastDot = 0 Then
                                attachmentFileName = formattedFileName & "-" & fileAdd
                            Else
                                namePart = Mid(formattedFileName, 1, intLastDot - 1)
                                extensionPart = Mid(formattedFileName, intLastDot, Len(formattedFileName) - intLastDot + 1)
                                attachmentFileName = namePart & "-" & fileAdd & extensionPart
                            End If
                            fileAdd = fileAdd + 1
                        End While
                        formattedFileName = attachmentFileName

                        theNewAttachment.SaveAsFile(formattedFileName)

                        lineNumber = 36
                        foundAttachmentToPrint = True
                        WriteToLog("CheckEmailFilters", "Printing attachment " & attachmentCount & ": " & formattedFileName)

                        If IsImage(strExtension) Then
                            lineNumber = 38
                            rtn = PrintImage(formattedFileName)
                            If rtn Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExtension & " print job")
                            End If
                        ElseIf UCase(strExtension) = "HTML" Or UCase(strExtension) = "HTM" Or
                            UCase(strExtension) = "MHT" Or UCase(strExtension) = "MHTML" Or UCase(strExtension) = "XML" Or UCase(strExtension) = "TXT" Then
                            lineNumber = 40
                            Dim printWithOutlook As Integer = 0
                            printWithOutlook = CInt(GetSetting(YSUtil_GetAppTitle(), "PrintOnDemand", "PrintWithOutlook", 0))
                            If printWithOutlook = 0 Then
                                rtn = PrintDOC(formattedFileName, False, "")
                            Else
                                rtn = PrintHTML(formattedFileName)
                            End If

                        ElseIf UCase(strExtension) = "DOC" Or UCase(strExtension) = "DOCM" Or UCase(strExtension) = "DOCX" Or
                            UCase(strExtension) = "DOTX" Or UCase(strExtension) = "RTF" Or UCase(strExtension) = "DAT" Or UCase(strExtension) = "DOTM" Then

                            If UCase(strExtension) = "DAT" Then
                                If GetFileTextUnicode(formattedFileName) = False Then
                                    rtn = PrintDOC(formattedFileName, False, "")
                                Else
                                    Call YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "PrintOnDemand.PrintItem")
                                End If
                            Else
                                rtn = PrintDOC(formattedFileName, False, "")
                            End If

                        ElseIf UCase(strExtension) = "XLS" Or UCase(strExtension) = "CSV" Or UCase(strExtension) = "XLSM" Or UCase(strExtension) = "XLSX" Or UCase(strExtension) = "XLTX" Or UCase(strExtension) = "XLTM" Then
                            rtn = PrintXLS(formattedFileName)
                        ElseIf UCase(strExtension) = "PDF" Then
                            ProcessInfo.PrintFileName = formattedFileName
                            rtn = PrintPDF()
                        ElseIf UCase(strExtension) = "PUB" Then
                            rtn = PrintPub(formattedFileName)
                        ElseIf UCase(strExtension) = "ZIP" Then
                            rtn = PrintZip(formattedFileName, printEverything)
                        ElseIf UCase(strExtension) = "MSG" Or UCase(strExtension) = "EML" Or UCase(strExtension) = "TNEF" Then
                            'If the attachment is an email, print it and its own attachments
                            lineNumber = 46
                            Dim objOLMail As Microsoft.Office.Interop.Outlook.MailItem
                            Dim objRDOMail As Redemption.RDOMail

                            objOLMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            objRDOMail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(objOLMail)
                            lineNumber = 47
                            If UCase(strExtension) = "MSG" Then
                                objRDOMail.Import(formattedFileName, 3)
                            ElseIf UCase(strExtension) = "EML" Then
                                objRDOMail.Import(formattedFileName, 1024)
                            ElseIf UCase(strExtension) = "TNEF" Then
                                objRDOMail.Import(formattedFileName, 1025)
                            End If
                            lineNumber = 48

                            ' Recursion for mails attached to this mail. Unlike PrintItem, this
                            ' branch leaves ProcessInfo.AttachmentEmail unchanged.
                            rtn = PrintItemAttachment(objRDOMail, printEverything)
                            If rtn Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & strExtension & " print job")
                            End If
                            foundAttachmentToPrint = False
                            objOLMail = Nothing
                            objRDOMail = Nothing
                        Else
                            lineNumber = 50
                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & formattedFileName)
                            GlobalShared.WaitForFile(formattedFileName, "PrintOnDemand", "Print On Demand")
                            If ProcessStartPrint(formattedFileName, True) Then
                                rtn = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & System.IO.Path.GetExtension(formattedFileName) & " print job")
                            End If
                        End If
                        If rtn = False Then
                            lineNumber = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & formattedFileName)
                            Call YSUtil_DestroyComObject(theNewAttachment)
                            theNewAttachment = Nothing
                            Continue For
                        Else
                            lineNumber = 52
                            If foundAttachmentToPrint = True Then
                            End If
                        End If
                    End If
                End If

                Call YSUtil_DestroyComObject(theNewAttachment)
                theNewAttachment = Nothing
            Next
        End If
        result = rtn
        Return result
        Exit Function

ErrHandler:
        Dim errName As String = ""
        errName = Err.Description
        Dim errTempPath As String = YSUtil_GetUserTempFolder(False)
        Call YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & errName, MsgBoxResult.Ok, "PrintOnDemand.PrintItemAttachment")
        Return result

    End Function

    ''' <summary>
    ''' Returns the text after the last slash or backslash. With neither, LastIndexOfAny gives -1,
    ''' so the whole name is kept: "a/b\c.txt" gives "c.txt", and "c.txt" stays "c.txt". Nothing
    ''' becomes "".
    ''' </summary>
    Private Shared Function AttachmentLeafName(ByVal name As String) As String
        If name Is Nothing Then
            Return ""
        End If
        Return name.Substring(name.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    ''' <summary>
    ''' Creates a CLog for each message and tags it with this class and the calling method's name.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage("PrintOnDemand.CPrintItem", functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Deletes the file if present and logs when it still exists afterwards, for example while
    ''' another process holds it open. Errors are swallowed. No value is ever assigned, so the
    ''' function returns False.
    ''' </summary>
    Public Function MyDeleteFile(ByVal myFileName As String) As Boolean
        On Error Resume Next
        If My.Computer.FileSystem.FileExists(myFileName) Then
            My.Computer.FileSystem.DeleteFile(myFileName)
            Err.Clear()
            If My.Computer.FileSystem.FileExists(myFileName) Then
                WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns False when the sampled start of the file looks like plain ASCII and True otherwise.
    ''' A missing or empty file also returns True, which keeps such DAT files away from Word.
    ''' </summary>
    Public Function GetFileTextUnicode(ByVal Filename As String) As Boolean
        Dim block As String
        Dim FileNum As Integer
        Dim FileLength As Long

        block = New String(Chr(32), 8192)
        Dim asciiCount As Object
        'If filename doesn't exist then jump to the end
        If Len(Dir(Filename)) = 0 Then
            Return True
            Exit Function
        End If

        FileNum = FreeFile()

        'Open the file for reading

        FileOpen(FileNum, Filename, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, -1)

        FileLength = LOF(FileNum)

        'Make sure the file isn't empty

        If FileLength = 0 Then
            FileClose(FileNum)
            Return True
            Exit Function
        End If

        'Read in the textfile

        FileGet(FileNum, block, -1)

        FileClose(FileNum)
        ' After trimming, ASCII counts one byte per character while UTF-8 needs two or more for
        ' any character at U+0080 or above. Pure ASCII text therefore gives equal counts: "Hello"
        ' gives 5 and 5, so the result is False. Any accented or other non-ASCII character makes
        ' the counts differ, and the result is True.
        asciiCount = System.Text.Encoding.ASCII.GetByteCount(block.Trim())
        Dim myutf8 As Object = System.Text.Encoding.UTF8.GetByteCount(block.Trim())
        If (asciiCount <> myutf8) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Win32 entry points declared with Ansi strings, so text passes through the system code page.
    ''' GetDefaultPrinter fills the StringBuilder and updates bufferSize by reference.
    ''' SetDefaultPrinter changes the user's default printer. ShellExecute launches the helper
    ''' executables.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        Friend Declare Ansi Function GetTickCount Lib "kernel32" () As Integer

        Friend Declare Ansi Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String,
                                        ByVal cchBuffer As Integer) As Integer

        Friend Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String,
                                         ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

        Friend Declare Ansi Function GetDefaultPrinter Lib "winspool.drv" Alias "GetDefaultPrinterA" (ByVal szPrinter As System.Text.StringBuilder, ByRef bufferSize As Integer) As Boolean

        Friend Declare Ansi Function SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal szPrinter As String) As Boolean

    End Class

End Class
End Namespace
