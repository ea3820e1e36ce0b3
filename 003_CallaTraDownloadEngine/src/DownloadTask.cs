/*
 * Runs a WebClient download described by the constructor or the properties, and reports progress
 * and completion through its own delegate events. StartDownlaod reports -1 when either address is
 * missing. Otherwise, in File mode it starts an asynchronous file download, while Stream and Bytes
 * start nothing. Each WebClient progress event is copied into the size fields and into a reused
 * progress struct, which subscribers receive by value together with TaskInfo. WebClient completion
 * is turned into status 1 or 0.
 */
using System;
using System.Net;
using System.ComponentModel;

namespace CallaTra_Download_Engine
{
    /// <summary>
    /// 下载任务类
    /// <para>
    /// @V-1.0.0.1</para>
    /// </summary>
    public class DownloadTask
    {
        /// <summary>
        /// 下载模式
        /// </summary>
        public enum Mode
        {
            /// <summary>
            /// 返回下载流
            /// </summary>
            Stream = 0,
            /// <summary>
            /// 返回byte数组
            /// </summary>
            Bytes = 1,
            /// <summary>
            /// 直接下载文件
            /// </summary>
            File = 2
        }
        /// <summary>
        /// 任务进度信息
        /// </summary>
        public struct TaskProgressChangedEventArgs
        {
            /// <summary>
            /// 需要下载的总字节数
            /// </summary>
            public long TotalBytesToReceive;
            /// <summary>
            /// 当前已下载的字节数
            /// </summary>
            public long BytesReceived;
            /// <summary>
            /// 下载进度百分比
            /// </summary>
            public int ProgressPercentage;
            /// <summary>
            /// 任务信息
            /// </summary>
            public Object TaskInfo;
        }

        /// <summary>
        /// 下载进度变更通知
        /// </summary>
        /// <param name="e">进度信息</param>
        public delegate void DownloadProgressChangedHandler(DownloadTask.TaskProgressChangedEventArgs e);
        /// <summary>
        /// 下载完成通知
        /// <para>statusMsg:
        /// -1:参数错误
        /// 0:下载失败
        /// 1:下载成功</para>
        /// </summary>
        public delegate void DownloadFileCompletedHandler(int statusMsg);

        #region 内部变量部分
        /// <summary>
        /// Created once per download and updated in place on each progress event; being a struct,
        /// every subscriber gets its own copy.
        /// </summary>
        private TaskProgressChangedEventArgs downloadProgressInfo;
        private WebClient downloader;
        private long totalSize;
        private long downloadSize;
        private int prog;
        #endregion
        #region 属性
        /// <summary>
        /// 下载模式
        /// </summary>
        public Mode DownloadMode { get; set; }
        /// <summary>
        /// 远程地址
        /// </summary>
        public string RemoteAddress { get; set; }
        /// <summary>
        /// 本地地址
        /// </summary>
        public string LocalPath { get; set; }
        /// <summary>
        /// 任务信息
        /// </summary>
        public Object TaskInfo { get; set; }
        /// <summary>
        /// 需要下载的总字节数
        /// <para>此属性只能在下载进度变更后获得一次。</para>
        /// </summary>
        public long TotalSize { get { return totalSize; } }
        /// <summary>
        /// 当前已下载的字节数
        /// <para>此属性只能在下载进度变更后获得一次。</para>
        /// </summary>
        public long DownloadSize { get { return downloadSize; } }
        #endregion

        #region 事件
        /// <summary>
        /// 下载进度变更时发生
        /// </summary>
        public event DownloadProgressChangedHandler DownloadProgressChanged;
        /// <summary>
        /// 下载完成时发生
        /// </summary>
        public event DownloadFileCompletedHandler DownloadFileCompleted;
        #endregion


        /// <summary>
        /// 构造一个没有基础远程连接和本地路径下载任务
        /// </summary>
        public DownloadTask()
        {
            // Only the mode is set here, so RemoteAddress and LocalPath must be assigned before
            // starting or the start reports -1.
            DownloadMode = Mode.File;
        }
        /// <summary>
        /// 构造一个有基础远程连接和本地路径的下载任务
        /// </summary>
        public DownloadTask(string remoteAddress,string localPath,Mode downloadMode)
        {
            DownloadMode = downloadMode;
            RemoteAddress = remoteAddress;
            LocalPath = localPath;
        }
        /// <summary>
        /// 开始下载
        /// </summary>
        public void StartDownlaod()
        {
            // This check runs synchronously on the caller's thread before any WebClient exists, so
            // the -1 completion arrives before StartDownlaod returns.
            if(RemoteAddress == null || LocalPath == null)
            {
                if(DownloadFileCompleted != null)
                    DownloadFileCompleted(-1);
                return;
            }
            // Only File mode starts a transfer; the other modes return without raising either
            // event.
            switch (DownloadMode)
            {
                case Mode.File:
                    DownloadDirectly();
                    break;
                case Mode.Stream:
                case Mode.Bytes:
                default:
                    break;
            }
        }
        /// <summary>
        /// 直接下载模式启动
        /// </summary>
        private void DownloadDirectly()
        {
            // A new WebClient is created and wired on every start, replacing the reference held in
            // the field.
            downloader = new WebClient();
            // A null proxy makes the client connect directly instead of using the system proxy
            // settings.
            downloader.Proxy = null;
            downloader.DownloadFileCompleted += downloader_DownloadFileCompleted;
            downloader.DownloadProgressChanged += downloader_DownloadProgressChanged;
            downloadProgressInfo = new TaskProgressChangedEventArgs();
            // TaskInfo is read once here, so changes made to the property after starting do not
            // appear in progress reports.
            downloadProgressInfo.TaskInfo = TaskInfo;
            // An address that is not a valid absolute URI throws here synchronously; otherwise the
            // call returns at once and both handlers run later as the transfer proceeds.
            downloader.DownloadFileAsync(new Uri(RemoteAddress), LocalPath);
        }

        void downloader_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            // WebClient reports -1 total bytes when the server sends no length, and in that case
            // the percentage stays 0.
            totalSize = e.TotalBytesToReceive;
            downloadSize = e.BytesReceived;
            prog = e.ProgressPercentage;
            downloadProgressInfo.TotalBytesToReceive = e.TotalBytesToReceive;
            downloadProgressInfo.BytesReceived = e.BytesReceived;
            downloadProgressInfo.ProgressPercentage = e.ProgressPercentage;
            if (DownloadProgressChanged != null)
                DownloadProgressChanged(downloadProgressInfo);
        }

        /// <summary>
        /// Because the check uses the received byte count, a zero-length file that downloads
        /// without error still reports 0.
        /// </summary>
        void downloader_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
        {
            if (DownloadFileCompleted != null)
            {
                // A transfer that failed or was cancelled, or a completion with no progress event,
                // reports 0.
                if (DownloadSize == 0 || e.Error != null || e.Cancelled)
                    DownloadFileCompleted(0);
                else
                    DownloadFileCompleted(1);
            }
        }
    }
}
