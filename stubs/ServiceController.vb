' Stand-in for the service control manager's client, which Mono does not implement on Unix. Here the
' service host is Debian's mono-service, and the service named N is the one that it runs with the
' lock file N.lock in the temp folder.
Namespace Global.System.ServiceProcess

    Public Class ServiceController
        Private ReadOnly lockFile As String

        Public Sub New(ByVal name As String)
            lockFile = IO.Path.Combine(IO.Path.GetTempPath(), name & ".lock")
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If LockedProcess() Is Nothing Then Return ServiceControllerStatus.Stopped
                Return ServiceControllerStatus.Running
            End Get
        End Property

        ' The live process that the lock file names, else Nothing.
        Private Function LockedProcess() As Process
            Try
                Dim service As Process = Process.GetProcessById(CInt(IO.File.ReadAllText(lockFile).Trim()))
                If service.HasExited Then Return Nothing
                Return service
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Sub Start()
            ' mono-service refuses to start while a lock file is left by a process that is gone.
            If LockedProcess() Is Nothing Then IO.File.Delete(lockFile)
            Process.Start("mono-service", "-l:" & lockFile & " " & GetType(ServiceController).Assembly.Location).WaitForExit()
        End Sub

        Public Sub [Stop]()
            ' mono-service turns SIGTERM into OnStop and removes the lock file.
            Process.Start("kill", LockedProcess().Id.ToString()).WaitForExit()
        End Sub
    End Class

End Namespace
