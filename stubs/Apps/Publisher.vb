' Stand-in for Microsoft Publisher's object model (Microsoft.Office.Interop.Publisher): only the
' members the module calls. A document is the file it was opened from; PrintOutEx sends one job to
' the printer stand-in (PrintSpool). A .pub file is binary, so the job's text is the file's name.
' Running counts the Publishers started and not yet quit, as a process list would show them.
Namespace Microsoft.Office.Interop.Publisher
    Public Enum PbSaveOptions
        pbDoNotSaveChanges = 0
    End Enum

    Public Enum PbPrintStyle
        pbPrintStyleDefault = 0
    End Enum

    Public Class Application
        Public Shared Running As Integer

        Public Sub New()
            Threading.Interlocked.Increment(Running)
        End Sub

        Public Sub Quit()
            Threading.Interlocked.Decrement(Running)
        End Sub

        Public Function Open(ByVal Filename As String, ByVal [ReadOnly] As Boolean, ByVal AddToRecentFiles As Boolean,
                             ByVal SaveChanges As PbSaveOptions) As Document
            If Not System.IO.File.Exists(Filename) Then
                Throw New System.IO.FileNotFoundException("Publisher cannot find the file.", Filename)
            End If
            Return New Document(Filename)
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_path As String

        Friend Sub New(ByVal path As String)
            m_path = path
        End Sub

        Public Sub PrintOutEx(ByVal From As Integer, ByVal [To] As Integer, ByVal PrintToFile As String, ByVal Copies As Integer,
                              ByVal Collate As Boolean, ByVal PrintStyle As PbPrintStyle)
            Dim pages As String = ""
            If From > 0 Then pages = From & "-" & If([To] >= From, CStr([To]), "")
            PrintSpool.Spool.Submit(m_path, "", Copies, Collate, pages, "Publisher document: " & System.IO.Path.GetFileName(m_path))
        End Sub

        Public Sub Close()
        End Sub
    End Class
End Namespace
