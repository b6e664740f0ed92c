' Runs the built LauncherBBS.exe from folders of the tests' own against the stand-in patch server.
Public Class PatchServer
    Implements IDisposable

    ''' <summary>
    ''' Folder the test assembly runs from. LauncherBBS.exe, BBSOxygen.exe and patch-server.sh must
    ''' sit beside it, and every test copies from here.
    ''' </summary>
    Public Shared ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each fixture gets a fresh random temp folder that patch-server.sh serves, and tests compare
    ''' downloaded files against its contents byte for byte.
    ''' </summary>
    Public ReadOnly Served As String = NewFolder()

    ''' <summary>
    ''' Both files must exist in the served folder before the server starts. The served version is
    ''' "2.0", so a folder at "1.0" counts as outdated.
    ''' </summary>
    Public Sub New()
        File.Copy(Path.Combine(Built, "BBSOxygen.exe"), Path.Combine(Served, "BBSOxygen.exe"))
        File.WriteAllText(Path.Combine(Served, "version.txt"), "2.0")
        Control("start " + Served)
    End Sub

    ''' <summary>
    ''' Runs patch-server.sh through bash and blocks until the script exits, so the next step begins
    ''' only after start or stop has returned.
    ''' </summary>
    Public Shared Sub Control(args As String)
        Process.Start("bash", Path.Combine(Built, "patch-server.sh") + " " + args).WaitForExit()
    End Sub

    ''' <summary>
    ''' The random name keeps each test in an empty folder of its own, so runs do not see each
    ''' other's files.
    ''' </summary>
    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' xUnit disposes the class fixture after the class's tests finish, so the server is stopped
    ''' once, not after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Control("stop")
    End Sub
End Class

''' <summary>
''' With IClassFixture, xUnit creates one PatchServer, shares it among all these tests and passes it
''' to the constructor.
''' </summary>
Public Class LauncherTests
    Implements IClassFixture(Of PatchServer)

    Private ReadOnly server As PatchServer

    Public Sub New(server As PatchServer)
        Me.server = server
    End Sub

    Private Function Served(name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(server.Served, name))
    End Function

    Private Shared Function Run(folder As String) As String
        ' The launcher runs from the target folder, which is where the assertions expect it to
        ' find, write and start BBSOxygen.exe. File.Copy throws if a launcher is already there, so
        ' each folder is run once.
        File.Copy(Path.Combine(PatchServer.Built, "LauncherBBS.exe"), Path.Combine(folder, "LauncherBBS.exe"))
        Dim info As New ProcessStartInfo("mono", Path.Combine(folder, "LauncherBBS.exe")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using launcher = Process.Start(info)
            ' The started program shares this output, so reading to its end waits for it too.
            Return launcher.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The folder check on the last line proves the program started from the test folder rather
    ''' than from the served folder.
    ''' </summary>
    Private Sub AssertUpdatedAndStarted(folder As String, output As String)
        Assert.Contains("Update Complete", output)
        Assert.Equal(Served("version.txt"), File.ReadAllBytes(Path.Combine(folder, "version.txt")))
        Assert.Equal(Served("BBSOxygen.exe"), File.ReadAllBytes(Path.Combine(folder, "BBSOxygen.exe")))
        Assert.Contains("BBSOxygen started in " + folder, output)
    End Sub

    <Theory>
    <InlineData("1.0", 0)>
    <InlineData("2.0", 1)>
    Public Sub DownloadsWhenVersionOrSizeDiffers(version As String, extraBytes As Integer)
        Dim folder = PatchServer.NewFolder()
        File.WriteAllText(Path.Combine(folder, "version.txt"), version)
        ' The length is the served size plus extraBytes. With "1.0" and 0, only the version
        ' differs. With "2.0" and 1, the zero-filled file is one byte longer, so only the size
        ' differs.
        File.WriteAllBytes(Path.Combine(folder, "BBSOxygen.exe"), New Byte(Served("BBSOxygen.exe").Length + extraBytes - 1) {})
        AssertUpdatedAndStarted(folder, Run(folder))
    End Sub

    <Fact>
    Public Sub StartsWithoutDownloadWhenUpToDate()
        Dim folder = PatchServer.NewFolder()
        Dim names = {"version.txt", "BBSOxygen.exe"}
        ' A fixed past time. If either file were rewritten, its last write time would change, and
        ' the second loop would catch it.
        Dim installed As New DateTime(2020, 1, 1)
        For Each name In names
            File.Copy(Path.Combine(server.Served, name), Path.Combine(folder, name))
            File.SetLastWriteTimeUtc(Path.Combine(folder, name), installed)
        Next
        Dim output = Run(folder)
        Assert.DoesNotContain("Downloading New Version", output)
        For Each name In names
            Assert.Equal(installed, File.GetLastWriteTimeUtc(Path.Combine(folder, name)))
        Next
        Assert.Contains("BBSOxygen started in " + folder, output)
    End Sub

    <Fact>
    Public Sub FirstInstallDownloadsBothFiles()
        ' The folder is empty, so neither version.txt nor BBSOxygen.exe exists yet.
        Dim folder = PatchServer.NewFolder()
        AssertUpdatedAndStarted(folder, Run(folder))
    End Sub

    <Fact>
    Public Sub ClosesRunningBbsAtStartAndBbsOxygenBeforeDownload()
        ' Copies of /bin/sleep named BBS and BBSOxygen run for 60 seconds. The launcher should end
        ' both, so each must exit within 5 seconds.
        Dim others = PatchServer.NewFolder()
        Dim running = {"BBS", "BBSOxygen"}.Select(Function(name)
                                                     File.Copy("/bin/sleep", Path.Combine(others, name))
                                                     Return Process.Start(Path.Combine(others, name), "60")
                                                 End Function).ToArray()
        Try
            Dim output = Run(PatchServer.NewFolder())
            Assert.Contains("Close Down Existing Process", output)
            Assert.All(running, Sub(p) Assert.True(p.WaitForExit(5000)))
        Finally
            ' Kills any that are still running when an assertion fails, so they do not outlive the
            ' test.
            For Each p In running.Where(Function(q) Not q.HasExited)
                p.Kill()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub WithoutConnectionStartsInstalledProgram()
        Dim folder = PatchServer.NewFolder()
        File.WriteAllText(Path.Combine(folder, "version.txt"), "1.0")
        File.Copy(Path.Combine(server.Served, "BBSOxygen.exe"), Path.Combine(folder, "BBSOxygen.exe"))
        ' Stops the shared server. The Finally block restarts it for the other tests that use the
        ' same fixture.
        PatchServer.Control("stop")
        Try
            Dim output = Run(folder)
            Assert.Contains("No Internet Connection", output)
            Assert.DoesNotContain("Downloading New Version", output)
            Assert.Equal("1.0", File.ReadAllText(Path.Combine(folder, "version.txt")))
            Assert.Contains("BBSOxygen started in " + folder, output)
        Finally
            PatchServer.Control("start " + server.Served)
        End Try
    End Sub
End Class
