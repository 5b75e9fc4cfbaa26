Namespace Global.ElnetoShared
    Public Class CProcessList
        ''' <summary>True when a process with this name (without ".exe") is running.</summary>
        Public Function IsProcessRunning(ByVal processName As String) As Boolean
            Return Process.GetProcessesByName(processName).Length > 0
        End Function
    End Class
End Namespace
