/*
 * Hashes a file with MD5 into a hex string, uses Win32 calls to find a window by exact title and
 * bring it to the front, and exchanges files and UTF-8 text over a NetworkStream with a length
 * header ahead of each payload. A file goes out behind a 32-byte header and a message behind an
 * 8-byte one, and GetSize reads either header before the body is read. SendFile and ReceiveFile
 * share the bufferSize field as their chunk size. Failures show a MessageBox and come back as
 * false, 0 or an empty string.
 */
using System;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.IO;

namespace CharmCommonMethod
{
    /// <summary>
    /// Summary description for file operation.
    /// </summary>
    public class FileOperation
    {
        /// <summary>
        /// Initializes a new instance of the FileOperation class.
        /// </summary>
        /// <param name="filePath">The file path. </param>
        public FileOperation(string filePath)
        {
            this.filePath = filePath;
        }

        // File path
        private string filePath;
        /// <summary>
        /// Gets or sets the file path.
        /// </summary>
        /// <value>The file path.</value>
        public string FilePath
        {
            get { return this.filePath; }
            set { this.filePath = value; }
        }

        /// <summary>
        /// Calculates the file hash.
        /// </summary>
        /// <param name="filePath">The file path. </param>
        /// <returns></returns>
        public static string CalFileHash(string filePath)
        {
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();

            byte[] hashbytes;
            // The file opens read-only with FileShare.Read so other readers are not blocked, and
            // the using block closes it even if hashing throws.
            using (System.IO.FileStream fs = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 4096))
            {
                hashbytes = md5.ComputeHash(fs);
            }

