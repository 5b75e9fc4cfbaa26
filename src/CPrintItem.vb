Imports ElnetoShared

''' <summary>
''' Prints Outlook items and their attachments, choosing a print path by file type: Outlook's own
''' PrintOut, a saved MHTML/HTML copy sent to PrintDOC, Office automation (Word, Excel, Publisher),
''' an external PrintHelperEx.exe driven by an XML request file, or the shell "print" verb. Options
''' come from GetSetting under the application title and m_section. Callers set OutlookApplication,
''' may call StoreDefaultPrinter before and RestoreDefaultPrinter after a run, call PrintItem for
''' each item, and call Dispose at the end to release Word and the PDF printer object.
''' </summary>
Public Class CPrintItem
    ''' <summary>
    ''' Registry section passed to every GetSetting call here and to the temp-file and wait-for-file
    ''' helpers. All option names (PauseForSeconds, TempPath, PrintWithOutlook, the filter keys and
    ''' ExceptionsList) are read from this one section.
    ''' </summary>
    Private Const m_section As String = "PrintOnDemand"
    ''' <summary>
    ''' Display name handed to Files.WaitForFile together with m_section.
    ''' </summary>
    Private Const m_friendlyName As String = "Print On Demand"

    ' SE_ERR* constants taken from FUNCTIONS.TXT - look it up there for a full list
    Const HKEY_CURRENT_USER = &H80000001
    Const MAPI_TO = 1
    Private Const SE_ERR_FNF = 2                 ' File Not Found
    Private Const SE_ERR_PNF = 3                 ' Path Not Found
    Private Const SE_ERR_ACCESSDENIED = 5        ' Access Denied
    Private Const SE_ERR_OOM = 8                 ' Out of memory
    Private Const SE_ERR_DLLNOTFOUND = 32        ' DLL Not Found
    Private Const SE_ERR_SHARE = 26
    Private Const SE_ERR_ASSOCINCOMPLETE = 27
    Private Const SE_ERR_DDETIMEOUT = 28
    Private Const SE_ERR_DDEFAIL = 29
    Private Const SE_ERR_DDEBUSY = 30
    Private Const SE_ERR_NOASSOC = 31
    Private Const ERROR_BAD_FORMAT = 11          ' Invalid EXE file or error in EXE image

    ''' <summary>
    ''' Outlook instance used to create blank mail items when embedded MSG/EML/TNEF files are
    ''' imported. If it was never set, PrintAttachments falls back to the item's own Application.
    ''' </summary>
    Private m_olApp As Microsoft.Office.Interop.Outlook.Application

    ''' <summary>
    ''' Cached result of GetTempPath; empty means it has not yet been read from settings.
    ''' </summary>
    Private m_tempPath As String
    ''' <summary>
    ''' Queue of URLs for the WebBrowser. DocumentCompleted prints and removes item 1 and then
    ''' navigates to the next, so the first entry is the page currently being loaded.
    ''' </summary>
    Private m_colIEPrint As Collection
    ''' <summary>
    ''' Late-bound object; only FinishPrinting is called on it, during teardown.
    ''' </summary>
    Private m_printPDF As Object
    ''' <summary>
    ''' Printer name captured by StoreDefaultPrinter; while it is empty, RestoreDefaultPrinter
    ''' leaves the default printer alone.
    ''' </summary>
    Private m_originalDefaultPrinter As String
    ''' <summary>
    ''' Word instance shared by OpenWord, CloseWord, PrintHTML and teardown; Nothing when no Word
    ''' session is open.
    ''' </summary>
    Private m_myWordApp As Microsoft.Office.Interop.Word.Application
    Private m_langStrings As Collection
    Private m_mailboxOwnerName As String

    ''' <summary>
    ''' Declared WithEvents so that m_ie_DocumentCompleted receives the browser's DocumentCompleted
    ''' events.
    ''' </summary>
    Private WithEvents m_ie As System.Windows.Forms.WebBrowser

#Region " Classto Handle Ver 1.20 Import the Printspooleraction stuff "
    ''' <summary>
    ''' Background thread started by ProcessFilePrint to run DoPrint.
    ''' </summary>
    Dim PrintProThread As System.Threading.Thread
    Dim PrintPro1 As New PrintBackgroundFalse
    ''' <summary>
    ''' Cleared by DoPrint once PrintFile returns.
    ''' </summary>
    Dim PrintBusy As Boolean

    ''' <summary>
    ''' Work item that DoPrint copies field by field into PrintPro1.ProcessInfo; it must be filled
    ''' before ProcessFilePrint starts the thread.
    ''' </summary>
    Dim _WorkStruct As PrintBackgroundFalse.PassProcessStruct
