' Module1's jobs as Main joins them. Main ends the process on each failure, so those paths run the
' built program under Mono with a registry and working folder of the test's own.
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own random temp folder
    ''' holding the registry files and whatever the program writes.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly registry As String = Path.Combine(work, "registry")
    ''' <summary>
    ''' Captured before any test runs, so Dispose can undo the in-process test's change of the
    ''' current folder.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    Private Const Cpu As String = "HARDWARE\DESCRIPTION\System\CentralProcessor\0"
    ''' <summary>
    ''' Int64.MaxValue as a byte count, more than any disk's size or free space, so a check against
    ''' it must fail.
    ''' </summary>
    Private Const Huge As String = "9223372036854775807"

    Public Sub New()
        Directory.CreateDirectory(work)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Leave work before deleting it, because the in-process test made it the current folder.
        Directory.SetCurrentDirectory(startFolder)
        Directory.Delete(work, True)
    End Sub

    ' One value under a key, in Mono's registry files: a folder per key in lower case.
    Private Sub SetValue(ByVal key As String, ByVal name As String, ByVal value As String)
        ' The Cpu key, for example, maps to
        ' registry/LocalMachine/hardware/description/system/centralprocessor/0. Each call rewrites
        ' values.xml, so a key holds only the last value set.
        Dim folder = Path.Combine(registry, "LocalMachine", key.ToLowerInvariant().Replace("\", "/"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "values.xml"),
            "<values><value name=""" & name & """ type=""string"">" & value & "</value></values>")
    End Sub

    Private Function Run(ByVal ParamArray args() As String) As String
        ' Arguments are joined with single spaces and not quoted, so no argument may contain a
        ' space.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NimbusInstaller.exe") & """ " & String.Join(" ", args))
        start.WorkingDirectory = work
        ' Points the child's registry at this test's files, not the machine's.
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Using program = Process.Start(start)
            ' Read all output before waiting, so a full pipe cannot leave the child blocked while
            ' the test waits for it to exit.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub RefusesTooFewArgumentsAndAnUnknownSwitch()
        ' Three arguments are too few. Four arguments still fail when one is the unknown -x
        ' switch.
        Dim output = Run("-d:DFW", "-s:678", "-a:12345")
        Assert.Contains("FAILURE - Args", output)
        Assert.Contains("Invalid Number of Arguments passed in", output)
        output = Run("-d:DFW", "-s:678", "-a:12345", "-x:203.0.113.5")
        Assert.Contains("FAILURE - Args", output)
        Assert.Contains("Invalid Argument passed in", output)
    End Sub

    <Fact>
    Public Sub RefusesAHostWithTheCompetingAgentBeforeUnpacking()
        SetValue(Cpu, "Identifier", "Intel64 Family 6 Model 85 Stepping 7")
        SetValue("SYSTEM\CurrentControlSet\services\HealthService", "DisplayName", "System Center Management")
        Assert.Contains("SCOM is installed", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5", "-t:Skip", "-f:Skip"))
        ' The folder holds only the registry after the refusal, so nothing was unpacked or
        ' written.
        Assert.Equal({registry}, Directory.GetFileSystemEntries(work))
    End Sub

    <Fact>
    Public Sub FailsWithoutAProcessorKeyOrAKnownBitLevel()
        ' With no processor value set yet, the registry read fails. The ARM identifier then
        ' matches neither identifier used in the other tests.
        Assert.Contains("Could Not Read Registry Key", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5"))
        SetValue(Cpu, "Identifier", "ARM Family 8 Model D0B")
        Assert.Contains("Could Not determine Bit Level", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5"))
    End Sub

    <Fact>
    Public Sub ChecksTheDiskSizeAndFreeSpace()
        SetValue(Cpu, "Identifier", "Intel64 Family 6 Model 85 Stepping 7")
        ' -t:Skip passes the size check so the free-space check is reached. A non-numeric size
        ' gives a fatal error instead.
        Assert.Contains("FAIL-DiskSpace", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5", "-t:" & Huge))
        Assert.Contains("FAIL-FreeSpace", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5", "-t:Skip", "-f:" & Huge))
        Assert.Contains("FAIL-FatalError", Run("-d:DFW", "-s:678", "-a:12345", "-i:203.0.113.5", "-t:abc"))
        Assert.Equal({registry}, Directory.GetFileSystemEntries(work))
    End Sub

    <Fact>
    Public Sub StopsAtAnUnknownDatacenter()
        SetValue(Cpu, "Identifier", "Intel64 Family 6 Model 85 Stepping 7")
        Dim output = Run("-d:XYZ", "-s:678", "-a:12345", "-i:203.0.113.5", "-t:Skip", "-f:Skip")
        ' Checks the exact tail of the output, with lines ended by a line feed only.
        Assert.EndsWith("FAILURE - DataCenter" & vbLf & "RBA END STATUS:" & vbLf & "RBA START DATA:" & vbLf &
                        "Invalid Datacenter specified" & vbLf & "RBA END DATA:" & vbLf, output)
    End Sub

    ' In this process: Mono reads MONO_REGISTRY_PATH once, at the first registry access.
    <Fact>
    Public Sub UnpacksThePackageForTheBitLevelAndWritesTheAnswerFile()
        ' Must be set before this process first touches the registry, or the setting is never
        ' read.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry)
        ' Under Mono the C:\ paths resolve against the current folder, so the unpacked files land
        ' in work and are deleted with it.
        Directory.SetCurrentDirectory(work)
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Cpu)
            key.SetValue("Identifier", "Intel64 Family 6 Model 85 Stepping 7")
            ' The same key is switched between identifiers. Both runs write vcredist.exe under one
            ' name, so the second run's bytes must replace the first's.
            Assert.Equal("C:\rs-pkgs\nimsoft-robot-x64.msi", ExtractFiles("Skip", "Skip"))
            Assert.Equal(Payload("nimsoft-robot-x64.msi"), File.ReadAllBytes("C:\rs-pkgs\nimsoft-robot-x64.msi"))
            Assert.Equal(Payload("vcredist_x64.exe"), File.ReadAllBytes("C:\rs-pkgs\vcredist.exe"))
            key.SetValue("Identifier", "x86 Family 6 Model 15 Stepping 11")
            Assert.Equal("C:\rs-pkgs\nimsoft-robot.msi", ExtractFiles("Skip", "Skip"))
            Assert.Equal(Payload("nimsoft-robot.msi"), File.ReadAllBytes("C:\rs-pkgs\nimsoft-robot.msi"))
            Assert.Equal(Payload("vcredist_x86.exe"), File.ReadAllBytes("C:\rs-pkgs\vcredist.exe"))
        End Using
        WriteAnswerFile("DFW", "678", "12345", "203.0.113.5")
        ' The answer file must hold exactly these lines, in this order.
        Assert.Equal({"DOMAIN=Gallerel", "HUBIP=1.1.1.1", "HUB=TestHub", "HUBROBOTNAME=TestRobot", "HUBPORT=48002"},
                     File.ReadAllLines("C:\rs-pkgs\nms-robot-vars.cfg"))
    End Sub

    Private Function Payload(ByVal name As String) As Byte()
        ' Resource names carry the root namespace as a prefix. The bytes are copied so they can be
        ' compared whole.
        Using stream = GetType(Module1).Assembly.GetManifestResourceStream("NimbusInstaller." & name), copy As New MemoryStream()
            stream.CopyTo(copy)
            Return copy.ToArray()
        End Using
    End Function
End Class
