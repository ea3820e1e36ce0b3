using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

/// <summary>
/// Runs python3 with the given arguments ({0} is a free loopback port) from the repository's root,
/// until the port answers; Dispose stops it.
/// </summary>
sealed class StubServer : IDisposable
{
    public readonly string Address;
    readonly Process process;

    public StubServer(string arguments)
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        string root = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.Exists(Path.Combine(root, "stubs")))
            root = Path.GetDirectoryName(root);
        process = Process.Start(new ProcessStartInfo("python3", string.Format(arguments, port)) { UseShellExecute = false, WorkingDirectory = root });
        Address = "http://127.0.0.1:" + port + "/";
        for (int tries = 0; ; tries++)
        {
            try { new TcpClient("127.0.0.1", port).Close(); return; }
            catch (SocketException) when (tries < 100) { Thread.Sleep(100); }
        }
    }

    public void Dispose()
    {
        process.Kill();
        process.WaitForExit();
    }
}