#End Region

    Private Const PROCESS_ALL_ACCESS = 2035711

    ''' <summary>
    ''' Teardown called by Dispose. On Error Resume Next lets each release step run even when an
    ''' earlier one fails. Word is quit and its COM object released only when it has no open
    ''' documents; otherwise only the reference is dropped and the Word process keeps running. The
    ''' PDF printer object gets FinishPrinting before its reference is cleared.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

        If m_myWordApp Is Nothing = False Then

            ' now it is time to terminate this instance
            If m_myWordApp.Documents.Count = 0 Then
                m_myWordApp.Quit(False)
                CYSUtil.YSUtil_DestroyComObject(m_myWordApp)
                WriteToLog("Terminate", "Released Word App")
            End If

            m_myWordApp = Nothing
        End If

        m_ie = Nothing
        m_colIEPrint = Nothing
        m_olApp = Nothing

        If Not m_printPDF Is Nothing Then
            m_printPDF.FinishPrinting()
            m_printPDF = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Releases Word, the browser queue, the Outlook reference and the PDF printer object; call it
    ''' once after the last print job.
    ''' </summary>
    Public Sub Dispose()
        Class_Terminate_Renamed()
    End Sub

    ''' <summary>
    ''' Must be set before any embedded message is imported, because PrintAttachments and PrintZip
    ''' create blank mail items through it.
    ''' </summary>
    Public WriteOnly Property OutlookApplication() As Microsoft.Office.Interop.Outlook.Application
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.Application)
            m_olApp = Value
        End Set
    End Property

    Public WriteOnly Property LangStrings() As Collection
        Set(ByVal Value As Collection)
            m_langStrings = Value
        End Set
    End Property

    Public WriteOnly Property MailboxOwnerName() As String
        Set(ByVal Value As String)
            m_mailboxOwnerName = Value
        End Set
    End Property

    ''' <summary>
    ''' Remembers the current default printer so that RestoreDefaultPrinter can put it back after
    ''' print jobs change it; call it before printing.
    ''' </summary>
    Public Sub StoreDefaultPrinter()
        m_originalDefaultPrinter = GetTheDefaultPrinter()
        WriteToLog("GetDefaultPrinter", "Getting default printer: " & m_originalDefaultPrinter)
    End Sub

    ''' <summary>
    ''' Asks winspool for the default printer, writing it into a 256-character buffer. The size is
    ''' passed by reference and must be the buffer's capacity, not its length, which is zero for a
    ''' new StringBuilder. On an error a message box is shown and the function returns whatever
    ''' sPrinter held at that point.
    ''' </summary>
    Private Function GetTheDefaultPrinter() As String
        On Error GoTo PROC_ERR

        Dim sPrinter As String
        Dim nSize As Integer
        Dim sBuffer As System.Text.StringBuilder

        sBuffer = New System.Text.StringBuilder(256)
        nSize = sBuffer.Capacity 'we need the capacity, not the length

        Call SafeNativeMethods.GetDefaultPrinter(sBuffer, nSize)

        'here's where we get the real string
        sPrinter = sBuffer.ToString

PROC_EXIT:
        GetTheDefaultPrinter = sPrinter
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "PrintOnDemand.GetTheDefaultPrinter")
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Resets the default printer to the one captured by StoreDefaultPrinter. It acts only when
    ''' both the stored name and the current name are non-empty and differ. For example, stored
    ''' "Office A" and current "PDF Writer" leads to SetDefaultPrinter("Office A"), while equal
    ''' names or no stored name do nothing. Returns True unless an error was raised.
    ''' </summary>
    Public Function RestoreDefaultPrinter() As Boolean
        On Error GoTo PROC_ERR

        RestoreDefaultPrinter = False

        Dim p As String

        p = GetTheDefaultPrinter()

        If Me.m_originalDefaultPrinter <> "" Then
            If p <> "" Then
                If p <> Me.m_originalDefaultPrinter Then
                    WriteToLog("SetDefaultPrinter", "Setting default printer back from " & p)
                    SafeNativeMethods.SetDefaultPrinter(Me.m_originalDefaultPrinter)
                End If
            End If
        End If

        RestoreDefaultPrinter = True

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "PrintOnDemand.PrintItem.RestoreDefaultPrinter")
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Waits after a print submission. If the file exists, it polls every 200 ms until IsDone finds
    ''' the file unlocked and then deletes it. The limit is PauseForSeconds × 15 polls: a setting of
    ''' 2 gives 30 polls, about 6 s, and 0 is treated as 1 (about 3 s). On timeout the file is
    ''' logged and left in place. With no file (callers pass "" for a plain delay) it sleeps
    ''' PauseForSeconds × 5 polls: 2 gives 10 × 200 ms = 2 s, and 0 adds no wait.
    ''' </summary>
    Private Sub Pause(ByVal FilePath As String)
        Dim iSeconds As Integer
        Dim iLoops As Integer = 0

        ' A short first sleep plus DoEvents gives the print job a moment before the file is
        ' checked and keeps the UI responsive.
        System.Threading.Thread.Sleep(200)
        iSeconds = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PauseForSeconds", 0)
        System.Windows.Forms.Application.DoEvents()
        If System.IO.File.Exists(FilePath) Then
            If iSeconds = 0 Then iSeconds = 1
            iLoops = iSeconds * 15
            ' IsDone also returns False for a file that has vanished, so in that case the loop
            ' runs until the poll limit.
            Do While IsDone(FilePath) = False
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                iLoops = iLoops - 1
                ' The Then branch is empty: the loop goes on while polls remain and leaves with a
                ' log entry once they are used up.
                If iLoops > 0 Then
                Else
                    WriteToLog("PrinterPause", "Max timeout hit on " & FilePath)
                    Exit Sub
                End If
            Loop
            MyDeleteFile(FilePath)
        Else
            iSeconds = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PauseForSeconds", 0)
            iLoops = iSeconds * 5
            Do Until iLoops = 0
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                iLoops = iLoops - 1
            Loop
            WriteToLog("PrinterPause", "File not found " & FilePath & " running PauseForSeconds")
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the file can be opened for reading with FileShare.None, meaning no
    ''' other process holds it open. Any failure, including a missing file or denied access, returns
    ''' False.
    ''' </summary>
    Public Function IsDone(ByVal ThePath As String) As Boolean
        Try
            ' Opening and closing at once only probes the lock; nothing is read.
            Dim fs As IO.FileStream = IO.File.Open(ThePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            fs.Close()
        Catch ioexcep As IO.IOException
            ' if this occurs, the file is open on another process
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Deletes a file and reports whether it is really gone. A file that did not exist returns
    ''' False, and so does one still present after the delete attempt. On Error Resume Next turns a
    ''' delete exception into that second case.
    ''' </summary>
    Public Function MyDeleteFile(ByVal myFileName As String) As Boolean
        On Error Resume Next ' Cannot delete file

        MyDeleteFile = False
        If My.Computer.FileSystem.FileExists(myFileName) Then
            My.Computer.FileSystem.DeleteFile(myFileName)
            Err.Clear()
            If My.Computer.FileSystem.FileExists(myFileName) = True Then
                ' failed to remove
                WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
            Else
                MyDeleteFile = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads TempPath once, defaulting to the user's temp folder, and caches it in m_tempPath for
    ''' the object's lifetime, so later setting changes are not seen. Callers join the value
    ''' directly to file names, so it has to end with a path separator.
    ''' </summary>
    Private Function GetTempPath() As String
        If m_tempPath = "" Then
            m_tempPath = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "TempPath", CYSUtil.YSUtil_GetUserTempFolder(False))
        End If

        GetTempPath = m_tempPath
    End Function

    ''' <summary>
    ''' Case-sensitive match against a fixed list of image extensions without the dot.
    ''' PrintAttachments passes an upper-cased extension; "jpg" would need upper-casing first to
    ''' match.
    ''' </summary>
    Private Function IsImage(ByVal fileExt As String) As Boolean
        If fileExt = "BMP" Or fileExt = "EMF" Or fileExt = "FAX" Or fileExt = "GIF" Or fileExt = "JPEG" Or fileExt = "JPG" Or fileExt = "PSD" Or fileExt = "PCD" _
        Or fileExt = "PCX" Or fileExt = "PNG" Or fileExt = "PNM" Or fileExt = "TIFF" Or fileExt = "TIF" Or fileExt = "TGA" Or fileExt = "TLA" _
        Or fileExt = "WBMP" Or fileExt = "WMF" Then
            IsImage = True
        Else
            IsImage = False
        End If
    End Function

    ''' <summary>
    ''' Runs when the WebBrowser finishes loading a page from m_colIEPrint. It prints the page,
    ''' drops the head of the queue and navigates to the next URL, so the queue drains one page per
    ''' DocumentCompleted event. The numeric line labels feed Erl() in the error message to show
    ''' which step failed.
    ''' </summary>
    Private Sub m_ie_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles m_ie.DocumentCompleted
        ' we completed navigating to a HTML attachment
        ' let's print it
        On Error GoTo PROC_ERR

        WriteToLog("DocumentComplete", "URL: " & e.Url.ToString)

        ' An empty queue means the event came from a navigation that was not queued here, so
        ' nothing is printed.
        If m_colIEPrint.Count > 0 Then
5:          m_ie.Print()
            WriteToLog("DocumentComplete", "Successfully printed HTML attachment")

