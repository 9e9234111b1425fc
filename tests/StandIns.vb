''' <summary>
''' Runs a stand-in from stubs/ (the PRIME or the firmware server) for one test, and keeps the
''' lines it prints.
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public Shared ReadOnly Stubs As String = FindStubs()
    Public ReadOnly Lines As New List(Of String)
    Private ReadOnly Proc As Process

    Public Sub New(ByVal Script As String, ByVal ParamArray Args() As String)
        Dim info As New ProcessStartInfo("python3", "-u " + Path.Combine(Stubs, Script) + " " + String.Join(" ", Args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Proc = Process.Start(info)
        AddHandler Proc.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data) : End SyncLock
        Proc.BeginOutputReadLine()
        WaitFor(Function() Lines.Count > 0)
    End Sub

    ''' <summary>The PRIME, linked at a new path in the temp folder; its flash goes to Image.</summary>
    Public Shared Function Prime(ByVal Firmware As String, ByRef Link As String, ByRef Image As String) As StandIn
        Dim dir As String = Path.Combine(Path.GetTempPath(), "prime-" + Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Link = Path.Combine(dir, "ttyPRIME")
        Image = Path.Combine(dir, "flash.bin")
        Return New StandIn("prime_device.py", Link, Image, "--firmware", Firmware)
    End Function

    ''' <summary>The firmware server on a free port, made the proxy of every web request.</summary>
    Public Shared Function Server() As StandIn
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", port)
        Return New StandIn("firmware_server.py", port.ToString())
    End Function

    Public Shared Sub WaitFor(ByVal Done As Func(Of Boolean))
        Dim t0 As Date = Now
        While Not Done() AndAlso Now.Subtract(t0).TotalSeconds < 10
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Closes every modal dialog that opens while Action runs, as a user answering it, and
    ''' returns how many it closed.</summary>
    Public Shared Function DismissingDialogs(ByVal Action As Action) As Integer
        Dim closed As New List(Of Form)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Modal AndAlso Not closed.Contains(f) Then f.Close() : closed.Add(f)
                               Next
                           End Sub
        t.Start()
        Action()
        t.Dispose()
        Return closed.Count
    End Function

    Private Shared Function FindStubs() As String
        Dim d As New DirectoryInfo(TestContext.CurrentContext.TestDirectory)
        While Not Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        End While
        Return Path.Combine(d.FullName, "stubs")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        CommsClose()
        Proc.Kill()
        Proc.WaitForExit()
    End Sub
End Class
