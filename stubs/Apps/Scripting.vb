' Stand-in for the Microsoft Scripting Runtime (Scripting.FileSystemObject and TextStream): only the
' members the module calls, over System.IO. Like the Scripting Runtime's ASCII mode, a character is
' a byte (Latin-1 here), so a file's bytes come back unchanged and no byte-order mark is added.
Namespace Scripting
    Public Enum IOMode
        ForReading = 1
        ForWriting = 2
        ForAppending = 8
    End Enum

    Public Class FileSystemObject
        Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return System.IO.File.Exists(FileSpec)
        End Function

        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As IOMode = IOMode.ForReading) As TextStream
            If IOMode = IOMode.ForReading Then
                Return New TextStream(New System.IO.StreamReader(FileName, Latin1, False), Nothing)
            End If
            Return New TextStream(Nothing, New System.IO.StreamWriter(FileName, IOMode = IOMode.ForAppending, Latin1))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly m_reader As System.IO.StreamReader
        Private ReadOnly m_writer As System.IO.StreamWriter

        Friend Sub New(ByVal reader As System.IO.StreamReader, ByVal writer As System.IO.StreamWriter)
            m_reader = reader
            m_writer = writer
        End Sub

        Public Function ReadAll() As String
            If m_reader Is Nothing Then Throw New System.IO.IOException("Bad file mode: the file is open for writing.")
            Return m_reader.ReadToEnd()
        End Function

        Public Sub Write(ByVal Text As String)
            If m_writer Is Nothing Then Throw New System.IO.IOException("Bad file mode: the file is open for reading.")
            m_writer.Write(Text)
        End Sub

        Public Sub Close()
            If m_reader IsNot Nothing Then m_reader.Dispose()
            If m_writer IsNot Nothing Then m_writer.Dispose()
        End Sub
    End Class
End Namespace
