''' <summary>
''' Runs PELVELIN.Update.DoUpdate against throwaway folders under the temp directory. MakeFolders
''' writes a local Update.xml and a newer remote one, both with a rootdir pointing at a separate app
''' folder. Each test then checks the Update.vbs left in the local folder, the files copied there,
''' or the exception message. Several tests expect UpdateException because the finished script
''' cannot run here, yet still read Update.vbs afterwards. So DoUpdate must write the script before
''' it tries to start it.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' A new Guid per instance gives each xUnit test object its own root, which Dispose deletes, so
    ''' tests share no files.
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly mLocal As String = Path.Combine(mRoot, "local")
    Private ReadOnly mRemote As String = Path.Combine(mRoot, "remote")
    Private ReadOnly mApp As String = Path.Combine(mRoot, "app")
    Private ReadOnly mBin As String = AppDomain.CurrentDomain.BaseDirectory

    '* Makes the local and remote update folders; the local Update.xml is
    '* dated before the remote one, whose <update> takes the given attributes
    '* and elements.
    Private Sub MakeFolders(ByVal attributes As String, ByVal elements As String)
        Directory.CreateDirectory(mLocal)
        Directory.CreateDirectory(mRemote)
        ' Both files share this rootdir, so remote names resolve under mRemote and local names
        ' under mApp. For example, a.dll is copied from mRemote\a.dll to mApp\a.dll.
        Dim rootdir As String = "<rootdir remote=""" & mRemote & """ local=""" & mApp & """/>"
        File.WriteAllText(Path.Combine(mLocal, "Update.xml"), "<update>" & rootdir & "</update>")
        File.WriteAllText(Path.Combine(mRemote, "Update.xml"), "<update " & attributes & ">" & rootdir & elements & "</update>")
        ' The remote file is dated a year later, which makes it newer; with equal dates no script
        ' is written, as the second test shows.
        File.SetLastWriteTime(Path.Combine(mLocal, "Update.xml"), New DateTime(2020, 1, 1))
        File.SetLastWriteTime(Path.Combine(mRemote, "Update.xml"), New DateTime(2021, 1, 1))
    End Sub

    Private Function Script() As String
        Return File.ReadAllText(Path.Combine(mLocal, "Update.vbs"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mRoot) Then Directory.Delete(mRoot, True)
    End Sub

    <Fact>
    Public Sub DoUpdateWritesTheScriptAndCopiesFileUpdater()
        ' One element for each command: copy, mkdir, delete, rename and execute, each matched by
        ' one assertion below.
        MakeFolders("", "<file cmd=""copy"" remote=""a.dll"" local=""a.dll""/>" &
            "<file cmd=""mkdir"" local=""sub""/><file cmd=""delete"" local=""old.txt""/>" &
            "<file cmd=""rename"" local=""b.txt"" newname=""c.txt""/><file cmd=""execute"" remote=""setup.exe""/>")
        ' The distinct content shows that the local FileUpdater.exe was copied from the remote
        ' folder.
        File.WriteAllText(Path.Combine(mRemote, "FileUpdater.exe"), "new updater")

        '* The last step starts Update.vbs, which needs Windows Script Host:
        '* there is none on this machine, so DoUpdate fails there.
        Assert.Throws(Of PELVELIN.Update.UpdateException)(Sub() Call New PELVELIN.Update().DoUpdate(mLocal))

        Dim text As String = Script()
        Assert.Contains("fso.CopyFile """ & Path.Combine(mRemote, "a.dll") & """, """ & Path.Combine(mApp, "a.dll") & """", text)
        Assert.Contains("fso.CreateFolder """ & Path.Combine(mApp, "sub") & """", text)
        Assert.Contains("fso.DeleteFile """ & Path.Combine(mApp, "old.txt") & """", text)
        Assert.Contains("fso.Rename """ & Path.Combine(mApp, "b.txt") & """, ""c.txt""", text)
        ' The path is wrapped in quotes inside the VBScript string, giving
        ' WshShell.Run("""path""", 1, true), so a path with spaces stays one command.
        Assert.Contains("WshShell.Run(""""""" & Path.Combine(mRemote, "setup.exe") & """"""", 1, true)", text)
        ' The last CopyFile must replace the local Update.xml with the remote one, after every
        ' listed step.
        Assert.StartsWith("fso.CopyFile """ & Path.Combine(mRemote, "Update.xml") & """, """ & Path.Combine(mLocal, "Update.xml") & """",
            text.Substring(text.LastIndexOf("fso.CopyFile")))
        Assert.Equal("new updater", File.ReadAllText(Path.Combine(mLocal, "FileUpdater.exe")))
    End Sub

    <Fact>
    Public Sub NothingIsDoneWhenTheDatesAreEqualOrTheStationIsNotListed()
        MakeFolders("", "")
        File.SetLastWriteTime(Path.Combine(mRemote, "Update.xml"), New DateTime(2020, 1, 1))
        Call New PELVELIN.Update().DoUpdate(mLocal)
        Assert.False(File.Exists(Path.Combine(mLocal, "Update.vbs")))

        ' The stations value names no machine, so no script is written, but the local Update.xml
        ' still takes the remote date.
        MakeFolders("stations=""NOSUCHSTATION""", "")
        Call New PELVELIN.Update().DoUpdate(mLocal)
        Assert.False(File.Exists(Path.Combine(mLocal, "Update.vbs")))
        Assert.Equal(File.GetLastWriteTime(Path.Combine(mRemote, "Update.xml")), File.GetLastWriteTime(Path.Combine(mLocal, "Update.xml")))
    End Sub

    <Fact>
    Public Sub ErrorsComeBackAsUpdateException()
        Dim ex As Exception = Assert.Throws(Of PELVELIN.Update.UpdateException)(Sub() Call New PELVELIN.Update().DoUpdate(mLocal))
        Assert.StartsWith("Update failed! Cannot find local update file: " & Path.Combine(mLocal, "Update.xml"), ex.Message)

        MakeFolders("", "")
        ' The unclosed <update> makes the remote file invalid XML; this message has no "Update
        ' failed!" prefix.
        File.WriteAllText(Path.Combine(mRemote, "Update.xml"), "<update>")
        ex = Assert.Throws(Of PELVELIN.Update.UpdateException)(Sub() Call New PELVELIN.Update().DoUpdate(mLocal, mRemote, Nothing))
        Assert.StartsWith("Invalid update file: " & Path.Combine(mRemote, "Update.xml"), ex.Message)
    End Sub

    <Fact>
    Public Sub UnknownCommandsAreSkippedAndFilesWithoutCommandAreCopied()
        MakeFolders("", "<file cmd=""format"" local=""x""/><file remote=""a.dll"" local=""a.dll""/>")
        Assert.Throws(Of PELVELIN.Update.UpdateException)(Sub() Call New PELVELIN.Update().DoUpdate(mLocal))
        ' The trailing quote keeps this from matching other paths that begin with mApp\x.
        Assert.DoesNotContain(Path.Combine(mApp, "x"""), Script())
        ' A file element without cmd is handled as a copy.
        Assert.Contains("fso.CopyFile """ & Path.Combine(mRemote, "a.dll") & """", Script())
    End Sub

    <Fact>
    Public Sub TheCallbackComesAfterABackgroundUpdate()
        MakeFolders("", "")
        ' With equal dates, the background update does no work, so only the callback is tested;
        ' the 30 s limit bounds the wait.
        File.SetLastWriteTime(Path.Combine(mRemote, "Update.xml"), New DateTime(2020, 1, 1))
        Dim done As New System.Threading.ManualResetEvent(False)
        Call New PELVELIN.Update().DoUpdate(mLocal, Nothing, Nothing, Sub(result) done.Set())
        Assert.True(done.WaitOne(30000))
    End Sub

    <Fact>
    Public Sub ARestartUpdateEndsTheProgramAndStartsFileUpdater()
        MakeFolders("restart=""true"" startapp=""UpdateExample.exe""", "")
        File.Copy(Path.Combine(mBin, "FileUpdater.exe"), Path.Combine(mRemote, "FileUpdater.exe"))
        ' UpdateExample runs in its own process under mono because a restart update ends the
        ' program that called it.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(mBin, "UpdateExample.exe") & """ """ & mLocal & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim proc As Process = Process.Start(info)
        Assert.True(proc.WaitForExit(60000))
        Dim output As String = proc.StandardOutput.ReadToEnd()
        Assert.Contains("Updating UpdateExample files...", output)
        ' The program ends before printing "Update done." and exits with a nonzero code.
        Assert.DoesNotContain("Update done.", output)
        Assert.NotEqual(0, proc.ExitCode)
    End Sub
End Class
