using System;
using System.Threading;
using CallaTra_Download_Engine;

// Example: CallaTraDownloadEngine.Example.exe ADDRESS INDEX LOCALPATH
class Program
{
    /// <summary>
    /// Resolves a share address by index, then downloads it to a local path, printing progress and
    /// the final status.
    /// </summary>
    static void Main(string[] args)
    {
        string address = DownloadHelper.AnalysisPhysicsAddress(args[0], args[1]);
        Console.WriteLine("Address: {0}", address);

        // Completion is raised on another thread, so Main waits on this event to avoid exiting
        // first.
        var done = new ManualResetEvent(false);
        var task = new DownloadTask(address, args[2], DownloadTask.Mode.File);
        task.DownloadProgressChanged += e => Console.WriteLine("{0}/{1} bytes ({2}%)", e.BytesReceived, e.TotalBytesToReceive, e.ProgressPercentage);
        task.DownloadFileCompleted += status => { Console.WriteLine("Completed: {0}", status); done.Set(); };
        // StartDownlaod returns before the transfer ends; the results arrive only through the two
        // events.
        task.StartDownlaod();
        done.WaitOne();
    }
}