10:         m_colIEPrint.Remove(1)
20:         If m_colIEPrint.Count > 0 Then
21:             m_ie.Navigate(New Uri(CStr(m_colIEPrint(1))))
            End If
        End If

        Exit Sub

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & Erl() & ".  Reason: " & Err.Description, 0, "PrintOnDemand.DocumentComplete")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Busy-waits with DoEvents so that browser events can fire. With a document it stops at
    ''' ReadyState "complete"; without one it stops when m_colIEPrint is empty. Either way it gives
    ''' up once DateDiff reports more than 5 whole seconds, so after roughly 6 s. Errors from the
    ''' property reads are ignored.
    ''' </summary>
    Private Sub WaitForHTMLReadyStateComplete(Optional ByVal ieDocument As Object = Nothing)
        On Error Resume Next

        Dim t0 As Date
        t0 = Now
        Dim keepGoing As Boolean = True
        Dim iElapsedSeconds As Integer

        Do While keepGoing
            If ieDocument Is Nothing = False Then
                If ieDocument.ReadyState = "complete" Then keepGoing = False
            Else
                ' if we got to an empty queue, everything is done
                If m_colIEPrint.Count = 0 Then keepGoing = False
            End If

            If keepGoing Then
                iElapsedSeconds = DateDiff(DateInterval.Second, t0, Now)
                If iElapsedSeconds > 5 Then keepGoing = False
            End If

            Application.DoEvents()
        Loop

    End Sub

    ''' <summary>
    ''' Turns a ShellExecute return code of 32 or less into text. Codes that are not listed give
    ''' "Unknown error: " plus the number, e.g. 0 becomes "Unknown error: 0". No return type is
    ''' declared, so the result is an Object holding a String.
    ''' </summary>
    Private Function GetFileError(ByVal result As Integer)
        Select Case result
            Case SE_ERR_FNF
                GetFileError = "File not found"
            Case SE_ERR_PNF
                GetFileError = "Path not found"
            Case SE_ERR_ACCESSDENIED
                GetFileError = "Access Denied"
            Case SE_ERR_OOM
                GetFileError = "Out of memory"
            Case SE_ERR_DLLNOTFOUND
                GetFileError = "DLL not found"
            Case SE_ERR_SHARE
                GetFileError = "A sharing violation occurred"
            Case SE_ERR_ASSOCINCOMPLETE
                GetFileError = "Incomplete or invalid file association"
            Case SE_ERR_DDETIMEOUT
                GetFileError = "DDE Time out"
            Case SE_ERR_DDEFAIL
                GetFileError = "DDE transaction failed"
            Case SE_ERR_DDEBUSY
                GetFileError = "DDE busy"
            Case SE_ERR_NOASSOC
                GetFileError = "No association for file extension"
            Case ERROR_BAD_FORMAT
                GetFileError = "Invalid EXE file or error in EXE image"
            Case Else
                GetFileError = "Unknown error: " & result
        End Select
    End Function

    ''' <summary>
    ''' Returns the SMTP address of a recipient, or "" when the recipient has no address entry.
    ''' Exchange entries (type "EX") carry an internal address, so they go through
    ''' CExtendedMAPIProperties.GetSMTPAddress; other types already hold a usable Address.
    ''' </summary>
    Private Function GetRecipientSMTPAddress(ByVal safeRecip As Redemption.SafeRecipient) As String
        On Error GoTo PROC_ERR

        Dim myAE As Redemption.AddressEntry
        Dim sAddress As String = ""
        myAE = safeRecip.AddressEntry
        If Not myAE Is Nothing Then
            If myAE.Type = "EX" Then
                Dim obj As New ElnetoShared.CExtendedMAPIProperties
                sAddress = obj.GetSMTPAddress(myAE)
                obj = Nothing
            Else
                sAddress = safeRecip.Address
            End If
        End If

        myAE = Nothing
        Return sAddress

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.GetRecipientSMTPAddress")
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Decides whether an item passes the user's print filters. With FilterEnabled off, every item
    ''' passes. Otherwise the enabled tests run in order (sender name, subject, sender SMTP address,
    ''' type-1 recipients), and the first match passes the item, so the tests combine with OR. With
    ''' FilterEnabled on but no test enabled, nothing passes. An error shows iStep and leaves the
    ''' result False.
    ''' </summary>
    Private Function CheckEmailFilters(ByVal safeItem) As Boolean
        On Error GoTo PROC_ERR

        CheckEmailFilters = False

        Dim pass As Boolean
        Dim id As String = ""
        Dim subj As String = ""
        Dim sender As String = ""
        Dim recip As String = ""
        Dim fEnabled As Boolean
        Dim id_Enabled As Boolean
        Dim subj_Enabled As Boolean
        Dim sender_Enabled As Boolean
        Dim recip_Enabled As Boolean
        Dim i As Integer
        ' iStep records the last step reached, for the error message; values from 121 to 125 are
        ' sub-steps of the recipient test.
        Dim iStep As Integer = 2

#Region "Filter Tests"
        ' A missing FilterEnabled key defaults to False, so every item passes until filtering is
        ' turned on.
        If GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterEnabled", False) = False Then
            pass = True
        Else
            pass = False
            'now configure which filters are enabled by the user
            id_Enabled = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSenderEnabled", "0")
            subj_Enabled = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSubjectEnabled", "0")
            sender_Enabled = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSenderAddressEnabled", "0")
            recip_Enabled = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterToEnabled", "0")

            iStep = 4
            ' Filter texts are read only for enabled tests; disabled tests keep "" and are skipped
            ' below.
            If id_Enabled = "1" Then id = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSenderText", "")
            If subj_Enabled = "1" Then subj = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSubjectText", "")
            If sender_Enabled = "1" Then sender = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterSenderAddressText", "")
            If recip_Enabled = "1" Then recip = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FilterToText", "")

            iStep = 6
            'Sender Name test
            If id_Enabled = "1" Then
                Dim sSafeSender As String = safeItem.SenderName
                If CYSUtil.YSUtil_Compare(sSafeSender, id) Then pass = True
                WriteToLog("CheckEmailFilters", "Comparing sender name: " & sSafeSender & " vs " & id & " :: " & pass)
            End If

            iStep = 8
            ' Each later test runs only while no earlier test has matched.
            If pass = False Then
                'Subject test 
                If subj_Enabled = "1" Then
                    Dim sSubject As String = safeItem.Subject
                    If CYSUtil.YSUtil_Compare(sSubject, subj) Then pass = True
                    WriteToLog("CheckEmailFilters", "Comparing subjects: " & safeItem.Subject & " vs " & subj & " :: " & pass)
                End If
            End If

            iStep = 10
            If pass = False Then
                'Sender SMTP Address test
                If sender_Enabled = "1" Then
                    Dim sSender As String
                    sSender = FetchSenderSMTPAddress(safeItem)
                    If CYSUtil.YSUtil_Compare(sSender, sender) Then pass = True
                    WriteToLog("CheckEmailFilters", "Comparing sender address: " & sSender & " vs " & sender & " :: " & pass)
                End If
            End If

            iStep = 12
            If pass = False Then
                'TO: and CC: recipients tests
                If recip_Enabled = "1" Then
                    ' Recipients are indexed from 1. Only those with Type 1 (the same value as
                    ' MAPI_TO) are compared, first by their Address and, when that fails, by the
                    ' SMTP address from GetRecipientSMTPAddress, which matters for Exchange
                    ' recipients whose Address is not SMTP. The loop stops at the first match.
                    Dim RecipCount As Integer = safeItem.Recipients.Count
                    Dim isOK As Boolean = True
                    iStep = 121
                    For i = 1 To RecipCount
                        iStep = 122
                        If safeItem.Recipients.item(i).Type = 1 Then 'The Recipient can be Nothing, ex address resolving against GAL.
                            iStep = 123
                            Dim sSafeAddress As String = safeItem.Recipients.item(i).Address
                            If CYSUtil.YSUtil_Compare(sSafeAddress, recip) Then
                                pass = True
                                WriteToLog("CheckEmailFilters", "Comparing TO recipients: " & safeItem.Recipients.item(i).Address & " vs " & recip & " :: " & pass)
                            Else
                                'If we do not have a match on the Address, we try SMTP Address
                                iStep = 124
                                Dim sCheckRecipientSMTPAddress As String = GetRecipientSMTPAddress(safeItem.Recipients.item(i))
                                If sCheckRecipientSMTPAddress <> "" Then
                                    iStep = 125
                                    If CYSUtil.YSUtil_Compare(sCheckRecipientSMTPAddress, recip) Then
                                        pass = True
                                    End If
                                End If
                                WriteToLog("CheckEmailFilters", "Comparing SMTP TO recipients: " & sCheckRecipientSMTPAddress & " vs " & recip & " :: " & pass)
                            End If
                        End If

                        If pass = True Then Exit For
                    Next i
                End If
            End If
        End If

#End Region

        CheckEmailFilters = pass
        WriteToLog("CheckEmailFilters", "PassedEmailFilters: " & pass)

        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.CPrintItem.CheckEmailFilters")
        Exit Function
    End Function

    ''' <summary>
    ''' Prefers the SMTP address of the Sender object and falls back to SenderEmailAddress when
    ''' there is no sender or its SMTP address is empty. Both values are logged.
    ''' </summary>
    Private Function FetchSenderSMTPAddress(ByVal safeItem) As String
        On Error GoTo PROC_ERR

        Dim sSMTP As String = ""

        If safeItem.Sender Is Nothing = False Then
            sSMTP = safeItem.Sender.SMTPAddress
        End If

        WriteToLog("FetchSenderSMTPAddress", "SafeSender's SMTP Address: " & sSMTP)
        If sSMTP = "" Then
            sSMTP = safeItem.SenderEmailAddress
        End If

        FetchSenderSMTPAddress = sSMTP
        WriteToLog("FetchSenderSMTPAddress", "Sender's SMTP Address: " & sSMTP)

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.CFetchSenderSMTPAddress")
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Always returns True, so every item counts as wanted; PrintItem calls it only when
    ''' printEverything is False.
    ''' </summary>
    Private Function CheckPrintEmailWanted(ByVal safeItem) As Boolean
        CheckPrintEmailWanted = True
    End Function

    ''' <summary>
    ''' Always returns True whatever the item and extension, so only the exceptions list in
    ''' PrintAttachments can stop an attachment from printing.
    ''' </summary>
    Private Function CheckPrintAttachmentsWanted(ByVal safeItem As Object, ByVal fileExt As String) As Boolean
        CheckPrintAttachmentsWanted = True
    End Function

    ''' <summary>
    ''' Prints one Outlook item and, when printEverything is True, its attachments. The body goes to
    ''' Outlook's PrintOut when PrintWithOutlook is non-zero; otherwise the item is saved to a temp
    ''' file and passed to PrintDOC. After a successful body print, Pause waits for and removes that
    ''' file. The result is False if the body fails; otherwise it is the attachments' result when
    ''' printEverything is True, else True. PrintAttachments and PrintZip call this function again
    ''' for embedded messages.
    ''' </summary>
    Public Function PrintItem(ByVal olItem As Object, ByVal printEverything As Boolean) As Boolean
        Dim theFile As String = String.Empty
        On Error GoTo PROC_ERR

        Dim iStep As Integer
        Dim pGoAhead As Boolean
        iStep = 1
        PrintItem = False
        pGoAhead = False

        ' An item of Nothing returns False without showing an error box.
        If olItem Is Nothing Then
            WriteToLog("PrintItem", "Print Candidate: Nothing")
            Exit Function
        Else
            iStep = 1000
            ' These late-bound reads raise an error, reported with an iStep in the 1000s, if the
            ' object lacks these members.
            WriteToLog("PrintItem", "Print Candidate: '" & olItem.Subject & "'")
            iStep = 1001
            WriteToLog("PrintItem", "Raw Attachments: " & olItem.Attachments.Count)
            iStep = 1002
            WriteToLog("PrintItem", "TypeName: " & CYSUtil.OutlookTypeName(olItem))
            iStep = 1003
            WriteToLog("PrintItem", "Class: " & olItem.MessageClass)
        End If

        iStep = 1003
        iStep = 4
        Dim pCheckEmail As Boolean
        If printEverything Then
            pCheckEmail = True
        Else
            pCheckEmail = CheckPrintEmailWanted(olItem)
        End If

        iStep = 6
        If pCheckEmail Then
            ' A non-zero PrintWithOutlook means Outlook prints directly and theFile stays empty,
            ' so the Pause below falls back to a fixed delay.
            Dim useOutlook As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintWithOutlook", 0)
            If useOutlook Then
                olItem.PrintOut()
                pGoAhead = True
            Else
                iStep = 120
                ' The temp name ends in ".tmp"; Replace turns "…\abc.tmp" into "…\abc.mhtml".
                ' Every ".tmp" in the path is replaced, not only the extension.
                theFile = CYSUtil.YSUtil_GetTempFileName(m_section)
                ' change extension to mhtml
                iStep = 122
                theFile = theFile.Replace(".tmp", ".mhtml")
                ' Errors are trapped inline here so that a failed MHTML save can be retried as
                ' plain HTML. The path is renamed to ".html" first so the extension matches the
                ' saved format. Normal error handling resumes afterwards.
                On Error Resume Next
                iStep = 124
                Err.Clear()
                olItem.SaveAs(theFile, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMHTML)
                If Err.Number <> 0 Then
                    Err.Clear()
                    theFile = theFile.Replace(".mhtml", ".html")
                    olItem.SaveAs(theFile, Microsoft.Office.Interop.Outlook.OlSaveAsType.olHTML)
                End If
                On Error GoTo PROC_ERR
                iStep = 126
                pGoAhead = PrintDOC(theFile, olItem)
            End If

            If pGoAhead Then
                iStep = 14
                WriteToLog("PrintItem", "Successfully printed email")
                ' Waits until the saved copy is released, then deletes it.
                Pause(theFile)
            Else
                PrintItem = False
                Exit Function
            End If
        End If

        ' pGoAhead can be True here only if the body printed, so attachments are never printed
        ' after a failed body.
        If pGoAhead Then
            If printEverything Then
                pGoAhead = PrintAttachments(olItem)
            End If
        End If

        PrintItem = pGoAhead

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintItem")
        PrintItem = False
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Saves each real attachment to the temp folder and sends it to a printer by extension: images
    ''' to PrintImage, HTML/XML and Word files to PrintDOC, spreadsheets to PrintXLS, PDF and
    ''' Publisher files to PrintPDF and PrintPub, ZIP archives to PrintZip, embedded messages back
    ''' to PrintItem, and anything else to the shell "print" verb. The result is True when there are
    ''' no attachments; otherwise it is the success flag of the last attachment that reached a print
    ''' step. An error shows a message and returns False.
    ''' </summary>
    Public Function PrintAttachments(ByVal olItem) As Boolean
        On Error GoTo PROC_ERR

        PrintAttachments = False

        Dim iStep As Integer = 20
        Dim oCRA As New ElnetoShared.CRealAttachments
        oCRA.Section = m_section

        ' Without an Outlook instance, embedded messages could not be imported, so the item's own
        ' Application is borrowed and kept for later calls.
        If Me.m_olApp Is Nothing Then
            WriteToLog("PrintItem", "Error occurred (F): olApp is Nothing")
            Me.m_olApp = olItem.Application
        End If
        oCRA.olApp = Me.m_olApp

        iStep = 21
        ' CRealAttachments decides which attachments count; indexes run from 1 to this count.
        Dim attachmentCnt As Integer = oCRA.Count(olItem)
        Dim realCount As Integer
        Dim attachment As Redemption.RDOAttachment
        iStep = 22
        WriteToLog("PrintItem", "Number Of Real Attachments: " & attachmentCnt)
        Dim fileName As String
        Dim pPrint As Boolean
        Dim allExceptions As String
        Dim noPrint As Boolean
        Dim printEverything As Boolean
        If attachmentCnt > 0 Then
            iStep = 23
            Dim parentItem = olItem
            iStep = 24
            Dim tempPath As String = GetTempPath()
            iStep = 26
            For realCount = 1 To attachmentCnt
                Dim imExt As Boolean
                iStep = 28
                attachment = oCRA.Item(realCount)
                iStep = 30
                ' OLE attachments have no file to save and are skipped entirely.
                If attachment.Type <> Redemption.rdoAttachmentType.olOLE Then
                    iStep = 32
                    If attachment.FileName <> "" Then
                        fileName = attachment.FileName
                    Else
                        fileName = attachment.DisplayName
                    End If
                    ' Only the last path segment is kept, so the file is saved directly in the
                    ' temp folder; "..\x\a.pdf" becomes "a.pdf".
                    fileName = GetAttachmentFileName(fileName)

                    Dim fName As String = tempPath & fileName
                    Dim intLastDot As Integer
                    iStep = 34
                    ' The extension is the upper-cased text after the last dot of the full path,
                    ' e.g. "C:\Temp\Report.v2.pdf" gives "PDF". A file name without a dot has no
                    ' dot of its own, so the search falls back to a dot in the temp path or, if
                    ' there is none, returns the whole path.
                    intLastDot = InStrRev(fName, ".")
                    Dim fileExt As String
                    fileExt = UCase(Mid(fName, intLastDot + 1))
                    pPrint = CheckPrintAttachmentsWanted(parentItem, fileExt)
                    ' ExceptionsList is a semicolon-separated list, read again for each
                    ' attachment; a match forces pPrint to False.
                    allExceptions = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "ExceptionsList", "")
                    If allExceptions <> "" Then
                        If CheckForExceptions(fileName, allExceptions) Then
                            pPrint = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & allExceptions)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & pPrint)
                    If pPrint Then
                        Dim ourTempFile As String
                        Dim keepCount As Integer

                        fName = tempPath & fileName
                        ourTempFile = fName
                        ' Finds a free name: while Dir reports that the file exists, a counter is
                        ' inserted before the extension ("report.pdf" becomes "report-N.pdf") and
                        ' the next N is tried. A name without a dot gets "-N" appended instead.
                        Do Until Dir(ourTempFile) = ""
                            Dim period As Integer
                            period = InStrRev(fName, ".")
                            If period = 0 Then
                                ourTempFile = fName & "-" & keepCount
                            Else
                                Dim f1 As String = Mid(fName, 1, period - 1)
                                Dim f2 As String = Mid(fName, period, Len(fName) - period + 1)
                                ourTempFile = f1 & "-" & keepCount & f2
                            End If
                            keepCount = keepCount + 1
                        Loop
                        fName = ourTempFile
                        attachment.SaveAsFile(fName)
                        iStep = 36
                        ' imExt True means a fixed Pause("") follows a successful print; embedded
                        ' messages turn it off because PrintItem already paused after their body.
                        imExt = True

                        WriteToLog("CheckEmailFilters", "Printing attachment " & realCount & ": " & fName)

                        ' Despite its name, noPrint holds True after a successful submission;
                        ' False sends the attachment to the skip branch below.
                        If IsImage(fileExt) Then
                            iStep = 38
                            noPrint = PrintImage(fName)
                            If noPrint Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            End If
                        ElseIf UCase(fileExt) = "HTML" Or UCase(fileExt) = "HTM" Or UCase(fileExt) = "MHT" Or UCase(fileExt) = "MHTML" Or UCase(fileExt) = "XML" Then
                            iStep = 40
                            noPrint = PrintDOC(fName, Nothing)
                        ElseIf UCase(fileExt) = "DOC" Or UCase(fileExt) = "DOCM" Or UCase(fileExt) = "DOCX" Or UCase(fileExt) = "DOTX" Or UCase(fileExt) = "RTF" Or UCase(fileExt) = "DOTM" Then
                            noPrint = PrintDOC(fName, Nothing)
                        ElseIf UCase(fileExt) = "XLS" Or UCase(fileExt) = "XLSM" Or UCase(fileExt) = "XLSX" Or UCase(fileExt) = "XLTX" Or UCase(fileExt) = "XLTM" Then
                            noPrint = PrintXLS(fName)
                        ElseIf UCase(fileExt) = "PDF" Then
                            noPrint = PrintPDF(fName)
                        ElseIf UCase(fileExt) = "PUB" Then
                            noPrint = PrintPub(fName)
                        ElseIf UCase(fileExt) = "ZIP" Then
                            ' ZIP contents are printed with printEverything True, so messages
                            ' inside the archive also print their attachments. The flag stays True
                            ' for any later attachment of this item.
                            printEverything = True
                            noPrint = PrintZip(fName, printEverything)
                        ElseIf UCase(fileExt) = "MSG" Or UCase(fileExt) = "EML" Or UCase(fileExt) = "TNEF" Then
                            iStep = 46
                            ' A blank mail item is wrapped in the SSOutlook.SSSafeMailItem object,
                            ' and the file is imported into it using the format that matches its
                            ' extension. The wrapper is then printed like any other item,
                            ' recursively.
                            Dim myItem As Microsoft.Office.Interop.Outlook.MailItem = m_olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            Dim myImportedItem As Redemption.SafeMailItem = CreateObject("SSOutlook.SSSafeMailItem")
                            myImportedItem.Item = myItem
                            If UCase(fileExt) = "MSG" Then
                                myImportedItem.Import(fName, rdoEmailImportType.olImportMSG)
                            ElseIf UCase(fileExt) = "EML" Then
                                myImportedItem.Import(fName, rdoEmailImportType.olImportEML)
                            ElseIf UCase(fileExt) = "TNEF" Then
                                myImportedItem.Import(fName, rdoEmailImportType.olImportTNEFMSG)
                            End If
                            iStep = 48
                            noPrint = PrintItem(myImportedItem, printEverything)
                            If noPrint Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            End If
                            imExt = False
                            myItem = Nothing
                            myImportedItem = Nothing
                        Else
                            iStep = 50
                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & fName)
                            ' Waits for the saved file to be ready, then asks the shell to print
                            ' it with the associated application, with the window hidden.
                            ' ShellExecute returns a value above 32 on success; 32 or less is an
                            ' error code, which GetFileError turns into text.
                            Files.WaitForFile(fName, m_section, m_friendlyName)
                            Dim result As Integer = SafeNativeMethods.ShellExecute(0, "print", fName, "", "", 0)
                            If result <= 32 Then
                                Dim s As String = "Error occurred.  Reason: " & GetFileError(result) & vbCrLf & "Operating on file: " & fName
                                CYSUtil.YSUtil_MsgBox(s, 0, "PrintOnDemand.CheckEmailFilters")
                            Else
                                noPrint = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            End If
                        End If
                        ' A failed attachment has its COM object released and the loop moves on,
                        ' so the remaining attachments still print.
                        If noPrint = False Then
                            iStep = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & fName)
                            CYSUtil.YSUtil_DestroyComObject(attachment)
                            attachment = Nothing
                            parentItem = Nothing
                            Continue For
                        End If
                        iStep = 52
                        If imExt = True Then
                            Pause("")
                        End If
                    End If
                End If
                ' Each attachment's COM object is released at the end of its pass through the
                ' loop.
                CYSUtil.YSUtil_DestroyComObject(attachment)
                attachment = Nothing
            Next
        Else
            noPrint = True
        End If
PROC_EXIT:
        Return noPrint

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintAttachments")
        PrintAttachments = False
        Exit Function
    End Function

    ''' <summary>
    ''' Removes any directory or drive part by keeping the text after the last "\", "/" or ":", and
    ''' turns "." or ".." into "". Examples: "..\dir\a.txt" becomes "a.txt", "C:report.doc" becomes
    ''' "report.doc", and Nothing becomes "".
    ''' </summary>
    Private Function GetAttachmentFileName(ByVal name As String) As String
        If name Is Nothing Then Return ""
        Dim sep As Integer = name.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        If sep >= 0 Then name = name.Substring(sep + 1)
        If name = "." OrElse name = ".." Then name = ""
        Return name
    End Function

    ''' <summary>
    ''' Splits the semicolon list with CKeywords and compares the attachment name with each phrase
    ''' through YSUtil_Compare, returning True on the first non-zero result. An empty list or no
    ''' match gives False; an error also gives False after a message.
    ''' </summary>
    Private Function CheckForExceptions(ByVal attachmentName As String, ByVal exceptionsList As String) As Boolean
        On Error GoTo PROC_ERR

        CheckForExceptions = False

        Dim keywordObj As CKeywords
        keywordObj = New CKeywords
        keywordObj.KeywordListDelimiter = ";"
        keywordObj.KeywordList = exceptionsList

        Dim i As Integer
        Dim j As Integer
        For i = 1 To keywordObj.PhraseCount
            Dim attachment As String = keywordObj.PhraseItem(i)
            j = CYSUtil.YSUtil_Compare(attachmentName, attachment)
            If j Then Return True
        Next

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.CheckforExceptions")
        CheckForExceptions = False
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Prints a Publisher file through a new Publisher instance, using the copies, collation and
    ''' page range from FetchPrinterSettings. Returns True only when the document opened and
    ''' PrintOutEx ran; an exception shows iStep and the base exception and returns False.
    ''' </summary>
    Public Function PrintPub(ByVal strPath As String) As Boolean
        Dim iStep As Integer
        Dim WebSite As Boolean = False
        Dim myFileName As Object = Nothing

