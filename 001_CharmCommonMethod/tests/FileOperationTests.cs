/*
 * Runs the file, INI and window helpers against real resources: temporary files, a loopback TCP
 * pair, and an X11 display. NetworkTransmission sends and receives in turn over one connection.
 * Every file or message must be read off the stream before the next one is sent.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Forms;
using CharmCommonMethod;
using Xunit;

public class FileOperationTests
{
    [Fact]
    public void CalFileHashGivesTheFilesMd5()
    {
        string path = Path.GetTempFileName();
        File.WriteAllText(path, "The quick brown fox jumps over the lazy dog");
        // CalFileHash returns the digest as uppercase hex with no separators.
        Assert.Equal("9E107D9D372BB6826BD81D3542A419D6", FileOperation.CalFileHash(path));
        File.Delete(path);
    }

    [Fact]
    public async Task NetworkTransmissionSendsFilesAndMessages()
    {
        var transmission = new NetworkTransmission();
        transmission.BufferSize = 499;
        transmission.BufferSize = 50001;
        // After 499 and then 50001, the buffer ends at 512000 bytes, which is the ceiling for
        // large values; a value inside the range is taken as KiB.
        Assert.Equal(512000, transmission.BufferSize);
        transmission.BufferSize = 600;
        Assert.Equal(600 * 1024, transmission.BufferSize);

        // Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        using (var client = new TcpClient())
        {
            client.Connect(IPAddress.Loopback, ((IPEndPoint)listener.LocalEndpoint).Port);
            using (var server = listener.AcceptTcpClient())
            {
                NetworkStream sending = client.GetStream(), receiving = server.GetStream();
                // 1536077 bytes is more than two 614400-byte buffers, so the transfer ends with a
                // partial piece of 307277 bytes.
                byte[] content = new byte[1500 * 1024 + 77];
                new Random(1).NextBytes(content);
                // The target directory is a fresh GUID name that does not exist yet, so the
                // asserts require ReceiveFile to create it.
                string source = Path.GetTempFileName(), target = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "/received.bin");
                File.WriteAllBytes(source, content);

                // Sending runs on another task because one thread writing and reading both ends
                // would block once the socket buffers fill.
                Task<bool> send = Task.Run(() => transmission.SendFile(source, sending));
                Assert.True(transmission.ReceiveFile(target, receiving));
                Assert.True(await send);
                Assert.Equal(content, File.ReadAllBytes(target));
                // The failed send must put nothing on the stream; otherwise the next ReceiveFile
                // would not get "shared".
                Assert.False(transmission.SendFile(source + ".missing", sending));

                // Another reader holds the file open: sending only needs read access.
                File.WriteAllText(source, "shared");
                using (File.OpenRead(source))
                {
                    send = Task.Run(() => transmission.SendFile(source, sending));
                    // Racing against a 10-second delay makes a send that blocks on the open file
                    // fail the test instead of hanging it.
                    Assert.Same(send, await Task.WhenAny(send, Task.Delay(10000)));
                    Assert.True(await send);
                }
                Assert.True(transmission.ReceiveFile(target, receiving));
                Assert.Equal("shared", File.ReadAllText(target));

                // Non-ASCII characters must survive the round trip, so the message cannot be sent
                // as single-byte text.
                Assert.True(transmission.SendMessage("你好, transmission", sending));
                Assert.Equal("你好, transmission", transmission.ReceiveMessage(receiving));

                // The 8-byte length of a file of 2 GiB or more.
                byte[] header = new byte[32];
                // The length goes into the first 8 bytes of a 32-byte header. 3L << 31 is
                // 6442450944, which is past int's range, and GetSize must return it whole.
                BitConverter.GetBytes(3L << 31).CopyTo(header, 0);
                sending.Write(header, 0, 32);
                Assert.Equal(3L << 31, transmission.GetSize(receiving, 32));

                // The connection closes before the announced 100 bytes have arrived.
                BitConverter.GetBytes(100L).CopyTo(header, 0);
                sending.Write(header, 0, 32);
                sending.Write(content, 0, 10);
                client.Close();
                // Only 10 of the announced 100 bytes arrive before the close, so ReceiveFile must
                // report failure rather than keep a short file.
                Assert.False(transmission.ReceiveFile(target, receiving));
            }
        }
        listener.Stop();
    }
}

public class INIOperationTests
{
    [Fact]
    public void WriteValueThenReadValue()
    {
        // The file does not exist yet; WriteValue must create it.
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ini");
        INIOperation.WriteValue(path, "Window", "Title", "设置");
        INIOperation.WriteValue(path, "Network", "Port", "8080");
        Assert.Equal("设置", INIOperation.ReadValue(path, "Window", "Title"));
        Assert.Equal("8080", INIOperation.ReadValue(path, "Network", "Port"));

        INIOperation.WriteValue(path, "Network", "Port", "9090");
        Assert.Equal("9090", INIOperation.ReadValue(path, "Network", "Port"));
        // Rewriting one key leaves the other section's value unchanged.
        Assert.Equal("设置", INIOperation.ReadValue(path, "Window", "Title"));
        Assert.Equal("", INIOperation.ReadValue(path, "Network", "Host"));
        // A missing key and a missing file both read as an empty string, not null.
        Assert.Equal("", INIOperation.ReadValue(path + ".missing", "Network", "Port"));
        File.Delete(path);
    }
}

public class APIOperationTests
{
    [DllImport("libX11")] static extern IntPtr XOpenDisplay(IntPtr name);
    [DllImport("libX11")] static extern int XCloseDisplay(IntPtr display);
    [DllImport("libX11")] static extern int XGetInputFocus(IntPtr display, out IntPtr focus, out int revertTo);
    [DllImport("libX11")] static extern int XSetInputFocus(IntPtr display, IntPtr focus, int revertTo, IntPtr time);
    [DllImport("libX11")] static extern int XSync(IntPtr display, bool discard);

    /// <summary>
    /// Opens its own display connection just for the query and closes it before returning the
    /// focused window.
    /// </summary>
    static IntPtr InputFocus()
    {
        IntPtr display = XOpenDisplay(IntPtr.Zero), focus;
        XGetInputFocus(display, out focus, out int revertTo);
        XCloseDisplay(display);
        return focus;
    }

    [Fact]
    public void FindsAWindowByTitleAndBringsItForward()
    {
        // A GUID in the title means a search can only find this form.
        string title = "APIOperation test " + Guid.NewGuid();
        using (var form = new Form { Text = title })
        {
            form.Show();
            // Lets the form be mapped before its handle is looked up by title.
            Application.DoEvents();
            IntPtr handle = APIOperation.GetWindowHandle(title);
            Assert.NotEqual(IntPtr.Zero, handle);
            // A longer title that contains this one must not match.
            Assert.Equal(IntPtr.Zero, APIOperation.GetWindowHandle(title + " (none)"));

            IntPtr display = XOpenDisplay(IntPtr.Zero);
            XSetInputFocus(display, (IntPtr)1, 1, IntPtr.Zero); // PointerRoot
            // XSync makes the focus change take effect before it is read back.
            XSync(display, false);
            XCloseDisplay(display);
            Assert.NotEqual(handle, InputFocus());

            APIOperation.ShowWindowForeground(handle);
            Assert.Equal(handle, InputFocus());
        }
    }
}
