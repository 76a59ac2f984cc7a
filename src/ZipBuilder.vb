' Writes zip archives through SharpZipLib, and can also list or extract existing ones. The
' constructor that takes an archive path creates the file and opens m_OutputStream. AddFile,
' AddFiles, AddDirectory and AddDirectories then feed that stream one entry at a time. Close must
' come last, so that the archive is finished and the file handle released. AddDirectory fixes
' m_BasePath on first use, and MakeRelative strips that base to name each entry, while Load reads
' an existing archive's entries into the same lists and the shared DecompressZipFile extracts
' without any instance state.
Imports System
Imports System.IO

Imports ICSharpCode

Public Class ZipBuilder

    ''' <summary>
    ''' Sum of the byte lengths of added files, or, after Load, of the uncompressed sizes of the
    ''' file entries read.
    ''' </summary>
    Private m_TotalSize As Int32

    ''' <summary>
    ''' Read only when m_Buffer is first allocated, so changes made through BufferSize after the
    ''' first added file have no effect.
    ''' </summary>
    Private m_BufferSize As Int32 = 4096

    Private m_ArchivePath As String

    ''' <summary>
    ''' Prefix removed from full paths to form entry names; while it is empty, AddDirectory sets it
    ''' from the first directory it receives.
    ''' </summary>
    Private m_BasePath As String = ""

    Private m_Password As String = ""

    Private m_CompressionLevel As Int32

    Private m_Overwrite As Boolean = True


    ''' <summary>
    ''' 如果遇到空目录，是否都添加到压缩包中，默认为添加
    ''' </summary>
    Private m_AddEmptyDirectoryEntries As Boolean = True


    ''' <summary>
    ''' AddDirectory stores path strings here: a relative name with a trailing slash for empty
    ''' folders, the full path otherwise. Load stores ZipEntry objects instead.
    ''' </summary>
    Private m_Directories As ArrayList

    ''' <summary>
    ''' AddFile stores full source paths here, while Load stores ZipEntry objects.
    ''' </summary>
    Private m_Files As ArrayList

    Private m_Buffer() As Byte

    ''' <summary>
    ''' One checksum object serves every file and is reset before each entry.
    ''' </summary>
    Private m_Crc32 As New SharpZipLib.Checksum.Crc32

    Private m_ZipFileStream As FileStream

    ''' <summary>
    ''' Exists only while Load runs; Load's Finally closes and clears it.
    ''' </summary>
    Private m_InputStream As SharpZipLib.Zip.ZipInputStream

    Private m_OutputStream As SharpZipLib.Zip.ZipOutputStream

