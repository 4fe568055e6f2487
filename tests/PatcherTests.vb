' Runs the built PatchFE208.exe under Mono in a stand-in C: drive, as its user runs it.
Public Class PatcherTests
    ''' <summary>
    ''' Four levels above the build output folder; both the served files and the patcher's exe path
    ''' are resolved from it.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../"))
    Shared ReadOnly Files As String = Path.Combine(Root, "stubs/DownloadServer/files")
    Const Fennotra = "C:\Program Files\Fennotra", Port = "8608"

    Shared Sub New()
        ' The shared constructor starts one download server before the first test. Main never
        ' returns, and IsBackground lets the test process exit past it.
        Dim server As New Threading.Thread(Sub() DownloadServer.Program.Main({Files, Port}))
        server.IsBackground = True
        server.Start()
    End Sub

    ' Lays out the drive in a new folder, runs the patcher, closes its box; returns the folder and the box's text.
    Shared Function Run(install As String, marker As Boolean, Optional proxyPort As String = Port) As (Dir As String, Message As String)
        ' Each run gets its own temporary folder as the patcher's working directory, so runs share
        ' no files.
        Dim dir = Directory.CreateTempSubdirectory().FullName
        If install IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(dir, Fennotra, install))
            File.WriteAllText(Path.Combine(dir, Fennotra, install & "\FE2.exe"), "old")
        End If
        If marker Then File.WriteAllText(Path.Combine(dir, "C:\Windows\fim2ilah\fimanneetahdith.txt"), "")
        ' Mono's trace writes a line to standard output when MessageBox.Show is entered. The loop
        ' below reads until that line, and Run returns it as the box's text.
        Dim start As New ProcessStartInfo("mono", {"--trace=M:System.Windows.Forms.MessageBox:Show", Path.Combine(Root, "src/bin/Debug/net48/PatchFE208.exe")})
        start.WorkingDirectory = dir
        start.Environment("http_proxy") = "http://127.0.0.1:" & proxyPort
        start.RedirectStandardOutput = True
        Using patcher = Process.Start(start)
            Dim line = patcher.StandardOutput.ReadLine()
            Do Until line.Contains("MessageBox:Show")
                line = patcher.StandardOutput.ReadLine()
            Loop
            ' Waits until a window titled "Fahras 2.08" exists, then presses Return to close it;
            ' otherwise the patcher stays blocked and the 20-second wait fails.
            Process.Start("xdotool", {"search", "--sync", "--name", "Fahras 2.08"}).WaitForExit()
            Process.Start("xdotool", {"key", "Return"}).WaitForExit()
            Assert.True(patcher.WaitForExit(20000))
            Return (dir, line)
        End Using
    End Function

    <Theory>
    <InlineData("Fahras Ijtihadat 2", "reg version.exe")>
    <InlineData("Fahras Ijtihadat 2 wd", "wd version.exe")>
    Sub InstallsTheBuildForItsFolder(install As String, build As String)
        Dim result = Run(install, True)
        Assert.Contains("successfully installed", result.Message)
        ' The installed FE2.exe must match the build served for that folder, not the "old" text
        ' Run wrote.
        Assert.Equal(File.ReadAllText(Path.Combine(Files, "FE/patch 2.08", build)), File.ReadAllText(Path.Combine(result.Dir, Fennotra, install & "\FE2.exe")))
        Assert.False(File.Exists(Path.Combine(result.Dir, Fennotra, install & "\FE2mom.exe")))
    End Sub

    <Theory>
    <InlineData(Nothing, True)>
    <InlineData("Fahras Ijtihadat 2", False)>
    Sub WithoutAValidInstallationWritesNothing(install As String, marker As Boolean)
        Dim result = Run(install, marker)
        Assert.Contains("Cannot locate", result.Message)
        ' The counts equal just what Run laid out, so any entry the patcher added would raise
        ' them.
        Assert.Equal(If(install Is Nothing, 1, 3), Directory.GetFileSystemEntries(result.Dir, "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Sub WithTheServerUnreachableKeepsFE2()
        ' Port 1 points the proxy away from the download server's port, so the patcher cannot
        ' reach it.
        Dim result = Run("Fahras Ijtihadat 2", True, "1")
        Assert.Contains("Connection error", result.Message)
        Assert.Equal("old", File.ReadAllText(Path.Combine(result.Dir, Fennotra, "Fahras Ijtihadat 2\FE2.exe")))
    End Sub
End Class
