''' <summary>
''' Runs the cloud stand-in from stubs/ on a free loopback port for the tests, and keeps the lines it
''' prints so that a test can see what the connector sent.
''' </summary>
Public NotInheritable Class CloudStandInFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly standIn As Process
    Private ReadOnly lines As New List(Of String)()

    Public Sub New()
        Port = FreePort()

        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(root.FullName, "stubs"))
            root = root.Parent
        End While
        Dim program = Path.Combine(root.FullName, "stubs", "bin", "Debug", "net10.0", "CloudStandIn.dll")
        standIn = Process.Start(New ProcessStartInfo("dotnet", """" & program & """ " & Port) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        })
        AddHandler standIn.OutputDataReceived,
            Sub(sender, e)
                If e.Data IsNot Nothing Then
                    SyncLock lines
                        lines.Add(e.Data)
                    End SyncLock
                End If
            End Sub
        standIn.BeginOutputReadLine()
        If WaitForLine(0, "listening on") Is Nothing Then
            Throw New InvalidOperationException("The cloud stand-in did not start.")
        End If
    End Sub

    ''' <summary>A loopback port that nothing listens on when this returns.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public ReadOnly Property Url As String
        Get
            Return "ws://127.0.0.1:" & Port & "/app/key?protocol=7"
        End Get
    End Property

    Public Function LineCount() As Integer
        SyncLock lines
            Return lines.Count
        End SyncLock
    End Function

    ''' <summary>The first line from index since on that holds every one of the parts, or Nothing after 10 s.</summary>
    Public Function WaitForLine(since As Integer, ParamArray parts() As String) As String
        Dim watch = Stopwatch.StartNew()
        Do
            SyncLock lines
                For index = since To lines.Count - 1
                    Dim line = lines(index)
                    If parts.All(Function(part) line.Contains(part)) Then
                        Return line
                    End If
                Next
            End SyncLock
            Thread.Sleep(20)
        Loop While watch.ElapsedMilliseconds < 10000
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Kill()
        standIn.WaitForExit()
        standIn.Dispose()
    End Sub
End Class
