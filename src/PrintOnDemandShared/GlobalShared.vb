' Waits until a file exists and can be opened with exclusive read access, polling about every 100
' ms and giving up after a few seconds. WaitForFile runs the loop over the Win32 CreateFile and
' CloseHandle calls and logs each stage through WriteToLog under the caller's section name. Any
' runtime error is shown to the user in a message box.
Imports ElnetoShared

Namespace PrintOnDemandShared
Public Module GlobalShared
    Public Const m_section As String = "PrintOnDemand"
    Public Const m_friendlyName As String = "Print On Demand"

    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    Private Declare Unicode Function CreateFile Lib "kernel32" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const NO_SHARING As Integer = &H0
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const OPEN_EXISTING As Short = 3
    Private Const FILE_INVALID_HANDLE As Integer = -1

    Public Function WaitForFile(ByRef strPath As String, ByRef section As String, ByRef friendlyName As String) As Boolean

        On Error GoTo vbErrorHandler

        Dim bRes As Boolean = False
        Dim lpSecurityAttributes As SECURITY_ATTRIBUTES
        lpSecurityAttributes.bInheritHandle = 0
        lpSecurityAttributes.lpSecurityDescriptor = 0
        ' 12 is the byte size of this structure, which holds three 4-byte Integers.
        lpSecurityAttributes.nLength = 12

        Dim bLoop As Boolean = True
        Dim iRes As Integer
        Dim iTempFile As Integer
        Dim timeNow As Date
        ' Start time for the timeout that is checked in each failed pass of the loop.
        timeNow = Now
        Dim msg As String

        WriteToLog(section, "WaitForFile", "Entering with " & strPath)

        Do While bLoop = True

            ' Pumping messages keeps the calling UI responsive while this loop blocks.
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            ' Share mode 0 makes the open fail while any other handle to the file is open, and
            ' OPEN_EXISTING makes it fail while the file is absent, so success means the file
            ' exists and is free.
            iTempFile = CreateFile(strPath, GENERIC_READ, NO_SHARING, lpSecurityAttributes, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            If iTempFile = FILE_INVALID_HANDLE Then
                iRes = CInt(Math.Abs(DateDiff(DateInterval.Second, timeNow, Now)))
                ' DateDiff counts whole-second boundaries crossed, so a result of 4 ends the wait
                ' while 3 keeps polling.
                If iRes > 3 Then
                    bLoop = False
                    Exit Do
                End If
            Else
                WriteToLog(section, "WaitForFile", "File opened normally")
                bLoop = False
                Exit Do
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop

        If iTempFile <> FILE_INVALID_HANDLE Then
            bRes = True
            ' The handle only probes availability; closing it lets the caller open the file
            ' itself.
            CloseHandle(iTempFile)
        Else
            WriteToLog(section, "WaitForFile", "File never opened: " & Err.LastDllError)
        End If

        WriteToLog(section, "WaitForFile", "Leaving")

        WaitForFile = bRes
        Exit Function

vbErrorHandler:
        msg = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section & ".WaitForFile")
        WaitForFile = bRes

    End Function

    Private Sub WriteToLog(ByRef section As String, ByRef functionName As String, ByRef msg As String)
        Dim objLog As New CLog
        objLog.SaveMessage(section, functionName, msg, False)
        objLog = Nothing
    End Sub

End Module
End Namespace
