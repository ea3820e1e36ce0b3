using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CallaTra_Download_Engine;
using Xunit;

/// <summary>
/// Tests DownloadTask against Python servers and a raw socket, and tests share-page address
/// resolution. Each test gets a temporary folder holding a small share directory. Download starts a
/// task and blocks until its completion event, then returns the status.
/// </summary>
public class DownloadTests : IDisposable
{
    readonly string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

    public DownloadTests()
    {
        Directory.CreateDirectory(Path.Combine(folder, "share"));
        File.WriteAllText(Path.Combine(folder, "share", "b.zip"), "second");
        File.WriteAllText(Path.Combine(folder, "share", "a.txt"), "first");
    }

    public void Dispose() { Directory.Delete(folder, true); }

    int Download(DownloadTask task, List<DownloadTask.TaskProgressChangedEventArgs> progress)
    {
        // int.MinValue marks a completion event that never set the status.
        int status = int.MinValue;
        var done = new ManualResetEvent(false);
        task.DownloadProgressChanged += e => { lock (progress) progress.Add(e); };
        task.DownloadFileCompleted += s => { status = s; done.Set(); };
        task.StartDownlaod();
        // Waits at most 10 seconds, so a task that never completes fails the test instead of
        // hanging it.
        Assert.True(done.WaitOne(10000));
        return status;
    }

    [Fact]
    public void DownloadTaskDownloadsAFile()
    {
        byte[] content = new byte[300000];
        new Random(3).NextBytes(content);
        File.WriteAllBytes(Path.Combine(folder, "big.bin"), content);
        // Python's http.server serves the temporary folder on the stub's free port.
        using (var files = new StubServer("-m http.server --bind 127.0.0.1 -d \"" + folder + "\" {0}"))
        {
            var progress = new List<DownloadTask.TaskProgressChangedEventArgs>();
            string local = Path.Combine(folder, "copy.bin");
            var task = new DownloadTask(files.Address + "big.bin", local, DownloadTask.Mode.File) { TaskInfo = "big" };
            // Status 1 means success.
            Assert.Equal(1, Download(task, progress));
            Assert.Equal(content, File.ReadAllBytes(local));
            // Progress and completion events reach the thread pool in no fixed order: wait for the full count.
            Assert.True(SpinWait.SpinUntil(() => { lock (progress) return progress.Exists(e => e.BytesReceived == content.Length); }, 5000));
            Assert.All(progress, e => Assert.Equal("big", e.TaskInfo));
            // TotalSize equals the 300000 bytes that were served.
            Assert.Equal(content.Length, task.TotalSize);

            var missing = new DownloadTask(files.Address + "missing.bin", Path.Combine(folder, "missing.bin"), DownloadTask.Mode.File);
            // A 404 from the server gives status 0.
            Assert.Equal(0, Download(missing, progress));

            // A transfer cut off after some bytes have arrived fails.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            ThreadPool.QueueUserWorkItem(_ =>
            {
                using (var peer = listener.AcceptTcpClient())
                {
                    NetworkStream stream = peer.GetStream();
                    // Reads the request first so the client sees its response only after sending.
                    stream.Read(new byte[4096], 0, 4096);
                    // The chunk header 2710 is hexadecimal for 10000 bytes, but only 5000 are
                    // written before the connection closes.
                    byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nTransfer-Encoding: chunked\r\n\r\n2710\r\n");
                    stream.Write(head, 0, head.Length);
                    stream.Write(new byte[5000], 0, 5000);
                }
            });
            var cut = new DownloadTask("http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/cut.bin", Path.Combine(folder, "cut.bin"), DownloadTask.Mode.File);
            Assert.Equal(0, Download(cut, progress));
            listener.Stop();
        }
        // A task built with no address or path completes with -1.
        Assert.Equal(-1, Download(new DownloadTask(), new List<DownloadTask.TaskProgressChangedEventArgs>()));
    }

    [Fact]
    public void AnalysisPhysicsAddressResolvesShareEntries()
    {
        using (var page = new StubServer("stubs/sharepage.py {0} \"" + folder + "\""))
        {
            string share = page.Address + "pan.baidu/s/share";
            string host = page.Address.Replace("http://", "http://www.");
            Assert.Equal(host + "share/a.txt", DownloadHelper.AnalysisPhysicsAddress(share, "0"));
            Assert.Equal(host + "share/b.zip", DownloadHelper.AnalysisPhysicsAddress(share, "1"));
            // An index with no matching entry returns the share address unchanged.
            Assert.Equal(share, DownloadHelper.AnalysisPhysicsAddress(share, "2"));
            // An address that is not a share page is returned as it is, whatever the index.
            Assert.Equal(page.Address + "share/a.txt", DownloadHelper.AnalysisPhysicsAddress(page.Address + "share/a.txt", "x"));
        }
    }
}