#Region "Public Constructors"

    ''' <summary>
    ''' Creates only the lists and no output stream, so an instance built this way suits Load rather
    ''' than the Add methods.
    ''' </summary>
    Public Sub New()
        m_Directories = New ArrayList
        m_Files = New ArrayList
    End Sub

    ''' <summary>
    ''' Opens the archive for writing at once. With overwrite False, an existing file aborts the
    ''' constructor before anything is touched; otherwise File.Create truncates it. The password and
    ''' compression level reach the output stream only here, so later changes to CompressionLevel
    ''' are not applied to it.
    ''' </summary>
    Public Sub New(ByVal archivePath As String, Optional ByVal password As String = Nothing, Optional ByVal compressionLevel As Int32 = 5, Optional ByVal overwrite As Boolean = False)
        m_ArchivePath = archivePath
        m_Password = password
        m_CompressionLevel = compressionLevel
        m_Overwrite = overwrite

        If Not m_Overwrite Then
            If File.Exists(archivePath) Then Throw New ApplicationException(String.Format("文件：{0}已经存在", archivePath))
        End If


        m_Directories = New ArrayList
        m_Files = New ArrayList


        Try
            m_ZipFileStream = File.Create(m_ArchivePath)
            m_OutputStream = New SharpZipLib.Zip.ZipOutputStream(m_ZipFileStream)
            m_OutputStream.Password = m_Password
            m_OutputStream.SetLevel(m_CompressionLevel)

        Catch ex As Exception
            Throw New ApplicationException("创建压缩文件时发生错误", ex)
        End Try
    End Sub

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Streams one file into a new entry named by MakeRelative. Missing paths and the archive file
    ''' itself (compared case-insensitively) are skipped, so a directory that contains the archive
    ''' does not add it to itself. A file is recorded in m_Files only after it is read to the end;
    ''' any exception leaves it unrecorded, and the Finally still closes it.
    ''' </summary>
    Public Sub AddFile(ByVal filePath As String)

        If (File.Exists(filePath)) AndAlso filePath.ToLower <> m_ArchivePath.ToLower Then

            If m_Buffer Is Nothing Then
                ' VB array bounds are inclusive, so a BufferSize of 4096 gives 4097 bytes; the
                ' read below asks for Length - 1, which is 4096.
                ReDim m_Buffer(m_BufferSize)
            End If

            Dim infile As FileStream

            Dim cnt As Int32
            Dim bytesRead As Int32

            Try
                infile = File.OpenRead(filePath)
                m_TotalSize += infile.Length

                Dim relativeName As String = MakeRelative(filePath)

                Dim itemZEntry As New SharpZipLib.Zip.ZipEntry(relativeName)
                itemZEntry.DateTime = DateTime.Now
                itemZEntry.Size = infile.Length

                ' The checksum object is shared, so it must start from zero for each entry.
                m_Crc32.Reset()

                Me.m_OutputStream.PutNextEntry(itemZEntry)

                While True
                    cnt = infile.Read(m_Buffer, 0, m_Buffer.Length - 1)
                    If cnt = 0 Then
                        Exit While
                    End If

                    bytesRead += cnt
                    m_Crc32.Update(New ArraySegment(Of Byte)(m_Buffer, 0, cnt))

                    ' Updated after every chunk, so after the last chunk it holds the CRC of the
                    ' whole file.
                    itemZEntry.Crc = m_Crc32.Value
                    m_OutputStream.Write(Me.m_Buffer, 0, cnt)


                End While
                m_Files.Add(filePath)

            Catch ex As Exception


            Finally
                If infile IsNot Nothing Then
                    infile.Close()
                End If
            End Try
        End If
    End Sub


    Public Sub AddFiles(ByVal files() As String)
        For Each s As String In files
            Me.AddFile(s)
        Next
    End Sub

    Public Sub AddDirectory(ByVal dir As String)
        ' Only the first call sets the base, to the parent of the given folder, so entry names
        ' keep that folder. With C:\data\logs the base is C:\data, and C:\data\logs\a.txt becomes
        ' logs\a.txt.
        If m_BasePath = "" Then m_BasePath = New DirectoryInfo(dir).Parent.FullName

        Dim files() As String = Directory.GetFiles(dir)
        Dim dirs() As String = Directory.GetDirectories(dir)


        ' A folder with neither files nor subfolders gets an entry of its own, which the trailing
        ' slash marks as a directory. Non-empty folders get no entry and appear only through their
        ' contents.
        If files.Length < 1 AndAlso dirs.Length < 1 Then
            If m_AddEmptyDirectoryEntries Then
                Dim relativeName As String = MakeRelative(dir) & "/"
                Dim itemZEntry As New SharpZipLib.Zip.ZipEntry(relativeName)
                Me.m_OutputStream.PutNextEntry(itemZEntry)
                m_Directories.Add(relativeName)
            End If
            Exit Sub
        End If

        ' Files are added before the recursion into subfolders, so each folder's files come before
        ' its children's in the archive.
        m_Directories.Add(dir)

        For Each f As String In files
            Me.AddFile(f)
        Next

        For Each d As String In dirs
            Me.AddDirectory(d)
        Next
    End Sub

    Public Sub AddDirectories(ByVal directories() As String)
        For Each s As String In directories
            Me.AddDirectory(s)
        Next
    End Sub

    ''' <summary>
    ''' Finish writes the zip's closing records before the streams close, so an archive whose Close
    ''' is never called stays incomplete. The output stream must exist, so this applies only to
    ''' instances built with an archive path.
    ''' </summary>
    Public Sub Close()
        If m_InputStream IsNot Nothing Then
            m_InputStream.Close()
        End If

        Me.m_OutputStream.Finish()
        Me.m_OutputStream.Close()
        Me.m_OutputStream = Nothing

        Me.m_ZipFileStream.Close()
        Me.m_ZipFileStream = Nothing
    End Sub

#End Region

#Region "Private Function"

    ''' <summary>
    ''' A path under m_BasePath loses the base and the separator after it; any other path is reduced
    ''' to its file name. For example, base C:\data (length 7) and C:\data\logs\a.txt give
    ''' Substring(8) = logs\a.txt. The prefix test ignores case, and TrimEnd makes a base that ends
    ''' in a separator behave the same way.
    ''' </summary>
    Private Function MakeRelative(ByVal path2Make As String) As String

        If (path2Make Is Nothing) Then
            Throw New ArgumentNullException("path2Make", "参数不能为空（Null）")
        End If

        If path2Make.ToLower.StartsWith(m_BasePath.ToLower) Then
            Return path2Make.Substring(m_BasePath.TrimEnd(Path.DirectorySeparatorChar).Length + 1)
        Else
            Return Path.GetFileName(path2Make)
        End If

    End Function
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Reads every entry header of m_ArchivePath from the start and appends it to the lists;
    ''' nothing is cleared first, so a second call adds the entries again and grows TotalSize.
    ''' Folder entries go to Directories, and file entries go to Files with their sizes summed.
    ''' </summary>
    Public Sub Load()
        If m_ArchivePath Is Nothing OrElse Not File.Exists(m_ArchivePath) Then
            Throw New ApplicationException("指定的压缩文件不存在。")
        End If

        Try
            If Not m_InputStream Is Nothing Then
                Me.m_InputStream.CloseEntry()
                Me.m_InputStream.Close()
            End If

            Me.m_InputStream = New SharpZipLib.Zip.ZipInputStream(File.OpenRead(m_ArchivePath))
            m_InputStream.Password = m_Password

            Dim entry As SharpZipLib.Zip.ZipEntry = m_InputStream.GetNextEntry

            Do Until entry Is Nothing

                If (entry.IsDirectory) Then
                    m_Directories.Add(entry)
                Else
                    m_Files.Add(entry)
                    m_TotalSize += entry.Size
                End If

                entry = m_InputStream.GetNextEntry
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            Me.m_InputStream.Close()
            Me.m_InputStream = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the archive path and password, then runs Load.
    ''' </summary>
    Public Sub Load(ByVal archive As String, ByVal password As String)
        m_ArchivePath = archive
        m_Password = password
        Load()
    End Sub

    ''' <summary>
    ''' Extracts every entry that can be decompressed under extractTo and returns the total number
    ''' of bytes written, not the number of files. Existing files are replaced only when overWrite
    ''' is True and are otherwise left unchanged.
    ''' </summary>
    Public Shared Function DecompressZipFile(ByVal archive As FileInfo, ByVal extractTo As DirectoryInfo, ByVal strExtractPassword As String, Optional ByVal overWrite As Boolean = False) As Int32

        Const BUFFER_SIZE As Int32 = 2048
        Dim intFile As Int32
        Dim intLoop As Int32
        Dim outFile As FileStream
        Dim bytes(BUFFER_SIZE) As Byte
        Dim zInput As SharpZipLib.Zip.ZipInputStream
        Dim zEntity As SharpZipLib.Zip.ZipEntry
        Dim strFileName As String
        Dim parentPath As String
        Dim cnt As Int32 = BUFFER_SIZE


        If archive Is Nothing OrElse Not archive.Exists Then
            Throw New ArgumentException("指定的压缩文件不存在。", "archive")
        End If

        If extractTo Is Nothing Then
            Throw New ArgumentException("解压缩路径不能为空。", "extractTo")
        End If

        Try

            ' The trailing separator stops a sibling such as C:\output from passing the prefix
            ' test for C:\out.
            Dim rootPath As String = System.IO.Path.GetFullPath(extractTo.FullName)
            If Not rootPath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                rootPath &= System.IO.Path.DirectorySeparatorChar.ToString()
            End If

            zInput = New SharpZipLib.Zip.ZipInputStream(File.OpenRead(archive.FullName))
            zInput.Password = strExtractPassword
            zEntity = zInput.GetNextEntry

            Do Until zEntity Is Nothing

                If zInput.CanDecompressEntry Then

                    ' GetFullPath resolves .. segments, so an entry such as ..\x.txt lands outside
                    ' rootPath and the check below skips it.
                    strFileName = System.IO.Path.GetFullPath(System.IO.Path.Combine(extractTo.FullName, zEntity.Name))

                    If strFileName.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then

                        ' Parent folders are created on demand, so extraction does not depend on
                        ' the archive having separate directory entries.
                        parentPath = Directory.GetParent(strFileName).FullName

                        If Not Directory.Exists(parentPath) Then
                            Directory.CreateDirectory(parentPath)
                        End If

                        If Not zEntity.IsDirectory Then

                            If (File.Exists(strFileName) And overWrite) Or Not File.Exists(strFileName) Then

                                outFile = File.Create(strFileName)

                                Do
                                    ' Read returns this entry's decompressed bytes, and 0 at its
                                    ' end, which ends the copy.
                                    cnt = zInput.Read(bytes, 0, bytes.Length)
                                    If cnt <= 0 Then
                                        Exit Do
                                    End If
                                    outFile.Write(bytes, 0, cnt)
                                    intLoop += cnt
                                Loop

                                outFile.Close()


                            End If
                        End If
                    End If
                End If

                zEntity = zInput.GetNextEntry
                intFile += 1

            Loop

            Return intLoop

        Catch ex As Exception
            Throw ex
        Finally
            If outFile IsNot Nothing Then outFile.Close()
            zInput.Close()
        End Try
    End Function

