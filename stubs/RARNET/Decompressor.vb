' Stand-in for the RARNET library, which no registry serves: only what AspxZip calls, handing the
' real work on to SharpCompress's RarArchive.
Imports System.IO
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports SharpCompress.Common
Imports SharpCompress.Readers

Public Class Decompressor

    Public Class RAREntry
        Public UnpSize As Long
    End Class

    Public Event OnUnpack(ByVal entry As RAREntry)

    Private m_ArchivePath As String
    Private m_Password As String

    Public Sub New(ByVal archivePath As String, ByVal password As String)
        m_ArchivePath = archivePath
        m_Password = password
    End Sub

    ''' <summary>
    ''' Writes every file of the archive under destination, with its folders, and raises OnUnpack
    ''' once for each file written.
    ''' </summary>
    Public Sub UnPackAll(ByVal destination As String)
        Directory.CreateDirectory(destination)
        Using archive As RarArchive = RarArchive.Open(m_ArchivePath, New ReaderOptions With {.Password = m_Password})
            For Each item As RarArchiveEntry In archive.Entries
                If Not item.IsDirectory Then
                    item.WriteToDirectory(destination, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                    RaiseEvent OnUnpack(New RAREntry With {.UnpSize = item.Size})
                End If
            Next
        End Using
    End Sub

End Class
