/*
 * Downloads a server file into a local temporary file, resuming from a byte offset when one
 * exists, then moves it into place and records its metadata. downloadFile picks or reuses a
 * transaction ID stored in the user's registry under a key built from the path and content, calls
 * downloadFileFromWeb in a retry loop, and on success copies the temp file over the target, stamps
 * its times and attributes and writes mirror values. downloadFileFromWeb builds the cookie and
 * proxy settings, streams the body in 1 KB chunks while updating tooltip and progress values, and
 * stores timing fields that the next request's cookie reports. CheckPCFolder looks up the backup
 * folder on the server, and PCFolderNotExist resets local registry state and trunk files when that
 * folder is gone.
 */
using System;
using System.IO;
using System.Management;
using System.Runtime.InteropServices;
using System.Net;
using System.Xml;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Security;
using System.Security.Permissions;
using RalvoRio.Web;
using RalvoRio.Web.Sync;

using IWshRuntimeLibrary;

using Microsoft.Win32;
using log4net;
using log4net.Config;
using Obsaza.Utility;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Streams remoteFilename into localFilename and returns the total length written including
        /// offset. It returns -999 when backup is disabled or sync is turned off during the
        /// transfer, or on any non-web exception, and -888 on a WebException. With offset 0 the
        /// local file is created or truncated; any other offset appends, so the caller must pass
        /// the current length of the existing file and a URL asking for bytes from that point.
        /// Example: offset 5000 plus 3000 bytes received returns 8000.
        /// </summary>
        public Int64 downloadFileFromWeb(string remoteFilename, string localFilename, string originalFilename, Int64 offset)
        {
            DateTime t1, t2;
            // Starts at offset so the returned value is the full file length on disk, not just the
            // bytes fetched by this call.
            Int64 currentFileLength = offset;

            System.IO.Stream stream = null;
            System.IO.FileStream outStream = null;
            System.Net.WebResponse response = null;

            try
            {
                System.Net.HttpWebRequest webRequest = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(remoteFilename);

                //Add OmniStore 1.0 's cookie
                if (lastActionCommand.Contains("/webrelay/directdownload"))
                {
                    // When the previous finished call was also a direct download, the cookie
                    // reports that call's URL, end time, duration and byte count, which are set at
                    // the end of this method. Each request therefore carries the stats of the one
                    // before it.
                    webRequest.Headers.Add("Cookie",
                        "Cookie=OMNISTORE_VER=1_0;" +
                        "a=" + lastActionCommand +
                        ";t=" + lastActionTime +
                        ";d=" + lastActionDelta +
                        ";l=" + lastActionLength +
                        ";c=0" +
                        ";v=" + versionString +
                        ";BRIVETIX_MANU=" + stringManufacturer +
                        ";BRIVETIX_PROD=" + stringProductName +
                        ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) +
                        ";sid=" + sequenceID);

                }
                else
                {
                    webRequest.Headers.Add("Cookie",
                        "Cookie=OMNISTORE_VER=1_0;" +
                        "c=0" +
                        ";v=" + versionString +
                        ";BRIVETIX_MANU=" + stringManufacturer +
                        ";BRIVETIX_PROD=" + stringProductName +
                        ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) +
                        ";sid=" + sequenceID);
                }

                // -1 is Timeout.Infinite, so GetResponse waits without a time limit.
                webRequest.Timeout = -1;


                String strUseProxy, strProxyUID, strProxyPassword, strProxyURL, strProxyPort, strProxyDomain;

                strUseProxy = "";
                strProxyUID = "";
                strProxyPassword = "";
                strProxyURL = "";
                strProxyPort = "";
                strProxyDomain = "";


                RegistryKey r;
                // CreateSubKey opens the key or creates it, so r is not null here. It stays open
                // for the whole transfer because the read loop writes SystemTrayStatus through it.
                r = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");

                try
                {
                    // The result is discarded. Its only effect is that a non-numeric
                    // UploadSpeedInKbps throws, which sends every proxy setting to the "N"
                    // defaults in the catch below; a missing value converts to 0 and does not
                    // throw.
                    Convert.ToInt32((string)r.GetValue("UploadSpeedInKbps"));
                    strUseProxy = (string)r.GetValue("UseProxy");
                    strProxyUID = (string)r.GetValue("ProxyUID");
                    strProxyPassword = (string)r.GetValue("ProxyPassword");
                    strProxyURL = (string)r.GetValue("ProxyUrl");
                    strProxyPort = (string)r.GetValue("ProxyPort");
                }
                catch (Exception ex)
                {
                    strUseProxy = "N";
                    strProxyUID = "";
                    strProxyPassword = "";
                    strProxyURL = "";
                    strProxyPort = "";
                }



                // "Y" uses the manually configured host and port, and "A" follows the Windows
                // Internet Settings proxy. Anything else, including a missing value, connects
                // directly.
                if (strUseProxy == "Y")
                {
                    // Expect100Continue is a process-wide ServicePointManager setting, so this
                    // also affects requests made afterwards elsewhere in the process.
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string proxyHost;
                    proxyHost = "http://" + strProxyURL + ":" + strProxyPort + "/";
                    System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyHost);

                    if (strProxyUID.Length > 0)
                    {
                        System.Net.NetworkCredential credentialObject;
                        credentialObject = new System.Net.NetworkCredential(strProxyUID, strProxyPassword);
                        if (strProxyDomain.Length > 0)
                        {
                            credentialObject.Domain = strProxyDomain;
                        }
                        proxyObject.Credentials = credentialObject;
                    }

                    webRequest.Proxy = proxyObject;
                }
                else if (strUseProxy == "A")
                {
                    int ie_ProxyEnable;
                    string ie_ProxyServerString;

                    string[] ie_ProxyServerStringArray;

                    ie_ProxyEnable = 0;
                    ie_ProxyServerString = "";

                    RegistryKey k;
                    k = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        // The cast throws when ProxyEnable is missing, and the catch then treats
                        // the proxy as disabled.
                        ie_ProxyEnable = (int)k.GetValue("ProxyEnable");
                        ie_ProxyServerString = (string)k.GetValue("ProxyServer");

                        // ProxyServer may hold a single "host:port" or per-scheme entries. An
                        // entry containing "http=" replaces the string with what follows it, e.g.
                        // "http=proxy:8080;https=proxy:8443" gives "proxy:8080". Without such an
                        // entry the whole string is passed to WebProxy.
                        ie_ProxyServerStringArray = ie_ProxyServerString.Split(';');
                        for (int i2 = 0; i2 < ie_ProxyServerStringArray.Length; i2++)
                        {
                            if (ie_ProxyServerStringArray[i2].IndexOf("http=") >= 0)
                            {
                                ie_ProxyServerString = ie_ProxyServerStringArray[i2].Substring(ie_ProxyServerStringArray[i2].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ie_ProxyEnable = 0;
                        ie_ProxyServerString = "";
                    }

                    if (ie_ProxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxyObject = new System.Net.WebProxy(ie_ProxyServerString);
                        // Authenticates to the system proxy with the logged-on user's default
                        // credentials.
                        proxyObject.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        webRequest.Proxy = proxyObject;
                    }
                    else
                    {
                        webRequest.Proxy = null;
                    }
                }


                else
                {
                    webRequest.Proxy = null;
                }
                webRequest.UserAgent = "Mozilla 5.0";


                // t1 marks the start of the request, so lastActionDelta measures the whole
                // transfer including the wait for the response.
                t1 = System.DateTime.Now;

                if (webRequest != null)
                {

                    response = webRequest.GetResponse();
                    // ContentLength is -1 when the server sends no length. The fileSize > 0 guard
                    // below then keeps the tooltip at 0%.
                    Int64 fileSize = response.ContentLength;

                    if (response != null)
                    {
                        stream = response.GetResponseStream();

                        // An offset of 0 means a fresh transfer, so File.Create discards any
                        // partial data. Any other offset appends new bytes to what is already on
                        // disk.
                        if (offset == 0)
                        {
                            outStream = System.IO.File.Create(localFilename);
                        }
                        else
                        {
                            outStream = new System.IO.FileStream(localFilename, FileMode.Append);  
                        }
                        byte[] buf = new byte[1024];

                        do
                        {
                            // Checked before every chunk, so turning backup off or disabling sync
                            // stops the transfer within one 1 KB read. The response and streams
                            // are closed here because the early return skips the closing code
                            // below. The partial file stays on disk for a later resume.
                            if (this.getBackupEnable() == "0" || this.getDisableSync() == "1")
                            {
                                if (response != null)
                                 {
                                    response.Close();
                                 }          
                                 if (stream != null)
                                 {
                                     stream.Close();
                                 }
                                 if (outStream != null)
                                 {
                                      outStream.Close();
                                 }

                                return -999;                                
                            }


                            // Read returns 0 at end of stream. The chunk is written before the
                            // loop condition is tested, so the last pass writes zero bytes and
                            // then ends the do-while.
                            int byteSize = stream.Read(buf, 0, buf.Length);
                            outStream.Write(buf, 0, byteSize);
                            currentFileLength = currentFileLength + byteSize;

                            // Written after each chunk, so the registry value holds the local time
                            // at which data was last received.
                            r.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);


                            int percentage = 0;
                            if (fileSize > 0)
                            {
                                // Multiplying before dividing keeps integer precision, e.g. 512 of
                                // 2048 bytes gives 51200 / 2048 = 25.
                                percentage = Convert.ToInt32((currentFileLength * 100) / fileSize);
                            }

                            string prepareTooltipText;
                            prepareTooltipText = System.IO.Path.GetFileName(originalFilename);
                            // Names longer than 30 characters are cut to 30 plus "...", so the
                            // tooltip reads like "first-thirty-chars... 42%".
                            if (prepareTooltipText.Length > 30)
                            {
                                prepareTooltipText = prepareTooltipText.Substring(0,30) + "...";
                            }
                            setToolTip(prepareTooltipText + " " + Convert.ToString(percentage) + "%");


                            //if downloaded file is in mainSyncFolder .. update the progress bar
                            if (originalFilename.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                            {
                                updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", currentFileLength.ToString());
                            }





                        } while (byteSize > 0);
                    }
                    // Clears the tooltip once the stream ends.
                    setToolTip("");

                   
                    t2 = System.DateTime.Now;
                    
                    // These four fields feed the cookie of the next direct download request.
                    // lastActionTime is in whole seconds since unix_start_time, and
                    // lastActionDelta is in milliseconds.
                    lastActionTime = Convert.ToInt64((t2 - unix_start_time).TotalSeconds);
                    lastActionDelta = (Int64)((t2 - t1).TotalMilliseconds);
                    lastActionCommand = remoteFilename;
                    lastActionLength = currentFileLength;                    
                }


                // Normal-path cleanup of the response, both streams and the registry key.
                if (response != null)
                {
                    response.Close();
                }
                if (stream != null)
                {
                    stream.Close();
                }
                if (outStream != null)
                {
                    outStream.Close();
                }
                r.Close();
                r = null;
                return currentFileLength;

            }
            catch (System.Net.WebException e)
            {
                // A web error is reported as -888, which downloadFile treats as a failure that is
                // not retried.
                debugLog("ERROR", "downloadFileFromWeb web error, message = "+ e.Message + ", stack trace = " + e.StackTrace);

                if (response != null)
                {
                    response.Close();
                }
                if (stream != null)
                {
                    stream.Close();
                }
                if (outStream != null)
                {
                    outStream.Close();
                }
                return -888;
            }
            catch (System.Exception e)
	        {
                // Any other error returns -999, the same code as a cancel, so downloadFile retries
                // it.
                debugLog("ERROR", "downloadFileFromWeb error, message = " + e.Message + ", stack trace = " + e.StackTrace);

                
                if (response != null)
                {
                    response.Close();
                }
                if (stream != null)
                {
                    stream.Close();
                }
                if (outStream != null)
                {
                    outStream.Close();
                }
                return -999;
	        }

        }

        /// <summary>
        /// Returns the transaction ID saved for a path and content key. It returns "" when the key
        /// is missing, the TransID value is missing or any error occurs. The subkey name is the
        /// path with backslashes turned into underscores, cut to 200 characters, with hashValue
        /// appended; e.g. "C:\Sync\a.txt" with "X2048" gives "C:_Sync_a.txtX2048".
        /// setDownloadTransID builds the same name, so the two must stay in step.
        /// </summary>
        private string getDownloadTransID(string filePath, string hashValue)
        {
            string tid = "";

            try
            {
                filePath = filePath.Replace("\\", "_");
                if (filePath.Length > 200)
                {
                    filePath = filePath.Substring(0, 200);
                }


                RegistryKey r = Registry.CurrentUser.OpenSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\DownloadTransaction\\" + filePath + hashValue);
                if (r == null)
                {
                    return "";
                }

                tid = (string)r.GetValue("TransID");
                if (tid == null)
                {
                    return "";
                }

                r.Close();
                r = null;

                return tid;
            }
            catch
            {
                return "";
            }


        }

        /// <summary>
        /// Stores the given value as LastDownloadFile under the user's BackupSetting key, and
        /// ignores any registry failure.
        /// </summary>
        private void setLastDownloadFile(string value)
        {
            try
            {
                RegistryKey k = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\");
                k.SetValue("LastDownloadFile", value);
                k.Close();
                k = null;
            }
            catch { }
        }

        /// <summary>
        /// Saves a transaction ID under the same subkey name getDownloadTransID reads, or deletes
        /// that subkey when transactionID is "". Time is written only when absent, so it keeps the
        /// moment the transaction was first saved even if the ID is later overwritten. All errors
        /// are swallowed, including deleting a subkey that does not exist.
        /// </summary>
        private void setDownloadTransID(string filePath, string hashValue, string transactionID)
        {
            try
            {
                filePath = filePath.Replace("\\", "_");
                if (filePath.Length > 200)
                {
                    filePath = filePath.Substring(0, 200);
                }

                if (transactionID == "")
                {
                    RegistryKey r = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\DownloadTransaction");
                    // DeleteSubKeyTree removes the subkey and everything under it, clearing both
                    // TransID and Time.
                    r.DeleteSubKeyTree(filePath + hashValue);

                    return;
                }

                RegistryKey k = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\DownloadTransaction\\" + filePath + hashValue);
                k.SetValue("TransID", transactionID);
                if ((string)k.GetValue("Time") == null)
                {
                    k.SetValue("Time", DateTime.Now);
                }
                k.Close();
                k = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Downloads one file to downloadPath, resuming a partial download when possible, and
        /// returns "" on every path. The transaction key combines the path with server_created_time
        /// and fileSize, so a file that changed on the server gets a fresh transaction instead of
        /// resuming old bytes. Data goes to downloadTempPath\&lt;transactionID&gt; and is copied
        /// over downloadPath only after a complete transfer.
        /// </summary>
        public string downloadFile(string downloadPath, string stringID, UInt32 modified_time, bool do_not_sync, string parentID, string machineName, Int64 fileSize, string strAttr, string server_created_time)
        {

            // No request can be built without a token, so nothing is done.
            if (this.tokenString == "")
            {
                return "";
            }

            if (this.etagString == "")
            {
                this.etagString = "system.new";
            }

            // This is plain string concatenation; e.g. server_created_time "X" and fileSize 2048
            // give "X2048".
            string fileHashValue = server_created_time + Convert.ToString(fileSize);


            string transactionID = this.getDownloadTransID(downloadPath, fileHashValue);

            string offset="";
            Int64 current_file_offset = 0;

            this.changePresentation(downloadPath, "0", false);

            // There are three cases. No saved ID starts a new GUID. A saved ID whose temp file is
            // gone is replaced by a new GUID. A saved ID with its temp file present resumes from
            // the file's length, e.g. 5000 bytes gives "&of=5000" and an offset of 5000.
            if (transactionID == "")
            {
                Guid g = System.Guid.NewGuid();
                transactionID = g.ToString();
                this.setDownloadTransID(downloadPath, fileHashValue, transactionID);
            }
            else if (!System.IO.File.Exists(downloadTempPath + "\\" + transactionID))
            {
                // Deleting first also removes the old Time value, so the new transaction records
                // its own Time.
                this.setDownloadTransID(downloadPath, fileHashValue, "");
                transactionID = System.Guid.NewGuid().ToString();
                this.setDownloadTransID(downloadPath, fileHashValue, transactionID);
            }
            else
            {

                FileInfo fi = new FileInfo(downloadTempPath + "\\" + transactionID);
                current_file_offset = fi.Length;                
                offset = "&of=" + Convert.ToString(fi.Length);
                fi = null;
            }



            if (do_not_sync)
            {
                this.setMirrorValue("FILE_NOTSYNC", downloadPath, "DO_NOT_SYNC_THIS_FILE");
            }

            XmlDocument downloadDoc = new System.Xml.XmlDocument();


            // Progress values are set before the transfer and cleared after the retry loop,
            // whether the transfer succeeded or failed with -888.
            this.updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", downloadPath);
            if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
            {
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "DOWNLOAD");
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", downloadPath);
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", Convert.ToString(fileSize));
            }

         
            try
            {
                bool bContinue = false;
                int retry_count=0;
                while (!bContinue)
                {
                    Int64 retVal2 = 0;

                    // The URL carries the token, the file ID and, when resuming, the of= offset.
                    // The local offset passed alongside must match it so the temp file is appended
                    // to rather than recreated.
                    retVal2 = this.downloadFileFromWeb(this.webRelayURL + "/webrelay/directdownload/" + this.tokenString + "/" + "?fi=" + stringID + offset, downloadTempPath + "\\" + transactionID, downloadPath, current_file_offset);

                    // A web error leaves the loop with bContinue false, so no retry is made.
                    if (retVal2 == -888)
                        break;

                    // Any value other than -888 and -999 is a byte count, and it ends the loop as
                    // a success.
                    if (retVal2 != -999)
                    {
                        bContinue = true;
                    }
                    else
                    {
                        retry_count++;
                        // Only a resumed transfer refreshes its offset from the temp file's
                        // current length. A transfer that started at 0 keeps offset 0, so the
                        // retry recreates the temp file from the start.
                        if (current_file_offset > 0)
                        {
                            current_file_offset = new FileInfo(downloadTempPath + "\\" + transactionID).Length;
                            offset = "&of=" + Convert.ToString(current_file_offset);
                        }
                        // This is the cancel check. Disabling backup or sync returns without
                        // clearing the progress values or the transaction, so the partial file can
                        // be resumed later.
                        if (this.getBackupEnable() == "0" || this.getDisableSync() == "1")
                        {
                            return "";
                        }
                        // The first 20 failures wait 3 seconds each. After that, every failure
                        // waits up to 100 × 3 seconds, checking for cancel each time, before the
                        // next attempt. A cancel only breaks the wait; the next attempt then
                        // returns -999 at once, and the check above returns.
                        if (retry_count <= 20)
                        {
                            System.Threading.Thread.Sleep(3 * 1000);
                        }
                        else
                        {
                            for (int retry = 0; retry < 100; retry++)
                            {

                                debugLog("Error", "downloading error, retry:" + retry.ToString());
                                if (this.getBackupEnable() == "0" || this.getDisableSync() == "1")
                                {
                                    break;
                                }
                                System.Threading.Thread.Sleep(3 * 1000);
                            }
                        }
                    }
                }

               



                retry_count = 0;

                this.updateOnProcessingFileValue("OnProcessingDownloadFile", "FilePath", "");
                if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                    this.updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", "");
                }


                // This is reached only after -888. resetMySyncFolderChangeSeq is called, and the
                // temp file and transaction ID are left in place.
                if (!bContinue)
                {
                    resetMySyncFolderChangeSeq();
                    return "";

                }

                
                System.IO.FileInfo fi = new System.IO.FileInfo(downloadTempPath + "\\" + transactionID);
                
                Int64 new_modified_time;
                Int64 new_created_time;
                new_modified_time = 0;
                new_created_time = 0;

                TimeSpan ts = DateTime.Now - System.DateTime.Now;
                int shift_sec = (int)ts.TotalSeconds;
                // modified_time counts seconds from unix_start_time, and multiplying by 10,000,000
                // converts it to ticks. Example: modified_time 60 adds 600,000,000 ticks, one
                // minute after unix_start_time.
                new_modified_time = (modified_time * 10000000) + unix_start_time.Ticks;


                // b uses the same conversion after first subtracting shift_sec seconds from
                // modified_time.
                new_created_time = ((modified_time - shift_sec) * 10000000) + unix_start_time.Ticks;

                DateTime a = new DateTime(new_modified_time);
                DateTime b = new DateTime(new_created_time);

                // With modified_time 0 the temp file keeps its own times. Otherwise its creation,
                // access and write times are all set to b in UTC before the copy.
                if (modified_time != 0)
                {
                    fi.CreationTimeUtc = b;
                    fi.LastAccessTimeUtc = b; 
                    fi.LastWriteTimeUtc = b;
                }

                fi = null;


                this.debugLog("INFO", "download file ok!:" + downloadPath);
                // The transaction is cleared once the data is complete and before the copy, so a
                // later call for the same path and content starts a new GUID.
                this.setDownloadTransID(downloadPath, fileHashValue, "");

                // Files under the main sync folder go to the recent-files list and increment
                // scanMainSyncDownloadFileCount. Other files are checked against the special
                // folder list, and only the first matching bookmark-type folder is added to the
                // recent bookmark list.
                if (downloadPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    // The entry has the form name|time|device|Base64 path, with "|" as the
                    // separator.
                    updateRecentSyncFileList(System.IO.Path.GetFileName(downloadPath) + "|" + DateTime.Now + "|" + machineName + "|" + SimpleBase64.Encode(downloadPath));
                    this.scanMainSyncDownloadFileCount++;
                }
                else
                {


                    for (int i = 0; i < this.specialFolderListCount; i++)
                    {
                        if (downloadPath.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower()))
                        {
                            if (this.specialFolderDisplayList[i] == "CHROME_BOOKMARK" || this.specialFolderDisplayList[i] == "FF3_BOOKMARK" || this.specialFolderDisplayList[i] == "IE_FAVORITES")
                            {
                                updateRecentSyncBookmarkList(this.specialFolderDisplayList[i] + "|" + DateTime.Now + "|" + machineName);
                                break;
                            }
                        }
                    }

                }

                
                // The value is the path with modified_time appended directly, e.g. "C:\Sync\a.txt"
                // and 60 give "C:\Sync\a.txt60".
                setLastDownloadFile(downloadPath + Convert.ToString(modified_time));

                // Passing true replaces any existing file at downloadPath. The temp file is
                // deleted only after the copy succeeds, because a failed copy throws first.
                System.IO.File.Copy(downloadTempPath + "\\" + transactionID, downloadPath,true);
                System.IO.File.Delete(downloadTempPath + "\\" + transactionID);
              
                
                // These are substring tests, so strAttr may list several words. Each matching word
                // applies its attribute through SetAttributes.
                if (strAttr.IndexOf("hidden") != -1)
                {
                    System.IO.File.SetAttributes(downloadPath, FileAttributes.Hidden);
                }
                if (strAttr.IndexOf("readonly") != -1)
                {
                    System.IO.File.SetAttributes(downloadPath, FileAttributes.ReadOnly);
                }


                // A strAttr of "NETWORK_ERROR" is only logged, and the download still completes.
                if (strAttr == "NETWORK_ERROR")
                {
                    this.debugLog("Error", "getFileAttr() in downloadFile(): Network Error.");
                }

                // These mirror values record the server file ID, the source device and the
                // processing time for the downloaded path.
                this.setMirrorValue("FILE_ID", downloadPath, stringID);
                this.setMirrorValue("FILE_DEVICE", downloadPath, machineName);
                this.setMirrorValue("FILE_LASTPROCESSINGTIME", downloadPath, Convert.ToString(DateTime.Now));



                this.debugLog("INFO", "prepare to change presentation");
                this.changePresentation(downloadPath, "1", false);



                // With modified_time 0, the stored modified time is the copied file's UTC last
                // write time in whole seconds since unix_start_time.
                if (modified_time != 0)
                {
                    this.setMirrorValue("FILE_MODIFIEDTIME", downloadPath, Convert.ToString(modified_time));
                }
                else
                {
                    FileInfo newfi = new FileInfo(downloadPath);
                    this.setMirrorValue("FILE_MODIFIEDTIME", downloadPath, Convert.ToString(Convert.ToUInt64((newfi.LastWriteTimeUtc - this.unix_start_time).TotalSeconds)));
                    newfi = null;
                }

                this.debugLog("INFO", "change local mirror info ok!");
                this.addHistory("download:" + downloadPath, "OK", false);

                return "";


            }
            catch (System.Exception e)
            {
                // Any exception after the progress values are set lands here. It is logged,
                // dropTriggerProcess is reset to false and "" is returned, leaving the temp file
                // and transaction as they were.
                this.debugLog("ERROR", "downloadFile: Unexpected Error.");
                this.dropTriggerProcess = false;

                return "";
            }
        }


        /// <summary>
        /// Looks up BackupFolderName as a system.folder under parent -3 with a propfind request,
        /// and stores the found ID in PCFolderID. It returns false only when a status 0 reply
        /// parses and its type is not system.folder. Invalid credentials, status 999, any other
        /// status and unparsable XML all return true. It also refreshes etagString from the reply's
        /// scrip element.
        /// </summary>
        private bool CheckPCFolder()
        {
            debugLog("INFO", "CheckPCFolder(). PCFolderID = " + this.PCFolderID + " BackupFolderName = " + this.BackupFolderName);


            string postString, retVal;
            XmlDocument xmlDoc = new System.Xml.XmlDocument();
            XmlNodeList propfindList;
            string fileAttr;

            // The folder name is sent Base64-encoded, and the token and current etagString
            // identify the session.
            postString = "" +
                "<propfind>" +
                "<token>" + this.tokenString + "</token>" +
                "<scrip>" + this.etagString + "</scrip>" +
                "<userid>" + userID + "</userid>" +
                "<parent>-3</parent>" +
                "<find>" + Obsaza.Utility.SimpleBase64.Encode(BackupFolderName) + "</find>" +
                "<type>system.folder</type>" +
                "</propfind>";

            retVal = this.postData(this.infoRelayURL + "/find/propfind/", postString, true);

            // Status 2 means invalid credentials, so the token is cleared through setToken("").
            if (retVal.IndexOf("<status>2</status>") != -1)
            {

                this.debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                this.setToken("");
                xmlDoc = null;
                return true;
            }

            // Unkonw Error..Retry..
            if (retVal.IndexOf("<status>999</status>") != -1)
            {
                this.debugLog("Error", "Unknow status on network. Will be handled again in next loop.");
                xmlDoc = null;
                return true;
            }

            if (retVal.IndexOf("<status>0</status>") == -1)
            {
                this.debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                xmlDoc = null;
                return true;
            }

            try
            {
                // Only the first propfind element is read. A reply without scrip or type throws
                // here and is handled as invalid XML.
                xmlDoc.LoadXml(retVal);
                propfindList = xmlDoc.SelectNodes("propfind");

                etagString = propfindList.Item(0).SelectNodes("scrip").Item(0).InnerText;

                fileAttr = propfindList.Item(0).SelectNodes("type").Item(0).InnerText;

                Convert.ToString(Convert.ToUInt64((DateTime.UtcNow - unix_start_time).TotalSeconds));

            }
            catch
            {
                debugLog("Error", "getCurrentFolderID: Invalid XML.");
                xmlDoc = null;
                return true;

            }
            if (fileAttr == "system.folder")
            {                 
                this.PCFolderID = propfindList.Item(0).SelectNodes("id").Item(0).InnerText;                 


                return true;


            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Resets local state after the server reports the backup folder gone. A PCFolderID of
        /// "-10000" marks the reset as done, so the method returns early until PCFolderID holds
        /// another value. The shared key gets PC218 = "1" and loses its sync and Stat subkeys. The
        /// user's BackupSetting gets PCFolderID "NOT_EXIST" and DBNeedReload "1", and then the
        /// files directly in trunkFolderPath are deleted.
        /// </summary>
        private void PCFolderNotExist()
        {
            if (this.PCFolderID == "-10000")
            {
                debugLog("INFO", "PCFolder not initialized.");
                return;
            }

            // something wrong in registry... pls create registry entry only....
            try
            {
                RegistryKey r2 = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\", RegistryKeyPermissionCheck.ReadWriteSubTree);

                r2.SetValue("PC218", "1");


                // Each deletion has its own try, so a failure on sync does not stop removal of
                // Stat. DeleteSubKey also fails when sync has subkeys, unlike DeleteSubKeyTree.
                try
                {
                    r2.DeleteSubKey("sync");
                }
                catch
                {
                    this.debugLog("ERROR", "Delete Subkey Failed.");
                }
                try
                {
                    r2.DeleteSubKeyTree("Stat");
                }
                catch
                {
                    this.debugLog("ERROR", "Delete SubKeyTree Failed.");
                }

                r2.Close();
                r2 = null;

                r2 = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\BackupSetting");
                
                r2.SetValue("PCFolderID", "NOT_EXIST");
                r2.SetValue("DBNeedReload", "1");

                // These fields are set only after the registry writes succeed, so a registry
                // failure lets the next call attempt the reset again.
                this.PCFolderID = "-10000";
                this.lasterror = "NOT_EXIST";                
                r2.Close();
                r2 = null;
            }
            catch
            {
                this.debugLog("ERROR", "Unexpetced registry error. 218 returned from server.");
            }

            try
            {
                // Only top-level files are removed, and subfolders stay. The first failed delete
                // stops the loop and leaves the remaining files.
                string[] fileEntries = Directory.GetFiles(trunkFolderPath, "*.*");
                foreach (string f in fileEntries)
                {
                    System.IO.File.Delete(f);
                }
            }
            catch
            {
                this.debugLog("ERROR", "Fail to remove UNIQUE files. 218 returned from server.");
            }
        }
    }

}