            // BitConverter.ToString gives uppercase pairs such as "9E-10-7D"; dropping the dashes
            // leaves 32 hex characters for MD5's 16 bytes.
            return BitConverter.ToString(hashbytes).Replace("-", "");
        }
    }

    /// <summary>
    /// Summary description for API operation.
    /// </summary>
    public static class APIOperation
    {
        /// <summary>
        /// Finds a window by its class name and exact title.
        /// </summary>
        /// <param name="lpClassName">The window class name.</param>
        /// <param name="lpWindowName">The window title.</param>
        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "FindWindowW", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
        private static extern IntPtr FindWindowW(string lpClassName, string lpWindowName);
        /// <summary>
        /// Gets window handle.
        /// </summary>
        /// <param name="windowTitle">The window title. </param>
        /// <returns></returns>
        public static IntPtr GetWindowHandle(string windowTitle)
        {
            // A null class name matches windows of any class, and the title must match exactly;
            // Win32 returns IntPtr.Zero when no window matches.
            return FindWindowW(null, windowTitle);
        }

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);
        /// <summary>
        /// These are the Win32 ShowWindow command codes for showing a window as it is and for
        /// restoring one to its earlier size and place.
        /// </summary>
        private const int SW_SHOW = 5;
        private const int SW_RESTORE = 9;
        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        private static extern int ShowWindow(IntPtr hWnd, int nCmdShow);
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern bool ShowWindowAsync(IntPtr hWnd, int nCmdShow);
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern bool IsIconic(IntPtr hWnd);
        /// <summary>
        /// Shows the window foreground.
        /// </summary>
        /// <param name="hWnd">The Window handle. </param>
        public static void ShowWindowForeground(IntPtr hWnd)
        {
            // A minimized window is restored first, because bringing it forward alone would leave
            // it minimized.
            if (IsIconic(hWnd))
            {
                ShowWindow(hWnd, SW_RESTORE);
            }
            else
            {
                ShowWindow(hWnd, SW_SHOW);
            }
            SetForegroundWindow(hWnd);
        }
    }

    /// <summary>
    /// Summary description for network transmission. - TCP/IP based
    /// </summary>
    public class NetworkTransmission
    {
        /// <summary>
        /// Holds bytes, not kilobytes; the constructor sets 512000 bytes directly.
        /// </summary>
        private int bufferSize;
        /// <summary>
        /// Gets or sets the buffer size.
        /// </summary>
        /// <value>The buffer size.</value>
        public int BufferSize
        {
            get { return this.bufferSize; }
            set
            {
                // The setter takes kilobytes in 500..50000 and ignores anything else, e.g. 600
                // becomes 614400 bytes. The getter returns bytes, so writing the default back
                // (512000) is out of range and changes nothing.
                if (value >= 500 && value <= 50000)
                    this.bufferSize = value * 1024;
            }
        }

        /// <summary>
        /// Sends a file.
        /// </summary>
        /// <param name="filePath">The File path. </param>
        /// <param name="ns">The NetworkStream. </param>
        /// <returns></returns>
        public bool SendFile(string filePath, System.Net.Sockets.NetworkStream ns)
        {
            try
            {
                // A missing file returns false before anything is written to the stream.
                if (File.Exists(filePath))
                {
                    System.IO.FileStream fs = File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
                    try
                    {
                        int i = 0;
                        var bytes = new byte[this.bufferSize];

                        // The header is 32 bytes: the Int64 length fills the first 8 and the rest
                        // stay zero. ReceiveFile reads it through GetSize(ns, 32).
                        byte[] fileLen = new byte[32];
                        BitConverter.GetBytes(new System.IO.FileInfo(filePath).Length).CopyTo(fileLen, 0);
                        ns.Write(fileLen, 0, 32);

                        // The file is copied in bufferSize chunks until Read returns 0 at end of
                        // file.
                        while ((i = fs.Read(bytes, 0, this.bufferSize)) > 0)
                        {
                            ns.Write(bytes, 0, i);
                        }
                    }
                    catch (Exception e)
                    {
                        // If a write fails partway, the peer has already received the header and
                        // part of the body.
                        MessageBox.Show(e.Message, "Common Method Class - SendFile");
                        return false;
                    }
                    finally
                    {
                        // The finally block closes the file on every path, including the early
                        // return in the catch.
                        fs.Close();
                        fs = null;
                    }
                    return true;
                }
                else return false;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Common Method Class - SendFile");
                return false;
            }
        }

        /// <summary>
        /// Receives a file.
        /// </summary>
        /// <param name="filePath">The File path. </param>
        /// <param name="ns">The NetworkStream. </param>
        /// <returns></returns>
        public bool ReceiveFile(string filePath, System.Net.Sockets.NetworkStream ns)
        {
            try
            {
                // Both a header that could not be read and a zero-length file give 0, so an empty
                // file is reported as failure.
                long fileLen = GetSize(ns, 32);
                if (fileLen == 0)
                    return false;
                long sum = 0;

                var bytes = new Byte[bufferSize];
                // An existing file is deleted first, so OpenOrCreate cannot leave old bytes past
                // the new end.
                if (File.Exists(filePath))
                    File.Delete(filePath);

                // The parent folder is created if missing, so File.Open can create the file.
                var folderPath = ((new FileInfo(filePath)).Directory).FullName;
                if (Directory.Exists(folderPath) == false)
                    Directory.CreateDirectory(folderPath);

                FileStream fs = File.Open(filePath, FileMode.OpenOrCreate);
                try
                {
                    int size = 0;
                    int i = 0;

                    // Each read asks for no more than the bytes still owed, so the stream is not
                    // read past this file. With a length of 1,000,000 and a 512000 buffer, the
                    // first request is 512000 and the next is 488000.
                    if (this.bufferSize < fileLen - sum)
                        size = this.bufferSize;
                    else
                        size = (int)(fileLen - sum);

                    i = ns.Read(bytes, 0, size);
                    sum += i;
                    fs.Write(bytes, 0, i);

                    // The loop ends when all bytes have arrived or Read returns 0 because the peer
                    // closed the connection.
                    while ((i > 0) && (sum < fileLen))
                    {
                        bytes = new byte[this.bufferSize];
                        i = 0;

                        if (this.bufferSize < fileLen - sum)
                            size = this.bufferSize;
                        else
                            size = (int)(fileLen - sum);

                        i = ns.Read(bytes, 0, size);
                        sum += i;
                        fs.Write(bytes, 0, i);
                    }
                    // A connection that closes early returns false and leaves the partly written
                    // file on disk.
                    if (sum < fileLen)
                        return false;
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Common Method Class - ReceiveFile");
                    return false;
                }
                finally
                {
                    fs.Close();
                    fs = null;
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Common Method Class - ReceiveFile");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Gets the size.
        /// </summary>
        /// <param name="ns">The NetworkStream. </param>
        /// <param name="sizeLength">Length of the size. </param>
        /// <returns></returns>
        public long GetSize(System.Net.Sockets.NetworkStream ns, int sizeLength)
        {
            long sizeFileLength = 0;
            // Only the first 8 bytes are decoded as an Int64, so sizeLength must be at least 8;
            // the remaining header bytes are read and dropped.
            byte[] clientMsg = new byte[sizeLength];
            try
            {
                // A single Read must return the whole header; a short read gives 0, which callers
                // cannot tell apart from a true length of zero.
                if (ns.Read(clientMsg, 0, sizeLength) == sizeLength)
                {
                    sizeFileLength = BitConverter.ToInt64(clientMsg, 0);
                }
                else
                    return 0;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Common Method Class - GetSize");
                return 0;
            }
            return sizeFileLength;
        }

        /// <summary>
        /// Sends a message.
        /// </summary>
        /// <param name="message">The message. </param>
        /// <param name="ns">The NetworkStream. </param>
        /// <returns></returns>
        public bool SendMessage(string message, System.Net.Sockets.NetworkStream ns)
        {
            try
            {
                byte[] messageBytes = System.Text.Encoding.UTF8.GetBytes(message);
                // The 8-byte header holds the Int32 length in its first 4 bytes, and the body
                // follows at offset 8. For "hi" the buffer is 10 bytes. GetSize reads the header
                // as an Int64, which matches the Int32 on little-endian machines because the upper
                // 4 bytes are zero.
                byte[] messageLengthBytes = new byte[8 + messageBytes.Length];

                BitConverter.GetBytes(messageBytes.Length).CopyTo(messageLengthBytes, 0);
                messageBytes.CopyTo(messageLengthBytes, 8);

                // Header and body go out in one Write call.
                ns.Write(messageLengthBytes, 0, messageLengthBytes.Length);
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Common Method Class - SendMessage");
                return false;
            }
            return true;
        }

        /// <summary>
        /// Receives a message.
        /// </summary>
        /// <param name="ns">The NetworkStream. </param>
        /// <returns></returns>
        public string ReceiveMessage(System.Net.Sockets.NetworkStream ns)
        {
            string receiveMessage = string.Empty;
            try
            {
                int messageLength = 0;
                int i = 0;
                // Messages are capped at 512000 bytes, the size of this accumulation buffer.
                byte[] message = new byte[512000];
                int msgLength = 0;
                byte[] fullMessage;

                messageLength = (int)GetSize(ns, 8);
                // A negative or oversized length returns an empty string without reading the body,
                // so those bytes stay in the stream.
                if (messageLength < 0 || messageLength > message.Length)
                    return receiveMessage;
                fullMessage = new byte[messageLength];

                // Each Read lands at the start of fullMessage and is then copied to offset
                // msgLength in message. If the peer closes early, only the bytes received so far
                // are decoded.
                while ((msgLength < messageLength) && (i = ns.Read(fullMessage, 0, messageLength - msgLength)) != 0)
                {
                    Array.Copy(fullMessage, 0, message, msgLength, i);
                    msgLength += i;
                }
                receiveMessage = System.Text.Encoding.UTF8.GetString(message, 0, msgLength);
            }
            catch (Exception e)
            {
                // After an exception the result is whatever was assigned before it, normally the
                // empty string.
                MessageBox.Show(e.Message, "Common Method Class - ReceiveMessage");
            }
            return receiveMessage;
        }

        /// <summary>
        /// Initializes a new instance of the NetworkTransmission class.
        /// </summary>
        public NetworkTransmission()
        {
            bufferSize = 512000;
        }
    }
}
