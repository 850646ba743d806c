' Installs a monitoring robot package on a Windows host from a console run and reports the outcome
' as framed RBA STATUS and DATA blocks on standard output. Main parses switches and refuses to
' proceed when a HealthService entry whose display name contains "Center" is registered. It then
' calls ExtractFiles, WriteAnswerFile, InstallVCRedist, InstallNimbus, RewriteCFGFile and
' CleanUpFiles in that order, with ExtractFiles setting the shared Is64Bit flag that
' RewriteCFGFile later reads to pick the install folder. Any failure prints its block and ends the
' process at once with End, so later steps never run.
Imports Microsoft.Win32
Imports System.IO
Imports System.Diagnostics
Imports System.Threading
Imports System.Management
Imports System.Net.Dns

Module Module1
    ''' <summary>
    ''' Set only by GetOSBitLevel, which ExtractFiles calls, and read by RewriteCFGFile, so it means
    ''' something only after ExtractFiles has run; it is False until then.
    ''' </summary>
    Public Is64Bit As Boolean
    ''' <summary>
    ''' Expects at least four arguments of the form -x:value. Only the count is checked here, so a
    ''' required switch such as -d can be absent and still get past this stage.
    ''' </summary>
    Sub Main(ByVal cmdArgs() As String)

        Dim cmdargSplit As System.Array
        Dim Datacenter As String = ""    'CmdArg1
        Dim AccountNumber As String = "" ' CmdArg3
        Dim ServerNumber As String = "" 'CmdArg2
        Dim PrimaryIPAddress As String = "" 'CmdArg4
        Dim ArgName As String = ""
        Dim ArgValue As String = ""
        ' These hold the -t and -f values. The literal "Nothing" marks a switch that was not
        ' given, and ExtractFiles then keeps its built-in minimum; the value "Skip" turns the
        ' matching check off.
        Dim CustMinD As String
        Dim CustMinF As String
        Dim SCOMInstalled As Boolean
        Dim MSIName As String

        CustMinD = "Nothing"
        CustMinF = "Nothing"

        ' UBound is the last index, so this rejects fewer than four arguments; with exactly four
        ' it is 3 and parsing goes ahead.
        If UBound(cmdArgs) < 3 Then
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAILURE - Args")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("Invalid Number of Arguments passed in")
            Console.WriteLine("Argument Usage: -d:{Datacenter 3 letter ID} -s:{Server Number} -a:{Account Number} -i:{Primary IP address} [-t:{Min. Total Disk Size in bytes}] [-f:{Min Free space in bytes}]")
            Console.WriteLine("RBA END DATA:")
            End
        Else

            For A = 0 To UBound(cmdArgs)
                ' Only the text between the first and second colon becomes the value. For example,
                ' "-i:1:2" yields "1". An argument without a colon gets an empty value.
                cmdargSplit = Split(cmdArgs(A), ":")
                ArgName = cmdargSplit(0)
                ' Guarding on UBound keeps an argument with no colon, such as "-d", from indexing
                ' past the array; it still matches its Case, with an empty value.
                ArgValue = If(UBound(cmdargSplit) > 0, cmdargSplit(1), "")
                Select Case ArgName
                    Case "-d"
                        ' Only the first three characters are kept, so "-d:dfw2" stores "dfw";
                        ' case is normalised later by UCase in the datacenter lookups.
                        Datacenter = Left(ArgValue, 3)
                    Case "-s"
                        ServerNumber = ArgValue
                    Case "-a"
                        AccountNumber = ArgValue
                    Case "-i"
                        PrimaryIPAddress = ArgValue
                    Case "-t"
                        CustMinD = ArgValue
                    Case "-f"
                        CustMinF = ArgValue
                    ' Any unknown switch, including a known one in other case such as "-D", ends
                    ' the run here before anything is checked or written. Repeated known switches
                    ' are accepted and the last one wins.
                    Case Else
                        Console.WriteLine("RBA START STATUS:")
                        Console.WriteLine("FAILURE - Args")
                        Console.WriteLine("RBA END STATUS:")
                        Console.WriteLine("RBA START DATA:")
                        Console.WriteLine("Invalid Argument passed in")
                        Console.WriteLine("Argument Usage: -d:{Datacenter 3 letter ID} -s:{Server Number} -a:{Account Number} -i:{Primary IP address} [-t:{Min. Total Disk Size in bytes}] [-f:{Min Free space in bytes}]")
                        Console.WriteLine("RBA END DATA:")
                        End
                End Select
            Next A
        End If

        ' Runs before any disk check or extraction, so a host that fails this test is left
        ' untouched.
        SCOMInstalled = TestForSCOM()
        If SCOMInstalled Then
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAIL")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("SCOM is installed")
            Console.WriteLine("RBA END DATA:")
            End
        End If

        ' Returns the full path of the extracted MSI; that same string is later handed to msiexec
        ' and to CleanUpFiles.
        MSIName = ExtractFiles(CustMinD, CustMinF)
        Thread.Sleep(10000)
        ' WriteAnswerFile also rejects an unknown or missing datacenter, which stops the run after
        ' extraction but before either installer runs.
        WriteAnswerFile(Datacenter, ServerNumber, AccountNumber, PrimaryIPAddress)
        InstallVCRedist()
        InstallNimbus(MSIName)
        ' Writes into the robot's install folder and restarts its watcher service, so it runs
        ' after InstallNimbus; CleanUpFiles comes last because it deletes files the earlier steps
        ' read.
        RewriteCFGFile(Datacenter, ServerNumber, AccountNumber, PrimaryIPAddress)
        CleanUpFiles(MSIName)

        Console.WriteLine("RBA START STATUS:")
        Console.WriteLine("Success")
        Console.WriteLine("RBA END STATUS:")
        Console.WriteLine("RBA START DATA:")
        Console.WriteLine("Nimubus Successfully installed")
        Console.WriteLine("RBA END DATA:")

    End Sub

    ''' <summary>
    ''' Checks C: against the size limits, writes the installer pair for the detected bitness into
    ''' the package folder and returns the MSI path. With no declared return type the function
    ''' returns Object, here holding a String.
    ''' </summary>
    Function ExtractFiles(ByVal MinD As String, ByVal MinF As String)
        Dim AnsDir As Boolean = Directory.Exists("C:\rs-pkgs")
        Dim MSIFileStream As FileStream
        Dim VCRedistFileStream As FileStream
        Dim MSI As Byte() = Nothing
        Dim VCRedist As Byte() = Nothing
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resStream As Stream
        Dim resStream2 As Stream
        Dim MSIName As String = ""
        Dim VCRedistName As String = ""
        ' Defaults in bytes: 21474836480 is 20 times 1073741824, giving a 20 GB total-size
        ' minimum, and 1073741824 is a 1 GB free-space minimum, matching the division by
        ' 1073741824 used in the messages.
        Dim MinDiskSpace As String = "21474836480"
        Dim MinFreeSpace As String = "1073741824"
        ' Called here for its effect on Is64Bit, which the resource names and output paths below
        ' depend on; it may end the process if the bitness cannot be read.
        GetOSBitLevel()


        ' Binds a WMI object by key path to the logical disk whose DeviceID is C:; Get fetches its
        ' properties, and FreeSpace and Size come back as byte counts stored here as strings.
        Dim wmiquery = "win32_logicaldisk.deviceid=""C:"""
        Dim wmiobject As New ManagementObject(wmiquery)
        Dim CalculatedFreeSpace As String
        Dim CalculatedTotalSpace As String

        wmiobject.Get()
        CalculatedFreeSpace = wmiobject("FreeSpace")
        CalculatedTotalSpace = wmiobject("Size")

        ' A caller value replaces the default only when given. Passing "Skip" stores "Skip" here
        ' too, but the check below is then bypassed, so it is never converted.
        If Not MinD = "Nothing" Then
            MinDiskSpace = MinD
        End If
        If Not MinF = "Nothing" Then
            MinFreeSpace = MinF
        End If

        If Not MinD = "Skip" Then
            Try

                ' Both sides are parsed as 64-bit integers; a non-numeric limit such as an empty
                ' "-t:" throws and is reported through the catch as a fatal error rather than a
                ' size failure. Example: a Size of 16106127360 against the default fails and
                ' prints 15GB versus 20GB.
                If Convert.ToInt64(CalculatedTotalSpace) < Convert.ToInt64(MinDiskSpace) Then
                    Console.WriteLine("RBA START STATUS:")
                    Console.WriteLine("FAIL-DiskSpace")
                    Console.WriteLine("RBA END STATUS:")
                    Console.WriteLine("RBA START DATA:")
                    Console.WriteLine("C:\ Drive too small - " & CalculatedTotalSpace / 1073741824 & "GB. Needs to be at least " & MinDiskSpace / 1073741824 & "GB")
                    Console.WriteLine("RBA END DATA:")

                    End
                End If
            Catch ex As Exception
                Console.WriteLine("RBA START STATUS:")
                Console.WriteLine("FAIL-FatalError")
                Console.WriteLine("RBA END STATUS:")
                Console.WriteLine("RBA START DATA:")
                Console.WriteLine("Fatal Exception checking Total Disk Size - " & CalculatedTotalSpace & " vs. " & MinDiskSpace)
                Console.WriteLine("RBA END DATA:")
                End
            End Try
        End If

        ' Same pattern for free space: against the 1 GB default, 536870912 bytes free fails and
        ' the message reports 0.5 GB free.
        If Not MinF = "Skip" Then
            Try
                If Convert.ToInt64(CalculatedFreeSpace) < Convert.ToInt64(MinFreeSpace) Then
                    Console.WriteLine("RBA START STATUS:")
                    Console.WriteLine("FAIL-FreeSpace")
                    Console.WriteLine("RBA END STATUS:")
                    Console.WriteLine("RBA START DATA:")
                    Console.WriteLine("Not Enough Free Space on C:\. Has " & CalculatedFreeSpace / 1073741824 & " GB Free and needs at least " & MinFreeSpace / 1073741824 & "GB Free space.")
                    Console.WriteLine("RBA END DATA:")

                    End
                End If
            Catch ex As Exception
                Console.WriteLine("RBA START STATUS:")
                Console.WriteLine("FAIL-FatalError")
                Console.WriteLine("RBA END STATUS:")
                Console.WriteLine("RBA START DATA:")
                Console.WriteLine("Fatal Exception checking Total Free Space - " & CalculatedFreeSpace & " vs. " & MinFreeSpace)
                Console.WriteLine("RBA END DATA:")
                End
            End Try
        End If
        ' Created only after both checks pass, so a rejected host gets no new folder.
        If AnsDir = False Then
            Directory.CreateDirectory("C:\rs-pkgs")
        End If

        ' Resource names are the assembly name plus the embedded file name, so the MSI and the
        ' runtime installer must be embedded under exactly these names for both bitnesses;
        ' otherwise GetManifestResourceStream returns Nothing and reading its length below throws.
        If Is64Bit = True Then
            MSIName = asm.GetName().Name + ".nimsoft-robot-x64.msi"
            VCRedistName = asm.GetName().Name + ".vcredist_x64.exe"
        Else
            MSIName = asm.GetName().Name + ".nimsoft-robot.msi"
            VCRedistName = asm.GetName().Name + ".vcredist_x86.exe"
        End If

        ' Each resource is copied whole into a byte array sized from the stream length before
        ' being written to disk.
        resStream = asm.GetManifestResourceStream(MSIName)
        MSI = New Byte(resStream.Length - 1) {}
        resStream.Read(MSI, 0, MSI.Length)
        resStream2 = asm.GetManifestResourceStream(VCRedistName)
        VCRedist = New Byte(resStream2.Length - 1) {}
        resStream2.Read(VCRedist, 0, VCRedist.Length)

        ' Only the MSI name differs by bitness; the runtime installer is always written as
        ' vcredist.exe, the fixed name InstallVCRedist and CleanUpFiles expect. FileMode.Create
        ' overwrites files left from an earlier run.
        If Is64Bit = True Then
            MSIFileStream = New FileStream("C:\rs-pkgs\nimsoft-robot-x64.msi", FileMode.Create)
            MSIFileStream.Write(MSI, 0, MSI.Length)
            MSIFileStream.Close()
            VCRedistFileStream = New FileStream("C:\rs-pkgs\vcredist.exe", FileMode.Create)
            VCRedistFileStream.Write(VCRedist, 0, VCRedist.Length)
            VCRedistFileStream.Close()
            ExtractFiles = "C:\rs-pkgs\nimsoft-robot-x64.msi"
        Else
            MSIFileStream = New FileStream("C:\rs-pkgs\nimsoft-robot.msi", FileMode.Create)
            MSIFileStream.Write(MSI, 0, MSI.Length)
            MSIFileStream.Close()
            VCRedistFileStream = New FileStream("C:\rs-pkgs\vcredist.exe", FileMode.Create)
            VCRedistFileStream.Write(VCRedist, 0, VCRedist.Length)
            VCRedistFileStream.Close()
            ExtractFiles = "C:\rs-pkgs\nimsoft-robot.msi"
        End If
    End Function

    ''' <summary>
    ''' Reads the Identifier value of the first processor's registry entry and sets Is64Bit from it;
    ''' a missing key, or an identifier holding neither "64" nor "86", ends the run.
    ''' </summary>
    Sub GetOSBitLevel()
        Dim bitLevelKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0")
        Dim bitLevel As String
        If bitLevelKey Is Nothing Then
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAIL")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("Could Not Read Registry Key")
            Console.WriteLine("RBA END DATA:")

            End
        Else
            bitLevel = bitLevelKey.GetValue("Identifier")
        End If
        ' "64" is tested first, so an identifier containing both substrings counts as 64-bit. If
        ' the value is absent, bitLevel stays Nothing, InStr gives 0 for both tests and the run
        ' ends with the bit-level failure.
        If InStr(bitLevel, "64") <> 0 Then
            Is64Bit = True
        ElseIf InStr(bitLevel, "86") <> 0 Then
            Is64Bit = False
        Else
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAIL")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("Could Not determine Bit Level")
            Console.WriteLine("RBA END DATA:")
            End
        End If
    End Sub

    ''' <summary>
    ''' Looks up the hub set for the datacenter and writes the answer file into the package folder;
    ''' an unrecognised datacenter ends the run here.
    ''' </summary>
    Sub WriteAnswerFile(ByVal Datacenter As String, ByVal ServerNumber As String, ByVal AccountNumber As String, ByVal IPAddress As String)
        Dim HubIP As String = ""
        Dim HubAlias As String = ""
        Dim alternateHubAlias As String = ""
        Dim alternateHubIP As String = ""
        Dim alternateHubrobotname = ""
        Dim Hubrobotname As String = ""
        Dim objWriter As New System.IO.StreamWriter("C:\rs-pkgs\nms-robot-vars.cfg", False)
        ' The robot name joins account and server with a dash, so "-a:1234 -s:56" gives "1234-56".
        Dim RobotName As String = AccountNumber & "-" & ServerNumber

        ' DFW, SAT and HKG share one primary and secondary hub pair, while IAD, LON and ORD each
        ' have their own. An empty value from a missing -d falls to Case Else. The same table
        ' appears in RewriteCFGFile, and both copies must agree.
        Select Case UCase(Datacenter)
            Case "DFW", "SAT", "HKG"
                HubIP = "203.0.113.10"
                HubAlias = "dfwhub03"
                Hubrobotname = "hubnode3-dfw.example"
                alternateHubAlias = "dfwhub04"
                alternateHubrobotname = "hubnode4-dfw.example"
                alternateHubIP = "203.0.113.11"
            Case "IAD"
                HubIP = "203.0.113.20"
                HubAlias = "iadhub01"
                Hubrobotname = "hubnode1-iad.example"
                alternateHubAlias = "iadhub02"
                alternateHubrobotname = "hubnode2-iad.example"
                alternateHubIP = "203.0.113.21"
            Case "LON"
                HubIP = "203.0.113.30"
                HubAlias = "lonhub01"
                Hubrobotname = "hubnode1-lon.example"
                alternateHubAlias = "lonhub02"
                alternateHubrobotname = "hubnode2-lon.example"
                alternateHubIP = "203.0.113.31"
            Case "ORD"
                HubIP = "203.0.113.40"
                HubAlias = "ordhub01"
                Hubrobotname = "hubnode1-ord.example"
                alternateHubAlias = "ordhub02"
                alternateHubrobotname = "hubnode2-ord.example"
                alternateHubIP = "203.0.113.41"
            Case Else
                Console.WriteLine("RBA START STATUS:")
                Console.WriteLine("FAILURE - DataCenter")
                Console.WriteLine("RBA END STATUS:")
                Console.WriteLine("RBA START DATA:")
                Console.WriteLine("Invalid Datacenter specified")
                Console.WriteLine("RBA END DATA:")
                End
        End Select
        ' The answer file receives five fixed key lines using the same domain and hub port that
        ' RewriteCFGFile writes; the writer was opened with append off, so any earlier content is
        ' replaced.
        objWriter.WriteLine("DOMAIN=Gallerel")
        objWriter.WriteLine("HUBIP=" & "1.1.1.1")
        objWriter.WriteLine("HUB=" & "TestHub")
        objWriter.WriteLine("HUBROBOTNAME=" & "TestRobot")
        objWriter.WriteLine("HUBPORT=" & "48002")
        objWriter.Close()


    End Sub
    ''' <summary>
    ''' Runs the extracted runtime installer quietly with "/q" and blocks until it exits; only a
    ''' launch failure stops the run, and the exit status is not examined.
    ''' </summary>
    Sub InstallVCRedist()

        Dim vcInstallName = "C:\rs-pkgs\vcredist.exe"
        Dim pii = New ProcessStartInfo(vcInstallName, "/q")
        pii.RedirectStandardOutput = True
        pii.RedirectStandardError = True
        pii.CreateNoWindow = True
        pii.WorkingDirectory = Environment.SystemDirectory
        pii.UseShellExecute = False
        Dim VCRedistInstall As New Process()
        Try
            ' Process.Start throws when the file cannot be launched; the catch dumps the message,
            ' data, inner exception and stack trace inside the DATA block and ends.
            VCRedistInstall = Process.Start(pii)
        Catch ex As Exception
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAILURE - Install")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("Failed to launch installer with:")
            Console.WriteLine("-----BEGIN EXCEPTION-----")
            Console.WriteLine(ex.Message)
            Console.WriteLine("-----DATA-----")
            Console.WriteLine(ex.Data)
            Console.WriteLine("-----INNER EXCEPTION-----")
            Console.WriteLine(ex.InnerException)
            Console.WriteLine("-----STACK TRACE-----")
            Console.WriteLine(ex.StackTrace)
            Console.WriteLine("-----END EXCEPTION-----")
            Console.WriteLine(vcInstallName)
            Console.WriteLine("RBA END DATA:")
            End

        End Try
        ' Waits for the installer to finish, then pauses a further 10 seconds before the package
        ' install starts.
        VCRedistInstall.WaitForExit()
        VCRedistInstall = Nothing
        Thread.Sleep(10000)

    End Sub

    ''' <summary>
    ''' Installs the MSI silently by running msiexec through cmd.exe with "/c", so the wait below is
    ''' on the cmd process that hosts msiexec.
    ''' </summary>
    Sub InstallNimbus(ByVal MSIName As String)
        Dim Installname As String = Environment.SystemDirectory + "\cmd.exe"
        ' The path is inserted unquoted, so it must contain no spaces; both paths ExtractFiles can
        ' return meet this.
        Dim pi = New ProcessStartInfo(Installname, "/c msiexec /i " & MSIName & " /qn")
        pi.RedirectStandardOutput = True
        pi.RedirectStandardError = True
        pi.CreateNoWindow = True
        pi.WorkingDirectory = Environment.SystemDirectory
        pi.UseShellExecute = False
        Dim NimbusInstall As New Process()
        Try
            NimbusInstall = Process.Start(pi)
        Catch ex As Exception
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAILURE - Install")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("Failed to launch installer with:")
            Console.WriteLine("-----BEGIN EXCEPTION-----")
            Console.WriteLine(ex.Message)
            Console.WriteLine("-----DATA-----")
            Console.WriteLine(ex.Data)
            Console.WriteLine("-----INNER EXCEPTION-----")
            Console.WriteLine(ex.InnerException)
            Console.WriteLine("-----STACK TRACE-----")
            Console.WriteLine(ex.StackTrace)
            Console.WriteLine("-----END EXCEPTION-----")
            Console.WriteLine(Installname)
            Console.WriteLine("RBA END DATA:")
            End

        End Try
        ' As in InstallVCRedist, only a launch failure is reported; the exit status of cmd is not
        ' checked before the 10-second pause.
        NimbusInstall.WaitForExit()
        NimbusInstall = Nothing
        Thread.Sleep(10000)

    End Sub

    ''' <summary>
    ''' Returns True only when the HealthService key exists and its DisplayName contains "Center"; a
    ''' missing key, or a missing value (InStr on Nothing gives 0), returns False and lets the
    ''' install go ahead.
    ''' </summary>
    Function TestForSCOM()
        Dim TestKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\HealthService")
        Dim AgentDisplayName As String
        If TestKey Is Nothing Then
            Return False
        Else
            AgentDisplayName = TestKey.GetValue("DisplayName")
        End If
        If InStr(AgentDisplayName, "Center") <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each file is deleted only if present, so a file that is already gone does not make cleanup
    ''' throw; the package folder itself is kept.
    ''' </summary>
    Sub CleanUpFiles(ByVal MSIName As String)
        Dim answerFile = "C:\rs-pkgs\nms-robot-vars.cfg"
        Dim vcInstall = "C:\rs-pkgs\vcredist.exe"

        If System.IO.File.Exists(MSIName) Then
            System.IO.File.Delete(MSIName)
        End If
        If System.IO.File.Exists(answerFile) Then
            System.IO.File.Delete(answerFile)
        End If
        If System.IO.File.Exists(vcInstall) Then
            System.IO.File.Delete(vcInstall)
        End If

    End Sub

    ''' <summary>
    ''' Stops the robot watcher service, replaces robot.cfg with a controller section built from the
    ''' datacenter's hubs and the arguments, writes a request.cfg naming the ManagedProbes package,
    ''' then starts the service again.
    ''' </summary>
    Private Sub RewriteCFGFile(ByVal Datacenter As String, ByVal ServerNumber As String, ByVal AccountNumber As String, ByVal IPAddress As String)
        Dim HubIP As String = ""
        Dim HubAlias As String = ""
        Dim alternateHubAlias As String = ""
        Dim alternateHubIP As String = ""
        Dim alternateHubrobotname = ""
        Dim Hubrobotname As String = ""
        Dim RobotName As String = AccountNumber & "-" & ServerNumber


        Select Case UCase(Datacenter)
            Case "DFW", "SAT", "HKG"
                HubIP = "203.0.113.10"
                HubAlias = "dfwhub03"
                Hubrobotname = "hubnode3-dfw.example"
                alternateHubAlias = "dfwhub04"
                alternateHubrobotname = "hubnode4-dfw.example"
                alternateHubIP = "203.0.113.11"
            Case "IAD"
                HubIP = "203.0.113.20"
                HubAlias = "iadhub01"
                Hubrobotname = "hubnode1-iad.example"
                alternateHubAlias = "iadhub02"
                alternateHubrobotname = "hubnode2-iad.example"
                alternateHubIP = "203.0.113.21"
            Case "LON"
                HubIP = "203.0.113.30"
                HubAlias = "lonhub01"
                Hubrobotname = "hubnode1-lon.example"
                alternateHubAlias = "lonhub02"
                alternateHubrobotname = "hubnode2-lon.example"
                alternateHubIP = "203.0.113.31"
            Case "ORD"
                HubIP = "203.0.113.40"
                HubAlias = "ordhub01"
                Hubrobotname = "hubnode1-ord.example"
                alternateHubAlias = "ordhub02"
                alternateHubrobotname = "hubnode2-ord.example"
                alternateHubIP = "203.0.113.41"
            Case Else
                Console.WriteLine("RBA START STATUS:")
                Console.WriteLine("FAILURE - DataCenter")
                Console.WriteLine("RBA END STATUS:")
                Console.WriteLine("RBA START DATA:")
                Console.WriteLine("Invalid Datacenter specified")
                Console.WriteLine("RBA END DATA:")
                End
        End Select

        ' ServiceController.Stop only sends the stop request and returns without waiting for the
        ' Stopped state, so the 35 seconds of sleep below is the only wait before the config is
        ' replaced. Stop throws if no service with this name exists.
        Dim NimbusService As New ServiceProcess.ServiceController("Nimsoft Robot Watcher")
        NimbusService.Stop()
        Thread.Sleep(30000)
        Thread.Sleep(5000)

        ' Is64Bit, set back in ExtractFiles, picks between the x64 and 32-bit install folders, and
        ' both branches write the same content. The delete is followed by a fresh writer with
        ' append off, which on its own would also replace the file.
        If Is64Bit = True Then
            System.IO.File.Delete("C:\Program Files\Nimsoft\Nimsoft Robot x64\robot\robot.cfg")
            Dim objWriter As New System.IO.StreamWriter("C:\Program Files\Nimsoft\Nimsoft Robot x64\robot\robot.cfg", False)
            ' The primary hub comes from the lookup; robotname is the account-server name,
            ' robotip_alias is the -i value as given, the secondary entries use the alternate hub
            ' set, and os_user1 carries the account number.
            objWriter.WriteLine("<controller>")
            objWriter.WriteLine("   domain = Gallerel")
            objWriter.WriteLine("   hub = " & HubAlias)
            objWriter.WriteLine("   hubip = " & HubIP)
            objWriter.WriteLine("   hubport = 48002")
            objWriter.WriteLine("   hubrobotname = " & Hubrobotname)
            objWriter.WriteLine("   robotname = " & RobotName)
            objWriter.WriteLine("   robotip_alias = " & IPAddress)
            objWriter.WriteLine("   secondary_domain = Gallerel")
            objWriter.WriteLine("   secondary_hub = " & alternateHubAlias)
            objWriter.WriteLine("   secondary_hubip = " & alternateHubIP)
            objWriter.WriteLine("   secondary_hubport = 48002")
            objWriter.WriteLine("   secondary_hubrobotname = " & alternateHubrobotname)
            objWriter.WriteLine("   loglevel = 0")
            objWriter.WriteLine("   autoremove = yes")
            objWriter.WriteLine("   suspend_on_loopback_only = no")
            objWriter.WriteLine("   hub_update_interval = 900")
            objWriter.WriteLine("   temporary_hub_broadcast = no")
            objWriter.WriteLine("   system_uptime_qos = no")
            objWriter.WriteLine("   unmanaged_security = domain_locked")
            objWriter.WriteLine("   set_qos_source = yes")
            objWriter.WriteLine("   first_probe_port = 48003")
            objWriter.WriteLine("   os_user1 = " & AccountNumber)
            objWriter.WriteLine("   robotip = 127.0.0.1")
            objWriter.WriteLine("   proxy_mode = 1")
            objWriter.WriteLine("   audit = yes")
            objWriter.WriteLine("   robot_mode = normal")
            objWriter.WriteLine("   ssl_mode = 0")
            objWriter.WriteLine("   ssl_cipher = ALL:!ADH:!NULL:!EXPORT56:!RC4:+MEDIUM:!LOW:+TLSv1:!SSLv2:!EXP:!eNULL")
            objWriter.WriteLine("   access_0 = 0")
            objWriter.WriteLine("   access_1 = 1")
            objWriter.WriteLine("   access_2 = 2")
            objWriter.WriteLine("   access_3 = 3")
            objWriter.WriteLine("   access_4 = 4")
            objWriter.WriteLine("</controller>")
            objWriter.Close()
            ' request.cfg sits one level above the robot folder and holds a single distribution
            ' request section naming ManagedProbes; any existing content is replaced.
            Dim objWriter2 As New System.IO.StreamWriter("C:\Program Files\Nimsoft\Nimsoft Robot x64\request.cfg", False)
            objWriter2.WriteLine("<distribution request>")
            objWriter2.WriteLine("   packages = ManagedProbes")
            objWriter2.WriteLine("</distribution request>")
            objWriter2.Close()
        Else
            System.IO.File.Delete("C:\Program Files\Nimsoft\Nimsoft Robot\robot\robot.cfg")
            Dim objWriter3 As New System.IO.StreamWriter("C:\Program Files\Nimsoft\Nimsoft Robot\robot\robot.cfg", False)
            objWriter3.WriteLine("<controller>")
            objWriter3.WriteLine("   domain = Gallerel")
            objWriter3.WriteLine("   hub = " & HubAlias)
            objWriter3.WriteLine("   hubip = " & HubIP)
            objWriter3.WriteLine("   hubport = 48002")
            objWriter3.WriteLine("   hubrobotname = " & Hubrobotname)
            objWriter3.WriteLine("   robotname = " & RobotName)
            objWriter3.WriteLine("   robotip_alias = " & IPAddress)
            objWriter3.WriteLine("   secondary_domain = Gallerel")
            objWriter3.WriteLine("   secondary_hub = " & alternateHubAlias)
            objWriter3.WriteLine("   secondary_hubip = " & alternateHubIP)
            objWriter3.WriteLine("   secondary_hubport = 48002")
            objWriter3.WriteLine("   secondary_hubrobotname = " & alternateHubrobotname)
            objWriter3.WriteLine("   loglevel = 0")
            objWriter3.WriteLine("   autoremove = yes")
            objWriter3.WriteLine("   suspend_on_loopback_only = no")
            objWriter3.WriteLine("   hub_update_interval = 900")
            objWriter3.WriteLine("   temporary_hub_broadcast = no")
            objWriter3.WriteLine("   system_uptime_qos = no")
            objWriter3.WriteLine("   unmanaged_security = domain_locked")
            objWriter3.WriteLine("   set_qos_source = yes")
            objWriter3.WriteLine("   first_probe_port = 48003")
            objWriter3.WriteLine("   os_user1 = " & AccountNumber)
            objWriter3.WriteLine("   robotip = 127.0.0.1")
            objWriter3.WriteLine("   proxy_mode = 1")
            objWriter3.WriteLine("   audit = yes")
            objWriter3.WriteLine("   robot_mode = normal")
            objWriter3.WriteLine("   ssl_mode = 0")
            objWriter3.WriteLine("   ssl_cipher = ALL:!ADH:!NULL:!EXPORT56:!RC4:+MEDIUM:!LOW:+TLSv1:!SSLv2:!EXP:!eNULL")
            objWriter3.WriteLine("   access_0 = 0")
            objWriter3.WriteLine("   access_1 = 1")
            objWriter3.WriteLine("   access_2 = 2")
            objWriter3.WriteLine("   access_3 = 3")
            objWriter3.WriteLine("   access_4 = 4")
            objWriter3.WriteLine("</controller>")
            objWriter3.Close()
            Dim objWriter4 As New System.IO.StreamWriter("C:\Program Files\Nimsoft\Nimsoft Robot\request.cfg", False)
            objWriter4.WriteLine("<distribution request>")
            objWriter4.WriteLine("   packages = ManagedProbes")
            objWriter4.WriteLine("</distribution request>")
            objWriter4.Close()
        End If
        ' Start only requests startup; the 5-second sleep is the only wait before Main prints
        ' success.
        NimbusService.Start()
        Thread.Sleep(5000)
    End Sub

    ''' <summary>
    ''' Picks the local address to report for an IPv4 string: input whose first part is 192, 172 or
    ''' 10 comes back unchanged, and any other input is matched against this host's addresses by
    ''' last part only.
    ''' </summary>
    Function GetIPInfo(ByVal IPAddress As String)
        Dim arr As System.Array
        Dim IsThere = 0
        Dim IPMatchString As String
        Dim myHostName As String = System.Net.Dns.GetHostName()
        Dim myIPHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(myHostName)
        Dim myIPAddress As System.Net.IPAddress
        Dim myIP As System.Array
        Dim OutAddress = ""
        Dim MatchedAddress = ""
        arr = Split(IPAddress, ".")
        IPMatchString = arr(UBound(arr))
        ' Only the first part is compared, so any address starting with 172 or 192 returns here
        ' whatever its second part.
        If arr(0) = "192" Or arr(0) = "172" Or arr(0) = "10" Then
            Return IPAddress
        End If
        ' Each local address is split on dots and its last part compared with the input's; IPv6
        ' text has no dots, so it is compared whole and cannot equal a plain number. Example:
        ' input ending in ".25" matches a local address ending in ".25"; when several match,
        ' IsThere counts them and the last is returned.
        For Each myIPAddress In myIPHostEntry.AddressList
            myIP = Split(myIPAddress.ToString(), ".")
            OutAddress = myIP(UBound(myIP))
            If OutAddress = IPMatchString Then
                IsThere += 1
                MatchedAddress = myIPAddress.ToString()

            End If
        Next myIPAddress
        ' With no match the run ends with an IPInfo failure instead of returning an empty string.
        If IsThere = 0 Then
            Console.WriteLine("RBA START STATUS:")
            Console.WriteLine("FAILURE - IPInfo")
            Console.WriteLine("RBA END STATUS:")
            Console.WriteLine("RBA START DATA:")
            Console.WriteLine("No Matching IP found")
            Console.WriteLine("RBA END DATA:")
            End
        End If
        Return MatchedAddress

    End Function
End Module