#Region "Publisher File"
        Try
            iStep = 2
            Dim myApp As New Microsoft.Office.Interop.Publisher.Application
            Dim myDoc As Microsoft.Office.Interop.Publisher.Document

            myDoc = myApp.Open(strPath, True, True)
            iStep = 4
            If Not myDoc Is Nothing Then
                iStep = 6
                Dim ps As System.Drawing.Printing.PrinterSettings
                ps = FetchPrinterSettings(emailPrinterSettingsWanted:=False)
                Dim collate As Boolean = ps.Collate
                Dim copies As Short = ps.Copies
                Dim fromPage As Integer = ps.FromPage
                Dim toPage As Integer = ps.ToPage
                Dim myPrinterName As String = ps.PrinterName
                iStep = 8
                myDoc.PrintOutEx(fromPage, toPage, myFileName, copies, collate)
                PrintPub = True
                myDoc.Close()
            End If
            myApp.Quit()

        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred at Line: " & iStep & ".  Reason: " & ex.GetBaseException.ToString, MsgBoxResult.Ok, "PrintOnDemand.PrintPub")
            PrintPub = False
        End Try
        WriteToLog("PrintPub", "Successfully Printed Publisher File")
#End Region
        Return PrintPub
    End Function

    ''' <summary>
    ''' Hands a PDF to the external PrintHelperEx.exe. It writes an XML request (section, friendly
    ''' name, the PrintStyle and PDF_DPI settings, an empty password and the file path) to a
    ''' uniquely named file in the app data folder, launches the helper from the application
    ''' directory with that request path, and polls until the helper exits. The poll limit is 30 ×
    ''' 20 = 600 checks of 200 ms, about 120 s; reaching it ends the wait, and the function still
    ''' returns True.
    ''' </summary>
    Public Function PrintPDF(ByVal strPath As String) As Boolean
        On Error GoTo PROC_ERR

        PrintPDF = False

        Dim iStep As Integer

        'Check to see if a PrintHelperEx.exe is already running.  If it is, then we're trying to print a file before the previous one has completed
        Dim myPL As New CProcessList
        ' The warning does not stop this job.
        If myPL.IsProcessRunning("PrintHelperEx") Then
            CYSUtil.YSUtil_MsgBox("Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway...", 0, "PrintOnDemand.PrintItem")
        End If
        myPL = Nothing

        Dim myPrintFile As String = CYSUtil.YSUtil_GetAppDataFolder(False) & GetUniqueXMLFileName()
        Dim sWriter As New IO.StreamWriter(myPrintFile, False)

        sWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sWriter.WriteLine("<PrinterRequest>")

        ' Section and friendly name are written as literals; they hold the same text as m_section
        ' and m_friendlyName.
        sWriter.WriteLine("<Section>" & "PrintOnDemand" & "</Section>")
        sWriter.WriteLine("<FriendlyName>" & "Print On Demand" & "</FriendlyName>")

#Region "PDFPrint"
        Dim printStyle As String

        printStyle = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintStyle", "BuiltIn")
        sWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

        Dim pdfDPI As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PDF_DPI", "200")
        sWriter.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
        sWriter.WriteLine("<Password>" & "" & "</Password>")
#End Region

        ' "&" is escaped so the path stays valid XML; "A&B.pdf" becomes "A&amp;B.pdf".
        Dim xmlPath As String = strPath.Replace("&", "&amp;")
        WriteToLog("PrintItem", "New strPath: " & xmlPath)
        sWriter.WriteLine("<FileToPrint>" & "CDATA[" & xmlPath & "]" & "</FileToPrint>")

        sWriter.WriteLine("</PrinterRequest>")
        sWriter.Flush()
        ' The request file has to be complete and closed before the helper starts and reads it.
        sWriter.Close()
        sWriter.Dispose()
        sWriter = Nothing

        WriteToLog("PrintItem", "Preparing PDF at " & strPath)
        Files.WaitForFile(strPath, m_section, m_friendlyName)
        ' The exe path and the request path are each quoted so that spaces in either survive; a
        ' show command of 0 hides the window.
        SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\PrintHelperEx.exe """, """" & myPrintFile & """", "", 0)
        myPL = New CProcessList
        Dim myRunning As Boolean = myPL.IsProcessRunning("PrintHelperEx")
        Dim iCount As Integer = 30 * 20
        Do Until myRunning = False
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()

            myPL = New CProcessList
            myRunning = myPL.IsProcessRunning("PrintHelperEx")
            If iCount = 0 Then
                myRunning = False
            Else
                iCount = iCount - 1
            End If
        Loop

        WriteToLog("PrintItem", "Successfully submitted PDF print job")
        PrintPDF = True
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ". Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintPDF")
        PrintPDF = False
        GoTo PROC_EXIT

PROC_EXIT:
    End Function

    ''' <summary>
    ''' Sets all four page margins of a Word document; returns False after a message if Word rejects
    ''' any of them.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean
        Try
            myWordDoc.PageSetup.TopMargin = 36 ' 0.5 inch margin
            myWordDoc.PageSetup.LeftMargin = 36
            myWordDoc.PageSetup.RightMargin = 36
            myWordDoc.PageSetup.BottomMargin = 36
        Catch ex As Exception
            CYSUtil.YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.ChangeMargins")
            ChangeMargins = False
            Exit Function
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Starts DoPrint on a new thread and returns True at once, without waiting for the print to
    ''' finish; _WorkStruct must already hold the job.
    ''' </summary>
    Private Function ProcessFilePrint() As Boolean
        PrintProThread = New System.Threading.Thread(AddressOf DoPrint)
        PrintProThread.Start()
        Return True
    End Function

    ''' <summary>
    ''' Thread body: copies the document, range, collation, copies and pages from _WorkStruct into
    ''' PrintPro1.ProcessInfo and runs PrintFile. Both objects are class fields shared with the
    ''' thread that started it, and PrintBusy is cleared only after PrintFile returns.
    ''' </summary>
    Private Sub DoPrint()
        With PrintPro1
            .ProcessInfo.myWordDoc = _WorkStruct.myWordDoc
            .ProcessInfo.myPrintOutRange = _WorkStruct.myPrintOutRange
            .ProcessInfo.settingCollate = _WorkStruct.settingCollate
            .ProcessInfo.settingCopies = _WorkStruct.settingCopies
            .ProcessInfo.settingPages = _WorkStruct.settingPages

            .PrintFile()
            PrintBusy = False ' This one can be called at only one time.
        End With
    End Sub

    ''' <summary>
    ''' Prints a workbook through a new, hidden Excel instance. Alerts, the startup dialog, link
    ''' prompts and user input are all turned off so that nothing waits for a user. The workbook
    ''' opens read-only and prints with the copies, collation and printer name from
    ''' FetchPrinterSettings; it is then marked saved and closed without saving. On error Excel is
    ''' quit and False is returned.
    ''' </summary>
    Public Function PrintXLS(ByVal strPath As String) As Boolean
        Dim myXLSApp As Microsoft.Office.Interop.Excel.Application
        Dim myXLSDoc As Microsoft.Office.Interop.Excel.Workbook
        Dim myFileName As Object = Nothing
        On Error GoTo PROC_ERR

        PrintXLS = False

        WriteToLog("PrintXLS", "Preparing to print " & strPath)

        Dim iStep As Integer = 2
        myXLSApp = New Microsoft.Office.Interop.Excel.Application

        myXLSApp.DisplayAlerts = False
        myXLSApp.ShowStartupDialog = False
        myXLSApp.ShowWindowsInTaskbar = False
        myXLSApp.AskToUpdateLinks = False
        myXLSApp.Interactive = False
        myXLSApp.Visible = False

        iStep = 4
        myXLSDoc = myXLSApp.Workbooks.Open(strPath, ReadOnly:=True)
        If Not myXLSDoc Is Nothing Then
            iStep = 6
            myXLSDoc.DoNotPromptForConvert = True
            Dim ps As System.Drawing.Printing.PrinterSettings
            ps = FetchPrinterSettings(emailPrinterSettingsWanted:=False)
            Dim collate As Boolean = ps.Collate
            Dim copies As Short = ps.Copies
            Dim fromPage As Integer = ps.FromPage
            Dim toPage As Integer = ps.ToPage
            Dim myPrinterName As String = ps.PrinterName

            iStep = 8
            ' myFileName is Nothing and is passed for the preview and print-to-file arguments.
            myXLSDoc.PrintOutEx(Copies:=copies, Preview:=myFileName, ActivePrinter:=myPrinterName, PrintToFile:=myFileName, Collate:=collate, PrToFileName:=myFileName, IgnorePrintAreas:=False)
            iStep = 10
            ' Marking the workbook as saved keeps Excel from asking to save it on close.
            myXLSDoc.Saved = True
            myXLSDoc.Close(SaveChanges:=False)
            CYSUtil.YSUtil_DestroyComObject(myXLSDoc)
        End If

        iStep = 12
        ' Excel is left running if any workbook is still open in it.
        If myXLSApp.Workbooks.Count = 0 Then myXLSApp.Quit()

        PrintXLS = True
PROC_EXIT:
        myXLSDoc = Nothing
        myXLSApp = Nothing
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintXLS")
        If Not myXLSApp Is Nothing Then myXLSApp.Quit()
        PrintXLS = False
        GoTo PROC_EXIT
    End Function


    ''' <summary>
    ''' Prints an HTML file. With PrintWithOutlook set, Word converts it to PDF through SaveDOCAsPDF
    ''' and the PDF goes to PrintPDF. Otherwise an XML request with PrintStyleHTML (default "Word")
    ''' and a fixed 300 DPI goes to PrintHelperEx, which is waited on for at most 15 × 20 = 300
    ''' polls of 200 ms, about 60 s. If Word cannot be started on the first path, the result is
    ''' False.
    ''' </summary>
    Public Function PrintHTML(ByVal strPath As String) As Boolean
        On Error GoTo PROC_ERR

        PrintHTML = False

        Dim useOutlook As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintWithOutlook", 0)
        Dim iStep As Integer

        If useOutlook Then

#Region "C1PDF"
            OpenWord()
            If Not m_myWordApp Is Nothing Then
                iStep = 8
                m_myWordApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone

                iStep = 10
                Dim myDestFile As String = SaveDOCAsPDF(m_myWordApp, strPath)
                CloseWord()

                Return PrintPDF(myDestFile)
            End If
#End Region

        Else

            'Check to see if a PrintHelperEx.exe is already running.  If it is, then we're trying to print a file before the previous one has completed
            Dim myPL As New CProcessList
            If myPL.IsProcessRunning("PrintHelperEx") Then
                CYSUtil.YSUtil_MsgBox("Error occurred.  Trying to print a new file before the previous one has fully exited.  Increase the delay between print jobs.  Continuing anyway...", 0, "PrintOnDemand.PrintHTML")
            End If
            myPL = Nothing

            Dim myPrintFile As String = CYSUtil.YSUtil_GetAppDataFolder(False) & GetUniqueXMLFileName()
            Dim sWriter As New IO.StreamWriter(myPrintFile, False)

            sWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            sWriter.WriteLine("<PrinterRequest>")

            sWriter.WriteLine("<Section>" & "PrintOnDemand" & "</Section>")
            sWriter.WriteLine("<FriendlyName>" & "Print On Demand" & "</FriendlyName>")

            Dim printStyle As String
            printStyle = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintStyleHTML", "Word")
            sWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

            Dim pdfDPI As String = "300"
            sWriter.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
            sWriter.WriteLine("<Password>" & "" & "</Password>")

            WriteToLog("PrintItem", "New strPath: " & strPath)
            Dim xmlPath As String = strPath.Replace("&", "&amp;")
            sWriter.WriteLine("<FileToPrint>" & "CDATA[" & xmlPath & "]" & "</FileToPrint>")

            sWriter.WriteLine("</PrinterRequest>")
            sWriter.Flush()
            sWriter.Close()
            sWriter.Dispose()
            sWriter = Nothing

            WriteToLog("PrintItem", "Preparing HTML at " & strPath)
            Files.WaitForFile(strPath, m_section, m_friendlyName)
            SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\PrintHelperEx.exe """, """" & myPrintFile & """", "", 0)
            myPL = New CProcessList
            Dim myRunning As Boolean = myPL.IsProcessRunning("PrintHelperEx")
            Dim iCount As Integer = 15 * 20
            Do Until myRunning = False
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()

                myPL = New CProcessList
                myRunning = myPL.IsProcessRunning("PrintHelperEx")
                If iCount = 0 Then
                    myRunning = False
                Else
                    iCount = iCount - 1
                End If
            Loop

            WriteToLog("PrintItem", "Successfully submitted HTML print job")
            PrintHTML = True

        End If

PROC_EXIT:
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ". Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintHTML")
        ' A Word instance left open by the failing step is closed here.
        If Not m_myWordApp Is Nothing Then CloseWord()
        PrintHTML = False
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Sends an image to PrintHelperEx in the same way as PrintPDF, except that the request file
    ''' goes to the user temp folder, the DPI is fixed at 300, and the wait limit is 300 polls of
    ''' 200 ms, about 60 s. Returns True once the wait ends, whether or not the helper exited in
    ''' time.
    ''' </summary>
    Public Function PrintImage(ByVal strPath As String) As Boolean
        On Error GoTo PROC_ERR

        PrintImage = False

        Dim iStep As Integer

        'Check to see if a PrintHelperEx.exe is already running.  If it is, then we're trying to print a file before the previous one has completed
        Dim myPL As New CProcessList
        If myPL.IsProcessRunning("PrintHelperEx") Then
            CYSUtil.YSUtil_MsgBox("Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway...", 0, "PrintOnDemand.PrintItem")
        End If
        myPL = Nothing

        Dim myPrintFile As String = CYSUtil.YSUtil_GetUserTempFolder(False) & GetUniqueXMLFileName()
        Dim sWriter As New IO.StreamWriter(myPrintFile, False)

        sWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sWriter.WriteLine("<PrinterRequest>")

        sWriter.WriteLine("<Section>" & "PrintOnDemand" & "</Section>")
        sWriter.WriteLine("<FriendlyName>" & "Print On Demand" & "</FriendlyName>")

        Dim printStyle As String
        printStyle = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "PrintStyle", "BuiltIn")
        sWriter.WriteLine("<PrintStyle>" & printStyle & "</PrintStyle>")

        Dim pdfDPI As String = "300"
        sWriter.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
        sWriter.WriteLine("<Password>" & "" & "</Password>")

        Dim xmlPath As String = strPath.Replace("&", "&amp;")
        WriteToLog("PrintItem", "New strPath: " & xmlPath)
        sWriter.WriteLine("<FileToPrint>" & "CDATA[" & xmlPath & "]" & "</FileToPrint>")

        sWriter.WriteLine("</PrinterRequest>")
        sWriter.Flush()
        sWriter.Close()
        sWriter.Dispose()
        sWriter = Nothing

        WriteToLog("PrintItem", "Preparing image at " & strPath)
        Files.WaitForFile(strPath, m_section, m_friendlyName)
        SafeNativeMethods.ShellExecute(0, "Open", """" & My.Application.Info.DirectoryPath & "\PrintHelperEx.exe """, """" & myPrintFile & """", "", 0)
        myPL = New CProcessList
        Dim myRunning As Boolean = myPL.IsProcessRunning("PrintHelperEx")
        Dim iCount As Integer = 15 * 20
        Do Until myRunning = False
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()

            myPL = New CProcessList
            myRunning = myPL.IsProcessRunning("PrintHelperEx")
            If iCount = 0 Then
                myRunning = False
            Else
                iCount = iCount - 1
            End If
        Loop

        WriteToLog("PrintItem", "Successfully submitted image print job")

        PrintImage = True
        Exit Function

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred printing image at line " & iStep & "; Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintImage")
        PrintImage = False
        GoTo PROC_EXIT

PROC_EXIT:
    End Function

    ''' <summary>
    ''' Extracts the usable entries of a ZIP archive to temp files, prints each by extension, and
    ''' finally waits for and deletes the extracted files. Printing stops at the first failure, and
    ''' the result is that of the last file printed. An archive with no usable entries, or a file
    ''' that is not a ZIP, returns False. Nested ZIPs and embedded messages recurse. On error the
    ''' archive is closed and False is returned.
    ''' </summary>
    Public Function PrintZip(ByRef strPath As String, ByVal printEverything As Boolean) As Boolean
        On Error GoTo PROC_ERR

        PrintZip = False

        Dim iStep As Integer = 2
        Dim myZipInFile As String
        Dim myZipFile As C1.C1Zip.C1ZipFile
        Dim myZipEntry As C1.C1Zip.C1ZipEntry
        Dim myZipEntries As C1.C1Zip.C1ZipEntryCollection
        Dim zipIndex As Integer
        Dim myZipOutFile As String
        Dim myZipOutFileNoPath As String
        Dim myZipOutFileExt As String

        Dim pGoodFiles As New ArrayList

        myZipInFile = strPath
        iStep = 4
        ' A file that is not a valid ZIP skips extraction, leaving pGoodFiles empty.
        If C1.C1Zip.C1ZipFile.IsZipFile(myZipInFile) Then

            myZipFile = New C1.C1Zip.C1ZipFile(myZipInFile)
            myZipEntries = myZipFile.Entries
            iStep = 6
            WriteToLog("PrintZip", "Count of Attachments: " & myZipEntries.Count)
            For zipIndex = 0 To myZipEntries.Count - 1
                iStep = 8
                myZipEntry = myZipEntries.Item(zipIndex)
                WriteToLog("PrintZip", "zipIndex " & zipIndex)
                If Not myZipEntry Is Nothing Then
                    iStep = 10
                    ' Entries flagged Normal or Archive, or with no attributes at all, are kept.
                    ' Entries carrying only other flags, such as a folder marked only Directory,
                    ' are skipped, and so are encrypted entries.
                    If (myZipEntry.Attributes And System.IO.FileAttributes.Normal) > 0 Or (myZipEntry.Attributes And System.IO.FileAttributes.Archive) > 0 Or (myZipEntry.Attributes = 0) Then
                        If myZipEntry.IsEncrypted = False Then
                            iStep = 12
                            myZipOutFile = myZipEntry.FileName
                            iStep = 14
                            myZipOutFileExt = System.IO.Path.GetExtension(myZipOutFile)
                            iStep = 16
                            ' Each entry gets a fresh temp name carrying its own extension; entry
                            ' "docs/Report.PDF" becomes "…\abc.PDF". Paths stored in the archive
                            ' never form the output path, and identical entry names do not
                            ' collide. An entry without an extension just loses the ".tmp".
                            myZipOutFileNoPath = CYSUtil.YSUtil_GetTempFileName(m_section)
                            myZipOutFile = myZipOutFileNoPath.Replace(".tmp", myZipOutFileExt)
                            iStep = 18
                            myZipEntry.Extract(myZipOutFile)
                            iStep = 20
                            pGoodFiles.Add(myZipOutFile)
                        End If
                    End If
                End If
                myZipEntry = Nothing
            Next
            myZipEntries = Nothing
            myZipFile.Close()
            myZipFile = Nothing
        End If
        iStep = 22
        For zipIndex = 0 To pGoodFiles.Count - 1
            iStep = 21
            WriteToLog("PrintZip", "zipIndex :" & zipIndex)
            myZipOutFile = pGoodFiles.Item(zipIndex)
            iStep = 24
            Dim myZipFileX As String = "Zipped Attachment: " & myZipOutFile
            WriteToLog("PrintZip", "Working On Filename: " & myZipFileX)
            Dim myDestFileExtension As String = System.IO.Path.GetExtension(myZipOutFile)
            ' Lower-casing lets the Select Case match ".PDF" as ".pdf".
            myDestFileExtension = myDestFileExtension.ToLower
            WriteToLog("PrintZip", "myDestFileExtension: " & myDestFileExtension)
            iStep = 26
            Select Case myDestFileExtension
                Case ".pdf"
                    PrintZip = PrintPDF(myZipOutFile)
                    iStep = 28
                Case ".doc", ".rtf", ".docx"
                    PrintZip = PrintDOC(myZipOutFile, Nothing)
                    iStep = 30
                Case ".xls", ".xlsx"
                    PrintZip = PrintXLS(myZipOutFile)
                    iStep = 32
                Case ".jpg", ".jpeg", ".gif", ".tif", ".tiff", ".png", ".bmp"
                    PrintZip = PrintImage(myZipOutFile)
                    iStep = 34
                ' Text and HTML files also go through PrintDOC.
                Case ".txt", ".htm", ".html"
                    PrintZip = PrintDOC(myZipOutFile, Nothing)
                    iStep = 36
                Case ".msg", ".eml", ".tnef"
                    Dim myItem As Microsoft.Office.Interop.Outlook.MailItem = m_olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                    Dim myImportedItem As Redemption.SafeMailItem = CreateObject("SSOutlook.SSSafeMailItem")
                    myImportedItem.Item = myItem
                    If myDestFileExtension = ".msg" Then
                        myImportedItem.Import(myZipOutFile, rdoEmailImportType.olImportMSG)
                    ElseIf myDestFileExtension = ".eml" Then
                        myImportedItem.Import(myZipOutFile, rdoEmailImportType.olImportEML)
                    ElseIf myDestFileExtension = ".tnef" Then
                        myImportedItem.Import(myZipOutFile, rdoEmailImportType.olImportTNEFMSG)
                    End If
                    PrintZip = PrintItem(myImportedItem, printEverything)
                    If PrintZip Then
                        WriteToLog("CheckEmailFilters", "Successfully submitted " & myZipOutFile & " print job")
                    End If
                    myItem = Nothing
                    myImportedItem = Nothing
                    iStep = 38
                Case ".zip"
                    ' A nested archive is printed recursively with the same printEverything flag.
                    PrintZip = PrintZip(myZipOutFile, printEverything)
                Case Else
                    iStep = 40
                    Dim result As Integer = SafeNativeMethods.ShellExecute(0, "print", myZipOutFile, "", "", 0)
                    If result <= 32 Then
                        iStep = 42
                        Dim s As String = "Error occurred.  Reason: " & GetFileError(result) & vbCrLf & "Operating on file: " & strPath
                        CYSUtil.YSUtil_MsgBox(s, 0, "PrintOnDemand.PrintZip")
                        PrintZip = False
                    Else
                        iStep = 44
                        PrintZip = True
                        WriteToLog("PrintZip", "Successfully submitted " & myZipOutFile & " print job")
                    End If
            End Select
            ' The first failure stops printing the remaining files; after each success a fixed
            ' Pause("") delay runs.
            If PrintZip = False Then
                Exit For
            Else
                Pause("")
            End If
        Next

        ' process all of the good files have been processed
        ' now delete the extracted files
        For zipIndex = 0 To pGoodFiles.Count - 1
            ' Pause with the real path waits for each file to be released and deletes it; a file
            ' still present afterwards is deleted directly.
            myZipOutFile = pGoodFiles(zipIndex)
            Pause(myZipOutFile)
            If My.Computer.FileSystem.FileExists(myZipOutFile) Then My.Computer.FileSystem.DeleteFile(myZipOutFile)
        Next
PROC_EXIT:
        Return PrintZip

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line: " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrintZip")
        If Not myZipFile Is Nothing Then myZipFile.Close()
        PrintZip = False
        GoTo PROC_EXIT
    End Function

    ''' <summary>
    ''' Writes one log entry through a new CLog, tagged with this class and the given function name.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage("PrintOnDemand.CPrintItem", functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Starts a new Word instance in m_myWordApp, trying up to 10 times. When the error says "The
    ''' RPC server is unavailable", it pumps messages, sleeps 1 s and forces a full garbage
    ''' collection before the next try, and each failed attempt shows a message. Macros are forced
    ''' off, and alerts, backups, autosave and spelling and grammar checks are disabled; failures
    ''' there are reported, but the instance is still used. Returns True once an instance was
    ''' created.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim waitCounter As Integer
        Dim iStep As Integer
        Dim okToContinue As Boolean = False
        iStep = 10

        ' The loop ends on success or after the tenth failed attempt.
        Do Until okToContinue Or waitCounter >= 10
            Try
                m_myWordApp = New Microsoft.Office.Interop.Word.Application
                iStep = 20

                Try
                    m_myWordApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
                    iStep = 22
                    m_myWordApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone
                    m_myWordApp.Options.CreateBackup = False
                    m_myWordApp.Options.SaveInterval = 0
                    m_myWordApp.Options.CheckSpellingAsYouType = False
                    m_myWordApp.Options.CheckGrammarAsYouType = False
                    m_myWordApp.Options.CheckGrammarWithSpelling = False
                Catch ex As Exception
                    Dim errMsg As String = "Error occurred at " & iStep & ".  Reason: " & ex.Message

                    CYSUtil.YSUtil_MsgBox(errMsg, MsgBoxResult.Ok, "PrintOnDemand.OpenWord")
                End Try

                okToContinue = True
            Catch ex As Exception
                ' Only this error text adds the pause and collection; other failures retry at
                ' once.
                If ex.Message.Contains("The RPC server is unavailable") Then
                    Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    GC.Collect(GC.MaxGeneration)
                End If
                Dim errMsg As String = "Error occurred at " & iStep & ".  Reason: " & ex.Message

                CYSUtil.YSUtil_MsgBox(errMsg, MsgBoxResult.Ok, "PrintOnDemand.OpenWord")
                waitCounter += 1
            End Try
        Loop

        OpenWord = okToContinue
    End Function

    ''' <summary>
    ''' Puts Word's automation security, alerts and option values back from m_WordSetting, quits
    ''' without saving, releases the COM object and collects garbage. Each stage has its own Try, so
    ''' a failure in one still lets the next run. Returns True only when the release stage succeeds.
    ''' </summary>
    Private Function CloseWord() As Boolean
        Dim errorMsg As String
        Dim iStep As Integer = 0

        iStep = 2
        Try
            m_myWordApp.AutomationSecurity = m_WordSetting.wordAppAutomationSecurity
            m_myWordApp.DisplayAlerts = m_WordSetting.wordAppDisplayAlerts
            m_myWordApp.Options.CreateBackup = m_WordSetting.wordAppOptionsCreateBackup
            m_myWordApp.Options.SaveInterval = m_WordSetting.wordAppOptionsSaveInterval
            m_myWordApp.Options.CheckSpellingAsYouType = m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            m_myWordApp.Options.CheckGrammarAsYouType = m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            m_myWordApp.Options.CheckGrammarWithSpelling = m_WordSetting.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            errorMsg = "Error occurred at line " & iStep & ".  Reason: " & ex.Message

            CYSUtil.YSUtil_MsgBox(errorMsg, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
        End Try

        iStep = 4
        Try
            m_myWordApp.Quit(SaveChanges:=False)
        Catch ex As Exception
            errorMsg = "Error occurred at line " & iStep & ".  Reason: " & ex.Message

            CYSUtil.YSUtil_MsgBox(errorMsg, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
        End Try

        iStep = 6
        Try
            CYSUtil.YSUtil_DestroyComObject(m_myWordApp)
            m_myWordApp = Nothing

            iStep = 8
            GC.Collect()

            CloseWord = True
        Catch ex As Exception
            errorMsg = "Error occurred at line " & iStep & ".  Reason: " & ex.Message

            CYSUtil.YSUtil_MsgBox(errorMsg, MsgBoxResult.Ok, "PrintOnDemand.CloseWord")
            CloseWord = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the mailbox owner's name at the very top of a Word document in bold 12-point Segoe
    ''' UI, followed by a line break and a new paragraph, then draws a 3-point black line below it
    ''' spanning the margin width. Reading layout is switched off first. An empty name leaves the
    ''' document unchanged; errors report iStep.
    ''' </summary>
    Private Sub PrependAccountName(ByVal mailboxOwnerName As String, ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        On Error GoTo PROC_ERR

        Dim iStep As Integer = 2
        Dim myRange As Microsoft.Office.Interop.Word.Range
        Dim myShape As Microsoft.Office.Interop.Word.Shape
        Dim myLine As Microsoft.Office.Interop.Word.LineFormat
        Dim myFont As Microsoft.Office.Interop.Word.Font

        If mailboxOwnerName <> "" Then
            iStep = 4
            Dim myWindow As Microsoft.Office.Interop.Word.Window = myWordDoc.ActiveWindow
            Dim myView As Microsoft.Office.Interop.Word.View = myWindow.View
            myView.ReadingLayout = False
            myView = Nothing
            myWindow = Nothing
            iStep = 400
            myWordDoc.SelectAllEditableRanges()
            iStep = 40
            ' An empty range at position 0 places the inserted text before all existing content.
            myRange = myWordDoc.Range(Start:=0, End:=0)
            iStep = 41
            myRange.Select()
            iStep = 42
            With myRange
                ' If the range has no Font object, a new one is assigned before the name, weight
                ' and size are set.
                If .Font Is Nothing Then
                    iStep = 43
                    myFont = New Microsoft.Office.Interop.Word.Font
                    iStep = 44
                    .Font = myFont
                Else
                    iStep = 45
                    myFont = .Font
                End If
                With myFont
                    .Name = "Segoe UI"
                    .Bold = True
                    .Size = 12
                End With

                iStep = 46
                .Text = mailboxOwnerName
                iStep = 48
                .InsertAfter(" " & vbCrLf)
                iStep = 49
                .InsertParagraphAfter()
            End With
            iStep = 6
            ' The line is anchored to the inserted range and placed relative to that paragraph, 2
            ' points down, with its width set to 100 percent of the margin width.
            myShape = myWordDoc.Shapes.AddLine(0, 0, 300, 0, myRange)
            With myShape
                .RelativeVerticalPosition = Microsoft.Office.Interop.Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
                .TopRelative = 2
                .RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
                .RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
                .LeftRelative = 0
                .WidthRelative = 100
                myLine = .Line
                myLine.ForeColor.RGB = RGB(0, 0, 0)
                myLine.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
                myLine.Weight = 3
                myLine.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
            End With

            myRange = Nothing
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.PrependAccountName")
        GoTo PROC_EXIT
    End Sub

    ''' <summary>
    ''' Win32 declarations used by this class. ShellExecute binds to the Unicode entry point and the
    ''' winspool functions to the ANSI ones; GetDefaultPrinter fills the StringBuilder and updates
    ''' bufferSize by reference.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods
        Friend Declare Function GetTickCount Lib "kernel32" () As Integer
        Friend Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer
        Friend Declare Unicode Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteW" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        Friend Declare Function GetDefaultPrinter Lib "winspool.drv" Alias "GetDefaultPrinterA" (ByVal szPrinter As System.Text.StringBuilder, ByRef bufferSize As Integer) As Boolean
        Friend Declare Function SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal szPrinter As String) As Boolean
    End Class
End Class
