' Runs check_3ware.exe as Nagios does, under mono, against the tw_cli.exe stand-in in a folder of
' the test's own, and checks the status line and the exit code.
Public Class PluginTests
    Implements IDisposable

    Private ReadOnly plugin As String = Built("src", "check_3ware.exe")
    ''' <summary>
    ''' Each test gets a fresh instance and so an empty folder of its own, which Dispose deletes
    ''' along with the stub and reports written into it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("check3ware").FullName

    ''' <summary>
    ''' The unit u1 is VERIFYING and the disk p2 is NOT-PRESENT, yet HealthyStatus still reads OK
    ''' with exit code 0 and has no entry for p2.
    ''' </summary>
    Private Const Healthy As String =
"/c0 Model = 9650SE-8LPML
/c0 Available Memory = 224MB
/c0 Number of Units = 2
/c0 Not Optimal Units = 0
u0    RAID-5    OK         -   -   64K   931.303   RiW   ON
u1    RAID-1    VERIFYING  -   12  -     465.651   RiW   ON
p0    OK            u0   465.76 GB   976773168   SN-A
p1    OK            u1   465.76 GB   976773168   SN-B
p2    NOT-PRESENT   -    -           -           -
"
    Private Const HealthyStatus As String = "RAID OK: Ctrl: 9650SE-8LPML (224MB) - Unit u0 [RAID-5] Status: OK - Unit u1 [RAID-1] Status: VERIFYING - Disk p0 [u0] Status: OK - Disk p1 [u1] Status: OK"

    ' The net48 output of the project in the given folder, in the configuration the tests were built in.
    Private Shared Function Built(project As String, exe As String) As String
        ' For example, ".../tests/bin/Debug/net10.0/" becomes ".../src/bin/Debug/net48/", and exe
        ' is appended directly after the trailing separator.
        Return AppContext.BaseDirectory.Replace("tests/bin", project & "/bin").Replace("net10.0", "net48") & exe
    End Function

    Private Function Run(report As String, ParamArray args As String()) As (Output As String, Code As Integer)
        ' File.Copy does not overwrite, so Run can be called only once per test and only before
        ' anything named tw_cli.exe is placed in the folder.
        File.Copy(Built("stubs", "tw_cli.exe"), Path.Combine(folder, "tw_cli.exe"))
        ' With Nothing, no c0.txt is written, so the stub answers only for reports the test wrote
        ' itself.
        If report IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "c0.txt"), report)
        Return Start(args.Prepend("path=" & folder).ToArray())
    End Function

    Private Function Start(ParamArray args As String()) As (Output As String, Code As Integer)
        Dim info As New ProcessStartInfo("mono", args.Prepend(plugin)) With {.RedirectStandardOutput = True}
        ' The plugin names the stub as "folder\tw_cli.exe" (see the File-not-found case), which
        ' mono resolves only with IOMAP on.
        info.Environment("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' Reading all output before WaitForExit keeps a full pipe from blocking the child.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Trim drops the CR LF that ends the status line.
            Return (output.Trim(), p.ExitCode)
        End Using
    End Function

    <Fact>
    Public Sub HealthyControllerIsOk()
        Assert.Equal((HealthyStatus, 0), Run(Healthy))
    End Sub

    <Fact>
    Public Sub FailedUnitAndDiskAreCriticalWithTheSerial()
        ' Marking 1 of 2 units not optimal yields "1/2 Units failed". "p1    DEGRADED" keeps the
        ' fields apart, and the failed disk gains its serial SN-B.
        Dim report As String = Healthy.Replace("Optimal Units = 0", "Optimal Units = 1").Replace("VERIFYING", "DEGRADED").Replace("p1    OK    ", "p1    DEGRADED")
        Assert.Equal(("RAID CRITICAL: Ctrl: 9650SE-8LPML (224MB) - 1/2 Units failed - Unit u0 [RAID-5] Status: OK - Unit u1 [RAID-1] Status: DEGRADED - " &
                      "Disk p0 [u0] Status: OK - Disk p1 [u1] Status: DEGRADED (SNR: SN-B)", 2), Run(report))
    End Sub

    <Fact>
    Public Sub ArgsReachTwCli()
        ' This report has LF line ends, no disks and no count of units; the stub rewrites each
        ' line with CR LF.
        File.WriteAllText(Path.Combine(folder, "c1.txt"), "/c1 Model = 9550SX-4LP" & vbLf & "/c1 Available Memory = 112MB" & vbLf & "u0 RAID-0 INOPERABLE")
        ' args= replaces the default "/c0 show all" that the debug test shows.
        Assert.Equal(("RAID CRITICAL: Ctrl: 9550SX-4LP (112MB) - Unit u0 [RAID-0] Status: INOPERABLE", 2), Run(Nothing, "args=/c1 show all"))
    End Sub

    <Fact>
    Public Sub HungTwCliEndsInTimeout()
        Dim script As String = Path.Combine(folder, "tw_cli.exe")
        ' A script that sleeps 5 seconds outlives timeout=1.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "sleep 5" & vbLf)
        File.SetUnixFileMode(script, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        Assert.Equal(("UNKNOWN: Plugin terminated. Timeout achieve (1 sec)", 3), Start("path=" & folder, "timeout=1"))
    End Sub

    <Fact>
    Public Sub DebugPrintsSettingsAndTheRawReport()
        Dim result = Run(Healthy, "debug")
        ' The settings lines end in LF only.
        Assert.StartsWith("Path: " & folder & vbLf & "Args: /c0 show all" & vbLf & "Timeout: 15" & vbLf, result.Output)
        Assert.Contains("p2    NOT-PRESENT", result.Output)
        Assert.EndsWith(vbLf & HealthyStatus, result.Output)
        Assert.Equal(0, result.Code)
    End Sub

    <Theory>
    <InlineData("version", "check_3ware - 1.6", "Report Bugs to:support@sample-systems.example")>
    <InlineData("usage", "check_3ware path=<Path to tw_cli.exe>", "Report Bugs to:support@sample-systems.example")>
    <InlineData("help", "check_3ware - 1.6", "timeout  - Seconds before the plugin times out (default = 15)")>
    Public Sub InformationTextsEndInUnknown(arg As String, first As String, text As String)
        Dim result = Start(arg)
        Assert.StartsWith(first, result.Output)
        Assert.Contains(text, result.Output)
        Assert.Equal(3, result.Code)
    End Sub

    <Fact>
    Public Sub ErrorPathsEndInUnknown()
        Dim noPath = Start("debug")
        Assert.StartsWith("check_3ware path=<Path to tw_cli.exe>", noPath.Output)
        Assert.Equal(3, noPath.Code)
        ' This must run before Run copies the stub in.
        Assert.Equal(("UNKNOWN: File not found (" & folder & "\tw_cli.exe)", 3), Start("path=" & folder))
        ' Dropping the last two fields of p1 makes the plugin index past the end of its fields.
        Assert.Equal(("UNKNOWN: Internal Plugin Error. Index was outside the bounds of the array.", 3), Run(Healthy.Replace("976773168   SN-B", "")))
        ' There is no c1.txt, so the stub prints only its error line.
        Assert.Equal(("UNKNOWN: No controller, unit or disk found in tw_cli.exe output", 3), Start("path=" & folder, "args=/c1 show all"))
        Dim badTimeout = Start("path=" & folder, "timeout=abc")
        Assert.StartsWith("UNKNOWN: Internal Plugin Error. ", badTimeout.Output)
        Assert.Equal(3, badTimeout.Code)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub
End Class
