' Part of the SQL Server stand-in (stubs/SqlServer): the host program, standing in for the SQL
' Server service of the instance, its SQL Server Browser and what its installer registers.

''' <summary>
''' Runs the engine behind a SQL Server Browser on UDP 1434 and a TDS listener on the instance's
''' port, both on 127.0.0.1, and registers the instance in the registry. Runs until killed.
''' </summary>
Module Program
    ''' <summary>The statement engine; every call into it is made under EngineLock.</summary>
    Public Engine As Engine
    Public ReadOnly EngineLock As New Object
    Public InstanceName As String
    ''' <summary>The name that ERROR and INFO tokens give as the server's: HOST\INSTANCE.</summary>
    Public ServerName As String
    Public ProductVersion As Version

    ''' <summary>
    ''' args(0) is the data folder.
    ''' </summary>
    Sub Main(args As String())
        Dim dataFolder As String = Path.GetFullPath(args(0))
        Directory.CreateDirectory(dataFolder)
        Engine = New Engine(dataFolder, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.txt"))
        InstanceName = Engine.InstanceName
        ServerName = Environment.MachineName & "\" & InstanceName
        ProductVersion = New Version(Engine.ProductVersion)
        Register(dataFolder)

        Dim browser As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Dim port As Integer = Engine.Port
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        StartThread(Sub() ServeBrowser(browser, port))
        StartThread(Sub() ServeTds(listener))

        Dim pid As Integer = Process.GetCurrentProcess().Id
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceKey)
            key.SetValue("ProcessId", pid, RegistryValueKind.DWord)
        End Using
        File.WriteAllText(Path.Combine(dataFolder, "server.pid"), pid.ToString())
        Console.WriteLine("ready")
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private ReadOnly Property ServiceKey As String
        Get
            Return "SYSTEM\CurrentControlSet\Services\MSSQL$" & InstanceName
        End Get
    End Property

    ''' <summary>
    ''' Writes what the installer of the instance leaves in the registry: the instance among
    ''' Installedinstances, and the service's ImagePath, a /bin/sh command line that starts this
    ''' stand-in again as it runs now.
    ''' </summary>
    Private Sub Register(dataFolder As String)
        Dim root As String = If(Environment.Is64BitOperatingSystem,
            "SOFTWARE\WOW6432NODE\Microsoft\Microsoft SQL Server", "SOFTWARE\Microsoft\Microsoft SQL Server")
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(root)
            Dim names As New List(Of String)(If(TryCast(key.GetValue("Installedinstances"), String()), New String() {}))
            If Not names.Contains(InstanceName, StringComparer.OrdinalIgnoreCase) Then names.Add(InstanceName)
            key.SetValue("Installedinstances", names.ToArray(), RegistryValueKind.MultiString)
        End Using

        ' Variables that are not set now are unset for the new process too (env takes -u first).
        Dim unset As String = "", assign As String = ""
        For Each name As String In {"PATH", "MONO_REGISTRY_PATH", "MONO_IOMAP"}
            Dim value As String = Environment.GetEnvironmentVariable(name)
            If value Is Nothing Then unset &= " -u " & name Else assign &= " " & name & "=" & Quote(value)
        Next
        Dim command As String = "env" & unset & assign & " " & Quote(Process.GetCurrentProcess().MainModule.FileName) &
            " " & Quote(Reflection.Assembly.GetExecutingAssembly().Location) & " " & Quote(dataFolder)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceKey)
            key.SetValue("ImagePath", command, RegistryValueKind.String)
        End Using
    End Sub

    ''' <summary>Quotes a word for /bin/sh.</summary>
    Private Function Quote(word As String) As String
        Return "'" & word.Replace("'", "'\''") & "'"
    End Function

    Private Sub StartThread(work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Answers SSRP CLNT_UCAST_INST requests (0x04, instance name, 0) for this instance with the
    ''' SVR_RESP that names its TCP port; requests for other instances get no answer.
    ''' </summary>
    Private Sub ServeBrowser(udp As UdpClient, port As Integer)
        Dim text As String = "ServerName;" & Environment.MachineName & ";InstanceName;" & InstanceName &
            ";IsClustered;No;Version;" & ProductVersion.ToString() & ";tcp;" & port & ";;"
        Dim reply As New List(Of Byte) From {5, CByte(text.Length And 255), CByte(text.Length >> 8)}
        reply.AddRange(Encoding.ASCII.GetBytes(text))
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte() = udp.Receive(from)
            If request.Length > 1 AndAlso request(0) = 4 Then
                Dim name As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).Split(ChrW(0))(0)
                If String.Equals(name, InstanceName, StringComparison.OrdinalIgnoreCase) Then udp.Send(reply.ToArray(), reply.Count, from)
            End If
        Loop
    End Sub

    ''' <summary>Serves each TDS connection on a thread of its own.</summary>
    Private Sub ServeTds(listener As TcpListener)
        Do
            Dim connection As New TdsConnection(listener.AcceptTcpClient())
            StartThread(AddressOf connection.Run)
        Loop
    End Sub
End Module
