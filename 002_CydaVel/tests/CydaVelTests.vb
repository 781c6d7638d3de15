' Each test runs CydaVel.exe under Mono in a scratch folder holding a copy of the seed registry, as the README does.
Public Class CydaVelTests

    ''' <summary>
    ''' Climbs four folders from the test build output to reach the stubs folder beside the tests.
    ''' </summary>
    Private Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "stubs"))
    Private Const IntelDH As String = "Software\Intel\IntelDH"
    Private Const Services As String = "SYSTEM\CurrentControlSet\Services\"
    Private Const Account As String = "SAM\Accounts\IUSR_NMPR"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own GUID-named folder as a
    ''' simulated machine.
    ''' </summary>
    Private ReadOnly machine As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        ' Copies the seed registry so each test can change values without touching the seed.
        FileIO.FileSystem.CopyDirectory(Path.Combine(Stubs, "registry"), Path.Combine(machine, "registry"))
        Dim tools As String = Path.Combine(machine, "c:", "Program Files", "Intel", "Intel Media Server", "Tools")
        Directory.CreateDirectory(tools)
        File.Copy(Path.Combine(Stubs, "commands", "IntelDHSvcConf.exe"), Path.Combine(tools, "IntelDHSvcConf.exe"))
        ' Mono looks the program up under its Windows name before it runs it by the mapped path.
        File.Copy(Path.Combine(tools, "IntelDHSvcConf.exe"), Path.Combine(machine, "c:\Program Files\Intel\Intel Media Server\Tools\IntelDHSvcConf.exe"))
    End Sub

    ''' <summary>
    ''' MONO_REGISTRY_PATH points Mono's registry at the copied tree. USER sets
    ''' Environment.UserName, which WshNetwork reads. PUBLIC is the machine folder. The stub
    ''' commands folder is put first on PATH, joined with the Unix ":" separator.
    ''' </summary>
    Private Function Start(ByVal user As String, Optional ByVal args As String = "") As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "CydaVel.exe") & """ " & args) With {
            .WorkingDirectory = machine, .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(machine, "registry")
        info.EnvironmentVariables("USER") = user
        info.EnvironmentVariables("PUBLIC") = machine
        info.EnvironmentVariables("PATH") = Path.Combine(Stubs, "commands") & ":" & Environment.GetEnvironmentVariable("PATH")
        Return Process.Start(info)
    End Function

    Private Function Run(ByVal user As String, Optional ByVal args As String = "") As String
        Using cydaVel As Process = Start(user, args)
            ' Output is read to the end before WaitForExit, so a full stdout pipe cannot block the
            ' child while the test waits for it.
            Dim printed As String = cydaVel.StandardOutput.ReadToEnd()
            cydaVel.WaitForExit()
            Return printed
        End Using
    End Function

    Private Function KeyFile(ByVal key As String) As String
        ' Mono keeps each key as a lower-cased folder with a values.xml. For example,
        ' "SAM\Accounts\IUSR_NMPR" maps to
        ' registry/LocalMachine/sam/accounts/iusr_nmpr/values.xml.
        Return Path.Combine(machine, "registry", "LocalMachine", key.ToLower().Replace("\", "/"), "values.xml")
    End Function

    Private Function Values(ByVal key As String) As XElement
        Return XElement.Load(KeyFile(key))
    End Function

    Private Function Value(ByVal key As String, ByVal name As String) As String
        ' Returns Nothing when the value is absent, which is how the tests check deletions with
        ' Assert.Null.
        Return Values(key).Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    Private Sub SetValue(ByVal key As String, ByVal name As String, ByVal data As String)
        Dim all As XElement = Values(key)
        ' First throws unless the value already exists, so this can only edit values present in
        ' the seed registry.
        all.Elements("value").First(Function(v) v.@name = name).Value = data
        all.Save(KeyFile(key))
    End Sub

    Private ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(machine, "c:", "CydaVel.log")
            ' An absent log reads as empty text, so Contains checks fail as assertions instead of
            ' throwing.
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    <Fact>
    Public Sub ResetDeletesFactoryModeAndSysprepFolder()
        SetValue(IntelDH, "FactoryMode", "TRUE")
        Directory.CreateDirectory(Path.Combine(machine, "c:", "sysprep"))
        Run("admin", "-r")
        Assert.Null(Value(IntelDH, "FactoryMode"))
        Assert.False(Directory.Exists(Path.Combine(machine, "c:", "sysprep")))
        Assert.Contains("Factory Mode deleted!", Log)
    End Sub

    <Fact>
    Public Sub UserRunReconfiguresServicesAndLaunchesTrayIcon()
        Dim printed As String = Run("admin")
        Assert.Equal("Stopped", Value(Services & "IntelDHSvcConf", "State"))
        Dim password As String = Value(Account, "Password")
        ' Checks that the new account password is exactly 20 characters from this set. The same
        ' string must then appear on each service below.
        Assert.Matches("^[A-Za-z0-9`~!@#$%^&*()_+={}|\[\]\\:;'<>?,./-]{20}$", password)
        ' 513 Or &H10000 is 66049; it is compared as text because Value returns the stored string.
        Assert.Equal(CStr(513 Or &H10000), Value(Account, "UserFlags"))
        For Each service In {"M1 Server", "Remote UI Service", "QualityManager", "NMSCore"}
            ' Start "2" is Automatic's index in StartModes.
            Assert.Equal({"2", ".\IUSR_NMPR", password, "Running"},
                         {"Start", "ObjectName", "Password", "State"}.Select(Function(name) Value(Services & service, name)))
        Next
        For Each service In {"MCLServiceAtl", "AlertService", "ISSM", "DQLWinService"}
            Assert.Equal({"2", "LocalSystem", "Running"}, {"Start", "ObjectName", "State"}.Select(Function(name) Value(Services & service, name)))
        Next
        Assert.Equal("""c:\Program Files\Intel\CCU\CCU_TrayIcon.exe""", Value("Software\Microsoft\Windows\CurrentVersion\Run", "CCUTRAYICON"))
        Assert.Contains("IntelDHSvcConf.exe /unregserver", printed)
        ' (?s) lets .* cross lines, so the create, run and delete SCHTASKS commands must all
        ' appear, in that order.
        Assert.Matches("(?s)SCHTASKS.exe /Create /TN CCUTrayIcon /TR \\c:\\Program Files\\Intel\\CCU\\CCU_TrayIcon.exe\\ /SC MONTHLY /F.*" &
                       "SCHTASKS.exe /Run /TN CCUTrayIcon.*SCHTASKS.exe /Delete /TN CCUTrayIcon /F", printed)
    End Sub

    <Fact>
    Public Sub SystemRunWaitsForLoginAndWritesComplete()
        ' The status file lives under the folder given as PUBLIC. The run as SYSTEM reads
        ' LOGGED-IN from it and replaces it with COMPLETE.
        Dim statusFile As String = Path.Combine(machine, "IntelDh", "FactoryModeStatus.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(statusFile))
        IO.File.WriteAllText(statusFile, "LOGGED-IN" & vbLf)
        Dim printed As String = Run("SYSTEM")
        Assert.Equal("COMPLETE", IO.File.ReadAllText(statusFile))
        Assert.Equal("2", Value(Services & "M1 Server", "Start"))
        ' A run as SYSTEM must not schedule the tray icon task.
        Assert.DoesNotContain("SCHTASKS", printed)
    End Sub

    <Fact>
    Public Sub FactoryModeOrSysprepFolderOnlyStopsIntelDHSvcConf()
        SetValue(IntelDH, "FactoryMode", "TRUE")
        ' The first run is blocked by FactoryMode TRUE and the second by the sysprep folder. The
        ' log must record two stops, and every seed value must be unchanged.
        Run("admin")
        SetValue(IntelDH, "FactoryMode", "FALSE")
        Directory.CreateDirectory(Path.Combine(machine, "c:", "sysprep"))
        Dim printed As String = Run("admin")
        Assert.Equal(2, Regex.Matches(Log, "Service IntelDHSvcConf stopped.").Count)
        Assert.Equal("Stopped", Value(Services & "IntelDHSvcConf", "State"))
        Assert.Equal("3", Value(Services & "M1 Server", "Start"))
        Assert.Equal("Install-time password 1", Value(Account, "Password"))
        Assert.Null(Value("Software\Microsoft\Windows\CurrentVersion\Run", "CCUTRAYICON"))
        Assert.Equal("", printed)
    End Sub

    Private Sub RunUntilRetry()
        Using cydaVel As Process = Start("admin")
            ' Polls the log for up to 20 seconds, because the program sleeps and retries rather
            ' than exiting. Kill comes before the assert, so the process ends even when the wait
            ' timed out.
            Dim sleeping As Boolean = Threading.SpinWait.SpinUntil(Function() Log.Contains("Sleeping for 30 seconds."), 20000)
            cydaVel.Kill()
            Assert.True(sleeping)
        End Using
    End Sub

    <Fact>
    Public Sub MissingServiceSkipsReconfigurationAndWaitsToRetry()
        ' Removing ISSM's key makes ExecQuery return 7 services, which must stop both the password
        ' reset and the service changes.
        Directory.Delete(Path.Combine(machine, "registry", "LocalMachine", "system", "currentcontrolset", "services", "issm"), True)
        RunUntilRetry()
        Assert.Contains("colservicelist.count=7", Log)
        Assert.DoesNotContain("Resetting password", Log)
        Assert.DoesNotContain("Changing service", Log)
    End Sub

    <Fact>
    Public Sub FailedPasswordResetChangesNoServiceAndWaitsToRetry()
        ' Without the account key the AdsiUser constructor throws, so the password reset fails.
        Directory.Delete(Path.Combine(machine, "registry", "LocalMachine", "sam", "accounts", "iusr_nmpr"), True)
        RunUntilRetry()
        Assert.Contains("Failed to reset password for IUSR_NMPR", Log)
        Assert.DoesNotContain("has been reset", Log)
        Assert.DoesNotContain("Changing service", Log)
        ' M1 Server must keep no Password value when the reset fails.
        Assert.Null(Value(Services & "M1 Server", "Password"))
    End Sub

    <Fact>
    Public Sub LoggingOffWritesNoLog()
        ' DoInstallLogging "0" turns logging off, yet the reset must still delete FactoryMode.
        SetValue(IntelDH, "DoInstallLogging", "0")
        SetValue(IntelDH, "FactoryMode", "TRUE")
        Run("admin", "-r")
        Assert.Null(Value(IntelDH, "FactoryMode"))
        Assert.False(IO.File.Exists(Path.Combine(machine, "c:", "CydaVel.log")))
    End Sub

End Class
