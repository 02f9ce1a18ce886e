' Runs the built program as its users do, in a fresh copy of its output folder for each test.
Public Class UpdaterTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("BravoVio").FullName

    Public Sub New()
        ' Directory.GetFiles is not recursive, so only the top level of the build output is copied
        ' into the fresh folder.
        For Each built In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48"))
            File.Copy(built, Path.Combine(folder, Path.GetFileName(built)))
        Next
        ' An empty LogMe.txt turns the program's logging on, as the last test shows by deleting
        ' it.
        File.WriteAllText(Path.Combine(folder, "LogMe.txt"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Property Status As String
        Get
            Return File.ReadAllText(StatusFile)
        End Get
        Set(value As String)
            File.WriteAllText(StatusFile, value)
        End Set
    End Property

    Private ReadOnly Property StatusFile As String
        Get
            ' The name follows the stub's "<service name>.status" rule, so the copied program's
            ' ServiceController reads and writes this same file.
            Return Path.Combine(folder, "Dravavik.Cloud.Service.status")
        End Get
    End Property

    Private ReadOnly Property LogFile As String
        Get
            Return Path.Combine(folder, "update.debug.txt")
        End Get
    End Property

    ' Runs "mono BravoVio.exe [argument]" and answers with the log as it stands afterwards.
    Private Function Run(ParamArray arguments As String()) As String
        ' xvfb-run -a supplies a virtual display on a free server number, and the arguments are
        ' appended after BravoVio.exe.
        Dim start As New ProcessStartInfo("xvfb-run", {"-a", "mono", "BravoVio.exe"}.Concat(arguments)) With {.WorkingDirectory = folder}
        ' MONO_IOMAP=all asks mono to tolerate Windows-style path case and separators.
        start.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            ' This fails the test if the program has not exited within 60000 ms.
            Assert.True(program.WaitForExit(60000), "the program did not end")
            Assert.Equal(0, program.ExitCode)
        End Using
        ' With no log file the answer is an empty string, so the assertions that follow still run.
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function

    Private Function Package(ParamArray content As Byte()) As String
        Dim msi = Path.Combine(folder, "package.msi")
        File.WriteAllBytes(msi, content)
        Return msi
    End Function

    <Theory>
    <InlineData("Running")>
    <InlineData("Stopped")>
    Public Sub UpdateStopsTheServiceInstallsThePackageAndStartsTheServiceAgain(before As String)
        Status = before
        Dim log = Run(Package(&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0))
        Dim at = 0
        For Each line In {"Stopping services...", "Executing passed MSI...", "MSI install Return Code=Success", "Starting Services.."}
            ' Each search starts from the previous match, so a line that appears earlier than the
            ' one before it gives -1.
            at = log.IndexOf(line, at)
            Assert.True(at >= 0, line & " missing or out of order in:" & vbLf & log)
        Next
        Assert.Equal("Running", Status)
    End Sub

    <Fact>
    Public Sub AFailedInstallStillStartsTheServiceAgain()
        Status = "Running"
        ' The two bytes "no" are not a valid package, so the install reports
        ' InstallPackageInvalid.
        Dim log = Run(Package(AscW("n"c), AscW("o"c)))
        Assert.Contains("MSI install Return Code=InstallPackageInvalid", log)
        Assert.Contains("StartService.", log)
        Assert.Equal("Running", Status)
    End Sub

    <Fact>
    Public Sub WithoutAPackageOnlyAStoppedServiceIsStarted()
        Status = "Running"
        ' Because the argument is not an msi, a running service is left as it is.
        Assert.DoesNotContain("StartService.", Run("notes.txt"))
        Status = "Stopped"
        Assert.Contains("Passed App is not msi, restarting services...", Run())
        Assert.Equal("Running", Status)
    End Sub

    <Fact>
    Public Sub TheLogIsWrittenOnlyWithLogMeAndBegunAnewWhenTooLarge()
        Status = "Running"
        File.Delete(Path.Combine(folder, "LogMe.txt"))
        Run()
        Assert.False(File.Exists(LogFile))

        File.WriteAllText(Path.Combine(folder, "LogMe.txt"), "")
        ' The log is filled with # far beyond normal size, and the assertion below proves it was
        ' begun anew.
        File.WriteAllText(LogFile, New String("#"c, 5120001))
        Assert.DoesNotContain("#", Run())

        ' Without the status file, the stub's Installed throws, and the program logs this
        ' exception.
        File.Delete(StatusFile)
        Assert.Matches("Exception in isServiceRunning\.\.\r?\nStacktrace:", Run())
    End Sub
End Class
