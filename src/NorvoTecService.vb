' Runs a Windows service whose worker polls a local named pipe and, on a pipe request, a session
' unlock or a resume from sleep, asks a WMI firmware object for its SystemInfo. OnPowerEvent and
' OnSessionChange only set flags and the shared NamePipeTimeout counter, and the worker thread
' started in OnStart reads and clears them once per loop. OnStop sets stopping and blocks until
' the worker signals stoppedEvent. Main doubles as a command-line controller: with arguments it
' starts or stops the installed service or runs a WMI reset sequence, and with none it hosts the
' service.
Option Strict Off
Option Explicit On
Imports System.Management
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO.Pipes

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class NorvoTecService
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Polled by the worker at the top of each loop, so shutdown waits for the current iteration,
    ''' which can include a one-second sleep.
    ''' </summary>
    Dim stopping As Boolean
    ''' <summary>
    ''' Set only by the worker after its loop ends; OnStop waits on it so the process does not exit
    ''' mid-iteration.
    ''' </summary>
    Private stoppedEvent As ManualResetEvent
    ''' <summary>
    ''' Bound once per service instance to a single WMI firmware object, which the worker reuses for
    ''' every SystemInfo call.
    ''' </summary>
    Dim classInstance As New ManagementObject("root\WMI", "INVEDU_FwService.InstanceName='ACPI\PNP0C14\IEFS_0'", Nothing)
    Dim ResumeSystem As Boolean
    Dim SessionChange As Boolean
    ''' <summary>
    ''' Pipe attempt budget: 1000 is never decremented and polls indefinitely, values below 1000
    ''' count down one per loop, and 0 stops pipe polling until a session or power event rearms it.
    ''' </summary>
    Dim NamePipeTimeout As UInt32

    Sub New(ByVal cmdArgs() As String)
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        stopping = False ' Initialize stopping flag.
        stoppedEvent = New ManualResetEvent(False) ' Initialize stop event.
        ResumeSystem = False
        SessionChange = False
        NamePipeTimeout = 1000
    End Sub

    Protected Overrides Function OnPowerEvent(ByVal powerStatus As System.ServiceProcess.PowerBroadcastStatus) As Boolean
        If powerStatus = System.ServiceProcess.PowerBroadcastStatus.ResumeSuspend _
            Or powerStatus = System.ServiceProcess.PowerBroadcastStatus.ResumeAutomatic _
            Or powerStatus = System.ServiceProcess.PowerBroadcastStatus.ResumeCritical Then
            ' A second resume while the flag is still set is ignored, so the budget is not rearmed
            ' before the worker has handled the first.
            If ResumeSystem Then
                'Nothing to do
            Else
                ResumeSystem = True
                ' Trace: the next loop decrements 12 to 11 and tries the pipe once, then the
                ' ResumeSystem branch zeroes the budget, so one attempt is made before the WMI
                ' call.
                NamePipeTimeout = 12
            End If
        Else
            ' Any non-resume status clears a resume the worker has not yet consumed, and the
            ' budget is left unchanged.
            ResumeSystem = False
        End If
        Return MyBase.OnPowerEvent(powerStatus)
    End Function

    Protected Overrides Sub OnSessionChange(ByVal changeDescription As System.ServiceProcess.SessionChangeDescription)
        MyBase.OnSessionChange(changeDescription)
        ' Logon or console connect restores unlimited polling and drops a pending unlock.
        If changeDescription.Reason = System.ServiceProcess.SessionChangeReason.ConsoleConnect Or changeDescription.Reason = System.ServiceProcess.SessionChangeReason.SessionLogon Then
            SessionChange = False
            NamePipeTimeout = 1000
        ElseIf changeDescription.Reason = System.ServiceProcess.SessionChangeReason.SessionUnlock Then
            SessionChange = True
            ' As with a resume, the worker makes one pipe attempt (90 becomes 89) before the
            ' SessionChange branch zeroes the budget and records Reason 2.
            NamePipeTimeout = 90
        End If
    End Sub

    Private Sub ServiceNamedPipeThread(ByVal state As Object)
        While (stopping = False)
            Dim reply As Byte
            ' Reason records what triggered this iteration: 0 none, 1 pipe request, 2 unlock, 3
            ' resume. Each branch clears all flags, so a pipe request takes precedence over an
            ' unlock, and an unlock over a resume.
            Dim Reason As UInt32 = 0
            If (NamePipeTimeout > 0) Then
                If (NamePipeTimeout < 1000) Then
                    NamePipeTimeout -= 1
                End If
                Dim pipeClient As New NamedPipeClientStream(".", "NorvoTecPipe", PipeDirection.InOut, PipeOptions.Asynchronous)
                Try
                    ' Waits at most 20 ms for the server. A missing server throws, the exception
                    ' is swallowed and the loop falls through to the flag checks.
                    pipeClient.Connect(20)
                    Dim request As Byte = pipeClient.ReadByte
                    ' Request 8 is the only one accepted: it disables further polling, clears
                    ' pending events and answers 0, while any other byte gets 0xFF.
                    If (request = 8) Then
                        NamePipeTimeout = &H0
                        SessionChange = False
                        ResumeSystem = False
                        Reason = 1
                        reply = &H0
                    Else
                        reply = &HFF
                    End If
                    pipeClient.WriteByte(reply)
                Catch ex As Exception
                Finally
                    If pipeClient IsNot Nothing Then
                        pipeClient.Dispose()
                    End If

                End Try
            End If
            If (SessionChange = True) Then
                NamePipeTimeout = &H0
                SessionChange = False
                ResumeSystem = False
                Reason = 2
            End If
            If (ResumeSystem = True) Then
                NamePipeTimeout = &H0
                SessionChange = False
                ResumeSystem = False
                Reason = 3
            End If
            ' Every iteration sleeps one second except one answered from the pipe, whose WMI call
            ' runs at once.
            If (Reason <> 1) Then Sleep(1000)
            If (Reason <> 0) Then
                Try
                    ' The BiosInfo value is read and discarded. The call runs only when Reason is
                    ' set, and failures are ignored so the loop keeps running.
                    classInstance.InvokeMethod("SystemInfo", Nothing, Nothing).GetPropertyValue("BiosInfo")
                Catch ex As Exception
                End Try
            End If
        End While
        stoppedEvent.Set()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The worker runs on a pool thread so OnStart returns immediately.
        ThreadPool.QueueUserWorkItem(AddressOf ServiceNamedPipeThread)
    End Sub

    Protected Overrides Sub OnStop()
        ' When this method returns, the process can terminate. 
        stopping = True ' Indicate that the service is stopping.
        stoppedEvent.WaitOne() ' Wait for worker thread to exit.
    End Sub

