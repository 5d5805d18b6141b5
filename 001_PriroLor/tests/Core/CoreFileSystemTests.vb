Imports System.IO
Imports Fs = PriroLor.IO.FileSystem.FileSystem

Public Class CoreFileSystemTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder under the temp
    ''' path, and Dispose removes it.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "core-fs-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Gate.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(root) Then Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreCreatedWrittenReadAndDeleted()
        Dim fs As New Fs()
        Dim dir = Path.Combine(root, "a", "b")
        Dim file = Path.Combine(dir, "note.txt")
        ' Both missing levels, a and b, are created in one call.
        Assert.True(fs.CreateDirectory(dir))
        Assert.True(fs.DirectoryExist(dir))
        Assert.True(fs.CreateFile(file))
        Assert.True(fs.WriteFile(file, "uno"))
        ' The third argument appends instead of overwriting.
        Assert.True(fs.WriteFile(file, "-due", True))
        Dim text As String = Nothing
        Assert.True(fs.ReadFile(file, text))
        Assert.Equal("uno-due", text)
        ' Writing bytes without append replaces the text written before; the next write then
        ' appends 3 after 1, 2.
        Assert.True(fs.WriteFile(file, New Byte() {1, 2}))
        Assert.True(fs.WriteFile(file, New Byte() {3}, True))
        Assert.Equal(New Byte() {1, 2, 3}, fs.ReadFileToByte(file))
        Dim bytes As Byte() = Nothing
        Assert.True(fs.ReadFile(file, bytes))
        Assert.Equal(3, bytes.Length)
        Assert.True(fs.DeleteFile(file))
        Assert.False(fs.FileExist(file))
        ' Deleting a file that is no longer there still reports success.
        Assert.True(fs.DeleteFile(file))
    End Sub

    <Fact>
    Public Sub MissingFilesAreNeitherCreatedByWritesNorRead()
        Dim fs As New Fs()
        Dim file = Path.Combine(root, "missing.txt")
        ' WriteFile does not create a missing file; it returns False.
        Assert.False(fs.WriteFile(file, "x"))
        Assert.False(fs.WriteFile(file, New Byte() {1}))
        Assert.False(fs.FileExist(file))
        Dim text As String = "old"
        ' A failed read still resets the output: "old" becomes "", and the byte array becomes
        ' empty instead of staying Nothing.
        Assert.False(fs.ReadFile(file, text))
        Assert.Equal("", text)
        Dim bytes As Byte() = Nothing
        Assert.False(fs.ReadFile(file, bytes))
        Assert.Empty(bytes)
        Assert.Equal("", fs.ReadFile(file))
        Assert.Empty(fs.ReadFileToByte(file))
        Assert.False(fs.FileExist(Nothing))
        ' CreateFile does not create a missing parent folder.
        Assert.False(fs.CreateFile(Path.Combine(root, "no-dir", "f.txt")))
    End Sub

    <Fact>
    Public Sub CreateKeepsAnExistingFileAndWritesNeedText()
        Dim fs As New Fs()
        Dim file = Path.Combine(root, "keep.txt")
        fs.CreateDirectory(root)
        fs.CreateFile(file)
        fs.WriteFile(file, "kept")
        ' CreateFile on an existing file succeeds and keeps the file's content.
        Assert.True(fs.CreateFile(file))
        ' Nothing is refused as text, and the file stays as it was.
        Assert.False(fs.WriteFile(file, CStr(Nothing)))
        Assert.Equal("kept", fs.ReadFile(file))
        ' FileExist is False for a folder path.
        Assert.False(fs.FileExist(root))
    End Sub

    <Fact>
    Public Sub DeleteAllRemovesTopLevelFilesMatchingThePattern()
        Dim fs As New Fs()
        Dim subDir = Path.Combine(root, "sub")
        fs.CreateDirectory(subDir)
        For Each name In {"a.log", "b.log", "c.txt", Path.Combine("sub", "d.log")}
            fs.CreateFile(Path.Combine(root, name))
        Next
        ' The pattern applies only to files directly in root, so sub's d.log survives.
        Assert.True(fs.DeleteAll(root, "*.log"))
        Assert.Equal({"c.txt"}, Directory.GetFiles(root).Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.True(fs.FileExist(Path.Combine(subDir, "d.log")))
        ' With no pattern every top-level file is deleted, but the subfolder stays.
        Assert.True(fs.DeleteAll(root))
        Assert.Empty(Directory.GetFiles(root))
        Assert.True(fs.DirectoryExist(subDir))
        ' A missing folder counts as nothing to delete and returns True.
        Assert.True(fs.DeleteAll(Path.Combine(root, "none")))
    End Sub
End Class
