' Stand-in for the printer (a device): every print job lands as one text file in a spool folder.
' The folder is named by the environment variable PRINTONDEMAND_SPOOL, or else is PrintSpool
' under the temp folder. A job file holds the source, printer, copies, collate, pages and the
' printed text.
Namespace PrintSpool
    Public NotInheritable Class Spool
        Private Shared ReadOnly m_lock As New Object
        Private Shared m_counter As Integer

        Public Shared Function Folder() As String
            Dim path As String = Environment.GetEnvironmentVariable("PRINTONDEMAND_SPOOL")
            If String.IsNullOrEmpty(path) Then
                path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "PrintSpool")
            End If
            System.IO.Directory.CreateDirectory(path)
            Return path
        End Function

        ''' <summary>Writes one job and returns the path of its file.</summary>
        Public Shared Function Submit(ByVal source As String, ByVal printerName As String, ByVal copies As Integer,
                                      ByVal collate As Boolean, ByVal pages As String, ByVal text As String) As String
            SyncLock m_lock
                m_counter += 1
                Dim name As String = String.Format("job-{0:yyyyMMdd-HHmmss-fff}-{1:D4}.txt", DateTime.Now, m_counter)
                Dim path As String = System.IO.Path.Combine(Folder(), name)
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("Source: " & source)
                sb.AppendLine("Printer: " & If(String.IsNullOrEmpty(printerName), "(default)", printerName))
                sb.AppendLine("Copies: " & Math.Max(copies, 1))
                sb.AppendLine("Collate: " & collate)
                sb.AppendLine("Pages: " & If(String.IsNullOrEmpty(pages), "all", pages))
                sb.AppendLine("----")
                sb.Append(text)
                System.IO.File.WriteAllText(path, sb.ToString())
                Return path
            End SyncLock
        End Function
    End Class
End Namespace
