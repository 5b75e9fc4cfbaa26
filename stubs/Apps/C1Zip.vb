' Stand-in for ComponentOne's C1.C1Zip library: only the members the module calls, over DotNetZip
' (Ionic.Zip).
Namespace C1.C1Zip
    Public Class C1ZipFile
        Private ReadOnly m_zip As Ionic.Zip.ZipFile

        Public Shared Function IsZipFile(ByVal fileName As String) As Boolean
            Return System.IO.File.Exists(fileName) AndAlso Ionic.Zip.ZipFile.IsZipFile(fileName)
        End Function

        Public Sub New(ByVal fileName As String)
            m_zip = Ionic.Zip.ZipFile.Read(fileName)
        End Sub

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return New C1ZipEntryCollection(m_zip.Entries.ToList())
            End Get
        End Property

        Public Sub Close()
            m_zip.Dispose()
        End Sub
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly m_entries As List(Of Ionic.Zip.ZipEntry)

        Friend Sub New(ByVal entries As List(Of Ionic.Zip.ZipEntry))
            m_entries = entries
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_entries.Count
            End Get
        End Property

        ''' <summary>The entry at a 0-based index.</summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As C1ZipEntry
            Get
                Return New C1ZipEntry(m_entries(index))
            End Get
        End Property
    End Class

    Public Class C1ZipEntry
        Private ReadOnly m_entry As Ionic.Zip.ZipEntry

        Friend Sub New(ByVal entry As Ionic.Zip.ZipEntry)
            m_entry = entry
        End Sub

        ''' <summary>
        ''' The entry's DOS attributes (the low bits of its external attributes; a zip made on Unix
        ''' keeps its mode in the high bits, which are not file attributes). A folder is Directory
        ''' alone.
        ''' </summary>
        Public ReadOnly Property Attributes As System.IO.FileAttributes
            Get
                If m_entry.IsDirectory Then Return System.IO.FileAttributes.Directory
                Return CType(CInt(m_entry.Attributes) And &HFFEF, System.IO.FileAttributes)
            End Get
        End Property

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return m_entry.UsesEncryption
            End Get
        End Property

        ''' <summary>The entry's name in the zip, with its folders.</summary>
        Public ReadOnly Property FileName As String
            Get
                Return m_entry.FileName
            End Get
        End Property

        ''' <summary>Writes the entry's content to the given file.</summary>
        Public Sub Extract(ByVal destFileName As String)
            Using output As System.IO.FileStream = System.IO.File.Create(destFileName)
                m_entry.Extract(output)
            End Using
        End Sub
    End Class
End Namespace
