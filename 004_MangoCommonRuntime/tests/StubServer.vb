Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Runs python3 with the given arguments ({0} is a free loopback port) from the repository's root,
''' until the port answers; Dispose stops it.
''' </summary>
Friend NotInheritable Class StubServer
    Implements IDisposable

    Public ReadOnly Address As String
    Private ReadOnly Process As Process

    Public Sub New(ByVal Arguments As String)
        ' Binding port 0 lets the system choose a free port, and stopping the listener releases
        ' that port so python3 can bind it.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' This walks up from the test binaries to the first folder that contains stubs, so the
        ' stub script paths resolve from there.
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root)
        Loop
        Process = Process.Start(New ProcessStartInfo("python3", String.Format(Arguments, Port)) With {.UseShellExecute = False, .WorkingDirectory = Root})
        Address = "http://127.0.0.1:" & Port & "/"
        ' It polls up to 101 times at 100 ms each, and the constructor still returns without error
        ' if the port never answers.
        For Tries As Integer = 0 To 100
            Try
                Call New TcpClient("127.0.0.1", Port).Close()
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the process and then waiting for it makes sure the server has exited and freed
        ' its port before the next test starts.
        Process.Kill()
        Process.WaitForExit()
    End Sub
End Class
