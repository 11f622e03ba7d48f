Imports System.IO
Imports GalvaRa
Imports Xunit

Public Class FileSysTests

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path.
    ''' </summary>
    Private ReadOnly msBase As String = Path.Combine(Path.GetTempPath(), "galvara-filesys-" & Guid.NewGuid().ToString("N"))

    <Fact>
    Public Sub GetPathReturnsTheFolderOfAFile()
        Assert.Equal("/tmp/My Files", FileSys.GetPath("/tmp/My Files/a.txt"))
        ' The last name is dropped even without an extension, and a relative path fails as a URI.
        Assert.Equal("/tmp", FileSys.GetPath("/tmp/Data"))
        Assert.Throws(Of UriFormatException)(Function() FileSys.GetPath("relative/a.txt"))
    End Sub

    <Fact>
    Public Sub DeletesReadOnlyFilesAndFolderTrees()
        Dim sFile = Path.Combine(msBase, "sub", "deeper", "locked.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, "x")
        File.SetAttributes(sFile, FileAttributes.ReadOnly)
        File.WriteAllText(Path.Combine(msBase, "top.txt"), "x")

        ' Without the recursive flag, a folder that is not empty is refused with this message.
        Dim ex = Assert.Throws(Of Exception)(Sub() FileSys.DeleteDirectory(msBase))
        Assert.Equal(String.Format("The path '{0}' for deletion is not empty!", msBase), ex.Message)

        ' A read-only file is still deleted, and deleting it again does not throw; the same holds
        ' for the folder below.
        FileSys.DeleteFile(sFile)
        Assert.False(File.Exists(sFile))
        FileSys.DeleteFile(sFile)

        FileSys.DeleteDirectory(msBase, True)
        Assert.False(Directory.Exists(msBase))
        FileSys.DeleteDirectory(msBase, True)
    End Sub

    <Fact>
    Public Sub MountAndUnmountANetworkDrive()
        Dim sRecord = Path.Combine(Environment.GetEnvironmentVariable("GALVARA_NET_DIR"), "Z_")
        FileSys.MountPath("//fileserver/share", "z", "bob", "secret", True)
        ' The stub records the drive as an upper-case letter with a colon, then the share, the
        ' user, and yes for the last flag.
        Assert.Equal("Z:|//fileserver/share|bob|yes", File.ReadAllText(sRecord).Trim())
        FileSys.UnmountPath("Z")
        Assert.False(File.Exists(sRecord))
    End Sub

End Class
