Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

Public Class ZipBuilderTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder under the temp path for each test instance; Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "zbtest-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Root, True)
    End Sub

    ' docs holds a.txt (5 bytes), sub/b.txt (3 bytes) and the empty folder empty.
    Private Function MakeFolder() As String
        Dim docs As String = Path.Combine(m_Root, "docs")
        Directory.CreateDirectory(Path.Combine(docs, "sub"))
        Directory.CreateDirectory(Path.Combine(docs, "empty"))
        File.WriteAllText(Path.Combine(docs, "a.txt"), "hello")
        File.WriteAllText(Path.Combine(docs, "sub", "b.txt"), "abc")
        Return docs
    End Function

    Private Function MakeArchive(ByVal password As String) As String
        Dim docs As String = MakeFolder()
        Dim archive As String = Path.Combine(m_Root, "docs.zip")
        Dim zip As New ZipBuilder(archive, password, 9)
        zip.AddDirectory(docs)
        zip.Close()
        Return archive
    End Function

    <Fact>
    Public Sub ArchiveOfAFolderUnpacksToTheSameFiles()
        Dim out As New DirectoryInfo(Path.Combine(m_Root, "out"))
        Dim written As Integer = ZipBuilder.DecompressZipFile(New FileInfo(MakeArchive("pw")), out, "pw")

        ' 8 is the count of bytes written: 5 from a.txt plus 3 from sub/b.txt.
        Assert.Equal(8, written)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(out.FullName, "docs", "a.txt")))
        Assert.Equal("abc", File.ReadAllText(Path.Combine(out.FullName, "docs", "sub", "b.txt")))
        ' The empty folder survives the round trip, so it must be stored as its own entry.
        Assert.True(Directory.Exists(Path.Combine(out.FullName, "docs", "empty")))
    End Sub

    ' A folder directly under a drive root has a base that ends in a separator.
    <Fact>
    Public Sub ABaseEndingInASeparatorKeepsWholeEntryNames()
        Dim archive As String = Path.Combine(m_Root, "root.zip")
        Dim zip As New ZipBuilder(archive)
        zip.BasePath = m_Root & Path.DirectorySeparatorChar
        zip.AddDirectory(MakeFolder())
        zip.Close()
        Dim listed As New ZipBuilder()
        listed.Load(archive, Nothing)
        ' Even with a trailing separator on the base, the first entry keeps its leading "docs/".
        Assert.Equal("docs/a.txt", listed.Files(0).Name)
    End Sub

    <Fact>
    Public Sub AWrongPasswordLeavesNoFileOpen()
        Dim archive As New FileInfo(MakeArchive("pw"))
        Dim out As New DirectoryInfo(Path.Combine(m_Root, "out"))
        Assert.ThrowsAny(Of Exception)(Function() ZipBuilder.DecompressZipFile(archive, out, "bad"))
        ' Reopening the archive right after the failed attempt shows it was released. Overwrite is
        ' on because the failed attempt may already have written files.
        Assert.Equal(8, ZipBuilder.DecompressZipFile(archive, out, "pw", True))
    End Sub

    <Fact>
    Public Sub UnpackingKeepsExistingFilesUnlessOverwrite()
        Dim archive As New FileInfo(MakeArchive(Nothing))
        Dim out As New DirectoryInfo(Path.Combine(m_Root, "out"))
        Dim existing As String = Path.Combine(out.FullName, "docs", "a.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(existing))
        File.WriteAllText(existing, "old")

        ' Without overwrite the existing a.txt is skipped, so only sub/b.txt's 3 bytes are
        ' counted.
        Assert.Equal(3, ZipBuilder.DecompressZipFile(archive, out, Nothing))
        Assert.Equal("old", File.ReadAllText(existing))
        Assert.Equal(8, ZipBuilder.DecompressZipFile(archive, out, Nothing, True))
        Assert.Equal("hello", File.ReadAllText(existing))
    End Sub

    <Fact>
    Public Sub UnpackingSkipsEntriesLeadingOutsideTheTarget()
        Dim archive As String = Path.Combine(m_Root, "evil.zip")
        Using zip As New ZipOutputStream(File.Create(archive))
            ' An entry name climbing out of the target folder; unpacking must write 0 bytes and
            ' leave no evil.txt beside out.
            zip.PutNextEntry(New ZipEntry("../evil.txt"))
            zip.Write(New Byte() {1, 2}, 0, 2)
        End Using

        Assert.Equal(0, ZipBuilder.DecompressZipFile(New FileInfo(archive), New DirectoryInfo(Path.Combine(m_Root, "out")), Nothing))
        Assert.False(File.Exists(Path.Combine(m_Root, "evil.txt")))
    End Sub

    <Fact>
    Public Sub UnpackingAMissingArchiveIsRefused()
        ' A missing archive raises ArgumentException here, while Load raises ApplicationException
        ' for the same case.
        Assert.Throws(Of ArgumentException)(Sub() ZipBuilder.DecompressZipFile(New FileInfo(Path.Combine(m_Root, "none.zip")), New DirectoryInfo(m_Root), Nothing))
    End Sub

    <Fact>
    Public Sub LoadListsAnArchivesEntries()
        Dim archive As String = MakeArchive("pw")
        Dim zip As New ZipBuilder()
        zip.Load(archive, "pw")

        Assert.Equal(2, zip.FileCount)
        ' Only the empty folder counts as a directory; sub shows up only inside b.txt's path.
        Assert.Equal(1, zip.DirectoryCount)
        Assert.Equal(8, zip.TotalSize)
        ' Calling Load with no arguments on the same builder reports 4 files, not the 2 reported
        ' before.
        zip.Load()
        Assert.Equal(4, zip.FileCount)
        Assert.Throws(Of ApplicationException)(Sub() zip.Load(Path.Combine(m_Root, "none.zip"), Nothing))
    End Sub

    <Fact>
    Public Sub AnExistingArchiveIsReplacedOnlyWithOverwrite()
        Dim archive As String = MakeArchive(Nothing)
        Dim before() As Byte = File.ReadAllBytes(archive)

        ' With overwrite False, the constructor throws on an existing file and the archive's bytes
        ' stay as they were.
        Assert.Throws(Of ApplicationException)(Function() New ZipBuilder(archive, Nothing, 5, False))
        Assert.Equal(before, File.ReadAllBytes(archive))

        ' With overwrite True, creating and closing the builder replaces the archive even though
        ' nothing is added.
        Dim zip As New ZipBuilder(archive, Nothing, 5, True)
        zip.Close()
        Assert.NotEqual(before, File.ReadAllBytes(archive))
    End Sub

End Class