#Region " Component Designer generated code "
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main(ByVal cmdArgs() As String)
        ' Any argument switches Main to controller mode, and the service is hosted only when there
        ' are none. Unrecognised arguments do nothing.
        If (cmdArgs.Count() > 0) Then
            Dim ServiceControl As New System.ServiceProcess.ServiceController("NorvoTecService")
            If (cmdArgs(0).CompareTo("-start") = 0) Then
                ' Start is called only from a stopped or stopping state, avoiding a Start call on
                ' a service that is already starting or running.
                If (ServiceControl.Status.Equals(System.ServiceProcess.ServiceControllerStatus.Stopped) _
                    Or ServiceControl.Status.Equals(System.ServiceProcess.ServiceControllerStatus.StopPending)) Then
                    ServiceControl.Start()
                End If
            ElseIf (cmdArgs(0).CompareTo("-stop") = 0) Then
                If (ServiceControl.Status.Equals(System.ServiceProcess.ServiceControllerStatus.Running) _
                    Or ServiceControl.Status.Equals(System.ServiceProcess.ServiceControllerStatus.StartPending)) Then
                    ServiceControl.Stop()
                End If
            ElseIf (cmdArgs(0).CompareTo("reset") = 0) Then
                Try
                    Dim classInstance As New ManagementObject("root\WMI", "INVEDU_FwService.InstanceName='ACPI\PNP0C14\IEFS_0'", Nothing)
                    ' FLControl is called with the Key value, and its returned Param object is fed
                    ' into FLMessage with ActionNo set to 0. A failure of FLControl skips
                    ' FLMessage, and both failures are swallowed.
                    Dim inParams As ManagementBaseObject = classInstance.GetMethodParameters("FLControl")
                    inParams("Key") = "RENVELIO"
                    Dim RetParam As ManagementBaseObject = classInstance.InvokeMethod("FLControl", inParams, Nothing)
                    Try
                        inParams = classInstance.GetMethodParameters("FLMessage")
                        Dim props As ManagementBaseObject = RetParam.GetPropertyValue("Param")
                        props.SetPropertyValue("ActionNo", &H0)
                        inParams.SetPropertyValue("Param", props)
                        RetParam = classInstance.InvokeMethod("FLMessage", inParams, Nothing)
                        props = RetParam.GetPropertyValue("RetParam")
                    Catch FLMFailedException As ManagementException
                    End Try
                Catch FLCFailedException As ManagementException
                End Try
            End If
        Else
            ' Without arguments the process hosts a single service instance, passing it the empty
            ' argument array.
            System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New NorvoTecService(cmdArgs)})
        End If
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    'NOTE: The following procedure is required by  Designer
    'It can be modified using the  Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        Me.EventLog1.Source = "NorvoTecService"
        '
        'NorvoTecService
        '
        Me.CanHandlePowerEvent = True
        Me.CanHandleSessionChangeEvent = True
        Me.ServiceName = "NorvoTecService"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'Overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Base disposal runs even if disposing the component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region
End Class
