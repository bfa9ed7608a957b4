/*
 * Uploads a local file to a web storage service in three HTTP steps: an init call that returns a
 * transaction ID and a resume offset, a streamed binary post from that offset, and a finish call.
 * uploadAFile drives the sequence. It hashes the file with SHA-512 and keeps the server's
 * transaction ID in the per-user registry under a key built from path and hash, so an interrupted
 * upload can resume on a later call. When init reports an existing file, it first looks the file's
 * ID up with getCurrentFileID through postData. Proxy and throttle settings are read from the
 * registry on each request, and the requests of uploadAFile, postData and UploadBinaryFile send a
 * cookie built from the lastAction fields, which postData and UploadBinaryFile refresh after each
 * completed response. During the byte loop, progress, tooltip and bandwidth values go to registry
 * keys, and backup, sync and schedule settings can stop the upload early.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using Microsoft.Win32;
using System.Text;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Xml;
using System.Threading;
using System.Web;
using log4net;

namespace Obsaza.Utility {
    /// <summary>
    /// Each instance carries the state of one upload in public fields that the caller fills in
    /// before calling uploadAFile: token, relay URLs, user ID, paths, IDs and flags. The methods
    /// read and rewrite those fields as they go, so one instance should not run two uploads at
    /// once.
    /// </summary>
    class webUpload {
        /// <summary>
        /// log file default path
        /// </summary>
        private static string logpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + "BRIVERIA WebStorage" + Path.DirectorySeparatorChar;
        /// <summary>
        /// Used as the file name in the existing-file lookup, as the shortened name in the progress
        /// tooltip, and as the filename of the multipart part in UploadFileEx.
        /// </summary>
        public string fileName = "";
        public string parentFolderID = "";
        public string attributeString = "";
        /// <summary>
        /// "" and "system.new" are both treated as no existing file: no fi parameter, no latest
        /// checksum and no lsg. uploadAFile overwrites this field with the result of
        /// getCurrentFileID when init reports an existing file.
        /// </summary>
        public string fileID = "";
        /// <summary>
        /// The file that is hashed, sized and streamed. originalFilePath below is the one used for
        /// the registry transaction key, for the deleted-source checks during the upload and for
        /// the progress entries, so the two may name different files.
        /// </summary>
        public string filePath = "";
        public string originalFilePath = "";
        public string userID = "";
        /// <summary>
        /// getCurrentFileID returns "" without any request while this is empty, and it empties this
        /// field itself when the propfind response carries status 2, so later lookups stop until a
        /// caller sets a new token.
        /// </summary>
        public string tokenString = "";
        /// <summary>
        /// Set to 100 only by the non-web exception handlers of UploadBinaryFile and UploadFileEx.
        /// </summary>
        public int progressValue;
        /// <summary>
        /// Sent URL-encoded as the na parameter of the init request.
        /// </summary>
        public string base64FileName = "";
        public string sid = "";
        public string versionString = "";
        public string stringManufacturer = "";
        public string stringProductName = "";
        /// <summary>
        /// Base URL for the initbinaryupload, resumebinaryupload and finishbinaryupload calls;
        /// infoRelayURL below is the base for the propfind lookup.
        /// </summary>
        public string webRelayURL;
        public string infoRelayURL;
        /// <summary>
        /// lastActionCommand, lastActionTime, lastActionDelta and lastActionLength describe the
        /// previous completed request and go out in the cookie of the next one. postData and
        /// UploadBinaryFile set them only after a response arrives. For example, a postData call
        /// whose send-and-receive took 250 ms with a 40-character body leaves d=250 and l=40 for
        /// the next cookie.
        /// </summary>
        public string lastActionCommand = "";
        /// <summary>
        /// Adds bk=1 to the init request, routes progress to the backup registry keys, and turns on
        /// the backup enable and schedule checks that can stop UploadBinaryFile.
        /// </summary>
        public bool isBackup;
        /// <summary>
        /// Compared as a case-insensitive prefix of originalFilePath to decide whether progress
        /// goes to the sync folder key. An empty value is a prefix of every path, so it matches
        /// every file.
        /// </summary>
        public string mainSyncFolderPath = "";
        /// <summary>
        /// The four special-folder arrays are parallel, 100 slots each, with the first
        /// specialFolderListCount entries valid. Only the display and local path lists are read
        /// here, to find the first folder shown as BIGPACKER.
        /// </summary>
        public string[] specialFolderLastChangeSeq = new string[100];
        public string[] specialFolderIDList = new string[100];
        public string[] specialFolderDisplayList = new string[100];
        public string[] specialFolderLocalPathList = new string[100];
        /// <summary>
        /// Subtracted from DateTime.Now to get lastActionTime as whole seconds since the start of
        /// 1970.
        /// </summary>
        DateTime unix_start_time = new DateTime(1970, 1, 1);
        public long lastActionTime;
        public long lastActionDelta;
        public long lastActionLength;
        public bool isFileDedup;
        public int specialFolderListCount;
        /// <summary>
        /// Adds ir=1 to the init request and logs the file ID.
        /// </summary>
        public bool isLostFile;

        /// <summary>
        /// log4Net config enum
        /// </summary>
        private enum LOGCONFIG { normal = 0, backup = 1, sync = 2 }

        /// <summary>
        /// Static, so the logger is shared by all instances. uploadAFile configures it, and
        /// debugLog reconfigures from fnormal if it is still null.
        /// </summary>
        private static ILog log_net;
        /// <summary>
        /// Only ever set to normal in the shown code; debugLog reconfigures log4net whenever this
        /// differs from normal.
        /// </summary>
        private LOGCONFIG config;

        /// <summary>
        /// Set only in uploadAFile. debugLog passes fnormal to the configurator when log_net is
        /// null, so a method that logs before uploadAFile has run gets that call with fnormal
        /// unset, and any failure is swallowed by debugLog.
        /// </summary>
        private FileInfo fnormal;
        private FileInfo backup;
        private FileInfo sync;
        /// <summary>
        /// upload date by webstorage api
        /// </summary>
        public string uploadAFile() {
            // Return contract: the finish response XML on success, a built finishbinaryupload XML
            // holding the file ID on dedup, "<status>999</status>" when the binary post fails, the
            // raw init response when init does not return status 0, and "" on any exception.
            string status = "";
            string transactionID = "";
            long startOffset = 0;
            System.Net.WebClient c = null;
            XmlDocument xmlDoc = new XmlDocument();
            string hashValue = "";
            string latestChecksum = "";
            string dedupFileID = "";
            try {
                //configure log4net & Load log file setting
                log4net.GlobalContext.Properties["LogPath"] = logpath + "Logs";
                // The logging config files live in the same application-data folder as the log
                // directory.
                fnormal = new FileInfo(logpath + "awsservice.config");
                backup = new FileInfo(logpath + "backuplog.config");
                sync = new FileInfo(logpath + "synclog.config");
                // LogPath is set as a global property before Configure so it is in place when the
                // configuration is read. This runs on every call and resets log4net from the file
                // each time.
                log4net.Config.XmlConfigurator.Configure(fnormal);
                log_net = LogManager.GetLogger("WebUpload");
                config = LOGCONFIG.normal;
                debugLog("INFO", "upload a file start:" + originalFilePath);

                // The Indexing flag is "1" in the registry while the file is hashed and "0"
                // afterwards. If hashing throws, the flag stays "1" and the outer catch returns
                // "".
                updateIndexingStatus("1");
                SHA512 sha = new SHA512Managed();
                FileStream hashStream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
                byte[] hashBytes = sha.ComputeHash(hashStream);
                updateIndexingStatus("0");
                // Turns the 64-byte digest into 128 lowercase hex characters. For example, bytes
                // AB 01 become "AB-01" from BitConverter, then "ab01".
                hashValue = BitConverter.ToString(hashBytes).Replace("-", "").ToLower();
                hashStream.Close();
                // A transaction ID left in the registry by an earlier, unfinished attempt on the
                // same path and content is sent as tx so the server can resume it; "" when there
                // is none.
                transactionID = getTransID(originalFilePath, hashValue);
                debugLog("INFO", "got transaction ID:" + transactionID);

                c = new System.Net.WebClient();

                //Set proxy info
                String useProxy = "";
                String proxyUID = "";
                String proxyPWD = "";
                String proxyURL = "";
                String proxyPort = "";
                string proxyDomain = "";
                int proxyMode = 0;
                string proxyString = "";

                // CreateSubKey creates the key if it is missing, so absent values read as null
                // rather than failing. A null cast to string stays null, and Convert.ToInt32(null)
                // is 0.
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                try {
                    // The result is discarded. The call matters only because a non-numeric stored
                    // speed throws, which skips the remaining reads and falls back to no proxy. A
                    // stored value that is not a string throws on the cast in the same way.
                    Convert.ToInt32((string)storeKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)storeKey.GetValue("UseProxy");
                    proxyUID = (string)storeKey.GetValue("ProxyUID");
                    proxyPWD = (string)storeKey.GetValue("ProxyPassword");
                    proxyURL = (string)storeKey.GetValue("ProxyUrl");
                    proxyPort = (string)storeKey.GetValue("ProxyPort");
                } catch (System.Exception) {
                    useProxy = "N";
                    proxyUID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                }

                // "Y" uses a manual proxy built from ProxyUrl and ProxyPort, with optional user
                // credentials. "A" follows the Windows Internet Settings. Any other value,
                // including null, means no proxy. Expect100Continue is switched off process-wide
                // whenever a proxy is used.
                if (useProxy == "Y") {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    String proxyAddress = "http://" + proxyURL + ":" + proxyPort + "/";
                    System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyAddress);
                    if (proxyUID.Length > 0) {
                        System.Net.NetworkCredential nc = new System.Net.NetworkCredential(proxyUID, proxyPWD);

                        // proxyDomain stays empty in this method, so the credential is built
                        // without a domain.
                        if (proxyDomain.Length > 0) {
                            nc.Domain = proxyDomain;
                        }
                        proxyObject.Credentials = nc;
                    }
                    c.Proxy = proxyObject;
                } else if (useProxy == "A") {
                    RegistryKey ps = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try {
                        proxyMode = (int)ps.GetValue("ProxyEnable");
                        proxyString = (string)ps.GetValue("ProxyServer");
                        string[] proxyIPPort = proxyString.Split(';');
                        for (int counter = 0; counter < proxyIPPort.Length; counter++) {
                            if (proxyIPPort[counter].IndexOf("http=") >= 0) {
                                proxyString = proxyIPPort[counter].Substring((proxyIPPort[counter].IndexOf("http=") + 5));
                            }
                        }
                    } catch (System.Exception) {
                        proxyMode = 0;
                        proxyString = "";
                    }
                    if (proxyMode == 1) {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyString);
                        proxyObject.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        c.Proxy = proxyObject;
                    } else {
                        c.Proxy = null;
                    }
                } else {
                    c.Proxy = null;
                }

                string fidStr = "";
                // Optional query parts are built as "&name=value" strings, or left empty, so they
                // can be appended to the init URL unchanged on both the first call and the retry.
                if (fileID != "" && fileID != "system.new") {
                    fidStr = "&fi=" + fileID;
                }
                string txStr = "";
                if (transactionID != "") {
                    txStr = "&tx=" + transactionID;
                }
                string bkStr = "";
                if (isBackup) {
                    bkStr = "&bk=1";
                }

                string irStr = "";
                if (isLostFile) {
                    debugLog("INFO", "L files:" + fileID);
                    irStr = "&ir=1"; // init restore
                }

                // The cookie reports the previous request's command, time, duration and length,
                // plus version, device strings, OS version as "major minor" (for example "10 0")
                // and the session ID. Headers set on the WebClient apply to every DownloadString
                // call until cleared.
                c.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime.ToString() + ";d=" + lastActionDelta.ToString() + ";l=" + lastActionLength.ToString() + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid);
                // Only the name and attributes are URL-encoded. The token, parent folder ID, hash
                // and optional parts are appended as they are, so they must already be URL-safe.
                // The size is read again from disk here.
                string responseString = c.DownloadString(webRelayURL + "/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + HttpUtility.UrlEncode(base64FileName) + "&at=" + HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID + "&sg=" + hashValue + fidStr + bkStr + txStr + irStr);
                // A response that is not XML throws here and ends in the outer catch, which
                // returns "".
                xmlDoc.LoadXml(responseString);

                // File already exists on the server, get its file ID and init again
                if (responseString.IndexOf("<status>214</status>") != -1) {
                    // There is one retry only. A lookup returning "" or "system.new" leaves fidStr
                    // as it was built before, and the second response goes through the same status
                    // check below.
                    fileID = getCurrentFileID(parentFolderID, fileName);
                    if (fileID != "" && fileID != "system.new") {
                        fidStr = "&fi=" + fileID;
                    }
                    responseString = c.DownloadString(webRelayURL + "/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + HttpUtility.UrlEncode(base64FileName) + "&at=" + HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID + "&sg=" + hashValue + fidStr + bkStr + txStr + irStr);
                    xmlDoc.LoadXml(responseString);
                }

                // Status is tested by substring search on the raw text rather than by reading the
                // parsed element.
                if (responseString.IndexOf("<status>0</status>") != -1) {
                    debugLog("INFO", "init ok");
                    // Selecting from the document node matches only a root element named
                    // initbinaryupload. If the root is different, Item(0) is null: the fileid and
                    // offset reads fall back to their defaults, but the transid read below throws
                    // into the outer catch.
                    XmlNodeList xl = xmlDoc.SelectNodes("initbinaryupload");
                    try {
                        dedupFileID = ((XmlElement)xl.Item(0).SelectNodes("fileid").Item(0)).InnerText;
                    } catch {
                        dedupFileID = "";
                    }
                    // A file ID in the init response means the server needs no bytes. The returned
                    // text is shaped like a finish response so callers handle one form. No
                    // setTransID call happens on this path.
                    if (dedupFileID != "") {
                        debugLog("INFO", "file dedup");
                        status = "<finishbinaryupload><status>0</status><fileid>" + dedupFileID + "</fileid></finishbinaryupload>";
                        c = null;
                        return status;
                    }
                    try {
                        // A missing or non-numeric offset means the upload starts from the first
                        // byte.
                        startOffset = Convert.ToInt64(((XmlElement)xl.Item(0).SelectNodes("offset").Item(0)).InnerText);
                    } catch {
                        startOffset = 0;
                    }
                    transactionID = ((XmlElement)xl.Item(0).SelectNodes("transid").Item(0)).InnerText;
                    // The latest checksum is only read when uploading over an existing file, and
                    // it is sent back as lsg in the finish call.
                    if (fileID != "" && fileID != "system.new") {
                        try {
                            latestChecksum = ((XmlElement)xl.Item(0).SelectNodes("latestchecksum").Item(0)).InnerText;
                        } catch {
                            latestChecksum = "";
                        }
                    }
                    // The transaction is stored before any bytes are sent, so an interrupted
                    // transfer leaves it for getTransID on the next attempt.
                    setTransID(originalFilePath, hashValue, transactionID);
                    debugLog("INFO", "set transaction ok");
                    long fileSize = getFileSize(filePath);
                    // The bytes are sent when the server has nothing yet or some bytes remain.
                    // With a 10,000-byte file, an offset of 4,096 sends 5,904 bytes, while an
                    // offset of 10,000 goes straight to finish. A zero-byte file with offset 0
                    // still takes the post, with an empty body.
                    if (startOffset == 0 || fileSize > startOffset) {
                        string u = webRelayURL + "/webrelay/resumebinaryupload/?tk=" + tokenString + "&tx=" + transactionID;
                        status = UploadBinaryFile(filePath, u, startOffset, fileSize);

                        // null comes from the deleted-source check in UploadBinaryFile, and ""
                        // from its other stops and errors, which also fails the status test below.
                        // Both give 999, and the stored transaction is kept for a resume.
                        if (status == null) {
                            c = null;
                            status = "<status>999</status>";
                            return status;
                        }
                        if (status.IndexOf("<status>0</status>") == -1) {
                            debugLog("ERROR", "resumebinaryupload error:" + status);
                            c = null;
                            status = "<status>999</status>";
                            return status;
                        }
                    }

                    debugLog("INFO", "resume ok");
                    string latestChecksumStr = "";
                    if (fileID != "" && fileID != "system.new") {
                        latestChecksumStr = "&lsg=" + latestChecksum;
                    }
                    // The headers are rebuilt because UploadBinaryFile has refreshed the
                    // lastAction fields, so the finish call reports the binary post's timing.
                    c.Headers.Clear();
                    c.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime.ToString() + ";d=" + lastActionDelta.ToString() + ";l=" + lastActionLength.ToString() + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid);
                    responseString = c.DownloadString(webRelayURL + "/webrelay/finishbinaryupload/?tk=" + tokenString + "&tx=" + transactionID + latestChecksumStr);
                    if (responseString.IndexOf("<status>0</status>") != -1) {
                        debugLog("INFO", "finish ok");
                        // The stored transaction is removed only on a successful finish. After a
                        // failed finish it stays, and the next attempt sends it as tx.
                        setTransID(originalFilePath, hashValue, "");
                    } else {
                        debugLog("ERROR", "finish error:" + responseString);
                    }
                    c = null;
                    status = responseString;
                } else {
                    debugLog("ERROR", "init error:" + responseString);
                    // After a failed init the stored transaction is removed, so the next attempt
                    // starts a new transaction instead of sending the same tx again.
                    setTransID(originalFilePath, hashValue, "");
                    c = null;
                    status = responseString;
                }
            } catch (Exception exc) {
                debugLog("ERROR", "UploadAFile Error!" + exc.Message + "\n" + exc.StackTrace);
                status = "";
                c = null;
            }
            return status;
        }

        /// <summary>
        /// Asks the info relay for the ID of a file by parent folder and name. Returns the ID, ""
        /// when the token is empty, on rejection or on unparsable XML, and "NETWORK_ERROR" when
        /// postData reports a failed request.
        /// </summary>
        public string getCurrentFileID(string currentFolderID, string currentFileName) {
            if (tokenString == "") {
                return "";
            }
            string scrip = "";
            // The request always sends "system.new" as scrip.
            if (scrip == "") scrip = "system.new";
            string retval;
            XmlDocument doc = new XmlDocument();
            // Values are concatenated into the XML without escaping, so the token, user ID and
            // folder ID must not contain XML special characters. Only the name is encoded, with
            // SimpleBase64.Encode.
            string requestXml = "<propfind>" +
                              "<token>" + tokenString + "</token>" +
                              "<scrip>" + scrip + "</scrip>" +
                              "<userid>" + userID + "</userid>" +
                              "<parent>" + currentFolderID + "</parent>" +
                              "<find>" + SimpleBase64.Encode(currentFileName) + "</find>" +
                              "<type>system.file</type>" +
                              "</propfind>";
            // postData answers "<status>999</status>" for any exception, which the checks below
            // map to "NETWORK_ERROR".
            string str = postData(infoRelayURL + "/find/propfind/", requestXml);
            // Status 2 empties tokenString, so every later call returns "" at the top until the
            // caller sets a new token.
            if (str.IndexOf("<status>2</status>") != -1) {
                tokenString = "";
                doc = null;
                return "";
            } else if (str.IndexOf("<status>999</status>") != -1) {
                doc = null;
                return "NETWORK_ERROR";
            } else if (str.IndexOf("<status>0</status>") == -1) {
                doc = null;
                return "";
            }
            try {
                doc.LoadXml(str);
                // scrip and type are read as well, and a missing one throws into the catch, but
                // only id is returned.
                XmlNodeList xl = doc.SelectNodes("propfind");
                scrip = ((XmlElement)xl.Item(0).SelectNodes("scrip").Item(0)).InnerText;
                string status = ((XmlElement)xl.Item(0).SelectNodes("type").Item(0)).InnerText;
                string id = ((XmlElement)xl.Item(0).SelectNodes("id").Item(0)).InnerText;
                retval = id;
            } catch {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                retval = "";
            }
            return retval;
        }

        /// <summary>
        /// Writes the Indexing flag to the general upload key and then to the backup key or, for
        /// files under the main sync folder, to the sync folder key. Other files only get the
        /// general key.
        /// </summary>
        private void updateIndexingStatus(string status) {
            updateOnProcessingFileValue("OnProcessingUploadFile", "Indexing", status);

            string fileNameT = fileName;
            if (fileNameT.Length > 30) {
                fileNameT = fileNameT.Substring(0, 30) + "...";
            }
            if (isBackup) {
                updateOnProcessingFileValue("OnProcessingBackupFile", "Indexing", status);
            } else {
                if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower())) {
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Indexing", status);
                }
            }
        }

        /// <summary>
        /// Sends dataStr as UTF-8 and returns the response text, or
        /// "&lt;status&gt;999&lt;/status&gt;" on any exception. After a response it records the
        /// call in the lastAction fields, which go out in the cookie of the next request.
        /// </summary>
        public string postData(string rUrl, string dataStr) {
            string retVal = "";
            DateTime t1;
            DateTime t2;
            try {
                HttpWebRequest request;

                request = (HttpWebRequest)WebRequest.Create(rUrl);
                // The method follows the body: a non-empty body is posted, an empty one is sent as
                // GET.
                if (dataStr.Length > 0) {
                    request.Method = "POST";
                } else {
                    request.Method = "GET";
                }

                //Set request proxy information.
                int uploadSpeedInKbps = 0;
                String useProxy = "";
                String proxyUID = "";
                String proxyPWD = "";
                String proxyURL = "";
                String proxyPort = "";
                string proxyDomain = "";
                string proxyString;
                int proxyMode;
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                // Lookup calls (browse, getallchangeseq, propfind) do not refresh
                // SystemTrayStatus. Other calls write the current time as year/month/day
                // hour:minute:second without zero padding.
                if (rUrl.IndexOf("/browse") < 0 && rUrl.IndexOf("/getallchangeseq") < 0 && rUrl.IndexOf("/propfind") < 0) {
                    storeKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
                }
                try {
                    // Read from the same key as the proxy settings. A non-numeric value throws,
                    // and the catch turns off both the throttle and the proxy.
                    uploadSpeedInKbps = Convert.ToInt32((string)storeKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)storeKey.GetValue("UseProxy");
                    proxyUID = (string)storeKey.GetValue("ProxyUID");
                    proxyPWD = (string)storeKey.GetValue("ProxyPassword");
                    proxyURL = (string)storeKey.GetValue("ProxyUrl");
                    proxyPort = (string)storeKey.GetValue("ProxyPort");
                } catch (System.Exception) {
                    uploadSpeedInKbps = 0;
                    useProxy = "N";
                    proxyUID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                    debugLog("Error", "postData: Read proxy setting failed.");
                }
                // The store key is closed here, after the settings are read.
                storeKey.Close();
                storeKey = null;

                if (useProxy == "Y") {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    String proxyAddress = "http://" + proxyURL + ":" + proxyPort + "/";
                    System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyAddress);
                    if (proxyUID.Length > 0) {
                        System.Net.NetworkCredential nc = new System.Net.NetworkCredential(proxyUID, proxyPWD);

                        if (proxyDomain.Length > 0) {
                            nc.Domain = proxyDomain;
                        }
                        proxyObject.Credentials = nc;
                    }
                    request.Proxy = proxyObject;
                } else if (useProxy == "A") {
                    RegistryKey ps = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try {
                        proxyMode = (int)ps.GetValue("ProxyEnable");
                        proxyString = (string)ps.GetValue("ProxyServer");
                        string[] proxyIPPort = proxyString.Split(';');
                        for (int counter = 0; counter < proxyIPPort.Length; counter++) {
                            if (proxyIPPort[counter].IndexOf("http=") >= 0) {
                                proxyString = proxyIPPort[counter].Substring((proxyIPPort[counter].IndexOf("http=") + 5));
                            }
                        }

                    } catch (System.Exception) {
                        proxyMode = 0;
                        proxyString = "";
                    }
                    if (proxyMode == 1) {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyString);
                        proxyObject.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        request.Proxy = proxyObject;
                    } else {
                        request.Proxy = null;
                    }
                } else {
                    request.Proxy = null;
                }


                // The cookie is added before sending, so it carries the lastAction values of the
                // previous call.
                request.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime.ToString() + ";d=" + lastActionDelta.ToString() + ";l=" + lastActionLength.ToString() + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid);

                System.Text.UTF8Encoding encoding = new System.Text.UTF8Encoding();
                byte[] postBytesUTF8 = encoding.GetBytes(dataStr);
                // ContentLength is the UTF-8 byte count, which can exceed dataStr.Length when the
                // body has multi-byte characters.
                request.ContentLength = postBytesUTF8.Length;

                t1 = System.DateTime.Now;

                Stream stream = request.GetRequestStream();
                // The throttle writes 1 KB blocks and sleeps 1000 / speed ms after each one. At
                // speed 4 that is 250 ms per 1024 bytes, about 4 KB a second. Any speed above 1000
                // gives 0 ms through integer division.
                if (uploadSpeedInKbps > 0) {
                    int waitTimeMs = uploadSpeedInKbps;
                    for (int i = 0; i < postBytesUTF8.Length; i += 1024) {
                        if (postBytesUTF8.Length - i < 1024) {
                            stream.Write(postBytesUTF8, i, postBytesUTF8.Length - i);
                        } else {
                            stream.Write(postBytesUTF8, i, 1024);
                        }
                        System.Threading.Thread.Sleep(1000 / waitTimeMs);
                    }
                } else {
                    stream.Write(postBytesUTF8, 0, postBytesUTF8.Length);
                }
                stream.Close();

                WebResponse response = request.GetResponse();
                StreamReader stream_response = new StreamReader(response.GetResponseStream(), encoding);

                // The response is read 256 characters at a time and appended to retVal until Read
                // returns 0.
                char[] cbuffer = new char[256 + 1];
                int byte_read = 0;
                byte_read = stream_response.Read(cbuffer, 0, 256);
                while (byte_read > 0) {
                    string tmpstr1 = new String(cbuffer, 0, byte_read);
                    retVal += tmpstr1;

                    byte_read = stream_response.Read(cbuffer, 0, 256);
                    tmpstr1 = null;
                }

                response.Close();
                t2 = System.DateTime.Now;

                // The lastAction fields change only after a full response. A failed call leaves
                // the previous values for the next cookie.
                lastActionTime = Convert.ToInt64(((TimeSpan)(t2 - unix_start_time)).TotalSeconds);
                lastActionDelta = (long)((TimeSpan)(t2 - t1)).TotalMilliseconds;
                lastActionCommand = rUrl;
                // The length recorded is the character count of dataStr, not the number of bytes
                // sent.
                lastActionLength = dataStr.Length;
                encoding = null;
                stream_response.Close();
                stream_response = null;
                cbuffer = null;
            } catch (WebException exc) {
                debugLog("ERROR", "postData WebException error, url = " + rUrl + ", error message = " + exc.Message + ", stack trace = " + exc.StackTrace);
                return "<status>999</status>";
            } catch (Exception exc) {
                debugLog("ERROR", "postData Exception error, url = " + rUrl + ", error message = " + exc.Message + ", stack trace = " + exc.StackTrace);
                return "<status>999</status>";
            }
            return retVal;
        }

        /// <summary>
        /// Get file size
        /// </summary>
        private long getFileSize(string path) {
            // FileInfo.Length throws when the file is missing. Every caller shown here is inside a
            // try.
            long size;
            FileInfo f = new FileInfo(path);
            size = f.Length;
            f = null;
            return size;
        }

        /// <summary>
        /// Update on-processing file values in registry.
        /// </summary>
        /// <param name="key">key in registry.</param>
        /// <param name="name">Value name.</param>
        /// <param name="value">Value to set.</param>
        private void updateOnProcessingFileValue(string key, string name, string value) {
            // Each call opens or creates the per-user File\<key> subkey, writes a single value and
            // closes it again. UploadBinaryFile calls it several times per 4 KB chunk.
            RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\File\" + key);
            if (value == "") {
                storeKey.SetValue(name, "");
            } else {
                storeKey.SetValue(name, value);
            }
            storeKey.Close();
            storeKey = null;
        }

        /// <summary>
        /// Update on-processing big packer values in registry.
        /// </summary>
        /// <param name="key">key in registry.</param>
        /// <param name="name">Value name.</param>
        /// <param name="value">Value to set.</param>
        private void updateOnProcessingBigPackerValue(string key, string name, string value) {
            // Under the Outbox\<message ID> subkey, the value name is the full file path and the
            // value is the number of bytes sent so far.
            RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BigPacker\Outbox\" + key);
            if (value == "") {
                storeKey.SetValue(name, "");
            } else {
                storeKey.SetValue(name, value);
            }
            storeKey.Close();
            storeKey = null;
        }

        /// <summary>
        /// Get transaction ID by file path.
        /// </summary>
        private string getTransID(string filePath, string hashValue) {
            string transID = "";

            // Backslashes (and the slashes of a Unix path) would be read as registry key
            // separators, so they become underscores.
            // The path is cut to 100 characters before the 128-character hash is appended. Two
            // paths that share their first 100 characters and have identical content use the same
            // key.
            filePath = filePath.Replace("\\", "_").Replace("/", "_");
            if (filePath.Length > 100) {
                filePath = filePath.Substring(0, 100);
            }
            RegistryKey transactionKey = null;
            RegistryKey fileKey = null;
            // OpenSubKey returns null for a missing key and creates nothing, so looking up a
            // transaction never writes to the registry.
            transactionKey = Registry.CurrentUser.OpenSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\UploadTransaction\");
            if (transactionKey == null) {
                return "";
            } else {
                fileKey = transactionKey.OpenSubKey(filePath + hashValue);
                if (fileKey == null) {
                    return "";
                } else {
                    // A record without a TransID value is treated as no transaction.
                    transID = (string)fileKey.GetValue("TransID");
                    if (transID == null) {
                        return "";
                    }
                    transactionKey.Close();
                    fileKey.Close();
                    transactionKey = null;
                    fileKey = null;
                    return transID;
                }
            }
        }

        /// <summary>
        /// Set transaction ID by file path.
        /// </summary>
        private void setTransID(string filePath, string hashValue, string transactionID) {
            // The name is normalized exactly as in getTransID, which must stay identical or the
            // stored transactions are never found again.
            try {
                filePath = filePath.Replace("\\", "_").Replace("/", "_");
                if (filePath.Length > 100) {
                    filePath = filePath.Substring(0, 100);
                }
                RegistryKey transactionKey = null;
                RegistryKey fileKey = null;

                // An empty ID deletes the record. If it does not exist, DeleteSubKeyTree throws,
                // and the empty catch swallows it.
                if (transactionID == "") {
                    transactionKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\UploadTransaction");
                    transactionKey.DeleteSubKeyTree(filePath + hashValue);
                    return;
                } else {
                    // The trailing backslash does not change which key is opened; it matches the
                    // key used by getTransID.
                    transactionKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\UploadTransaction\");
                    fileKey = transactionKey.CreateSubKey(filePath + hashValue);
                    fileKey.SetValue("TransID", transactionID);

                    // Time is written only when the record is first created, so it keeps the time
                    // of the first attempt across resumes. A DateTime is stored as its string
                    // form, which is why the string cast reads it back.
                    if ((string)fileKey.GetValue("Time") == null) {
                        fileKey.SetValue("Time", System.DateTime.Now);
                    }
                    fileKey.Close();
                    transactionKey.Close();
                    fileKey = null;
                    transactionKey = null;
                    return;
                }
            } catch { }
        }

        /// <summary>
        /// Record bandwidth in registry.
        /// </summary>
        private void setBandWidth(string key, string value) {
            // Holds the rolling bandwidth estimate written during uploads, as "value|ticks".
            RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\Stat");
            storeKey.SetValue(key, value);
            storeKey.Close();
            storeKey = null;
        }

        /// <summary>
        /// Accepts a certificate only when the reported problem code is 0, so every certificate
        /// with a reported problem is refused.
        /// </summary>
        internal class TrustAllCertificatePolicy : System.Net.ICertificatePolicy {
            public TrustAllCertificatePolicy() {
            }

            public bool CheckValidationResult(ServicePoint sp,
                                              System.Security.Cryptography.X509Certificates.X509Certificate cert,
                                              WebRequest req,
                                              int problem) {
                return problem == 0;
            }
        }

        /// <summary>
        /// Streams the bytes of uploadfile from offset to the end as the raw body of one POST and
        /// returns the response text. Returns null when originalFilePath disappears at a 100 KB
        /// check, and "" on a stop request, a size mismatch or an error. The finally block aborts
        /// any request left without a response.
        /// </summary>
        public string UploadBinaryFile(string uploadfile, string url, long offset, long fileSize) {
            FileStream fs = null;
            HttpWebRequest httpRequest = null;
            DateTime t1;
            DateTime t2;
            try {
                Uri httpUri = new Uri(url);
                httpRequest = (HttpWebRequest)WebRequest.Create(httpUri);
                // The cookie is set before sending, so it reports the previous request, usually
                // the init call.
                httpRequest.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime.ToString() + ";d=" + lastActionDelta.ToString() + ";l=" + lastActionLength.ToString() + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid);

                httpRequest.Method = "POST";
                // -1 means no timeout, so a stalled transfer is not cut off by the request itself.
                httpRequest.Timeout = -1;

                int uploadSpeedInKbps = 0;
                String useProxy = "";
                String proxyUID = "";
                String proxyPWD = "";
                String proxyURL = "";
                String proxyPort = "";
                string proxyDomain = "";


                // The key stays open for the whole loop, to re-read the speed and to address
                // SystemTrayStatus on each chunk. The early returns inside the loop do not close
                // it.
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                try {
                    uploadSpeedInKbps = Convert.ToInt32((string)storeKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)storeKey.GetValue("UseProxy");
                    proxyUID = (string)storeKey.GetValue("ProxyUID");
                    proxyPWD = (string)storeKey.GetValue("ProxyPassword");
                    proxyURL = (string)storeKey.GetValue("ProxyUrl");
                    proxyPort = (string)storeKey.GetValue("ProxyPort");
                } catch (System.Exception) {
                    uploadSpeedInKbps = 0;
                    useProxy = "N";
                    proxyUID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                }

                if (useProxy == "Y") {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    String proxyAddress = "http://" + proxyURL + ":" + proxyPort + "/";
                    System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyAddress);
                    if (proxyUID.Length > 0) {
                        System.Net.NetworkCredential nc = new System.Net.NetworkCredential(proxyUID, proxyPWD);

                        if (proxyDomain.Length > 0) {
                            nc.Domain = proxyDomain;
                        }
                        proxyObject.Credentials = nc;
                    }
                    httpRequest.Proxy = proxyObject;
                } else if (useProxy == "A") {
                    int proxyMode = 0;
                    string proxyString = "";
                    RegistryKey ps = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try {
                        proxyMode = (int)ps.GetValue("ProxyEnable");
                        proxyString = (string)ps.GetValue("ProxyServer");
                        string[] proxyIPPort = proxyString.Split(';');
                        for (int counter = 0; counter < proxyIPPort.Length; counter++) {
                            if (proxyIPPort[counter].IndexOf("http=") >= 0) {
                                proxyString = proxyIPPort[counter].Substring((proxyIPPort[counter].IndexOf("http=") + 5));
                            }
                        }
                    } catch (System.Exception) {
                        proxyMode = 0;
                        proxyString = "";
                    }
                    if (proxyMode == 1) {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyString);
                        proxyObject.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        httpRequest.Proxy = proxyObject;
                    } else {
                        httpRequest.Proxy = null;
                    }
                } else {
                    httpRequest.Proxy = null;
                }

                fs = new FileStream(uploadfile, FileMode.Open, FileAccess.Read);
                var contentLength = fs.Length;

                // ContentLength is only the remaining bytes. With write buffering off, the body
                // streams straight to the connection instead of being held in memory, which
                // requires the length to be set before GetRequestStream.
                httpRequest.ContentLength = contentLength - offset;
                httpRequest.AllowWriteStreamBuffering = false;
                var tr = httpRequest.GetRequestStream();

                // Chunks are at most 4096 bytes; a smaller file gets a buffer of its exact size. A
                // zero-byte file gets an empty buffer, so Read returns 0 and the loop never runs.
                byte[] buffer = new byte[Math.Min(4096, fs.Length)];
                int readCount = 0;
                int percent = 0;
                // The count starts at the offset, so progress and percentage are measured against
                // the whole file, not only the resumed part.
                long uploadSize = offset;
                long progressUploadSize = uploadSize;

                fs.Position = offset;

                int smallProgressSize = 0;
                t1 = System.DateTime.Now;
                DateTime t1Bw = System.DateTime.Now;
                while ((readCount = fs.Read(buffer, 0, buffer.Length)) != 0) {
                    uploadSize += readCount;

                    //Refresh each 100 KB
                    if ((uploadSize - progressUploadSize) > 1024 * 100) {
                        // Besides the deleted-source check, the speed is re-read here, so a
                        // throttle change in the registry takes effect about every 100 KB, for
                        // example after 102,401 bytes.
                        progressUploadSize = uploadSize;
                        //Stop upload, if source file is deleted.
                        if (!System.IO.File.Exists(originalFilePath)) {
                            return null;
                        }
                        try {
                            uploadSpeedInKbps = Convert.ToInt32((string)storeKey.GetValue("UploadSpeedInKbps"));
                        } catch (System.Exception) {
                            uploadSpeedInKbps = 0;
                        }
                    }
                    if (uploadSpeedInKbps > 0) {
                        // 4k per chunk, ms in sec
                        int waitTimeMs = 4096 / uploadSpeedInKbps;
                        System.Threading.Thread.Sleep(waitTimeMs);
                    }
                    try {
                        tr.Write(buffer, 0, readCount);
                        smallProgressSize += readCount;

                        // With full 4096-byte chunks this fires every 20 chunks, or 81,920 bytes.
                        // The threshold uses the current chunk size, so a smaller last chunk can
                        // trigger it early.
                        if (smallProgressSize >= readCount * 20) {
                            var t2_bw = System.DateTime.Now;
                            // 4096 × 20 × 8 / 1024 = 640, in integer arithmetic, divided by the
                            // elapsed seconds. The result is kept only as a bucket: above 1024
                            // gives 1024, below 256 gives 256, anything else 512. For example, 640
                            // over 0.5 s is 1280, stored as 1024, and 640 over 2 s is 320, stored
                            // as 512.
                            float uploadBps = readCount * 20 * 8 / 1024;
                            uploadBps = uploadBps / ((float)(t2_bw - t1Bw).TotalMilliseconds / 1000);
                            if (uploadBps > 1024) {
                                uploadBps = 1024;
                            } else if (uploadBps < 256) {
                                uploadBps = 256;
                            } else {
                                uploadBps = 512;
                            }

                            setBandWidth("UploadBps", Convert.ToString((long)uploadBps) + "|" + System.DateTime.Now.Ticks);
                            t1Bw = System.DateTime.Now;
                            smallProgressSize = 0;

                            // Stops when AWSEnable is "0", when a backup upload runs while
                            // BackupEnable is not "1", when a sync upload runs while DisableSync
                            // is "1", or when a backup upload is outside its scheduled window. A
                            // missing AWSEnable reads as null and does not stop the upload.
                            if ((getBackupEnable() == "0" || (!(getRealBackEnable()) && isBackup) || (getDisableSync() == "1" && !isBackup)) || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup)) {
                                fs.Close();
                                return "";
                            }
                            //Stop upload, if source file is deleted.
                            if (!System.IO.File.Exists(originalFilePath)) {
                                fs.Close();
                                return "";
                            }
                        }
                    } catch {
                        fs.Close();
                        return "";
                    }
                    // Percentage of the whole file including the resumed part: 600,000 of
                    // 1,200,000 bytes gives 50.
                    percent = (int)(uploadSize * 100 / fs.Length);
                    // Registry.SetValue takes the full key name, with the HKEY_CURRENT_USER
                    // prefix, so it writes to the same key storeKey points at.
                    Registry.SetValue(storeKey.Name, "SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);

                    // These values are written on every chunk. FileSize is measured on
                    // originalFilePath, which may differ from the file being streamed.
                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", uploadSize.ToString());
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", originalFilePath);
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(originalFilePath).ToString());
                    string fileNameT = fileName;
                    if (fileNameT.Length > 30) {
                        fileNameT = fileNameT.Substring(0, 30) + "...";
                    }
                    // The tooltip shows the name cut to 30 characters plus "..." and the
                    // percentage, for example "report.docx 42%".
                    setToolTip(fileNameT + " " + Convert.ToString(percent) + "%");

                    if (isBackup) {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", uploadSize.ToString());
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", originalFilePath);
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(originalFilePath).ToString());
                    } else {
                        if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower())) {
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", uploadSize.ToString());
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", originalFilePath);
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(originalFilePath).ToString());
                        } else {
                            // Non-backup files outside the main sync folder report progress only
                            // for the first folder shown as BIGPACKER. The file must lie under
                            // that folder's local path and its path must contain "BigPackerData".
                            for (int i = 0; i < specialFolderListCount; i++) {
                                if (specialFolderDisplayList[i] == "BIGPACKER") {
                                    if (originalFilePath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()) && originalFilePath.Contains("BigPackerData")) {
                                        string messageID = findBigPackerMessageIDFromPath(originalFilePath, specialFolderLocalPathList[i]);
                                        updateOnProcessingBigPackerValue(messageID, originalFilePath, uploadSize.ToString());
                                    }
                                    break;
                                }
                            }
                        }
                    }
                }
                // The tooltip is cleared once the loop ends, whether or not all bytes were read.
                setToolTip("");
                // fileSize is the size the caller measured before the upload. If the file grew or
                // shrank since then, the count differs, no response is read, and the finally block
                // aborts the request.
                if (uploadSize != fileSize) {
                    fs.Close();
                    return "";
                }

                var response = httpRequest.GetResponse();
                // Its response ends the request; only a request left before it is aborted below.
                httpRequest = null;
                var sr = response.GetResponseStream();
                var sr2 = new System.IO.StreamReader(sr);

                // t2 is taken once the response has arrived, before its body is read, and the
                // length covers only this request's bytes.
                t2 = System.DateTime.Now;
                lastActionTime = Convert.ToInt64(((TimeSpan)(t2 - unix_start_time)).TotalSeconds);
                lastActionDelta = (long)((TimeSpan)(t2 - t1)).TotalMilliseconds;
                lastActionCommand = url;
                lastActionLength = uploadSize - offset;

                percent = 100;

                fs.Close();
                storeKey.Close();
                storeKey = null;

                // The using block disposes the response after ReadToEnd has drained it.
                using (response)
                    return sr2.ReadToEnd();
            } catch (WebException ex) {
                // Network and HTTP errors return "" without touching progressValue.
                debugLog("ERROR", "UploadBinaryFile Error!" + ex.Message);
                if (fs != null) {
                    fs.Close();
                }
                return "";
            } catch (System.Exception ex) {
                debugLog("ERROR", "UploadBinaryFile Error!" + ex.Message);
                if (fs != null) {
                    fs.Close();
                }
                // Other exceptions also set progressValue to 100.
                progressValue = 100;
                return "";
            } finally {
                // A body left unfinished keeps its connection to the service busy, and once every
                // connection is busy no later request of the engine gets one.
                if (httpRequest != null) {
                    httpRequest.Abort();
                }
            }
        }

        /// <summary>
        /// Returns the raw AWSEnable string, which is null when the value is missing.
        /// </summary>
        private string getBackupEnable() {
            string getValue;
            RegistryKey pSetting1 = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BackupSetting");
            getValue = (string)pSetting1.GetValue("AWSEnable");
            pSetting1.Close();
            pSetting1 = null;
            return getValue;
        }

        private void setToolTip(string msg) {
            RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
            storeKey.SetValue("Smsg", msg);
            storeKey.Close();
            storeKey = null;
        }

        /// <summary>
        /// True only when BackupEnable is exactly "1". A missing value or a registry error gives
        /// false.
        /// </summary>
        private bool getRealBackEnable() {
            bool retVal = false;
            try {
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BackupSetting");
                string backupValue = (string)storeKey.GetValue("BackupEnable");
                if (backupValue != null) {
                    if (backupValue == "1") {
                        retVal = true;
                    }
                }
                storeKey.Close();
                storeKey = null;
            } catch {
            }
            return retVal;
        }

        /// <summary>
        /// Returns null when DisableSync is missing and "" on a registry error, so only "1" counts
        /// as disabled.
        /// </summary>
        private string getDisableSync() {
            string retVal = "";
            try {
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BackupSetting");
                retVal = (string)storeKey.GetValue("DisableSync");
                storeKey.Close();
                storeKey = null;
            } catch {
            }
            return retVal;
        }

        /// <summary>
        /// Only when DisableBackupAutomation is "1" does the schedule apply: it returns true if the
        /// current time is outside the backup window or today is not a backup day. Otherwise it is
        /// always false.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime() {
            bool retVal = false;
            if (getAutomation("DisableBackupAutomation") == "1") {
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BackupSetting");
                string backupDay;
                string backupStartTime;
                string backupStopTime;
                try {
                    backupDay = (string)storeKey.GetValue("BackupDay");
                    backupStartTime = (string)storeKey.GetValue("BackupStartTime");
                    backupStopTime = (string)storeKey.GetValue("BackupStopTime");
                } catch {
                    // Missing or unreadable settings default to every day, 1 to 7, from 00:00 to
                    // 23:59.
                    backupDay = "1,2,3,4,5,6,7";
                    backupStartTime = "00:00";
                    backupStopTime = "23:59";
                }
                if (backupDay == null) {
                    backupDay = "1,2,3,4,5,6,7";
                }
                if (backupStartTime == null) {
                    backupStartTime = "00:00";
                }
                if (backupStopTime == null) {
                    backupStopTime = "23:59";
                }
                storeKey.Close();
                storeKey = null;
                string currentDayOfWeek;
                String currentTime;
                // DayOfWeek has Sunday as 0, so this maps the days to 1 for Monday through 7 for
                // Sunday, the numbering of the stored day list.
                currentDayOfWeek = Convert.ToString((int)(DateTime.Now.DayOfWeek));
                if (currentDayOfWeek == "0") {
                    currentDayOfWeek = "7";
                }
                // Times compare as strings, which works only for zero-padded "HH:mm". Stored start
                // and stop times must use the same form, for example "09:00" and not "9:00".
                currentTime = string.Format("{0:00}", DateTime.Now.Hour) + ":" + string.Format("{0:00}", DateTime.Now.Minute);
                // Handles a window whose stop time is not after its start time, when the current
                // time falls in the gap between them. In that case yesterday (1 to 7) is checked
                // against the day list: yesterday's window has ended, so the backup is dropped.
                if (String.Compare(backupStopTime, backupStartTime) <= 0 && (String.Compare(currentTime, backupStopTime) > 0 && String.Compare(currentTime, backupStartTime) < 0)) {
                    // Yesterday in the 1 to 7 numbering: Sunday (0) gives -1 and becomes 6 for
                    // Saturday, Monday (1) gives 0 and becomes 7 for Sunday. For example, with a
                    // window from 22:00 to 06:00 at 10:00 on a Tuesday, this gives 1, and a list
                    // holding "1" drops the backup.
                    int currentDOW = (int)DateTime.Now.DayOfWeek - 1;
                    if (currentDOW == -1) {
                        currentDOW = 6;
                    }
                    if (currentDOW == 0) {
                        currentDOW = 7;
                    }
                    // The day list is tested by substring, which is enough for single-digit day
                    // numbers in a comma list.
                    if (backupDay.Contains(Convert.ToString(currentDOW))) {
                        return true;
                    }
                }
                // A window within one day has ended once the current time is past its stop time.
                if (String.Compare(backupStopTime, backupStartTime) > 0 && String.Compare(currentTime, backupStopTime) > 0) {
                    // For example, a window from 09:00 to 17:00 at 17:30 returns true.
                    retVal = true;
                }
                // Outside the backup days the upload is dropped at any time of day. This can also
                // set true after the wrap-around check has passed.
                if (!backupDay.Contains(currentDayOfWeek)) {
                    retVal = true;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Returns the named BackupSetting value, or null when it is missing.
        /// </summary>
        private string getAutomation(string type) {
            string getValue;
            RegistryKey pSetting1 = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore" + @"\" + userID + @"\BackupSetting");
            getValue = (string)pSetting1.GetValue(type);
            pSetting1.Close();
            pSetting1 = null;
            return getValue;
        }

        /// <summary>
        /// Walks up from path until the parent equals bigPackerPath and returns the name of the
        /// level just below it. For example, C:\Data\BP\m1\BigPackerData\a.txt with C:\Data\BP
        /// gives "m1". The comparison is exact, so case or a trailing separator matters. The walk
        /// is capped at 100 levels; at the root GetDirectoryName yields null and the result is "".
        /// </summary>
        public string findBigPackerMessageIDFromPath(string path, string bigPackerPath) {
            for (int i = 0; i < 100; i++) {
                if (Path.GetDirectoryName(path) == bigPackerPath) {
                    return Path.GetFileName(path);
                }
                path = Path.GetDirectoryName(path);
            }
            return "";
        }

        #region UploadFileEx
        /// <summary>
        /// Posts one file as multipart/form-data, with the querystring pairs as form fields before
        /// it. Returns the response text, null when originalFilePath disappears at a 100 KB check,
        /// and null on any exception. It sends no cookie header and does not touch the lastAction
        /// fields.
        /// </summary>
        public string UploadFileEx(
               string uploadfile, //local file path
               string url, //target remote url
               string fileFormName, //file upload parameter name
               string contenttype, //request.ContentType, default is: application/octet-stream
               NameValueCollection querystring, //querystring to send, sample: querystring["id"]="101010"
               CookieContainer cookies //client cookie
        )
        {
            try {
                if (fileFormName == null || fileFormName.Length == 0)
                    fileFormName = "file";

                if (contenttype == null || contenttype.Length == 0)
                    contenttype = "application/octet-stream";

                string semiNewUrl = "?";
                if (querystring != null) {
                    foreach (string key in querystring.Keys) {
                        semiNewUrl += key + "=" + querystring.Get(key) + "&";
                    }
                }

                //initialize the URL
                Uri targetUrl = new Uri(url);

                // The boundary is ten dashes plus the current tick count in hex, which makes it
                // unlikely to appear inside the file bytes.
                string boundary = "----------" + DateTime.Now.Ticks.ToString("x");
                HttpWebRequest httpRequest = (HttpWebRequest)WebRequest.Create(targetUrl);
                httpRequest.CookieContainer = cookies;
                httpRequest.ContentType = "multipart/form-data; boundary=" + boundary;
                httpRequest.Method = "POST";
                httpRequest.Timeout = -1;

                int uploadSpeedInKbps = 0;
                String useProxy = "";
                String proxyUID = "";
                String proxyPWD = "";
                String proxyURL = "";
                String proxyPort = "";
                string proxyDomain = "";

                //Set request proxy information.
                RegistryKey storeKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                try {
                    uploadSpeedInKbps = Convert.ToInt32((string)storeKey.GetValue("UploadSpeedInKbps"));
                    useProxy = (string)storeKey.GetValue("UseProxy");
                    proxyUID = (string)storeKey.GetValue("ProxyUID");
                    proxyPWD = (string)storeKey.GetValue("ProxyPassword");
                    proxyURL = (string)storeKey.GetValue("ProxyUrl");
                    proxyPort = (string)storeKey.GetValue("ProxyPort");
                } catch (System.Exception) {
                    useProxy = "N";
                    proxyUID = "";
                    proxyPWD = "";
                    proxyURL = "";
                    proxyPort = "";
                }
                if (useProxy == "Y") {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    String proxyAddress = "http://" + proxyURL + ":" + proxyPort + "/";
                    System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyAddress);
                    if (proxyUID.Length > 0) {
                        System.Net.NetworkCredential nc = new System.Net.NetworkCredential(proxyUID, proxyPWD);

                        if (proxyDomain.Length > 0) {
                            nc.Domain = proxyDomain;
                        }
                        proxyObject.Credentials = nc;
                    }
                    httpRequest.Proxy = proxyObject;
                } else if (useProxy == "A") {
                    int proxyMode = 0;
                    string proxyString = "";
                    RegistryKey ps = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try {
                        proxyMode = (int)ps.GetValue("ProxyEnable");
                        proxyString = (string)ps.GetValue("ProxyServer");
                        string[] proxyIPPort = proxyString.Split(';');
                        for (int counter = 0; counter < proxyIPPort.Length; counter++) {
                            if (proxyIPPort[counter].IndexOf("http=") >= 0) {
                                proxyString = proxyIPPort[counter].Substring((proxyIPPort[counter].IndexOf("http=") + 5));
                            }
                        }
                    } catch (System.Exception) {
                        proxyMode = 0;
                        proxyString = "";
                    }
                    if (proxyMode == 1) {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy proxyObject = new System.Net.WebProxy(proxyString);
                        proxyObject.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                        httpRequest.Proxy = proxyObject;
                    } else {
                        httpRequest.Proxy = null;
                    }
                } else {
                    httpRequest.Proxy = null;
                }

                StringBuilder sb = new StringBuilder();

                //read custom form parameter fields & file fields
                if (querystring != null) {
                    // Each querystring pair becomes its own form part, with a boundary line, a
                    // Content-Disposition header naming the field, a blank line and the value.
                    foreach (string key in querystring.Keys) {
                        sb.Append("--");
                        sb.Append(boundary);
                        sb.Append("\r\n");
                        sb.Append("Content-Disposition: form-data; name=\"");
                        sb.Append(key);
                        sb.Append("\"");
                        sb.Append("\r\n\r\n");
                        sb.Append(querystring.Get(key));
                        sb.Append("\r\n");
                    }
                }
                sb.Append("--");
                sb.Append(boundary);
                sb.Append("\r\n");

                sb.Append("Content-Disposition: form-data; name=\"");
                sb.Append(fileFormName);
                sb.Append("\"; filename=\"");
                // The part's filename comes from the fileName field, not from the uploadfile
                // parameter.
                sb.Append(fileName);
                sb.Append("\"");
                sb.Append("\r\n");

                sb.Append("Content-Type: ");
                sb.Append(contenttype);
                sb.Append("\r\n");
                sb.Append("\r\n");

                string strPostData = sb.ToString();
                byte[] postData = System.Text.Encoding.UTF8.GetBytes(strPostData);

                //end mark
                byte[] boundaryBytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");


                FileStream fs = new FileStream(uploadfile, FileMode.Open, FileAccess.Read);
                // ContentLength must equal exactly what is written: the UTF-8 header bytes, the
                // file bytes and the trailer bytes. If the file length changes during the upload,
                // the request no longer matches.
                long fileLength = postData.Length + fs.Length + boundaryBytes.Length;

                // Assign references properties determined earlier
                httpRequest.ContentLength = fileLength;

                Stream requestStream = httpRequest.GetRequestStream();

                requestStream.Write(postData, 0, postData.Length);


                byte[] buffer = new byte[Math.Min(4096, fs.Length)];
                int readCount = 0;
                int percent = 0;
                long uploadSize = 0;
                long progressUploadSize = 0;

                while ((readCount = fs.Read(buffer, 0, buffer.Length)) != 0) {
                    uploadSize += readCount;

                    //Refresh each 100 KB
                    if ((uploadSize - progressUploadSize) > 1024 * 100) {
                        progressUploadSize = uploadSize;
                        //Stop upload, if source file is deleted.
                        if (!System.IO.File.Exists(originalFilePath)) {
                            return null;
                        }
                    }
                    requestStream.Write(buffer, 0, readCount);
                    percent = (int)(uploadSize * 100 / fs.Length);
                    // The status time is written through the store key on every 4 KB chunk.
                    storeKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);

                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", uploadSize.ToString());

                    if (isBackup) {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", uploadSize.ToString());
                    } else {
                        // Unlike UploadBinaryFile, every non-backup upload here writes the sync
                        // folder key, with no check of the main sync folder path.
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", uploadSize.ToString());
                    }
                }

                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);
                WebResponse response = httpRequest.GetResponse();
                var stream = response.GetResponseStream();
                var streamReader = new System.IO.StreamReader(stream);
                fs.Close();
                storeKey.Close();
                storeKey = null;
                return streamReader.ReadToEnd();
            } catch (System.Exception) {
                progressValue = 100;
                return null;
            }
        }
        #endregion UploadFileEx

        /// <summary>
        /// Logs at Error level only for type "Error". The callers here pass "ERROR", which reaches
        /// the default branch and is logged at Info level with "ERROR" in front of the message. Any
        /// logging failure is swallowed.
        /// </summary>
        private void debugLog(string type, string strLog)
        {
            try
            {
                // Reconfigures from fnormal when the logger has not been set up yet, or when
                // config is not normal.
                if (config != LOGCONFIG.normal || log_net == null)
                {
                    log4net.Config.XmlConfigurator.Configure(fnormal);
                    config = LOGCONFIG.normal;
                }
                switch (type)
                {
                    case "Error":
                        log_net.Error(strLog);
                        break;
                    case "INFO":
                        log_net.Info(strLog);
                        break;
                    default:
                        log_net.Info(type+" "+strLog);
                        break;
                }
            }
            catch
            {
            }
        }

    }
}
