/*
 * Looks for a newer version of the software on an HTTP server and downloads it. CheckVersion runs
 * Check on a thread-pool thread, so its events and message requests come from that thread. Check
 * fetches the check xml with its own WebClient, compares its version with SoftwareInfo.SwVersion
 * and asks the host, through the UserMessage events, whether to download. The download uses the
 * WebClient that Init creates, so Init must run before a check reaches that step. A check that
 * stops early raises CheckUpdatesProcessFinished itself; after a download, the completion handler
 * raises it.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Threading;
using System.Xml;
using CalraVia.UpdateChecker.Model;

namespace CalraVia.UpdateChecker
{
    /// <summary>
    /// The host shows the message and returns the user's answer.
    /// </summary>
    public delegate MsgBoxResult UserMessageRequestedEventHandler(string swName, MessageCode msgCode, string msg,
        MsgBoxButtons msgBoxButtons, MsgBoxIcon msgBoxIcon);

    /// <summary>
    /// Like a plain message, plus a check box whose state comes back in isChecked.
    /// </summary>
    public delegate MsgBoxResult UserMessageWithCheckRequestedEventHandler(string swName, MessageCode msgCode, string msg,
        MsgBoxButtons msgBoxButtons, MsgBoxIcon msgBoxIcon, string checkText, out bool isChecked);

    public delegate MsgBoxResult UserMessageWithHyperlinkRequestedEventHandler(MessageCode msgCode, bool closeOnLinkClick,
        string caption, string textBefore, string hyperlinkText, Uri hyperlinkUri, string textAfterHl,
        MsgBoxButtons msgBoxButtons, MsgBoxIcon msgBoxIcon);

    /// <summary>
    /// The progress is a percentage: 0 from DownloadStarted, then WebClient's ProgressPercentage.
    /// </summary>
    public delegate void ProgressEventHandler(object sender, int progress);

    /// <summary>
    /// Checks the update server for a newer version of the software: reads the check xml
    /// (&lt;lastVersion&gt;&lt;version&gt;v.r.b&lt;/version&gt;&lt;file&gt;name&lt;/file&gt;&lt;/lastVersion&gt;) in the server folder
    /// and, when the user agrees, downloads the file into the download folder.
    /// </summary>
    public class HttpUpdateChecker
    {
        private readonly SoftwareInfo _softwareInfo;
        private readonly string _serverPath;
        private readonly string _xmlName;
        private readonly string _downloadFolder;
        /// <summary>
        /// Created by Init and used by Check's download, IsDownloadRunning and StopDownload.
        /// </summary>
        private WebClient _client;
        /// <summary>
        /// Set by Check just before the download starts. The completion handler reads it to delete
        /// the file or to link to it.
        /// </summary>
        private string _downloadedFile;

        public HttpUpdateChecker(object owner, SoftwareInfo softwareInfo, string serverPath, string xmlName,
                                 string downloadFolder, string language, string logFolder, int logLevel)
        {
            _softwareInfo = softwareInfo;
            _serverPath = serverPath;
            _xmlName = xmlName;
            _downloadFolder = downloadFolder;
        }

        /// <summary>When set, no message is asked and a newer version is downloaded at once.</summary>
        public bool NoUIMode { get; set; }

        /// <summary>
        /// Started and Completed enclose the fetch of the check xml; Completed is raised even when
        /// the fetch failed.
        /// </summary>
        public event EventHandler CheckUpdateStarted;
        public event EventHandler CheckUpdateCompleted;
        public event ProgressEventHandler DownloadStarted;
        public event ProgressEventHandler DownloadProgressChanged;
        /// <summary>
        /// Raised first in the completion handler, also after an error or a cancel.
        /// </summary>
        public event EventHandler DownloadCompleted;
        public event EventHandler CheckUpdatesProcessFinished;
        public event UserMessageRequestedEventHandler UserMessageRequested;
        public event UserMessageWithCheckRequestedEventHandler UserMessageWithCheckRequested;
        public event UserMessageWithHyperlinkRequestedEventHandler UserMessageWithHyperlinkRequested;

        /// <summary>
        /// Calling it again replaces the client, and StopDownload then no longer reaches a download
        /// running on the old one.
        /// </summary>
        public void Init()
        {
            _client = new WebClient();
            _client.DownloadProgressChanged += (s, e) => DownloadProgressChanged?.Invoke(this, e.ProgressPercentage);
            _client.DownloadFileCompleted += Client_DownloadFileCompleted;
        }

        public bool IsDownloadRunning()
        {
            // False before Init.
            return _client != null && _client.IsBusy;
        }

        public void StopDownload()
        {
            // Needs Init first. A cancel ends in the completion handler with Cancelled set, which
            // deletes the partial file without a message.
            _client.CancelAsync();
        }

        /// <summary>Checks on a worker thread; at the start a found version is offered with "don't ask again".</summary>
        public void CheckVersion(bool appStartup)
        {
            ThreadPool.QueueUserWorkItem(o => Check(appStartup));
        }

        private void Check(bool appStartup)
        {
            string swName = _softwareInfo.SwFriendlyName;
            CheckUpdateStarted?.Invoke(this, EventArgs.Empty);
            Version lastVersion = null;
            XmlNode fileNode = null;
            // A network or XML failure leaves lastVersion null. So do a missing version node and
            // version text that Version.TryParse rejects.
            try
            {
                var doc = new XmlDocument();
                using (var webClient = new WebClient())
                    doc.LoadXml(webClient.DownloadString(GetServerUri(_xmlName)));
                XmlNode versionNode = doc.SelectSingleNode("lastVersion/version");
                fileNode = doc.SelectSingleNode("lastVersion/file");
                if (versionNode != null)
                    Version.TryParse(versionNode.InnerText.Trim(), out lastVersion);
            }
            catch (Exception exc) when (exc is WebException || exc is XmlException)
            {
            }
            // Every such failure is reported as an unreachable server, and only outside startup,
            // so a check at startup fails silently.
            if (lastVersion == null || fileNode == null)
            {
                CheckUpdateCompleted?.Invoke(this, EventArgs.Empty);
                if (!appStartup)
                    Ask(swName, MessageCode.ServerUnreachable, "The update server could not be reached.", MsgBoxButtons.OK, MsgBoxIcon.Error);
                CheckUpdatesProcessFinished?.Invoke(this, EventArgs.Empty);
                return;
            }
            CheckUpdateCompleted?.Invoke(this, EventArgs.Empty);

            // Versions compare part by part as numbers. For example, server 1.4.2 against
            // installed 1.4.10 gives 2 < 10, so nothing is offered.
            if (lastVersion <= _softwareInfo.SwVersion)
            {
                if (!appStartup)
                    Ask(swName, MessageCode.NoNewVersion, "No newer version is available.", MsgBoxButtons.OK, MsgBoxIcon.Information);
                CheckUpdatesProcessFinished?.Invoke(this, EventArgs.Empty);
                return;
            }

            string msg = string.Format("The version {0} of {1} is available. Download it?", lastVersion, swName);
            // Starts at Ok, so with NoUIMode set no question is asked and the download goes ahead.
            MsgBoxResult answer = MsgBoxResult.Ok;
            // Only at startup, and only with a handler for it, is the check-box form used;
            // otherwise Ask answers Ok when no handler is attached.
            if (!NoUIMode && appStartup && UserMessageWithCheckRequested != null)
            {
                bool isChecked;
                answer = UserMessageWithCheckRequested(swName, MessageCode.NewVersionAvailable, msg, MsgBoxButtons.OKCancel,
                                                       MsgBoxIcon.Information, "Don't ask again", out isChecked);
            }
            else if (!NoUIMode)
                answer = Ask(swName, MessageCode.NewVersionAvailable, msg, MsgBoxButtons.OKCancel, MsgBoxIcon.Information);

            if (answer != MsgBoxResult.Ok)
            {
                CheckUpdatesProcessFinished?.Invoke(this, EventArgs.Empty);
                return;
            }
            // Does nothing when the folder already exists.
            Directory.CreateDirectory(_downloadFolder);
            string fileName = fileNode.InnerText.Trim();
            // The file keeps the name it has on the server.
            _downloadedFile = Path.Combine(_downloadFolder, fileName);
            DownloadStarted?.Invoke(this, 0);
            // Asynchronous: Check returns here, and Client_DownloadFileCompleted finishes the run.
            _client.DownloadFileAsync(GetServerUri(fileName), _downloadedFile);
        }

        private void Client_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
        {
            DownloadCompleted?.Invoke(this, EventArgs.Empty);
            // A failed or cancelled download leaves no partial file. Only a failure is reported to
            // the user.
            if (e.Error != null || e.Cancelled)
            {
                if (File.Exists(_downloadedFile))
                    File.Delete(_downloadedFile);
                if (e.Error != null && !NoUIMode)
                    Ask(_softwareInfo.SwFriendlyName, MessageCode.DownloadFailed, "The download failed.", MsgBoxButtons.OK, MsgBoxIcon.Error);
            }
            else if (!NoUIMode && UserMessageWithHyperlinkRequested != null)
                UserMessageWithHyperlinkRequested(MessageCode.DownloadCompleted, true, _softwareInfo.SwFriendlyName,
                    "The new version has been saved as", _downloadedFile, new Uri(_downloadedFile), string.Empty,
                    MsgBoxButtons.OK, MsgBoxIcon.Information);
            CheckUpdatesProcessFinished?.Invoke(this, EventArgs.Empty);
        }

        private MsgBoxResult Ask(string swName, MessageCode code, string msg, MsgBoxButtons buttons, MsgBoxIcon icon)
        {
            // With no UI, or no handler, every question counts as accepted, so a check never waits
            // for an answer.
            if (NoUIMode || UserMessageRequested == null)
                return MsgBoxResult.Ok;
            return UserMessageRequested(swName, code, msg, buttons, icon);
        }

        private Uri GetServerUri(string fileName)
        {
            // Trailing slashes are trimmed first, so "base/" and "base" with the name "a.xml" both
            // give "base/a.xml".
            return new Uri(_serverPath.TrimEnd('/') + "/" + fileName);
        }
    }
}
