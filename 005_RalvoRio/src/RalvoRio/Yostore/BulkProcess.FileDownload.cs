/*
 * Downloads one server file through a resumable temporary file, installs it at its local path and
 * records the result, and checks or resets the server-side backup folder. downloadFile finds or
 * creates a transaction ID in the registry and resumes from the temp file's length if that file
 * exists. It then calls downloadFileFromWeb in a retry loop and, on success, copies the temp file
 * over the destination and updates mirror, history and recent-file entries. downloadFileFromWeb
 * shares the lastAction fields, read into its cookie and rewritten after each completed transfer,
 * with later calls. CheckPCFolder and PCFolderNotExist keep PCFolderID in step with the server.
 */
namespace RalvoRio.Yostore
{
    using RalvoRio;
    using Obsaza.Utility;
    using Microsoft.Win32;
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Net;
    using System.Net.Cache;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Windows.Forms;
    using System.Xml;
    using System.Xml.XPath;

    internal partial class BulkProcess
    {
        /// <summary>
        /// Streams remoteFilename into localFilename and returns the total byte count, starting
        /// from offset, or a negative code: -999 when backup is disabled, sync is turned off, or a
        /// non-web exception occurs; -888 for any WebException. A nonzero offset appends to the
        /// existing file rather than recreating it. Callers tell these codes apart, so new failure
        /// paths must keep using them.
        /// </summary>
        public long downloadFileFromWeb(string remoteFilename, string localFilename, string originalFilename, long offset)
        {
            DateTime started;
            DateTime finished;
            // Starts at offset, so on a resumed download the returned count and the stored
            // lastActionLength cover the whole file, not just this response.
            long received = offset;
            Stream responseStream = null;
            FileStream fileStream = null;
            WebResponse response = null;


            try
            {
                HttpWebRequest request = (HttpWebRequest) WebRequest.Create(remoteFilename);
                // A request to the direct-download endpoint carries the stats of the previous
                // completed download (command, time, delta, length), which this method records
                // after each finished transfer. Any other URL sends only the client and version
                // fields.
                if (this.lastActionCommand.Contains("/webrelay/directdownload"))
                {
                    request.Headers.Add(HttpRequestHeader.Cookie, "Cookie=OMNISTORE_VER=1_0;a=" + this.lastActionCommand + 
                        ";t=" + this.lastActionTime + ";d=" + this.lastActionDelta + ";l=" + this.lastActionLength + ";c=0;v=" + this.versionString + 
                        ";BRIVETIX_MANU=" + this.stringManufacturer + ";BRIVETIX_PROD=" + this.stringProductName + 
                        ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + this.sequenceID);
                }
                else
                {
                    request.Headers.Add(HttpRequestHeader.Cookie, 
                        "Cookie=OMNISTORE_VER=1_0;c=0;v=" + this.versionString + ";BRIVETIX_MANU=" + this.stringManufacturer + ";BRIVETIX_PROD=" + this.stringProductName +
                    ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + this.sequenceID);
                }
                // -1 means no timeout, so a stalled response blocks until the connection itself
                // fails.
                request.Timeout = -1;
                int uploadSpeedInKbps = 0;
                string useProxy = "";
                string proxyUID = "";
                string proxyPWD = "";
                string proxyURL = "";
                string proxyPort = "";
                string proxyDomain = "";
                // CreateSubKey opens the key, creating it if absent. The same key's Name is later
                // used to write SystemTrayStatus, and the key is closed only on the normal return
                // path.
                RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                try
                {
                    // If a value is missing, GetValue returns null without throwing.
                    // Convert.ToInt32 of a null string yields 0 and a null useProxy matches
                    // neither "Y" nor "A", so the request falls back to no proxy.
                    uploadSpeedInKbps = Convert.ToInt32((string) key.GetValue("UploadSpeedInKbps"));
                    useProxy = (string) key.GetValue("UseProxy");
                    proxyUID = (string) key.GetValue("ProxyUID");
                    proxyPWD = (string) key.GetValue("ProxyPassword");
                    proxyURL = (string) key.GetValue("ProxyUrl");
                    proxyPort = (string) key.GetValue("ProxyPort");
                }
                catch (Exception)
                {
                    // Any failure reading the settings resets all of them together, so a half-read
                    // proxy configuration is never used.
                    uploadSpeedInKbps = 0;
                    useProxy = "N";
                    proxyUID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                }
                // "Y" uses the proxy host, port and optional credentials stored under YoStore. "A"
                // takes the proxy from the Windows Internet Settings. Any other value sends the
                // request directly.
                if (useProxy == "Y")
                {
                    ServicePointManager.Expect100Continue = false;
                    string uriString = "http://" + proxyURL + ":" + proxyPort + "/";
                    WebProxy webProxy = new WebProxy(uriString);
                    if (proxyUID.Length > 0)
                    {
                        NetworkCredential credential = new NetworkCredential(proxyUID, proxyPWD);
                        if (proxyDomain.Length > 0)
                        {
                            credential.Domain = proxyDomain;
                        }
                        webProxy.Credentials = credential;
                    }
                    request.Proxy = webProxy;
                }
                else if (useProxy == "A")
                {
                    int proxyMode = 0;
                    string proxyString = "";
                    // The system proxy is used only when ProxyEnable is 1. A missing value or a
                    // failed cast lands in the catch and means no proxy.
                    RegistryKey internetSettings = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        proxyMode = (int) internetSettings.GetValue("ProxyEnable");
                        proxyString = (string) internetSettings.GetValue("ProxyServer");
                        // ProxyServer may list one entry per scheme separated by semicolons. The
                        // http= entry wins; for example "http=p:8080;https=p:8443" becomes
                        // "p:8080". With no http= entry the whole string is used unchanged.
                        string[] strArray = proxyString.Split(new char[] { ';' });
                        for (int i = 0; i < strArray.Length; i++)
                        {
                            if (strArray[i].IndexOf("http=") >= 0)
                            {
                                proxyString = strArray[i].Substring(strArray[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception)
                    {
                        proxyMode = 0;
                        proxyString = "";
                    }
                    if (proxyMode == 1)
                    {
                        ServicePointManager.Expect100Continue = false;
                        WebProxy webProxy = new WebProxy(proxyString);
                        // The system proxy authenticates as the current Windows user, while the
                        // manual proxy uses the stored user name and password.
                        webProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        request.Proxy = webProxy;
                    }
                    else
                    {
                        // Setting Proxy to null bypasses any default proxy, so the request goes
                        // straight to the server.
                        request.Proxy = null;
                    }
                }
                else
                {
                    request.Proxy = null;
                }
                request.UserAgent = @"Mozilla 5.0";
                started = DateTime.Now;
                if (request != null)
                {
                    response = request.GetResponse();
                    long contentLength = response.ContentLength;
                    if (response != null)
                    {
                        responseStream = response.GetResponseStream();
                        // A zero offset truncates or creates the target. Otherwise the bytes
                        // received are appended to what the earlier attempt left.
                        if (offset == 0L)
                        {
                            fileStream = File.Create(localFilename);
                        }
                        else
                        {
                            fileStream = new FileStream(localFilename, FileMode.Append);
                        }
                        // Reads in 1024-byte chunks and reports progress after every chunk.
                        byte[] buffer = new byte[0x400];
                        int readCount;
                        do
                        {
                            // The enable and sync flags are checked before every read, so turning
                            // sync off stops the transfer within one chunk. The partial file stays
                            // on disk for a later resume.
                            if ((this.getBackupEnable() == "0") || (this.getDisableSync() == "1"))
                            {
                                if (response != null)
                                {
                                    response.Close();
                                }
                                if (responseStream != null)
                                {
                                    responseStream.Close();
                                }
                                if (fileStream != null)
                                {
                                    fileStream.Close();
                                }
                                return -999L;
                            }
                            // The last pass reads 0 bytes, writes nothing, refreshes status once
                            // more and ends the loop.
                            readCount = responseStream.Read(buffer, 0, buffer.Length);
                            fileStream.Write(buffer, 0, readCount);
                            received += readCount;
                            // Writes the current time as a heartbeat so other readers of the
                            // YoStore key can see the transfer is still alive.
                            Registry.SetValue(key.Name, "SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
                            int percent = 0;
                            // Percent is received times 100 over the response's ContentLength; for
                            // example 512000 of 1024000 gives 50. When the length is unknown (-1)
                            // or zero, it stays 0.
                            if (contentLength > 0L)
                            {
                                percent = Convert.ToInt32((received * 100L) / contentLength);
                            }
                            // Only the file name is shown, cut to 30 characters plus "..." so the
                            // tray tooltip stays short.
                            string path = Path.GetFileName(originalFilename);
                            if (path.Length > 30)
                            {
                                path = path.Substring(0, 30) + "...";
                            }
                            this.setToolTip(path + " " + Convert.ToString(percent) + "%");
                            // Byte progress is published only for files under the main sync
                            // folder, compared case-insensitively.
                            if (originalFilename.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                            {
                                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", received.ToString());
                            }
                        }
                        while (readCount > 0);
                    }
                    this.setToolTip("");
                    finished = DateTime.Now;
                    // These fields are updated only after a completed transfer, so an aborted or
                    // failed attempt leaves the previous stats for the next cookie. lastActionTime
                    // is seconds since unix_start_time; lastActionDelta is the elapsed
                    // milliseconds.
                    this.lastActionTime = Convert.ToInt64((finished - this.unix_start_time).TotalSeconds);
                    this.lastActionDelta = (long) (finished - started).TotalMilliseconds;
                    this.lastActionCommand = remoteFilename;
                    this.lastActionLength = received;
                }
                if (response != null)
                {
                    response.Close();
                }
                if (responseStream != null)
                {
                    responseStream.Close();
                }
                if (fileStream != null)
                {
                    fileStream.Close();
                }
                key.Close();
                key = null;
                return received;
            }
            catch (WebException webException)
            {
                // Web errors return -888, which downloadFile treats as final and does not retry.
                this.debugLog("ERROR", "downloadFileFromWeb web error, message = " + webException.Message + ", stack trace = " + webException.StackTrace);
                if (response != null)
                {
                    response.Close();
                }
                if (responseStream != null)
                {
                    responseStream.Close();
                }
                if (fileStream != null)
                {
                    fileStream.Close();
                }
                return -888L;
            }
            catch (Exception exception)
            {
                // Other exceptions, such as file I/O failures, return -999, the same code as a
                // user abort; downloadFile retries both.
                this.debugLog("ERROR", "downloadFileFromWeb error, message = " + exception.Message + ", stack trace = " + exception.StackTrace);
                if (response != null)
                {
                    response.Close();
                }
                if (responseStream != null)
                {
                    responseStream.Close();
                }
                if (fileStream != null)
                {
                    fileStream.Close();
                }
                return -999L;
            }
        }

        /// <summary>
        /// Returns the saved transaction ID for this path and hash, or "" when the key or value is
        /// missing or any error occurs. The key name is built exactly as in setDownloadTransID, so
        /// the two must change together.
        /// </summary>
        private string getDownloadTransID(string filePath, string hashValue)
        {
            try
            {
                string str = "";
                // Slashes become underscores and the name is cut to 200 characters, so the path
                // plus hash forms a single registry key name instead of nested subkeys.
                filePath = filePath.Replace(@"\", "_").Replace("/", "_");
                if (filePath.Length > 200)
                {
                    filePath = filePath.Substring(0, 200);
                }
                RegistryKey key = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\DownloadTransaction\\" + filePath + hashValue);
                if (key == null)
                {
                    return "";
                }
                str = (string) key.GetValue("TransID");
                if (str == null)
                {
                    return "";
                }
                key.Close();
                key = null;
                return str;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Records the last downloaded file under the user's BackupSetting key; any registry error
        /// is silently ignored.
        /// </summary>
        private void setLastDownloadFile(string value)
        {
            try
            {
                RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
                key.SetValue("LastDownloadFile", value);
                key.Close();
                key = null;
                return;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Saves transactionID for the path and hash; an empty transactionID deletes that
        /// transaction's key instead. Errors are swallowed, so callers get no sign of failure.
        /// </summary>
        private void setDownloadTransID(string filePath, string hashValue, string transactionID)
        {

            try
            {
                filePath = filePath.Replace(@"\", "_").Replace("/", "_");
                if (filePath.Length > 200)
                {
                    filePath = filePath.Substring(0, 200);
                }

                RegistryKey key;
                // DeleteSubKeyTree throws if the key does not exist; the outer catch absorbs that.
                if (transactionID == "")
                {
                    key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\DownloadTransaction");
                    key.DeleteSubKeyTree(filePath + hashValue);
                    return;
                }
                key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\DownloadTransaction\" + filePath + hashValue);
                key.SetValue("TransID", transactionID);
                // Time is written only when absent, so it keeps the moment the transaction was
                // first created even when the ID is rewritten.
                if ((string)key.GetValue("Time") == null)
                {
                    key.SetValue("Time", DateTime.Now);
                }
                key.Close();
                key = null;
                return;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Downloads file stringID to downloadPath and always returns "". Success or failure shows
        /// only in the registry, mirror values, history and log. Requires a non-empty token.
        /// modified_time is in seconds from unix_start_time, and 0 means the server gave no time.
        /// </summary>
        public string downloadFile(string downloadPath, string stringID, uint modified_time, bool do_not_sync, string parentID, 
            string machineName, long fileSize, string strAttr, string server_created_time)
        {
            if (this.tokenString == "")
            {
                return "";
            }
            // An empty etag is replaced with the placeholder "system.new" before any request is
            // made.
            if (this.etagString == "")
            {
                this.etagString = "system.new";
            }

            // The transaction key depends on the server creation time and size, so a changed file
            // on the server gets a new transaction instead of resuming an old one. For example
            // "1700000000" and 2048 give "17000000002048".
            string hashValue = server_created_time + Convert.ToString(fileSize);
            string transID = this.getDownloadTransID(downloadPath, hashValue);
            string offsetParameter = "";
            long offset = 0L;
            FileInfo info;
            // Three cases: no saved ID starts a new transaction; a saved ID whose temp file is
            // gone is deleted and replaced; a saved ID with a temp file resumes from that file's
            // length.
            if (transID == "")
            {
                transID = Guid.NewGuid().ToString();
                this.setDownloadTransID(downloadPath, hashValue, transID);
            }
            else if (!File.Exists(this.downloadTempPath + @"\" + transID))
            {
                this.setDownloadTransID(downloadPath, hashValue, "");
                transID = Guid.NewGuid().ToString();
                this.setDownloadTransID(downloadPath, hashValue, transID);
            }
            else
            {
                // The resume point is the temp file's size, sent to the server as the "of" query
                // parameter; for example a 4096-byte temp file adds "&of=4096".
                info = new FileInfo(this.downloadTempPath + @"\" + transID);
                offset = info.Length;
                offsetParameter = "&of=" + Convert.ToString(info.Length);
                info = null;
            }
            // Marks the file as not to be synced before the download starts.
            if (do_not_sync)
            {
                this.setMirrorValue("FILE_NOTSYNC", downloadPath, "DO_NOT_SYNC_THIS_FILE");
            }
            this.updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", downloadPath);
            // Main-sync-folder files also publish direction, path and total size so progress can
            // be shown against fileSize.
            if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
            {
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "DOWNLOAD");
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", downloadPath);
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", fileSize.ToString());
            }
            try
            {
                bool downloaded = false;
                int failures = 0;
                // Loops until success, a -888 web error, or the user disabling backup or sync.
                while (!downloaded)
                {
                    long result = 0L;
                    result = this.downloadFileFromWeb(this.webRelayURL + "/webrelay/directdownload/" + this.tokenString + "/?fi=" + stringID + offsetParameter, this.downloadTempPath + @"\" + transID, downloadPath, offset);
                    if (result == -888L)
                    {
                        break;
                    }
                    if (result != -999L)
                    {
                        downloaded = true;
                    }
                    else
                    {
                        // failures is never reset inside the loop, so once past 20 every later
                        // failure waits the long way.
                        failures++;
                        // The resume offset is re-read from the temp file only when this download
                        // started as a resume. A fresh download retries with offset 0, which
                        // recreates the file.
                        if (offset > 0L)
                        {
                            offset = new FileInfo(this.downloadTempPath + @"\" + transID).Length;
                            offsetParameter = "&of=" + Convert.ToString(offset);
                        }
                        if ((this.getBackupEnable() == "0") || (this.getDisableSync() == "1"))
                        {
                            return "";
                        }
                        // After 20 failures each retry waits up to 100 × 3 s, about five minutes,
                        // checking the flags between sleeps; before that it waits 3 s.
                        if (failures > 20)
                        {
                            for (int i = 0; i < 100; i++)
                            {
                                this.debugLog("Error", "downloading error, retry:" + i.ToString());
                                if ((this.getBackupEnable() == "0") || (this.getDisableSync() == "1"))
                                {
                                    break;
                                }
                                Thread.Sleep(0xbb8);
                            }
                        }
                        else
                        {
                            Thread.Sleep(0xbb8);
                        }
                    }
                }
                // The processing status is cleared on both success and failure, before the outcome
                // is checked.
                failures = 0;
                this.updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", "");
                if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", "");
                }
                // On failure the temp file and transaction are kept so a later call can resume.
                // The main sync folder change sequence is reset.
                if (!downloaded)
                {
                    this.resetMySyncFolderChangeSeq();
                    return "";
                }
                info = new FileInfo(this.downloadTempPath + @"\" + transID);
                long ticks = 0L;
                int offsetSeconds = (int)(DateTime.Now - DateTime.Now).TotalSeconds;
                // Converts modified_time seconds into ticks from unix_start_time; for example
                // 86400 seconds lands one day after that base.
                ticks = ((modified_time - offsetSeconds) * TimeSpan.TicksPerSecond) + this.unix_start_time.Ticks;
                DateTime serverTime = new DateTime(ticks);
                // The server time is applied to the temp file, which is then copied to the
                // destination; with modified_time 0 the times are left as they are.
                if (modified_time != 0)
                {
                    info.CreationTimeUtc = serverTime;
                    info.LastAccessTimeUtc = serverTime;
                    info.LastWriteTimeUtc = serverTime;
                }
                info = null;
                this.debugLog("INFO", "download file ok!:" + downloadPath);
                // The transaction is cleared before the copy, so a failure in the copy below does
                // not lead to a resume of this temp file.
                this.setDownloadTransID(downloadPath, hashValue, "");
                if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    this.updateRecentSyncFileList(Path.GetFileName(downloadPath) + "|" + DateTime.Now + "|" + machineName + "|" + SimpleBase64.Encode(downloadPath));
                    this.scanMainSyncDownloadFileCount++;
                }
                else
                {
                    // For other paths, only the first special folder that contains the file and is
                    // a Chrome, Firefox or Internet Explorer bookmark folder is logged as a recent
                    // bookmark sync.
                    for (int j = 0; j < this.specialFolderListCount; j++)
                    {
                        if (Path.GetFullPath(downloadPath).ToLower().StartsWith(this.specialFolderLocalPathList[j].ToLower()) && ((((this.specialFolderDisplayList[j] == "CHROME_BOOKMARK") || (this.specialFolderDisplayList[j] == "FF3_BOOKMARK")) || (this.specialFolderDisplayList[j] == "IE_FAVORITES"))))
                        {
                            this.updateRecentSyncBookmarkList(this.specialFolderDisplayList[j] + "|" + DateTime.Now + "|" + machineName);
                            break;
                        }
                    }
                }
                // The value recorded is the path with modified_time appended, for example
                // "C:\a.txt1700000000".
                this.setLastDownloadFile(downloadPath + Convert.ToString(modified_time));
                // The destination is overwritten, then the temp file is removed; if the copy
                // throws, the catch below returns and the temp file remains.
                File.Copy(this.downloadTempPath + @"\" + transID, downloadPath, true);
                File.Delete(this.downloadTempPath + @"\" + transID);
                // Attributes come from the text in strAttr. Each SetAttributes call replaces the
                // file's attributes rather than adding to them.
                if (strAttr.IndexOf("hidden") != -1)
                {
                    File.SetAttributes(downloadPath, FileAttributes.Hidden);
                }
                if (strAttr.IndexOf("readonly") != -1)
                {
                    File.SetAttributes(downloadPath, FileAttributes.ReadOnly);
                }
                if (strAttr == "NETWORK_ERROR")
                {
                    this.debugLog("Error", "getFileAttr() in downloadFile(): Network Error.");
                }
                // The mirror entries link the local path to the server ID, the source machine and
                // the processing time.
                this.setMirrorValue("FILE_ID", downloadPath, stringID);
                this.setMirrorValue("FILE_DEVICE", downloadPath, machineName);
                this.setMirrorValue("FILE_LASTPROCESSINGTIME", downloadPath, Convert.ToString(DateTime.Now));
                this.debugLog("INFO", "prepare to change presentation");
                this.changePresentation(downloadPath, "1", false);
                // Without a server time, the stored modified time is derived from the
                // destination's last write time, as seconds since unix_start_time.
                if (modified_time != 0)
                {
                    this.setMirrorValue("FILE_MODIFIEDTIME", downloadPath, Convert.ToString(modified_time));
                }
                else
                {
                    FileInfo downloadedFile = new FileInfo(downloadPath);
                    this.setMirrorValue("FILE_MODIFIEDTIME", downloadPath, Convert.ToString(Convert.ToUInt64((downloadedFile.LastWriteTimeUtc - this.unix_start_time).TotalSeconds)));
                    downloadedFile = null;
                }
                this.debugLog("INFO", "change local mirror info ok!");
                this.addHistory("download:" + downloadPath, "OK", false);
                return "";
            }
            catch (Exception)
            {
                this.debugLog("ERROR", "downloadFile: Unexpected Error.");
                this.dropTriggerProcess = false;
                return "";
            }
        }

        /// <summary>
        /// Asks the server, via a propfind, whether the folder named BackupFolderName exists as a
        /// system folder under parent -3. Returns false only when a status-0 reply parses and names
        /// another type. Every error and every found folder returns true; a found folder also sets
        /// PCFolderID.
        /// </summary>
        private bool CheckPCFolder()
        {
            this.debugLog("INFO", "CheckPCFolder(). PCFolderID = " + this.PCFolderID + " BackupFolderName = " + this.BackupFolderName);
            // The folder name is sent Base64-encoded and the current etag goes in the scrip
            // element.
            string data = @"<propfind><token>" + this.tokenString + @"</token><scrip>" + this.etagString + @"</scrip><userid>" + this.userID + @"</userid><parent>-3</parent><find>" + SimpleBase64.Encode(this.BackupFolderName) + @"</find><type>system.folder</type></propfind>";
            string rawData = this.postData(this.infoRelayURL + "/find/propfind/", data, true);
            // Status is found by substring search before any XML parsing. Status 2 clears the
            // token, which makes downloadFile return at once until a new token is set.
            if (rawData.IndexOf(@"<status>2</status>") != -1)
            {
                this.debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                this.setToken("");
                return true;
            }
            // Status 999 is treated as a passing network problem; returning true leaves state
            // unchanged for the next loop.
            if (rawData.IndexOf(@"<status>999</status>") != -1)
            {
                this.debugLog("Error", "Unknow status on network. Will be handled again in next loop.");
                return true;
            }
            if (rawData.IndexOf(@"<status>0</status>") == -1)
            {
                this.debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                return true;
            }
            string folderType = "";
            XmlDocument document = new XmlDocument();
            // A null XmlResolver stops the parser from fetching external resources named in the
            // reply.
            document.XmlResolver = null;
            XmlNodeList list;
            try
            {
                document.LoadXml(rawData);
                list = document.SelectNodes("propfind");
                // The etag is refreshed from every well-formed reply, whether or not the folder
                // exists.
                this.etagString = list.Item(0).SelectNodes("scrip").Item(0).InnerText;
                folderType = list.Item(0).SelectNodes("type").Item(0).InnerText;
            }
            catch
            {
                this.debugLog("Error", "getCurrentFolderID: Invalid XML.");
                return true;
            }
            // Only the system.folder type stores the returned id as PCFolderID.
            if (folderType == "system.folder")
            {
                this.PCFolderID = list.Item(0).SelectNodes("id").Item(0).InnerText;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Resets local backup state after the server reports the PC folder missing. "-10000" is
        /// the marker for "not initialized": once set here, later calls only log.
        /// </summary>
        private void PCFolderNotExist()
        {
            if (this.PCFolderID == "-10000")
            {
                this.debugLog("INFO", "PCFolder not initialized.");
            }
            else
            {
                try
                {
                    // ReadWriteSubTree lets the sync and Stat subkeys be deleted through this same
                    // handle.
                    RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree);
                    key.SetValue("PC218", "1");
                    // Each delete has its own try so a missing sync key does not stop Stat from
                    // being removed.
                    try
                    {
                        key.DeleteSubKey("sync");
                    }
                    catch
                    {
                        this.debugLog("ERROR", "Delete Subkey Failed.");
                    }
                    try
                    {
                        key.DeleteSubKeyTree("Stat");
                    }
                    catch
                    {
                        this.debugLog("ERROR", "Delete SubKeyTree Failed.");
                    }
                    key.Close();
                    key = null;
                    // The user's BackupSetting marks the folder as NOT_EXIST and asks for a
                    // database reload; the in-memory ID is then set to the marker value.
                    key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
                    key.SetValue("PCFolderID", "NOT_EXIST");
                    key.SetValue("DBNeedReload", "1");
                    this.PCFolderID = "-10000";
                    this.lasterror = "NOT_EXIST";
                    key.Close();
                    key = null;
                }
                catch
                {
                    this.debugLog("ERROR", "Unexpetced registry error. 218 returned from server.");
                }
                // Only top-level files in trunkFolderPath are deleted; subfolders and their
                // contents stay, and a failure stops the rest of the deletion.
                try
                {
                    foreach (string str in Directory.GetFiles(this.trunkFolderPath, "*.*"))
                    {
                        File.Delete(str);
                    }
                }
                catch
                {
                    this.debugLog("ERROR", "Fail to remove UNIQUE files. 218 returned from server.");
                }
            }
        }
    }
}
