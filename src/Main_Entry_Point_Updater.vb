Imports System.Runtime.InteropServices

''' <summary>
''' Stops a Windows service, installs the MSI package given as the first command-line argument with
''' no installer UI, then starts the service again. Progress is written to an optional debug log.
''' </summary>
Module Main_Entry_Point_Updater
    ''' <summary>
    ''' Called first in main so that MsiInstallProduct later runs without any installer dialogs.
    ''' </summary>
    <DllImport("msi.dll", SetLastError:=True)>
    Private Function MsiSetInternalUI(dwUILevel As Integer, ByRef phWnd As IntPtr) As Integer
    End Function
    Private INSTALLUILEVEL_NONE As Integer = 2

    ''' <summary>
    ''' Installs the package at the given path with an empty property command line; the unsigned
    ''' Windows result code is read directly as an MsiError.
    ''' </summary>
    <DllImport("msi.dll", CharSet:=CharSet.Auto)>
    Public Function MsiInstallProduct(ByVal product As String, ByVal commandLine As String) As MsiError
    End Function

    ''' <summary>
    ''' Matches the MsiInstallUIHandler delegate signature and returns 1 for every message, whatever
    ''' its type or text.
    ''' </summary>
    Public Function _OnExternalUI(context As IntPtr, messagetype As UInteger, <MarshalAs(UnmanagedType.LPTStr)> message As String) As Integer
        Return 1
    End Function

    <DllImport("msi.dll", CharSet:=CharSet.Auto)>
    Public Function MsiSetExternalUI(<MarshalAs(UnmanagedType.FunctionPtr)> handler As MsiInstallUIHandler,
                                        filter As MsiInstallLogMode, context As IntPtr) As MsiInstallUIHandler
    End Function

    ''' <summary>
    ''' Bit flags that can be OR-ed together. Some names share a value (Progress and PropertyDump
    ''' are both 1024, Initialize and Verbose 4096, Terminate and ExtraDebug 8192), so they are
    ''' indistinguishable at run time.
    ''' </summary>
    Friend Enum MsiInstallLogMode As UInteger
        None = 0
        FatalExit = 1
        [Error] = 2
        Warning = 4
        User = 8
        Info = 16
        ResolveSource = 64
        OutOfDiskSpace = 128
        ActionStart = 256
        ActionData = 512
        CommonData = 2048
        PropertyDump = 1024
        Verbose = 4096
        ExtraDebug = 8192
        Progress = 1024
        Initialize = 4096
        Terminate = 8192
        ShowDialog = 16384
        ''' <summary>
        ''' 20239 is the OR of FatalExit, Error, Warning, User, ActionStart, ActionData, CommonData,
        ''' Progress and ShowDialog: 1+2+4+8+256+512+2048+1024+16384.
        ''' </summary>
        ExternalUI = 20239
    End Enum

    ''' <summary>
    ''' Windows and installer result codes returned by MsiInstallProduct. NoError and Success are
    ''' both 0, so ToString on a zero result may print either name.
    ''' </summary>
    Friend Enum MsiError As UInteger
        NoError = 0
        Success = 0
        FileNotFound = 2
        AccessDenied = 5
        InvalidHandle = 6
        NotEnoughMemory = 8
        InvalidData = 13
        OutOfMemory = 14
        InvalidParameter = 87
        OpenFailed = 110
        DiskFull = 112
        CallNotImplemented = 120
        BadPathName = 161
        NoData = 232
        MoreData = 234
        NoMoreItems = 259
        Directory = 267
        FileInvalid = 1006
        AppHelpBlock = 1259
        InstallServiceFailure = 1601
        InstallUserExit = 1602
        InstallFailure = 1603
        InstallSuspend = 1604
        UnknownProduct = 1605
        UnknownFeature = 1606
        UnknownComponent = 1607
        UnknownProperty = 1608
        InvalidHandleState = 1609
        BadConfiguration = 1610
        IndexAbsent = 1611
        InstallSourceAbsent = 1612
        InstallPackageVersion = 1613
        ProductUninstalled = 1614
        BadQuerySyntax = 1615
        InvalidField = 1616
        InstallAlreadyRunning = 1618
        InstallPackageOpenFailed = 1619
        InstallPackageInvalid = 1620
        InstallUIFailure = 1621
        InstallLogFailure = 1622
        InstallLanguageUnsupported = 1623
        InstallTransformFailure = 1624
        InstallPackageRejected = 1625
        FunctionNotCalled = 1626
        FunctionFailed = 1627
        InvalidTable = 1628
        DatatypeMismatch = 1629
        UnsupportedType = 1630
        CreateFailed = 1631
        InstallTempUnwritable = 1632
        InstallPlatformUnsupported = 1633
        InstallNotUsed = 1634
        PatchPackageOpenFailed = 1635
        PatchPackageInvalid = 1636
        PatchPackageUnsupported = 1637
        ProductVersion = 1638
        InvalidCommandLine = 1639
        InstallRemoteDisallowed = 1640
        SuccessRebootInitiated = 1641
        PatchTargetNotFound = 1642
        InstallTransformRejected = 1643
        InstallRemoteProhibited = 1644
        InvalidDataType = 1804
        BadUserName = 2202
        SucessRebootRequired = 3010
        ''' <summary>
        ''' 2147500037 is the HRESULT E_FAIL read as an unsigned value.
        ''' </summary>
        E_Fail = 2147500037UI
    End Enum

    ''' <summary>
    ''' Each message type sits in the high byte of the value, so every member is a small index times
    ''' 16777216; for example Warning is 2 &lt;&lt; 24 = 33554432.
    ''' </summary>
    Friend Enum MsiInstallMessage As Long
        FatalExit = 0
        [Error] = 16777216
        Warning = 33554432
        User = 50331648
        Info = 67108864
        FilesInUse = 83886080
        ResolveSource = 100663296
        OutOfDiskSpace = 117440512
        ActionStart = 134217728
        ActionData = 150994944
        Progress = 167772160
        CommonData = 184549376
        Initialize = 201326592
        Terminate = 218103808
        ShowDialog = 234881024
    End Enum

    Friend Delegate Function MsiInstallUIHandler(context As IntPtr, messageType As UInteger, <MarshalAs(UnmanagedType.LPTStr)> message As String) As Integer

    ''' <summary>
    ''' The early exits for a non-MSI argument or a stop timeout return before the final
    ''' startservice call, so each of those paths starts the service itself.
    ''' </summary>
    Sub main()
        MsiSetInternalUI(INSTALLUILEVEL_NONE, IntPtr.Zero)
        Try
            Dim packagepath As String = ""

            ' Index 0 of GetCommandLineArgs is the executable path, so index 1 is the first real
            ' argument; with no argument the path stays empty.
            If Environment.GetCommandLineArgs.Length > 1 Then
                packagepath = Environment.GetCommandLineArgs(1)
            End If

            WriteLog("Start, Arg=" & packagepath)
            ' This is an ordinal, case-sensitive substring test anywhere in the text, so "pkg.MSI"
            ' takes the restart path while "a.msix" is treated as a package.
            If Not packagepath.Contains(".msi") Then
                WriteLog("Passed App is not msi, restarting services...")
                If Not isServiceRunning() Then startservice()
                Exit Sub
            End If

            WriteLog("Stopping services...")
            ' stopservice only requests the stop, so the loop below polls until the service
            ' reports Stopped or 10 seconds pass.
            stopservice()

            Dim isTimeOut As Boolean = False
            Dim timeoutWatch As Stopwatch = New Stopwatch()
            timeoutWatch.Start()
            ' isServiceRunning opens a fresh controller each call, so every poll reads the current
            ' status; DoEvents and a 1 ms sleep keep the loop responsive.
            While isServiceRunning() And Not isTimeOut = True
                Application.DoEvents()
                Threading.Thread.Sleep(1)
                If timeoutWatch.ElapsedMilliseconds > 10000 Then
                    isTimeOut = True
                End If
            End While
            timeoutWatch.Stop()

            ' On timeout the install is skipped entirely; the service is started only if it has
            ' stopped by now.
            If isTimeOut = True Then
                WriteLog("Timeout waiting for service to stop...")
                If Not isServiceRunning() Then startservice()
                Exit Sub
            End If

            ' Waits a random 5000 to 14999 ms before installing, because Random.Next excludes its
            ' upper bound.
            Sleep(5, 15)

            WriteLog("Executing passed MSI...")
            ' Blocks until the installer finishes; its result is only logged and does not change
            ' the restart below.
            Dim msiInstallReturnCode As MsiError = MsiInstallProduct(packagepath, "")

            WriteLog("MSI install Return Code=" & msiInstallReturnCode.ToString)
        Catch ex As Exception
            ' Any exception from the steps above is logged here, and control still falls through
            ' to restart the service.
            WriteLog("Exception in StartService...", ex)
        End Try

        WriteLog("Starting Services..")
        startservice()
    End Sub

    ''' <summary>
    ''' Busy-waits for a random time between pmin and pmax seconds, pumping window messages every
    ''' millisecond instead of blocking the thread.
    ''' </summary>
    Public Sub Sleep(pmin As Integer, pmax As Integer)
        Dim rndSleep As New Random
        Dim timeoutWatch As Stopwatch = New Stopwatch()
        Dim timeout As Integer
        timeout = rndSleep.Next(pmin * 1000, pmax * 1000)
        timeoutWatch.Start()
        While timeoutWatch.ElapsedMilliseconds < timeout
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        End While
        timeoutWatch.Stop()
    End Sub

    ''' <summary>
    ''' Logging is enabled only when a LogMe.txt file exists beside the executable, and entries are
    ''' appended to update.debug.txt in the same folder. Every failure inside the method is
    ''' swallowed, so logging can never interrupt the update.
    ''' </summary>
    Public Sub WriteLog(txt As String, Optional ex As Exception = Nothing)
        Try
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\LogMe.txt") Then
                Dim file As String = My.Application.Info.DirectoryPath & "\update.debug.txt"
                If My.Computer.FileSystem.FileExists(file) Then
                    ' Once the log grows past 5120000 bytes it is deleted before the append, so
                    ' the next entry starts a new file.
                    If My.Computer.FileSystem.GetFileInfo(file).Length > 5120000 Then
                        My.Computer.FileSystem.DeleteFile(file)
                    End If
                End If

                Dim sw As System.IO.StreamWriter
                sw = My.Computer.FileSystem.OpenTextFileWriter(file, True)
                sw.WriteLine(Now.ToString & ": " & txt)
                If ex IsNot Nothing Then
                    Dim st As New StackTrace(ex)
                    Dim sf() As StackFrame = st.GetFrames()
                    For Each msf In sf
                        ' GetFileLineNumber returns 0 when no debug symbols are available for that
                        ' frame.
                        sw.WriteLine("Stacktrace:" & msf.GetFileLineNumber.ToString & ", " & msf.ToString)
                    Next

                    sw.WriteLine(ex.ToString & vbNewLine & st.ToString)
                End If
                sw.WriteLine("----------------- END ----------------")
                sw.Close()
            End If
        Catch ex1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any status other than Stopped counts as running, including StopPending, StartPending and
    ''' Paused. If the status cannot be read, for example because the service is not installed, the
    ''' exception is logged and the method returns False.
    ''' </summary>
    Private Function isServiceRunning() As Boolean
        Try
            Using ctl As ServiceProcess.ServiceController =
                New ServiceProcess.ServiceController("Dravavik.Cloud.Service")
                If Not ctl Is Nothing Then
                    If ctl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        Return False
                    End If
                    Return True
                End If
            End Using
        Catch ex As Exception
            WriteLog("Exception in isServiceRunning..", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Issues Start, then refreshes the status every millisecond until it is Running or 10 seconds
    ''' pass. A timeout is only logged, and callers get no result.
    ''' </summary>
    Private Sub startservice()
        Try
            Using ctl As ServiceProcess.ServiceController =
                New ServiceProcess.ServiceController("Dravavik.Cloud.Service")
                If Not ctl Is Nothing Then
                    WriteLog("StartService.")
                    ctl.Start()
                    Dim isTimeOut As Boolean = False
                    Dim timeoutWatch As Stopwatch = New Stopwatch()
                    timeoutWatch.Start()

                    While Not ServiceProcess.ServiceControllerStatus.Running = ctl.Status And Not isTimeOut = True
                        Application.DoEvents()
                        Threading.Thread.Sleep(1)
                        ctl.Refresh()

                        If timeoutWatch.ElapsedMilliseconds > 10000 Then
                            isTimeOut = True
                        End If
                        ' Start is re-sent whenever the service is not start-pending; the empty
                        ' Catch discards the errors a repeated Start raises when the service is
                        ' already running.
                        If Not ctl.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                            Try
                                ctl.Start()
                            Catch
                            End Try
                        End If
                    End While
                    timeoutWatch.Stop()

                    If isTimeOut = True Then
                        WriteLog("Timeout waiting for service to start...")
                    End If
                End If
            End Using
        Catch ex As Exception
            WriteLog("Exception in StartService...", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Requests the stop only when the service is not already Stopped and does not wait for it.
    ''' Exceptions are not caught here, so they reach main's handler after the controller is
    ''' disposed in the Finally block.
    ''' </summary>
    Private Sub stopservice()
        Dim ctl As ServiceProcess.ServiceController =
            New ServiceProcess.ServiceController("Dravavik.Cloud.Service")
        If Not ctl Is Nothing Then
            Try
                If Not ctl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then ctl.Stop()
            Finally
                ctl.Dispose()
            End Try
        End If
    End Sub

End Module
