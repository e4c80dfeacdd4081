' Runs as a Nagios plugin that checks a 3ware RAID controller. Main parses name=value arguments,
' arms a timer, runs tw_cli.exe through callTwCli and splits its standard output into lines.
' Controller, unit and disk lines are pushed onto three stacks, then replayed in read order to
' build one status line, while ReturnCode can only rise toward the worst state found. Each path
' ends in ExitToNagios, which stops the timer, prints the message and ends the process with the
' state as its exit code.
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Timers
Imports System.Text.RegularExpressions
Imports check_3ware.Controler
Imports check_3ware.Unit
Imports check_3ware.PhyDisk

Module check_3ware

    Const AUTHOR As String = "Sample Systems Ltd"
    Const EMAIL As String = "support@sample-systems.example"
    Const PROGRAMNAME As String = "check_3ware"
    Const VERSION As String = "1.6"

    ''' <summary>
    ''' Standard Nagios plugin exit codes; ExitToNagios passes them straight to Environment.Exit and
    ''' picks the output prefix from them.
    ''' </summary>
    Const OK = 0
    Const WARNING = 1
    Const CRITICAL = 2
    Const UNKNOWN = 3

    ''' <summary>
    ''' The setter ignores any value not greater than the current one, so the state can only worsen:
    ''' after CRITICAL (2), assigning OK (0) leaves it at 2.
    ''' </summary>
    Private Property ReturnCode As Integer
        Get
            Return _returnCode
        End Get

        Set(value As Integer)
            If value > _returnCode Then
                _returnCode = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1 so that the first assignment of OK (0) in Main passes the rising-only setter.
    ''' </summary>
    Private _returnCode As Integer = -1

    Dim path As String = "notSet"
    Dim cmdArgs As String = "/c0 show all"
    Dim debug As Boolean = False
    Dim timeout As Integer = 15
    ''' <summary>
    ''' WithEvents lets pluginTimedout handle Elapsed, which runs on a thread-pool thread and can
    ''' end the process while Main is still waiting on tw_cli.
    ''' </summary>
    Private WithEvents timer As New Timers.Timer
    Dim isComplete As Boolean = False

    Sub Main(args As String())

        Try
            ' Argument checking

            For Each arg As String In args

                ' Each argument is tested against every prefix, ignoring case; the value is the
                ' field after the first '=', and an argument without '=' throws, which the Catch
                ' turns into UNKNOWN.
                If arg.ToLower.StartsWith("path") Then path = arg.Split("="c)(1)
                If arg.ToLower.StartsWith("args") Then cmdArgs = arg.Split("="c)(1)
                If arg.ToLower.StartsWith("debug") Then debug = True
                ' version, usage and help end in ExitToNagios, so any arguments after them are
                ' never read.
                If arg.ToLower.StartsWith("version") Then PrintVersion()
                If arg.ToLower.StartsWith("usage") Then PrintUsage()
                If arg.ToLower.StartsWith("help") Then PrintHelp()
                If arg.ToLower.StartsWith("timeout=") Then timeout = CInt(arg.Split("="c)(1))

            Next

            If path = "notSet" Then
                PrintUsage()
                ExitToNagios(UNKNOWN, "Arguments not set correctly or missing. Please use ARG=VALUE")
            End If

            If debug Then
                Console.WriteLine("Path: " + path)
                Console.WriteLine("Args: " + cmdArgs)
                Console.WriteLine("Timeout: " & timeout)
            End If

                ' Setup timeout function in case of plugin hang up
                timer.Interval = timeout * 1000
                ' Interval is in milliseconds, so the default timeout of 15 gives 15000; it is
                ' armed before tw_cli runs so a hung tw_cli is covered too.
                timer.Enabled = True

            ' Lets call the real tw_cli.exe
            Dim result As String = callTwCli(path, cmdArgs)

            If debug Then Console.Write(vbNewLine + result + vbNewLine)

            'Lets do some string modification
            Dim Lines As String() = result.Split(vbCr)

            ' For controllers, the stack top is always the one whose Model line was read last, so
            ' the following /c lines update it through Peek.
            Dim ctrlStack As New Stack(Of Controler)
            Dim unitStack As New Stack(Of Unit)
            Dim phyDiskStack As New Stack(Of PhyDisk)

            ' Analysing result output of tw_cli.exe

            For Each line As String In Lines

                ' Splitting on vbCr leaves the following vbLf at the start of each piece; Trim
                ' removes it so the anchored patterns below can match.
                line = line.Trim
                Dim opt() As String
                Dim key As String
                Dim value As String

                If System.Text.RegularExpressions.Regex.IsMatch(line, "^/c\d+") Then
                    ' Read value
                    opt = line.Split("="c)
                    ' Skips a four-character prefix such as '/c0 ': '/c0 Number of Units = 2'
                    ' gives key 'Number of Units' and value '2'.
                    key = opt(0).Substring(4).Trim
                    value = opt(1).Trim

                    ' Only a Model line creates a controller; other keys read before one exists
                    ' make Peek throw, and the run ends as UNKNOWN.
                    If key.Equals("Model") Then
                        'new Controler object
                        ctrlStack.Push(New Controler)
                        ctrlStack.Peek().Model = value
                    ElseIf key.Equals("Available Memory") Then
                            ctrlStack.Peek().Memory = value
                        ElseIf key.Equals("Number of Units") Then
                            ctrlStack.Peek().NumOfUnits = Int32.Parse(value)
                        ElseIf key.Equals("Total Optimal Units") Then
                            ctrlStack.Peek().OptUnits = Int32.Parse(value)
                        ElseIf key.Equals("Not Optimal Units") Then
                            ctrlStack.Peek().FailedUnits = Int32.Parse(value)
                    End If
                End If


                If System.Text.RegularExpressions.Regex.IsMatch(line, "^u\d+") Then
                    'new Unit object
                    Dim unitParts() As String = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    unitStack.Push(New Unit)
                    unitStack.Peek().Name = unitParts(0)
                    unitStack.Peek().RAID_Level = unitParts(1)
                    unitStack.Peek().Status = unitParts(2)
                End If

                ' Rows marked NOT-PRESENT are skipped, so empty ports are neither listed nor
                ' counted as failures.
                If System.Text.RegularExpressions.Regex.IsMatch(line, "^p\d+") And Not System.Text.RegularExpressions.Regex.IsMatch(line, "^p\d+.*NOT-PRESENT") Then
                    'new PhyDisk object
                    Dim disk() As String = line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                    ' A disk row needs at least seven columns, since column 6 is read as the
                    ' serial number; a shorter row throws.
                    phyDiskStack.Push(New PhyDisk)
                    phyDiskStack.Peek().Name = disk(0)
                    phyDiskStack.Peek().Status = disk(1)
                    phyDiskStack.Peek().Unit = disk(2)
                    phyDiskStack.Peek().SerialNumber = disk(6)
                End If
            Next

            ' Setting up Nagios output message

            Dim returnOutput As String = ""
            ReturnCode = OK
            Dim myCtrl As Controler = Nothing
            Dim myUnit As Unit = Nothing
            Dim myPhyDisk As PhyDisk = Nothing

            ' Stack.ToArray lists the last pushed item first, so walking down from the upper bound
            ' restores read order: pushing u0 then u1 gives [u1, u0], and i = 1 yields u0 first.
            For i = ctrlStack.ToArray.GetUpperBound(0) To 0 Step -1
                myCtrl = ctrlStack.ToArray()(i)
                returnOutput = returnOutput & "Ctrl: " & myCtrl.Model & " (" & myCtrl.Memory & ") - "
                If myCtrl.FailedUnits > 0 Then
                    returnOutput = returnOutput & myCtrl.FailedUnits & "/" & myCtrl.NumOfUnits & " Units failed - "
                    ReturnCode = CRITICAL
                End If
            Next

            For i = unitStack.ToArray.GetUpperBound(0) To 0 Step -1
                myUnit = unitStack.ToArray()(i)
                returnOutput = returnOutput & "Unit " & myUnit.Name & " [" & myUnit.RAID_Level & "] Status: " & myUnit.Status & " - "
                ' A unit counts as healthy only when its status is OK or VERIFYING; any other text
                ' makes the result CRITICAL.
                If Not (myUnit.Status.Equals("OK") Or myUnit.Status.Equals("VERIFYING")) Then
                    ReturnCode = CRITICAL
                End If
            Next

            For i = phyDiskStack.ToArray.GetUpperBound(0) To 0 Step -1
                myPhyDisk = phyDiskStack.ToArray()(i)
                returnOutput = returnOutput & "Disk " & myPhyDisk.Name & " [" & myPhyDisk.Unit & "] Status: " & myPhyDisk.Status
                ' Disks must read exactly OK; for any other status the serial number is appended
                ' so the drive can be identified.
                If Not (myPhyDisk.Status.Equals("OK")) Then
                    returnOutput = returnOutput & " (SNR: " & myPhyDisk.SerialNumber & ")"
                    ReturnCode = CRITICAL
                End If
                returnOutput = returnOutput & " - "
            Next

            ' Nothing was read, e.g. tw_cli printed an error instead of a report.
            If returnOutput = "" Then ExitToNagios(UNKNOWN, "UNKNOWN: No controller, unit or disk found in tw_cli.exe output")

            ' Drops the trailing ' - ' separator; the empty check must come first, because
            ' Substring with a length of -3 would throw.
            ExitToNagios(ReturnCode, returnOutput.Substring(0, returnOutput.Length - 3))

        Catch ex As Exception
            If debug Then Console.WriteLine("Exception" & ex.StackTrace)
            ExitToNagios(UNKNOWN, "UNKNOWN: Internal Plugin Error. " & ex.Message)
        End Try
    End Sub

    Public Function callTwCli(ByVal path As String, ByVal cmdArgs As String) As String
        Try
            ' The path may name the folder or the exe itself: 'C:\tools' becomes
            ' 'C:\tools\tw_cli.exe'.
            If Not path.ToLower.EndsWith("tw_cli.exe") Then
                path = path & "\tw_cli.exe"
            End If

            If Not File.Exists(path) Then
                ExitToNagios(UNKNOWN, "UNKNOWN: File not found (" & path & ")")
            End If

            ' Starting a new Process to call tw_cli.exe

            Dim twcli As New ProcessStartInfo(path, cmdArgs)
            ' UseShellExecute must be False for RedirectStandardOutput to work; only standard
            ' output is captured.
            twcli.UseShellExecute = False
            twcli.ErrorDialog = False
            twcli.CreateNoWindow = True
            twcli.RedirectStandardOutput = True

            Dim processTwCli As Process = Process.Start(twcli)

            ' Pass the output to result Stream

            Dim result As StreamReader = processTwCli.StandardOutput

            ' ReadToEnd blocks until tw_cli closes its output, which is why the timer is armed
            ' before the call.
            Dim output As String = result.ReadToEnd
            result.Close()

            Return output
        Catch ex As Exception
            If debug Then Console.WriteLine(ex.StackTrace)
            ExitToNagios(UNKNOWN, "UNKNOWN: Error calling tw_cli.exe " & ex.Message)
            Return Nothing
        End Try

    End Function

    Public Sub ExitToNagios(ByVal returnCode As Integer, ByVal message As String)
        ' Stops the timer first so Elapsed does not start a second exit while this one is writing.
        timer.Enabled = False

        If returnCode = OK Then
            Console.WriteLine("RAID OK: " & message & vbNewLine)
        ElseIf returnCode = WARNING Then
            Console.WriteLine("RAID WARNING: " & message & vbNewLine)
        ElseIf returnCode = CRITICAL Then
            Console.WriteLine("RAID CRITICAL: " & message & vbNewLine)
        ElseIf returnCode = UNKNOWN Then
            ' UNKNOWN messages are printed as given, so callers add their own 'UNKNOWN:' prefix;
            ' help, usage and version pass Nothing and print only a blank line.
            Console.WriteLine(message & vbNewLine)
        End If

        ' Ends the whole process with the state as its exit code, which is what Nagios reads.
        Environment.Exit(returnCode)
    End Sub

    Public Sub pluginTimedout(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Elapsed
        ExitToNagios(UNKNOWN, "UNKNOWN: Plugin terminated. Timeout achieve (" & timeout & " sec)")
    End Sub

    ''' <summary>
    ''' Like PrintUsage and PrintVersion, this exits as UNKNOWN after printing, so asking for help
    ''' never reports a RAID state.
    ''' </summary>
    Public Sub PrintHelp()
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME + " - " + VERSION)
        Console.WriteLine("Copyright (C) 2016 " + AUTHOR)
        Console.WriteLine("Report Bugs to: " + EMAIL)
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME + " plugin for Nagios. Monitors integrity of a 3ware RAID System with tw_cli.exe")
        Console.WriteLine()
        Console.WriteLine("Usage:")
        Console.WriteLine("     path     - Full path to tw_cli.exe (required)")
        Console.WriteLine("     args     - Arguments for tw_cli.exe (default = '/c0 show all')")
        Console.WriteLine("     timeout  - Seconds before the plugin times out (default = 15)")
        Console.WriteLine("     version  - Plugin version")
        Console.WriteLine("     help     - Show this text")
        Console.WriteLine("     debug    - Print details. NOT for use with nagios")
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    Public Sub PrintUsage()
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME + " path=<Path to tw_cli.exe>" + vbNewLine)
        Console.WriteLine("Copyright (C) 2016 " + AUTHOR)
        Console.WriteLine("Report Bugs to:" + EMAIL)
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

    Public Sub PrintVersion()
        Console.WriteLine()
        Console.WriteLine(PROGRAMNAME + " - " + VERSION)
        Console.WriteLine("Copyright (C) 2016 " + AUTHOR)
        Console.WriteLine("Report Bugs to:" + EMAIL)
        ExitToNagios(UNKNOWN, Nothing)
    End Sub

End Module
