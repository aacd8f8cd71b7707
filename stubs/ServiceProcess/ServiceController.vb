' Stands in for Windows' service control manager (System.ServiceProcess) on this machine. The
' services are the subkeys of HKLM\SYSTEM\CurrentControlSet\Services in Mono's registry: ImagePath
' is a /bin/sh command line that starts the service and ProcessId the pid the service wrote there.
' A service is Running while that process lives, else Stopped.
Public Class ServiceController

    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"

    Private ReadOnly mstrServiceName As String

    Private Sub New(ByVal name As String)
        mstrServiceName = name
    End Sub

    Public Shared Function GetServices() As ServiceController()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If key Is Nothing Then
                Return New ServiceController() {}
            End If
            Dim names As String() = key.GetSubKeyNames()
            Dim services(names.Length - 1) As ServiceController
            For i As Integer = 0 To names.Length - 1
                services(i) = New ServiceController(names(i))
            Next
            Return services
        End Using
    End Function

    Public ReadOnly Property ServiceName() As String
        Get
            Return mstrServiceName
        End Get
    End Property

    Public ReadOnly Property Status() As ServiceControllerStatus
        Get
            If IsAlive(CInt(If(ReadValue("ProcessId"), 0))) Then
                Return ServiceControllerStatus.Running
            End If
            Return ServiceControllerStatus.Stopped
        End Get
    End Property

    ' Runs ImagePath detached, so the service outlives the caller and is not its child.
    Public Sub Start()
        Dim imagePath As String = CStr(ReadValue("ImagePath"))
        If String.IsNullOrEmpty(imagePath) Then
            Throw New InvalidOperationException("Cannot start service " & mstrServiceName & ": it has no ImagePath.")
        End If
        RunShell("( " & imagePath & vbLf & ") </dev/null >/dev/null 2>&1 &")
    End Sub

    Public Sub [Stop]()
        Dim pid As Integer = CInt(If(ReadValue("ProcessId"), 0))
        If IsAlive(pid) Then
            RunShell("kill " & pid.ToString())
        End If
    End Sub

    ' Polls until the service is in the given state; like the framework's overload, no timeout.
    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus)
        While Status <> desiredStatus
            Threading.Thread.Sleep(250)
        End While
    End Sub

    ' Opens the key anew each time (and closes it), so values another process wrote are seen.
    Private Function ReadValue(ByVal name As String) As Object
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey & "\" & mstrServiceName)
            If key Is Nothing Then
                Return Nothing
            End If
            Return key.GetValue(name)
        End Using
    End Function

    ' A process lives if /proc has it and it is not a zombie (state Z or X after the "(comm)").
    Private Shared Function IsAlive(ByVal pid As Integer) As Boolean
        If pid <= 0 Then
            Return False
        End If
        Dim stat As String
        Try
            stat = File.ReadAllText("/proc/" & pid.ToString() & "/stat")
        Catch ex As IOException
            Return False
        End Try
        Dim state As String = stat.Substring(stat.LastIndexOf(")"c) + 1).TrimStart()
        Return Not (state.StartsWith("Z") OrElse state.StartsWith("X"))
    End Function

    ' Feeds the script to /bin/sh on standard input (so nothing needs quoting) and waits for it.
    Private Shared Sub RunShell(ByVal script As String)
        Dim psi As New ProcessStartInfo("/bin/sh")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        Using p As Process = Process.Start(psi)
            p.StandardInput.Write(script & vbLf)
            p.StandardInput.Close()
            p.WaitForExit()
        End Using
    End Sub

End Class
