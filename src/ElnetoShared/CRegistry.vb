Imports Microsoft.Win32

Namespace Global.ElnetoShared
    ''' <summary>
    ''' One open registry key at a time, read and written as 32-bit numbers (VB6 Longs).
    ''' </summary>
    Public Class CRegistry
        Private m_key As RegistryKey

        ''' <summary>
        ''' Opens the key below the hive. Returns 0 when it is open, 2 (file not found) when the key
        ''' does not exist.
        ''' </summary>
        Public Function OpenKey(ByVal keyPath As String, ByVal hive As RegistryHive, ByVal permission As RegistryKeyPermissionCheck) As Integer
            CloseKey()
            m_key = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(keyPath, permission)
            If m_key Is Nothing Then
                Return 2
            End If
            Return 0
        End Function

        ''' <summary>Returns the named value of the open key, or defaultValue when it is not there.</summary>
        Public Function GetLong(ByVal valueName As String, ByVal defaultValue As Integer) As Integer
            Return CInt(m_key.GetValue(valueName, defaultValue))
        End Function

        ''' <summary>Writes the named value as a DWORD; returns 0.</summary>
        Public Function PutLong(ByVal valueName As String, ByVal value As Integer) As Integer
            m_key.SetValue(valueName, value, RegistryValueKind.DWord)
            Return 0
        End Function

        Public Sub CloseKey()
            If m_key IsNot Nothing Then
                m_key.Close()
                m_key = Nothing
            End If
        End Sub
    End Class
End Namespace
