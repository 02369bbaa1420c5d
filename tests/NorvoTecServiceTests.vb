' The service's jobs, driven as the service host and the pipe's helper drive them. They share the pipe
' and the firmware log, so they stay in one class, which xunit runs one test at a time.
Public Class NorvoTecServiceTests
    ''' <summary>
    ''' One line is appended to this file per firmware call by the Management stub, so the tests
    ''' count and compare its lines to see which calls the service made.
    ''' </summary>
    Private ReadOnly logFile As String = Path.Combine(Path.GetTempPath(), "INVEDU_FwService.log")
    Private ReadOnly lockFile As String = Path.Combine(Path.GetTempPath(), "NorvoTecService.lock")

    Public Sub New()
        ' xunit builds a fresh instance per test, so deleting the log here starts each test with
        ' no recorded firmware calls.
        File.Delete(logFile)
    End Sub

    Private Function LogLines() As String()
        ' A missing log means no call yet, so it reads as an empty array and Assert.Empty passes.
        If Not File.Exists(logFile) Then Return New String() {}
        Return File.ReadAllLines(logFile)
    End Function

    Private Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        ' Polls every 100 ms for up to 10 s, then checks once more, so a condition met right at
        ' the deadline still counts.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not condition() AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function

    Private Shared Function Invoke(ByVal service As NorvoTecService, ByVal name As String, ParamArray args() As Object) As Object
        ' Service handlers are not public, so they are found by reflection; GetMethod gives
        ' Nothing for a renamed handler and throws when overloads make the name ambiguous.
        Return GetType(NorvoTecService).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(service, args)
    End Function

    Private Shared Function StartService() As NorvoTecService
        Dim service As New NorvoTecService(New String() {})
        ' Wrapping the String() in an Object() makes it one argument; passed bare, the String()
        ' would itself be taken as the ParamArray and OnStart would get none.
        Invoke(service, "OnStart", New Object() {New String() {}})
        Return service
    End Function

    Private Shared Function SessionChange(ByVal reason As SessionChangeReason) As SessionChangeDescription
        ' SessionChangeDescription has no public constructor, so the first non-public one is
        ' called with the reason and session id 1.
        Return GetType(SessionChangeDescription).GetConstructors(BindingFlags.Instance Or BindingFlags.NonPublic)(0).Invoke(New Object() {reason, 1})
    End Function

    ' Plays the helper: serves the pipe, writes the byte and returns the service's answer.
    Private Shared Function Signal(ByVal value As Byte) As Integer
        ' The asynchronous option lets the connection wait be bounded at 10 s, so a service that
        ' never connects fails the test instead of hanging it.
        Using pipe As New NamedPipeServerStream("NorvoTecPipe", PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            Assert.True(pipe.WaitForConnectionAsync().Wait(10000), "the service did not connect")
            pipe.WriteByte(value)
            Return pipe.ReadByte()
        End Using
    End Function

    <Fact>
    Public Sub PipeAnswersAndByteEightQueriesFirmware()
        Dim service As NorvoTecService = StartService()
        Try
            ' Byte 5 must get 255 and no firmware call; byte 8 gets 0 and later exactly one
            ' SystemInfo, which arrives asynchronously, hence the wait.
            Assert.Equal(255, Signal(5))
            Assert.Empty(LogLines())
            Assert.Equal(0, Signal(8))
            Assert.True(WaitUntil(Function() LogLines().Length > 0))
            Assert.Equal({"SystemInfo"}, LogLines())
            ' The 8 stops the polling; a logon starts it again.
            Invoke(service, "OnSessionChange", SessionChange(SessionChangeReason.SessionLogon))
            Assert.Equal(255, Signal(5))
        Finally
            ' Stopping in Finally ends the service's work even after a failed assertion, since the
            ' next test reuses the pipe name and log.
            Invoke(service, "OnStop")
        End Try
    End Sub

    <Fact>
    Public Sub ResumeAndUnlockEachQueryFirmwareOnce()
        Dim service As NorvoTecService = StartService()
        Try
            Invoke(service, "OnPowerEvent", PowerBroadcastStatus.ResumeSuspend)
            Assert.True(WaitUntil(Function() LogLines().Length > 0))
            Invoke(service, "OnSessionChange", SessionChange(SessionChangeReason.SessionUnlock))
            Assert.True(WaitUntil(Function() LogLines().Length > 1))
            ' The extra 2.5 s gives any duplicate query time to reach the log, so the exact
            ' two-line check catches it.
            Threading.Thread.Sleep(2500)
            Assert.Equal({"SystemInfo", "SystemInfo"}, LogLines())
        Finally
            Invoke(service, "OnStop")
        End Try
    End Sub

    <Fact>
    Public Sub ResetSetsFirmwareActionOnlyWhenSpelledExactly()
        NorvoTecService.Main(New String() {"Reset"})
        Assert.Empty(LogLines())
        NorvoTecService.Main(New String() {"reset"})
        ' Describe flattens the nested Param object into its own pairs, which is why the FLMessage
        ' line shows ActionNo=0.
        Assert.Equal({"FLControl Key=RENVELIO", "FLMessage ActionNo=0"}, LogLines())
    End Sub

    <Fact>
    Public Sub StartAndStopControlTheService()
        NorvoTecService.Main(New String() {"-start"})
        ' The non-empty check keeps CInt on the next line from reading a lock file that has no
        ' process id yet.
        Assert.True(WaitUntil(Function() File.Exists(lockFile) AndAlso File.ReadAllText(lockFile).Trim() <> ""))
        Dim host As Process = Process.GetProcessById(CInt(File.ReadAllText(lockFile).Trim()))
        ' mono-service handles SIGTERM only after OnStart.
        Threading.Thread.Sleep(2000)
        NorvoTecService.Main(New String() {"-stop"})
        ' Both conditions are needed: the host process must exit and mono-service must remove its
        ' lock, which the stub's Status reads.
        Assert.True(WaitUntil(Function() host.HasExited AndAlso Not File.Exists(lockFile)))
    End Sub

    <Fact>
    Public Sub InstallerRegistersServiceAutomaticUnderLocalSystem()
        Dim installer As New ProjectInstaller
        ' Single throws unless there is exactly one ServiceInstaller, so a duplicate or missing
        ' installer also fails.
        Dim serviceInstaller As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller).Single()
        Assert.Equal(New NorvoTecService(New String() {}).ServiceName, serviceInstaller.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, serviceInstaller.StartType)
        Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType(Of ServiceProcessInstaller).Single().Account)
    End Sub
End Class
