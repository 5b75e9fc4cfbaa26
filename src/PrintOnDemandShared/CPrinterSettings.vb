Imports ElnetoShared

Namespace PrintOnDemandShared
''' <summary>
''' The page and printer settings a print uses: those saved in the app data folder
''' (EmailPageSettings.xml for a mail, PageSettings.xml otherwise), or else the default printer's,
''' or else copies and collate from the module's settings.
''' </summary>
Public Class CPrinterSettings
    Private Const m_section As String = "PrintOnDemand"

    ''' <summary>
    ''' Deserializes the saved PageSettings XML from the current user's app data folder when that
    ''' file exists, otherwise takes the default printer's page settings, which can be Nothing when
    ''' no installed printer is the default. On an error it shows a message box, which YSUtil_MsgBox
    ''' also logs, and returns the DefaultPageSettings of the printer settings held so far.
    ''' </summary>
    Public Function FetchPageSettings(Optional ByVal emailPageSettingsWanted As Boolean = False) As System.Drawing.Printing.PageSettings
        On Error GoTo PROC_ERR

        FetchPageSettings = Nothing

        ' iStep records how far the function got and is reported as the "line" in the error
        ' message; an error while reading the file reports 4.
        Dim iStep As Integer = 2
        Dim myPageSettings As System.Drawing.Printing.PageSettings

        Dim myPageSettingsSerializer As System.Xml.Serialization.XmlSerializer
        Dim myStreamReader As System.IO.StreamReader
        Dim pageSettingsName As String

        iStep = 4
        myPageSettings = New System.Drawing.Printing.PageSettings()
        myPageSettingsSerializer = New System.Xml.Serialization.XmlSerializer(myPageSettings.GetType())

        ' A mail and any other item each have their own file, so saving settings for one leaves
        ' the other untouched.
        If emailPageSettingsWanted Then
            pageSettingsName = CYSUtil.YSUtil_GetAppDataFolder(False) & "EmailPageSettings.xml"
        Else
            pageSettingsName = CYSUtil.YSUtil_GetAppDataFolder(False) & "PageSettings.xml"
        End If

        If My.Computer.FileSystem.FileExists(pageSettingsName) Then
            'retrieve the page settings from disk
            myStreamReader = New System.IO.StreamReader(pageSettingsName)
            myPageSettings = TryCast(myPageSettingsSerializer.Deserialize(myStreamReader), System.Drawing.Printing.PageSettings)
            myStreamReader.Close()
            myStreamReader.Dispose()
            myStreamReader = Nothing
        Else
            ' Used only when no file has been saved for this kind of item.
            myPageSettings = GetDefaultPageSettings()
        End If
PROC_EXIT:
        Return myPageSettings

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.FetchPageSettings")
        FetchPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
        Exit Function
    End Function

    ''' <summary>
    ''' Takes the PrinterSettings that belong to the page settings, so the printer saved with them
    ''' or the default printer is used. Only when those are missing are Collate and Copies read from
    ''' the module's settings. For example, with no saved file, no default printer and
    ''' NumberOfCopies stored as "3", it returns new PrinterSettings with Copies 3 and Collate
    ''' False.
    ''' </summary>
    Public Function FetchPrinterSettings(Optional ByVal emailPrinterSettingsWanted As Boolean = False) As System.Drawing.Printing.PrinterSettings
        On Error GoTo PROC_ERR

        FetchPrinterSettings = Nothing

        Dim iStep As Integer = 2
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing
        Dim myPageSettings As System.Drawing.Printing.PageSettings

        iStep = 4
        ' FetchPageSettings handles its own errors, so a failure there shows its own message and
        ' comes back as a value rather than reaching PROC_ERR below.
        myPageSettings = FetchPageSettings(emailPrinterSettingsWanted)

        iStep = 6
        If myPageSettings Is Nothing = False Then
            myPrinterSettings = myPageSettings.PrinterSettings
        End If

        If myPrinterSettings Is Nothing Then
            myPrinterSettings = New System.Drawing.Printing.PrinterSettings
            ' GetSetting reads from the settings kept under the application title in section
            ' PrintOnDemand; the defaults give Collate False and a single copy when nothing is
            ' stored.
            myPrinterSettings.Collate = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "Collate", False)
            myPrinterSettings.Copies = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "NumberOfCopies", 1))
        End If

PROC_EXIT:
        Return myPrinterSettings

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & iStep & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.FetchPrinterSettings")
        ' Callers get Nothing after an error, so they must check for it before printing.
        FetchPrinterSettings = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Walks the installed printers, giving each one's name to a fresh PrinterSettings until
    ''' IsDefaultPrinter is True, and stops at the first match. It returns Nothing when no printer
    ''' is installed or none is the default.
    ''' </summary>
    Private Function GetDefaultPageSettings() As System.Drawing.Printing.PageSettings
        On Error GoTo PROC_ERR

        GetDefaultPageSettings = Nothing

        Dim myPageSettings As System.Drawing.Printing.PageSettings = Nothing
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim myPrinters As System.Drawing.Printing.PrinterSettings.StringCollection
        Dim i As Integer
        Dim myPrinterName As String

        myPrinters = System.Drawing.Printing.PrinterSettings.InstalledPrinters

        For i = 0 To myPrinters.Count - 1
            myPrinterName = myPrinters(i)
            myPrinterSettings = New System.Drawing.Printing.PrinterSettings
            myPrinterSettings.PrinterName = myPrinterName
            If myPrinterSettings.IsDefaultPrinter Then
                ' These page settings carry the default printer's PrinterSettings, which
                ' FetchPrinterSettings later takes from them.
                myPageSettings = myPrinterSettings.DefaultPageSettings
                WriteToLog("GetDefaultPageSettings", "Found default printer " & myPrinterName)
                myPrinterSettings = Nothing
                Exit For
            End If
            myPrinterSettings = Nothing
        Next i

PROC_EXIT:
        Return myPageSettings

PROC_ERR:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "PrintOnDemand.GetDefaultPageSettings")
        GetDefaultPageSettings = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Writes non-error entries under a fixed section naming this class.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage("PrintOnDemand.CPrinterSettings", functionName, msg, False)
        myLog = Nothing
    End Sub
End Class
End Namespace
