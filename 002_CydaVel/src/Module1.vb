' Console entry point that, unless a sysprep folder or a FactoryMode registry value is present,
' waits for a login signal and resets a local account's password to a fresh random one. It then
' points several Windows services at that account, starts them and arranges for a tray program to
' launch. Main reads its settings from HKLM and drives the work through WMI service objects, ADSI,
' the registry and SCHTASKS, repeating the whole service step up to six times, 30 seconds apart,
' until one pass completes. Module-level state links the helpers: CURRENT_USER decides whether
' WaitForLogin blocks and whether the tray program is started directly or signalled through the
' status file, and bDoLogging gates every LogWriteLine call. Running with -r or -R instead removes
' the FactoryMode value and the sysprep folder, then exits.
Option Strict Off
Option Explicit On

Module Module1

    ''' <summary>
    ''' File numbers for the FileOpen API; they must differ because SetStatus calls LogWriteLine
    ''' while its status file is still open.
    ''' </summary>
    Const LOG_FILE_ID As Long = 1
    Const STATUS_FILE_ID As Long = 2
    Const LOG_FILE_PATH = "c:\CydaVel.log"

    ''' <summary>
    ''' Status file shared by WaitForLogin, which polls it and reads its first line, and SetStatus,
    ''' which overwrites it; its folder comes from the PUBLIC environment variable.
    ''' </summary>
    Dim strFactoryModeStatusFile As String = Environ("PUBLIC") + "\IntelDh\FactoryModeStatus.txt"

    ''' <summary>
    ''' One key handle reused by Main and LaunchTrayIcon; each use opens and closes it before the
    ''' next.
    ''' </summary>
    Dim regKey As Microsoft.Win32.RegistryKey

    Dim bDoLogging As Boolean

    Dim CCURegKeyPath As String
    Dim CCURegKeyValueName As String
    ''' <summary>
    ''' Account name of the running process, set by Main before WaitForLogin or LaunchTrayIcon reads
    ''' it; "SYSTEM" marks a run from a service.
    ''' </summary>
    Dim CURRENT_USER As String


    ' *** The following variables must be global. DO NOT MOVE INTO SUBS.
    Dim oFile As IO.StreamReader
    Dim WshNetwork

    ''' <summary>
    ''' Shared cryptographic generator behind SecureRnd, used for every password character.
    ''' </summary>
    Dim rngPassword As New System.Security.Cryptography.RNGCryptoServiceProvider()

    Sub Main()
        ' With Resume Next a failing statement is skipped and Err keeps the error, so later steps
        ' test Err.Number or return codes instead of catching exceptions.
        On Error Resume Next

        Dim strCCUPath As String
        Dim strDoInstallLogging As String

        Dim strRunSubKey As String

        CCURegKeyPath = "Software\Intel\IntelDH\CCU"
        CCURegKeyValueName = "Path"

        Dim strIntelDHSubKey As String
        Dim strFactoryModeValueName As String
        Dim strFactoryModeValue As String
        Dim strSysprepValueName As String
        Dim strSysprepRegValue As String

        Dim bFactoryMode As Boolean

        'Sysprep dir is set by MMT for OTR. Read from the registry key if this exists otherwise default to original dir name.
        Dim strSysprepDir As String = "c:\sysprep"

        strRunSubKey = "Software\Microsoft\Windows\CurrentVersion\Run"
        strIntelDHSubKey = "Software\Intel\IntelDH"
        strFactoryModeValueName = "FactoryMode"
        strSysprepValueName = "sysprepfolder"

        Dim strCCUTrayIconExe As String = "CCU\CCU_TrayIcon.exe"
        Dim strTrayIconValueName As String = "CCUTRAYICON"
        Dim strIntelDHSvcConfExe As String = "Intel Media Server\Tools\IntelDHSvcConf.exe"
        Dim strIntelDHSvcConfPath As String

        Dim objWMIService
        Dim colservicelist
        Dim objService

        Dim intAttempts As Long

        Dim strPassword As String
        Dim errcode_ChgAcc As Long

        Dim strCmdLine As String
        Dim strUser As String = "IUSR_NMPR"


        ' STEP 0 - start - do some variable initialization
        strPassword = GeneratePassword(20)
        strCmdLine = Command()
        bFactoryMode = False
        bDoLogging = False


        ' Check for sysprepfolder in the registry key.
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strIntelDHSubKey)
        ' A missing or empty sysprepfolder value leaves the default folder in place.
        strSysprepRegValue = regKey.GetValue(strSysprepValueName)
        If strSysprepRegValue <> vbNullString Then 'Key must exist for otr0r_sysprep to work with the OTR 2.5 sysprep images. This ensures that sysprep dir is correctly found for MDT based images.
            strSysprepDir = strSysprepRegValue
        End If

        ' Check for factory mode key in the registry 
        strFactoryModeValue = regKey.GetValue(strFactoryModeValueName, "FALSE")

        ' A missing value reads as "FALSE"; the comparison is case-sensitive, so any other text,
        ' even "false", turns factory mode on.
        If strFactoryModeValue <> "FALSE" Then
            bFactoryMode = True
        End If

        ' Get logging state. Default is false (logging is not enabled).
        Dim LOG_REG_STR As String = "DoInstallLogging"
        strDoInstallLogging = regKey.GetValue(LOG_REG_STR, "0")

        ' Any value other than "0" enables logging; this has to be read before the first
        ' LogWriteLine, which writes nothing while bDoLogging is False.
        If strDoInstallLogging <> "0" Then
            bDoLogging = True ' print debug information 
        End If

        LogWriteLine("Log session starts --->.")
        regKey.Close()


        '**************************************************************************************************
        ' If command line has -r, then delete registy key and exit. This resets the system for testing.
        If strCmdLine = "-r" Or strCmdLine = "-R" Then
            Err.Clear()

            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strIntelDHSubKey, True)
            regKey.DeleteValue(strFactoryModeValueName)
            regKey.Close()

            'remove sysprep dir
            RmDir(strSysprepDir)
            If (bDoLogging And (Err.Number = 0)) Then
                LogWriteLine("Factory Mode deleted!")
            End If

            Exit Sub

        End If


        '**************************************************************************************************
        ' Stop IntelDHSvcConf
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2")

        ' The query matches by service name, so the loop body runs once if the service exists and
        ' not at all otherwise.
        For Each objService In objWMIService.ExecQuery("Select * from Win32_Service where Name = 'IntelDHSvcConf'")

            objService.StopService()
            LogWriteLine("Service IntelDHSvcConf stopped.")
        Next


        '****************************************************************************************************************************************

        Err.Clear()

        LogWriteLine(" Checking if sysprep dir and factorymode reg key exists. ")

        LogWriteLine(" -SysprepFolder '" & strSysprepDir & "' exists: " & _
               (Dir(strSysprepDir, vbDirectory) <> ""))
        LogWriteLine(" -FactoryMode RegKey Present: " & bFactoryMode)

        ' All setup below runs only when the sysprep folder is absent and factory mode is off;
        ' otherwise Main just logs the session end.
        If Dir(strSysprepDir, vbDirectory) = "" And Not bFactoryMode Then

        WshNetwork = CreateObject("WScript.Network")
        ' WScript.Network reports the account this process runs under, which steers WaitForLogin
        ' and the tray icon branch.
        CURRENT_USER = WshNetwork.UserName

        LogWriteLine("Calling WaitForLogin()... ")

        ' Blocks only when running as SYSTEM; a run started by a user goes straight on.
        WaitForLogin()

        LogWriteLine("Reconfiguring IntelDH services ... ")

        ' Reconfigure necessary services

        For intAttempts = 1 To 6

            ' Each pass is one full attempt; a pass that finishes registration leaves via Exit
            ' For, any other sleeps 30 seconds, so six attempts span about three minutes.
            LogWriteLine("Within outer for loop count: " & intAttempts)

            colservicelist = objWMIService.ExecQuery("Select * from Win32_Service where Name = 'M1 Server' or " _
                              & "Name = 'Remote UI Service' or " _
                              & "Name = 'MCLServiceAtl' or " _
                              & "Name = 'AlertService' or " _
                              & "Name = 'ISSM' or " _
                              & "Name = 'QualityManager' or " _
                              & "Name = 'NMSCore' or " _
                              & "Name = 'DQLWinService'")

            LogWriteLine("Is obtained service list Count=8? colservicelist.count=" & colservicelist.count)

            ' Work proceeds only when all eight services are installed; any other count makes this
            ' pass just wait and retry.
            If (colservicelist.count = 8) Then

                'Resetting Password for IUSR_NMPR ...
                errcode_ChgAcc = 0

                LogWriteLine("Resetting password for IUSR_NMPR ...")

                Err.Clear()
                ResetUserPassword(strUser, strPassword, bDoLogging)
                ' Main's error handler resumes after the call, so a failure inside
                ' ResetUserPassword shows up here as a non-zero Err.Number.
                errcode_ChgAcc = Err.Number

                If errcode_ChgAcc <> 0 Then
                    LogWriteLine("Failed to reset password for IUSR_NMPR: " & Err.Description)
                Else
                LogWriteLine("Password for IUSR_NMPR has been reset.")

                ' Set login username(IUSR_NMPR) and password for M1 Server & Remote UI Service so that we can bypass the security prompt with the same FileCategoryRight registry key settings

                colservicelist = objWMIService.ExecQuery("Select * from Win32_Service where Name = 'M1 Server' or " _
                          & "Name = 'Remote UI Service' or " _
                          & "Name = 'QualityManager' or " _
                          & "Name = 'NMSCore'")

                For Each objService In colservicelist
                    LogWriteLine("Changing service: " & objService.Name)
                    ' In Win32_Service.Change the fifth argument is the start mode and the seventh
                    ' and eighth are the logon account and password; ".\" names a local account,
                    ' and 0 is returned on success.
                    errcode_ChgAcc = objService.Change( , , , , "Automatic", , ".\" & strUser, strPassword)
                    If errcode_ChgAcc <> 0 Then
                        LogWriteLine("Failed to change service: " & objService.Name)
                        Exit For
                    End If

                Next
                End If

                ' errcode_ChgAcc carries the first failure from the password reset or either loop. A non-zero value
                ' skips starting and registration and falls through to the 30 second retry.
                If errcode_ChgAcc = 0 Then
                    ' These four keep their current logon account; only their start mode becomes
                    ' Automatic.
                    colservicelist = objWMIService.ExecQuery("Select * from Win32_Service where Name = 'MCLServiceAtl' or Name = 'AlertService' or Name = 'ISSM' or Name = 'DQLWinService'")

                    For Each objService In colservicelist
                        LogWriteLine("Changing service: " & objService.Name)
                        errcode_ChgAcc = objService.Change( , , , , "Automatic")
                        If errcode_ChgAcc <> 0 Then
                            LogWriteLine("Failed to change service: " & objService.Name)
                            Exit For
                        End If


                    Next

                    ' One final check to make sure that we do not start the services unless the major error free services have run
                    If (errcode_ChgAcc = 0) Then
                        colservicelist = objWMIService.ExecQuery("Select * from Win32_Service where Name = 'M1 Server' or " _
                                            & "Name = 'Remote UI Service' or " _
                                            & "Name = 'MCLServiceAtl' or " _
                                            & "Name = 'AlertService' or " _
                                            & "Name = 'ISSM' or " _
                                            & "Name = 'QualityManager' or " _
                                            & "Name = 'NMSCore' or " _
                                            & "Name = 'DQLWinService'")

                        For Each objService In colservicelist
                            LogWriteLine("Starting service: " & objService.Name)
                            ' Start failures are only logged; they stop neither the remaining
                            ' services nor the registration that follows.
                            errcode_ChgAcc = objService.StartService()
                            If errcode_ChgAcc <> 0 And bDoLogging Then
                                LogWriteLine("Failed to start service: " & objService.Name)
                            End If
                        Next

                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CCURegKeyPath)
                        strCCUPath = regKey.GetValue(CCURegKeyValueName)

                        ' add CCU_TrayIcon startup for setup launchpad
                        strCCUPath = strCCUPath + strCCUTrayIconExe

                        regKey.Close()

                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRunSubKey, True)
                        ' Quotes around the path keep spaces from splitting it when Windows runs
                        ' the Run entry at logon.
                        regKey.SetValue(strTrayIconValueName, """" & strCCUPath & """")
                        regKey.Close()
                        LogWriteLine("CCU Tray Icon Path: " & strCCUPath)

                        ' uninstall IntelDHSvcConf
                        Err.Clear()
                        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CCURegKeyPath)
                        strIntelDHSvcConfPath = regKey.GetValue(CCURegKeyValueName)
                        regKey.Close()
                        strIntelDHSvcConfPath = strIntelDHSvcConfPath + strIntelDHSvcConfExe
                        LogWriteLine("Uninstall IntelDHSvcConf: " & strIntelDHSvcConfPath)
                        ' Shell starts the tool without waiting for it, so only a failure to
                        ' launch reaches Err; the 5-second sleep below gives it time to run.
                        Shell("""" & strIntelDHSvcConfPath & """" & " /unregserver", vbHide, False)
                        If bDoLogging And Err.Number <> 0 Then
                            LogWriteLine("Uninstall IntelDHSvcConfExe error: " & Err.Description)
                        End If

                        System.Threading.Thread.Sleep(5000)

                        ' A SYSTEM run does not start the tray program itself; it writes COMPLETE
                        ' to the status file instead, while a user run starts it through a
                        ' scheduled task.
                        If UCase(CURRENT_USER) <> "SYSTEM" Then
                            LogWriteLine("Launched manually by user. Start trayicon CURRENT_USER = " & CURRENT_USER)
                            LaunchTrayIcon() ' Make sure we can create a scheduled task to start trayicon as invoking user
                        Else
                            SetStatus("COMPLETE") ' Service needs to set factory mode complete so we can guarantee trayicon will start.
                            LogWriteLine("Launched by service. Start trayicon CURRENT_USER = " & CURRENT_USER)
                        End If

                        ' Success ends the retry loop without the 30-second sleep.
                        Exit For
                    End If
                End If
            End If

            ' sleep until services get stopped
            LogWriteLine("Sleeping for 30 seconds.")
            System.Threading.Thread.Sleep(30000)

        Next

        End If

        LogWriteLine("============================== Log session ends ==============================")
    End Sub

    ''' <summary>
    ''' Builds the password one character at a time, picking a class and then a character within it
    ''' from SecureRnd; a pwLength of 0 or less yields an empty string.
    ''' </summary>
    Function GeneratePassword(ByVal pwLength As Long) As String

        Dim intPWCount As Long
        Dim strNewPW As String
        Dim lngCharType As Long
        ' 31 symbols at indexes 0 to 30, matching the (30 - 0 + 1) range used in case 4.
        Dim strPWChars(30) As String
        strPWChars(0) = "`"
        strPWChars(1) = "~"
        strPWChars(2) = "!"
        strPWChars(3) = "@"
        strPWChars(4) = "#"
        strPWChars(5) = "$"
        strPWChars(6) = "%"
        strPWChars(7) = "^"
        strPWChars(8) = "&"
        strPWChars(9) = "*"
        strPWChars(10) = "("
        strPWChars(11) = ")"
        strPWChars(12) = "_"
        strPWChars(13) = "+"
        strPWChars(14) = "-"
        strPWChars(15) = "="
        strPWChars(16) = "{"
        strPWChars(17) = "}"
        strPWChars(18) = "|"
        strPWChars(19) = "["
        strPWChars(20) = "]"
        strPWChars(21) = "\"
        strPWChars(22) = ":"
        strPWChars(23) = ";"
        strPWChars(24) = "'"
        strPWChars(25) = "<"
        strPWChars(26) = ">"
        strPWChars(27) = "?"
        strPWChars(28) = ","
        strPWChars(29) = "."
        strPWChars(30) = "/"

        strNewPW = ""

        For intPWCount = 1 To pwLength

            ' Multiplying by 4 is exact, so lngCharType is 1 to 4 with equal odds and picks the
            ' character class. No class is guaranteed to appear in a given password.
            lngCharType = Int((4 * SecureRnd()) + 1)

            Select Case lngCharType
                ' Example: SecureRnd of 0.5 gives Int(26 * 0.5) = 13, plus 65 is code 78, the
                ' letter N; the largest draw gives 25 + 65, which is Z.
                Case 1 : strNewPW = strNewPW & Chr(Int((90 - 65 + 1) * SecureRnd() + 0) + 65) 'Generate upper case letter
                Case 2 : strNewPW = strNewPW & Chr(Int((122 - 97 + 1) * SecureRnd() + 0) + 97) 'Generate low case letter
                Case 3 : strNewPW = strNewPW & Chr(Int((57 - 48 + 1) * SecureRnd() + 0) + 48) 'Generate number
                ' 31 * SecureRnd stays below 31, so the index stays within 0 to 30.
                Case 4 : strNewPW = strNewPW & strPWChars(Int((30 - 0 + 1) * SecureRnd() + 0)) 'Generate symbol
            End Select

        Next

        GeneratePassword = strNewPW

    End Function

    ' Random number in [0, 1) from a cryptographic source
    Function SecureRnd() As Single
        ' Four random bytes form a UInt32; shifting right by 8 keeps its top 24 bits, 0 to
        ' 16777215, and dividing by 2^24 gives a value below 1. Twenty-four bits fit a Single's
        ' precision exactly, so rounding cannot reach 1.0; the top value is 16777215 / 16777216,
        ' about 0.99999994.
        Dim bytes(3) As Byte
        rngPassword.GetBytes(bytes)
        Return CSng((BitConverter.ToUInt32(bytes, 0) >> 8) / 16777216.0)
    End Function

    ''' <summary>
    ''' Sets a new password on a local account through the ADSI WinNT provider and marks that
    ''' password as never expiring, keeping the account's other flags.
    ''' </summary>
    Sub ResetUserPassword(ByVal userName As String, ByVal userPassword As String, _
           ByVal bDoLogging As Boolean)
        Dim objWshComp
        Dim strComputerName As String

        ' first get the computer name
        objWshComp = CreateObject("WScript.Network")
        strComputerName = objWshComp.ComputerName

        LogWriteLine("Computer Name: " & strComputerName & ", User Name: " & userName)

        ' reset password
        Dim objADSIUser As Object
        Dim objUserOriginalFlags As Object

        Err.Clear()

        ' The binding names this computer, the account and the user class, so only a local user
        ' account matches.
        objADSIUser = GetObject("WinNT://" & strComputerName & "/" & userName & ", user")
        If Err.Number Then
            LogWriteLine("Failed to get user object for user: " & userName)
            Err.Clear()
        Else
            LogWriteLine("Succeeded in obtaining user object for user: " & userName)
        End If

        ' SetPassword applies at once; the flag change below only goes into the property cache
        ' until SetInfo writes it to the account.
        objADSIUser.SetPassword(userPassword)
        LogWriteLine("User's password set.")

        objUserOriginalFlags = objADSIUser.Get("UserFlags")

        'Flag - ADS_UF_DONT_EXPIRE_PASSWD : hex 0x10000, bit 17, dec 65536
        objADSIUser.Put("UserFlags", objUserOriginalFlags Or 65536)
        LogWriteLine("User account flags set.")

        objADSIUser.SetInfo()

    End Sub

    ''' <summary>
    ''' Only for SYSTEM runs: blocks until the status file exists and its first line reads LOGGED-IN
    ''' in any letter case, polling every 2 seconds for the file and then every 5 seconds for its
    ''' content, with no timeout.
    ''' </summary>
    Sub WaitForLogin()
        Dim strFactoryModeLoginStatus As String

        LogWriteLine("WaitForLogin: Entered ")
        LogWriteLine("WaitForLogin: Current User Name = " & CURRENT_USER)


        If UCase(CURRENT_USER) = "SYSTEM" Then

            LogWriteLine("WaitForLogin: Check for status file: strFactoryModeStatusFile = " & strFactoryModeStatusFile)

            LogWriteLine("WaitForLogin: Enter loop to poll for status file.")

            'Loop until status file is created
            While Not My.Computer.FileSystem.FileExists(strFactoryModeStatusFile)
                System.Threading.Thread.Sleep(2000)
            End While

            LogWriteLine("WaitForLogin: Status file found. Get status")

            ' obtain current status
            oFile = New IO.StreamReader(strFactoryModeStatusFile)
            ' Only the first line is compared; the file is reopened on each poll so that later
            ' changes to it are seen.
            strFactoryModeLoginStatus = oFile.ReadLine()
            oFile.Close()

            LogWriteLine("WaitForLogin: Status file found. Loop waiting for status=COMPLETE. strFactoryModeLoginStatus=" & strFactoryModeLoginStatus)

            While UCase(strFactoryModeLoginStatus) <> "LOGGED-IN"

                System.Threading.Thread.Sleep(5000)
                oFile = New IO.StreamReader(strFactoryModeStatusFile)
                strFactoryModeLoginStatus = oFile.ReadLine()
                oFile.Close()

            End While
            LogWriteLine("WaitForLogin: Status COMPLETE. Exiting.")
        End If
    End Sub

    ''' <summary>
    ''' Starts the tray program through a temporary scheduled task that is created, run and then
    ''' deleted.
    ''' </summary>
    Sub LaunchTrayIcon()
        Dim strCCUPath As String
        Dim strCmdLine As String
        Dim strFullPath As String


        LogWriteLine("LaunchTrayIcon: Entered...")

        If UCase(CURRENT_USER) = "SYSTEM" Then
            LogWriteLine("LaunchTrayIcon: Launched by service. Cannot start here. ")
            Exit Sub
        End If

        Err.Clear()
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CCURegKeyPath)
        strCCUPath = regKey.GetValue(CCURegKeyValueName)
        regKey.Close()
        LogWriteLine("LaunchTrayIcon: strCCUPath: " & strCCUPath)
        ' Same rule as in Main: the stored Path must end with a backslash.
        strFullPath = strCCUPath & "CCU\CCU_TrayIcon.exe"

        'SCHTASKS.exe /Create /TN CCUTrayIcon  /TR "\"c:\program files\intel\ccu\CCU_TrayIcon.exe\"" /SC MONTHLY /F
        strCmdLine = "SCHTASKS.exe /Create /TN CCUTrayIcon /TR ""\""" & strFullPath & "\"""" /SC MONTHLY /F"
        ' SCHTASKS /Create needs a schedule, hence /SC MONTHLY, and /F replaces an existing task
        ' of the same name; the escaped quotes keep a path with spaces as one /TR value. This
        ' Shell does not wait, hence the pause before /Run.
        Shell(strCmdLine, vbHide, False)
        LogWriteLine("LaunchTrayIcon: Create schtasks: strCmdLine: " & strCmdLine)

        'Give some time for scheduled task to be created before trying to run it.
        System.Threading.Thread.Sleep(1000)

        'SCHTASKS.exe /Run /TN CCUTrayIcon
        strCmdLine = "SCHTASKS.exe /Run /TN CCUTrayIcon"
        ' Waiting here covers only SCHTASKS /Run returning, which starts the task; the 3-second
        ' pause then gives the task time to launch before it is deleted.
        Shell(strCmdLine, vbHide, True)
        LogWriteLine("LaunchTrayIcon: Run schtasks: strCmdLine: " & strCmdLine)

        'SCHTASKS.exe /Delete /TN CCUTrayIcon /F
        System.Threading.Thread.Sleep(3000)
        strCmdLine = "SCHTASKS.exe /Delete /TN CCUTrayIcon /F"
        Shell(strCmdLine, vbHide, True)
        LogWriteLine("LaunchTrayIcon: Delete schtasks: strCmdLine: " & strCmdLine)

        If Err.Number Then
            LogWriteLine("LaunchTrayIcon error: " & Err.Description)
        End If

    End Sub

    ''' <summary>
    ''' Overwrites the status file with one word, retrying failed opens up to 61 times 2 seconds
    ''' apart, about two minutes; its own error handler keeps failures from passing to the caller.
    ''' </summary>
    Sub SetStatus(ByVal strStatus As String)
        On Error Resume Next

        LogWriteLine("SetStatus: in. strStatus=" & strStatus)

        For Counter As Integer = 0 To 60

            'Ready to update factory status
            Err.Clear()

            ' OpenMode.Output creates the file or truncates it, so only the new status remains.
            FileOpen(STATUS_FILE_ID, strFactoryModeStatusFile, OpenMode.Output)
            If Err.Number Then
                LogWriteLine("SetStatus: Error writing to file:" & strFactoryModeStatusFile & " Err.Number=" & CStr(Err.Number) & ":Err.Description=" & Err.Description)
            Else
                LogWriteLine("SetStatus: success! strStatus=" & strStatus)
                ' save status
                Print(STATUS_FILE_ID, strStatus)
                FileClose(STATUS_FILE_ID)
                Exit For
            End If

            ' Releases the file number after a failed open so the next try can reuse it.
            FileClose(STATUS_FILE_ID)

            System.Threading.Thread.Sleep(2000)

        Next

    End Sub

    '**************************************
    ' LogWriteLine
    ' Append a string to the common log file
    '**************************************
    Sub LogWriteLine(ByVal strData As String)

        If bDoLogging Then
            ' Opens, appends and closes on each call, so every line reaches the file at once;
            ' while bDoLogging is False the call does nothing.
            FileOpen(LOG_FILE_ID, LOG_FILE_PATH, OpenMode.Append)
            PrintLine(LOG_FILE_ID, Now & ": " & strData)
            FileClose(LOG_FILE_ID)
        End If

    End Sub

End Module
