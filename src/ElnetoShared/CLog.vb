Imports System.IO

Namespace Global.ElnetoShared
    ''' <summary>
    ''' Appends messages to the engine's log file, RalvoNix.log in the user's application data folder.
    ''' </summary>
    Public Class CLog
        ''' <summary>Print jobs write from a worker thread while the UI thread writes too.</summary>
        Private Shared ReadOnly m_lock As New Object

        ''' <summary>
        ''' Appends one line: date and time, section.functionName, the message; bIsError marks it as
        ''' an error.
        ''' </summary>
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal msg As String, ByVal bIsError As Boolean)
            Dim sLine As String = Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & section & "." & functionName & vbTab
            If bIsError Then
                sLine &= "ERROR: "
            End If
            sLine &= msg & Environment.NewLine

            SyncLock m_lock
                File.AppendAllText(CYSUtil.YSUtil_GetAppDataFolder(False) & CYSUtil.YSUtil_GetAppTitle() & ".log", sLine)
            End SyncLock
        End Sub
    End Class
End Namespace