#End Region

#Region "Pubilc Properties"

    ''' <summary>
    ''' Returns the live list, so changes made by callers also change DirectoryCount.
    ''' </summary>
    Public ReadOnly Property Directories() As ArrayList
        Get
            Return m_Directories
        End Get
    End Property


    Public ReadOnly Property Files() As ArrayList
        Get
            Return m_Files
        End Get
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    Public Property CompressionLevel() As Int32
        Get
            Return m_CompressionLevel
        End Get
        Set(ByVal Value As Int32)
            m_CompressionLevel = Value
        End Set
    End Property
    ''' <summary>
    ''' Checked only by the constructor, so setting it afterwards changes nothing for the archive
    ''' already open.
    ''' </summary>
    Public Property Overwrite() As Boolean
        Get
            Return m_Overwrite
        End Get
        Set(ByVal Value As Boolean)
            m_Overwrite = Value
        End Set
    End Property

    Public Property AddEmptyDirectoryEntries() As Boolean
        Get
            Return m_AddEmptyDirectoryEntries
        End Get
        Set(ByVal Value As Boolean)
            m_AddEmptyDirectoryEntries = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this before AddDirectory stops it from deriving a base of its own.
    ''' </summary>
    Public Property BasePath() As String
        Get
            Return m_BasePath
        End Get
        Set(ByVal Value As String)
            m_BasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect only before the first file is added, since the buffer is allocated once.
    ''' </summary>
    Public Property BufferSize() As Int32
        Get
            Return m_BufferSize
        End Get
        Set(ByVal Value As Int32)
            m_BufferSize = Value
        End Set
    End Property

    Public ReadOnly Property FileCount() As Int32
        Get
            Return m_Files.Count
        End Get
    End Property

    Public ReadOnly Property TotalSize() As Int32
        Get
            Return m_TotalSize
        End Get
    End Property

    Public ReadOnly Property DirectoryCount() As Int32
        Get
            Return m_Directories.Count
        End Get
    End Property

#End Region

End Class
