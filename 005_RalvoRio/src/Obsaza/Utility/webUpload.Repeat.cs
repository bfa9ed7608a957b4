/*
 * Uploads one local file to a web relay service in three HTTP steps: an init call that sends the
 * file's SHA-512 hash, size, name and parent, a resumable body upload that starts at the offset
 * the server returns, and a finish call. The transaction ID of an upload in progress is stored in
 * the current-user registry under the file path and hash, so a later attempt on the same content
 * can resume. It is deleted when init fails and when finish succeeds. Each request reads proxy and
 * upload-speed settings from the registry and sends a cookie built from the lastAction fields.
 * postData and UploadBinaryFile refresh those fields after each request completes. Progress,
 * tooltip and cancel checks also run through registry values, and logging goes through a log4net
 * logger that uploadAFile configures.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Net;
using System.Collections.Specialized;
using System.Web;
using System.Threading;
using System.Xml.Serialization;

namespace Obsaza.Utility
{
    /// <summary>
    /// Holds the settings for one upload in public fields, so callers fill in filePath,
    /// originalFilePath, tokenString, webRelayURL, infoRelayURL, userID and the folder fields
    /// before calling uploadAFile.
    /// </summary>
    class webUpload
    {
        /// <summary>
        /// debugLog compares config with normal and reloads the fnormal configuration whenever they
        /// differ.
        /// </summary>
        enum LOGCONFIG
        {
            normal = 0,
            backup = 1,
            sync = 2,
        };

        private LOGCONFIG config = LOGCONFIG.normal;
        public System.String fileName = "";
        public System.String parentFolderID = "";
        /// <summary>
        /// Sent as tk on every relay call. getCurrentFileID clears it when the server answers
        /// status 2, and after that it returns "" at once while it stays empty.
        /// </summary>
        public string tokenString;
        public int progressValue = 0;
        public string attributeString = "";
        /// <summary>
        /// "" and "system.new" both mean the file has no server ID yet. Any other value is sent as
        /// fi and makes uploadAFile read latestchecksum and send it back as lsg.
        /// </summary>
        public string fileID = "";
        /// <summary>
        /// filePath is the file that is hashed and streamed. originalFilePath is used for the
        /// transaction key, the existence checks during transfer, progress values and folder
        /// matching.
        /// </summary>
        public string filePath = "";
        public string originalFilePath = "";
        public string userID = "";
        public string base64FileName = "";
        public string sid = "";
        public System.String versionString = "";
        public System.String stringManufacturer = "";
        public System.String stringProductName = "";
        public bool isBackup = false;
        /// <summary>
        /// These four values are refreshed after each completed postData or UploadBinaryFile call,
        /// and the next request sends them as a, t, d and l in its cookie. A failed request leaves
        /// them unchanged.
        /// </summary>
        public long lastActionTime = 0;
        public long lastActionDelta = 0;
        public long lastActionLength = 0;
        public string lastActionCommand = "";
        public string mainSyncFolderPath = "";
        public string webRelayURL;
        public string infoRelayURL;
        public bool isFileDedup = false;
        /// <summary>
        /// Each array has 100 slots. Only the first specialFolderListCount entries are read, and
        /// UploadBinaryFile uses the display and local path lists to find the BIGPACKER folder.
        /// </summary>
        public string[] specialFolderLastChangeSeq = new string[100];
        public string[] specialFolderIDList = new string[100];
        public string[] specialFolderDisplayList = new string[100];
        public string[] specialFolderLocalPathList = new string[100];
        public int specialFolderListCount = 0;

        /// <summary>
        /// lastActionTime is the whole number of seconds from this value to local DateTime.Now.
        /// </summary>
        private DateTime unix_start_time = new DateTime(1970, 1, 1);
        public bool isLostFile = false;

        /// <summary>
        /// Ends with a directory separator, so the log subfolder and the configuration file names
        /// are appended directly.
        /// </summary>
        private static string logpath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + System.IO.Path.DirectorySeparatorChar + "BRIVERIA WebStorage" + System.IO.Path.DirectorySeparatorChar;
        /// <summary>
        /// Static, so the logger assigned in uploadAFile is shared by every instance of the class.
        /// </summary>
        private static log4net.ILog log_net;
        private System.IO.FileInfo fnormal;
        private System.IO.FileInfo backup;
        private System.IO.FileInfo sync;

        /// <summary>
        /// Returns one of four things: the raw finish response, the raw init response when init
        /// fails, a made-up finish XML with the file ID when the server already holds the content,
        /// or "&lt;status&gt;999&lt;/status&gt;" when the body upload fails. Any exception makes it
        /// return "". Steps run in a fixed order (hash, look up the stored transaction, init, save
        /// the transaction, body, finish), because each step needs a value from the one before it.
        /// </summary>
        public System.String uploadAFile()
        {
            System.Net.WebClient webClient;
            System.String xmlAsString;
            System.String uploadedFileID;
            System.String latestSyncGenerationString;
            long fileOffset;
            System.String transactionID;
            System.Xml.XmlDocument xDoc;
            System.Xml.XmlNodeList xnList;
            System.Xml.XmlNodeList xnList2;
            try
            {

                // Set before Configure, so a log4net configuration that refers to the LogPath
                // property resolves it.
                log4net.GlobalContext.Properties["LogPath"] = logpath + "Logs";
                fnormal = new System.IO.FileInfo(logpath + "awsservice.config");
                backup = new System.IO.FileInfo(logpath + "backuplog.config");
                sync = new System.IO.FileInfo(logpath + "synclog.config");
                log4net.Config.XmlConfigurator.Configure(fnormal);
                log_net = log4net.LogManager.GetLogger("WebUpload");
                config = LOGCONFIG.normal;
                debugLog("INFO", "upload a file start:" + originalFilePath);
                uploadedFileID = "";
                latestSyncGenerationString = "";
                fileOffset = 0;
                transactionID = "";
                xDoc = new System.Xml.XmlDocument();
                // Indexing reads "1" while the hash is computed. The reset to "0" runs only if
                // ComputeHash returns.
                updateIndexingStatus("1");
                System.Security.Cryptography.SHA512Managed SHA512C = new System.Security.Cryptography.SHA512Managed();
                System.IO.FileStream fs = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                byte[] Result = null;
                Result = SHA512C.ComputeHash(fs);
                updateIndexingStatus("0");
                // BitConverter gives bytes as dash-separated upper-case pairs, such as "AB-01".
                // Removing the dashes and lower-casing gives "ab01", so a 64-byte SHA-512 becomes
                // 128 hex characters, sent as sg and used in the registry key.
                string hashValue = BitConverter.ToString(Result).Replace("-", "").ToLower();
                fs.Close();
                // A non-empty result is the transaction saved by an earlier attempt on the same
                // path and content. It is sent as tx so the server can report how much it already
                // has.
                transactionID = getTransID(originalFilePath, hashValue);
                debugLog("INFO", "got transaction ID:" + transactionID);
                webClient = new System.Net.WebClient();

                System.Net.WebProxy webProxy;
                RegistryKey CURVKey;

                int iSpeed = 0;
                string strUseProxy = "";
                string strUid = "";
                string strPassword = "";
                string strHostURL = "";
                string strPort = "";
                string strDomain = "";

                // CreateSubKey opens the key and creates it if it is missing. A missing
                // UploadSpeedInKbps converts to 0, but a non-numeric one throws and resets every
                // setting to the no-proxy defaults.
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                try
                {
                    iSpeed = System.Convert.ToInt32((string)CURVKey.GetValue("UploadSpeedInKbps"));
                    strUseProxy = (string)CURVKey.GetValue("UseProxy");
                    strUid = (string)CURVKey.GetValue("ProxyUID");
                    strPassword = (string)CURVKey.GetValue("ProxyPassword");
                    strHostURL = (string)CURVKey.GetValue("ProxyUrl");
                    strPort = (string)CURVKey.GetValue("ProxyPort");
                }
                catch (Exception ee)
                {
                    iSpeed = 0;
                    strUseProxy = "N";
                    strUid = "";
                    strPassword = "";
                    strHostURL = "";
                    strPort = "";
                }
                if (strUseProxy == "Y")
                {
                    // ServicePointManager is process-wide, so turning off Expect: 100-continue
                    // here affects every later request in the process.
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string url = "http://" + strHostURL + ":" + strPort + "/";
                    webProxy = new WebProxy(url);
                    if (strUid.Length > 0)
                    {
                        System.Net.NetworkCredential myCred = new System.Net.NetworkCredential(strUid, strPassword);
                        if (strDomain.Length > 0)
                        {
                            myCred.Domain = strDomain;
                        }
                        webProxy.Credentials = myCred;
                    }
                    webClient.Proxy = webProxy;
                }
                else if (strUseProxy == "A")
                {
                    int proxyEnable = 0;
                    string proxyServer = "";
                    RegistryKey IE_CURVKey;
                    IE_CURVKey = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        // ProxyEnable is cast as a DWORD. When it is missing, unboxing null throws
                        // and the catch falls back to a direct connection.
                        proxyEnable = (int)IE_CURVKey.GetValue("ProxyEnable");
                        proxyServer = (string)IE_CURVKey.GetValue("ProxyServer");

                        // ProxyServer is either one address or a per-protocol list. For
                        // "http=p1:8080;https=p2:8443" the loop keeps "p1:8080". A list without an
                        // http= entry is used whole.
                        string[] strs = proxyServer.Split(new char[] { ';' });
                        for (int i = 0; i < strs.Length; i++)
                        {
                            if (strs[i].IndexOf("http=") >= 0)
                            {
                                proxyServer = strs[i].Substring(strs[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception ee)
                    {
                        proxyEnable = 0;
                        proxyServer = "";
                    }
                    if (proxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        webProxy = new WebProxy(proxyServer);
                        // The proxy is given the credentials of the signed-in Windows user.
                        webProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        webClient.Proxy = webProxy;
                    }
                    else
                        webClient.Proxy = null;
                }
                else
                    webClient.Proxy = null;


                // Optional query parts: fi is added only for a known server file, tx only for a
                // stored transaction, bk=1 for backup uploads and ir=1 when isLostFile is set.
                string fileIDAttribute = "";
                if (fileID != "" && fileID != "system.new")
                    fileIDAttribute = "&fi=" + fileID;

                string transIDAttribute = "";
                if (transactionID != "")
                    transIDAttribute = "&tx=" + transactionID;

                string backupAttribute = "";
                if (isBackup)
                    backupAttribute = "&bk=1";

                string lostFileAttribute = "";

                if (isLostFile)
                {
                    debugLog("INFO", "L files:" + fileID);
                    lostFileAttribute = "&ir=1";
                }


                // OS_VER is the major and minor version separated by a space, for example "6 1"
                // for version 6.1. a, t, d and l describe the previous completed request.
                webClient.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime + ";d=" + lastActionDelta + ";l="
                    + lastActionLength + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName
                    + ";OS_VER=" + Convert.ToString(System.Environment.OSVersion.Version.Major) + " " + Convert.ToString(System.Environment.OSVersion.Version.Minor)
                    + ";sid=" + sid);
                // Init is a GET through DownloadString. The base64 name and the attribute string
                // are URL-encoded, and fs is the current size of filePath in bytes.
                xmlAsString = webClient.DownloadString(webRelayURL + "/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + System.Web.HttpUtility.UrlEncode(base64FileName) +
                    "&at=" + System.Web.HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID +
                    "&sg=" + hashValue + fileIDAttribute + backupAttribute + transIDAttribute + lostFileAttribute);
                // A response that is not XML makes LoadXml throw, and the outer catch then returns
                // "".
                xDoc.LoadXml(xmlAsString);

                // On status 214, the method looks up the file's ID by parent folder and name
                // through propfind and repeats init once. If the lookup gives "" or "system.new",
                // fileIDAttribute keeps its earlier value.
                if ((xmlAsString.IndexOf("<status>214</status>")) != (-1))
                {
                    fileID = getCurrentFileID(parentFolderID, fileName);

                    if (fileID != "" && fileID != "system.new")
                        fileIDAttribute = "&fi=" + fileID;

                    xmlAsString = webClient.DownloadString(webRelayURL + "/webrelay/initbinaryupload/?tk=" + tokenString + "&na=" + System.Web.HttpUtility.UrlEncode(base64FileName) +
                        "&at=" + System.Web.HttpUtility.UrlEncode(attributeString) + "&fs=" + Convert.ToString(getFileSize(filePath)) + "&pa=" + parentFolderID +
                        "&sg=" + hashValue + fileIDAttribute + backupAttribute + transIDAttribute + lostFileAttribute);
                    xDoc.LoadXml(xmlAsString);
                }

                // Status checks throughout are plain substring searches on the response text.
                // Without an exact "<status>0</status>", the stored transaction is deleted so the
                // next attempt starts a new one.
                if ((xmlAsString.IndexOf("<status>0</status>")) == (-1))
                {
                    debugLog("ERROR", "init error:" + xmlAsString);
                    setTransID(originalFilePath, hashValue, "");
                    webClient = null;
                    return (xmlAsString);
                }

                debugLog("INFO", "init ok");

                // Selects the root element only when it is named initbinaryupload. Otherwise the
                // Item(0) calls below fail.
                xnList = xDoc.SelectNodes("initbinaryupload");

                try
                {
                    // A fileid in the init answer means the server already has this content. The
                    // method returns a finish-shaped XML so callers parse every success the same
                    // way, and it skips both the body and finish calls.
                    uploadedFileID = xnList.Item(0).SelectNodes("fileid").Item(0).InnerText;
                }
                catch
                {
                    uploadedFileID = "";
                }

                if (uploadedFileID != "")
                {
                    debugLog("INFO", "file dedup");
                    xmlAsString = "<finishbinaryupload><status>0</status><fileid>" + uploadedFileID + "</fileid></finishbinaryupload>";
                    webClient = null;
                    return xmlAsString;
                }

                try
                {
                    // offset is the number of bytes the server already holds for this transaction.
                    // When it is missing or not numeric, the upload starts at 0.
                    fileOffset = Convert.ToInt64(xnList.Item(0).SelectNodes("offset").Item(0).InnerText);
                }
                catch
                {
                    fileOffset = 0;
                }

                // Unlike its neighbours, this read has no catch of its own, so a missing transid
                // ends the method through the outer catch with "".
                transactionID = xnList.Item(0).SelectNodes("transid").Item(0).InnerText;

                if (fileID != "" && fileID != "system.new")
                {
                    try
                    {
                        latestSyncGenerationString = xnList.Item(0).SelectNodes("latestchecksum").Item(0).InnerText;
                    }
                    catch
                    {
                        latestSyncGenerationString = "";
                    }
                }

                // Saved before any body byte is sent, so an attempt interrupted mid-body leaves
                // the ID for getTransID on the next run.
                setTransID(originalFilePath, hashValue, transactionID);
                debugLog("INFO", "set transaction ok");

                long lengthOfFile = getFileSize(filePath);
                // Sends the body when nothing is on the server yet or when bytes are still
                // missing. For a 5000-byte file, offset 0 or 3000 uploads and offset 5000 goes
                // straight to finish. An empty file with offset 0 still makes one empty body
                // request.
                if (fileOffset == 0 || lengthOfFile > fileOffset) {

                    xmlAsString = UploadBinaryFile(filePath, webRelayURL + "/webrelay/resumebinaryupload/?tk=" + tokenString + "&tx=" + transactionID, fileOffset, lengthOfFile);
                    // null means originalFilePath disappeared during transfer. In this case and
                    // the one below the stored transaction is kept, so a later call can resume
                    // from the server's offset.
                    if (xmlAsString == null) {

                        webClient = null;
                        return "<status>999</status>";
                    }
                    // UploadBinaryFile returns "" when the upload is cancelled, cut short or
                    // fails, and "" also lacks status 0, so every such case maps to
                    // "<status>999</status>".
                    if ((xmlAsString.IndexOf("<status>0</status>")) == (-1))
                    {

                        debugLog("ERROR", "resumebinaryupload error:" + xmlAsString);
                        webClient = null;
                        return "<status>999</status>";

                    }
                  
                }

                debugLog("INFO", "resume ok");
                
                string latestSyncGenAttribute = "";

                if (fileID != "" && fileID != "system.new")
                    latestSyncGenAttribute = "&lsg=" + latestSyncGenerationString;

                // Clearing first means the cookie sent with finish is built from the lastAction
                // values that UploadBinaryFile has just refreshed.
                webClient.Headers.Clear();

                webClient.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime + ";d=" + lastActionDelta + ";l="
                    + lastActionLength + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName
                    + ";OS_VER=" + Convert.ToString(System.Environment.OSVersion.Version.Major) + " " + Convert.ToString(System.Environment.OSVersion.Version.Minor)
                    + ";sid=" + sid);
                // lsg returns the latestchecksum from init, and it is sent only for a known file
                // ID.
                xmlAsString = webClient.DownloadString(webRelayURL + "/webrelay/finishbinaryupload/?tk=" + tokenString + "&tx=" + transactionID + latestSyncGenAttribute);

                // Only a successful finish deletes the stored transaction. A failed finish keeps
                // it and passes the raw response back to the caller.
                if ((xmlAsString.IndexOf("<status>0</status>")) != (-1))
                {
                    debugLog("INFO", "finish ok");
                    setTransID(originalFilePath, hashValue, "");
                }
                else
                    debugLog("ERROR", "finish error:" + xmlAsString);

                webClient = null;
                return (xmlAsString);

            }
            catch (Exception e)
            {
                debugLog("ERROR", "UploadAFile Error!" + e.Message + "\n" + e.StackTrace);
                // Exception.Source names the assembly that threw. "System" covers WebClient and
                // the networking classes, and then an application exit is requested. The method
                // still returns "".
                if (e.Source == "System")
                {
                    debugLog("ERROR", "Source is System, application exit!");
                    Application.Exit();
                }
                webClient = null;
                return "";
            }
        }

        /// <summary>
        /// Asks the info relay for an item named currentFileName of type system.file under
        /// currentFolderID and returns its id. It returns "" on a missing token, a status other
        /// than 0 or bad XML, and "NETWORK_ERROR" when postData reports status 999.
        /// </summary>
        public System.String getCurrentFileID(System.String currentFolderID, System.String currentFileName)
        {
            string reqString;
            string xmlString;

            string scrip = "";

            if (tokenString == "")
                return "";

            // scrip starts as "", so every request sends system.new.
            if (scrip == "")
                scrip = "system.new";

            reqString = "<propfind><token>" + tokenString + "</token><scrip>" + scrip + "</scrip><userid>" + userID + "</userid><parent>" + currentFolderID +
                "</parent><find>" + SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";

            xmlString = postData(infoRelayURL + "/find/propfind/", reqString);
            if (xmlString.IndexOf("<status>2</status>") != -1)
            {
                // Status 2 clears the shared token, so this call and every later propfind return
                // "" until a caller sets a new token.
                tokenString = "";
                return "";
            }
            // postData turns every request failure into status 999, so this value stands for any
            // transport error.
            if (xmlString.IndexOf("<status>999</status>") != -1)
                return "NETWORK_ERROR";

            if (xmlString.IndexOf("<status>0</status>") == -1)
                return "";

            try
            {
                System.Xml.XmlDocument xDoc;
                System.Xml.XmlNodeList xnList;
                string id;
                string scripResult;
                string type;

                xDoc = new System.Xml.XmlDocument();
                xDoc.LoadXml(xmlString);

                // scrip and type are read but only id is returned. A missing node of any of the
                // three throws and gives "".
                xnList = xDoc.SelectNodes("propfind");
                scripResult = xnList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                type = xnList.Item(0).SelectNodes("type").Item(0).InnerText;
                id = xnList.Item(0).SelectNodes("id").Item(0).InnerText;

                return id;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                return "";
            }
        }

        /// <summary>
        /// The Indexing flag is always written to OnProcessingUploadFile. Backup uploads also write
        /// it to the backup key, and other uploads write it to the sync-folder key only when their
        /// path starts with mainSyncFolderPath, case-insensitively. An empty mainSyncFolderPath
        /// matches every path.
        /// </summary>
        private void updateIndexingStatus(String status)
        {
            updateOnProcessingFileValue("OnProcessingUploadFile", "Indexing", status);
            String tmpFileName = fileName;
            if (tmpFileName.Length > 30)
            {
                tmpFileName = tmpFileName.Substring(0, 30) + "...";
            }

            if (isBackup)
            {
                updateOnProcessingFileValue("OnProcessingBackupFile", "Indexing", status);
            }
            else
            {
                if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Indexing", status);
                }
            }
        }

        /// <summary>
        /// CheckValidationResult accepts a certificate only when problem is 0, that is, when no
        /// validation problem was reported.
        /// </summary>
        internal class TrustAllCertificatePolicy : ICertificatePolicy
        {
            public TrustAllCertificatePolicy() { }
            public bool CheckValidationResult(ServicePoint sp, System.Security.Cryptography.X509Certificates.X509Certificate cert, WebRequest req, int problem)
            { return problem == 0; }
        }

        /// <summary>
        /// Sends dataStr as UTF-8 with the shared proxy, throttle and cookie rules and returns the
        /// response text. Any exception is logged and returned as
        /// "&lt;status&gt;999&lt;/status&gt;", which callers such as getCurrentFileID test for.
        /// </summary>
        public string postData(string rUrl, string dataStr)
        {
            string reqString = dataStr;
            string resultString = "";
            DateTime before;

            try
            {
                System.Net.WebRequest webReq = System.Net.WebRequest.Create(rUrl);

                // A non-empty body selects POST and an empty one selects GET.
                if (dataStr.Length > 0)
                {
                    webReq.Method = "POST";
                }
                else
                {
                    webReq.Method = "GET";
                }

                int iSpeed = 0;
                string strUseProxy = "";
                string strUid = "";
                string strPassword = "";
                string strHostURL = "";
                string strPort = "";
                string strDomain = "";

                RegistryKey CURVKey;
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");

                // Every call except browse, change-sequence and propfind calls writes a
                // SystemTrayStatus timestamp. Its fields are not zero-padded, so 9:05:03 is stored
                // as 9:5:3.
                if (rUrl.IndexOf("/browse") < 0 && rUrl.IndexOf("/getallchangeseq") < 0 && rUrl.IndexOf("/propfind") < 0)
                {
                    CURVKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
                }

                try
                {
                    iSpeed = System.Convert.ToInt32((string)CURVKey.GetValue("UploadSpeedInKbps"));
                    strUseProxy = (string)CURVKey.GetValue("UseProxy");
                    strUid = (string)CURVKey.GetValue("ProxyUID");
                    strPassword = (string)CURVKey.GetValue("ProxyPassword");
                    strHostURL = (string)CURVKey.GetValue("ProxyUrl");
                    strPort = (string)CURVKey.GetValue("ProxyPort");
                }
                catch (Exception ee)
                {
                    iSpeed = 0;
                    strUseProxy = "N";
                    strUid = "";
                    strPassword = "";
                    strHostURL = "";
                    strPort = "";

                    // The "Error" spelling matches debugLog's Error case exactly, so this line is
                    // logged at Error level.
                    debugLog("Error", "postData: Read proxy setting failed.");
                }
                CURVKey.Close();
                CURVKey = null;

                if (strUseProxy == "Y")
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string url = "http://" + strHostURL + ":" + strPort + "/";
                    WebProxy myProxy = new WebProxy(url);
                    if (strUid.Length > 0)
                    {
                        System.Net.NetworkCredential myCred = new System.Net.NetworkCredential(strUid, strPassword);
                        if (strDomain.Length > 0)
                        {
                            myCred.Domain = strDomain;
                        }
                        myProxy.Credentials = myCred;
                    }
                    webReq.Proxy = myProxy;
                }
                else if (strUseProxy == "A")
                {
                    int proxyEnable = 0;
                    string proxyServer = "";
                    RegistryKey IE_CURVKey;
                    IE_CURVKey = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        proxyEnable = (int)IE_CURVKey.GetValue("ProxyEnable");
                        proxyServer = (string)IE_CURVKey.GetValue("ProxyServer");

                        string[] strs = proxyServer.Split(new char[] { ';' });
                        for (int i = 0; i < strs.Length;i++)
                        {
                            if (strs[i].IndexOf("http=") >= 0)
                            {                                
                                proxyServer = strs[i].Substring(strs[i].IndexOf("http=") + 5);                                
                            }
                        }
                    }
                    catch (Exception ee)
                    {
                        proxyEnable = 0;
                        proxyServer = "";
                    }
                    if (proxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy myProxy = new WebProxy(proxyServer);
                        myProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        webReq.Proxy = myProxy;
                    }
                    else
                        webReq.Proxy = null;
                }
                else
                    webReq.Proxy = null;

                webReq.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime + ";d="
                    + lastActionDelta + ";l=" + lastActionLength + ";c=0;v=" + versionString
                    + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD=" + stringProductName
                    + ";OS_VER=" + Convert.ToString(System.Environment.OSVersion.Version.Major) + " "
                    + Convert.ToString(System.Environment.OSVersion.Version.Minor)
                    + ";sid=" + sid);
                
                // Write the request parameters into the request
                System.Text.UTF8Encoding encoding = new System.Text.UTF8Encoding();
                // ContentLength must be set before GetRequestStream and counts UTF-8 bytes, not
                // characters.
                byte[] data = encoding.GetBytes(dataStr);
                webReq.ContentLength = data.Length;
                before = System.DateTime.Now;
                System.IO.Stream requestStream = webReq.GetRequestStream();
                // Writes in 1 KB chunks and sleeps 1000 / iSpeed ms after each one. With iSpeed 50
                // that is 20 ms per chunk, at most 50 chunks a second before write time. Above
                // 1000 the integer division gives a 0 ms sleep.
                if (iSpeed > 0)
                {
                    int sleepsPerSec = iSpeed;
                    for (int i = 0; i < data.Length; i += 1024)
                    {
                        if (data.Length - i < 1024)
                            requestStream.Write(data, i, data.Length - i);
                        else
                            requestStream.Write(data, i, 1024);
                        Thread.Sleep(1000 / sleepsPerSec);
                    }
                }
                else
                    requestStream.Write(data, 0, data.Length);
                requestStream.Close();

                // Read the response

                System.Net.WebResponse r = webReq.GetResponse();
                // Decodes the response as UTF-8 in pieces of up to 256 characters and appends each
                // one until Read returns 0.
                System.IO.StreamReader sr = new System.IO.StreamReader(r.GetResponseStream(), encoding);
                // Respond buffer is 256 bytes
                char[] ResponseReadBuffer = new char[256 + 1];
                int n_read = sr.Read(ResponseReadBuffer, 0, 256);
                while (n_read > 0)
                {
                    string res = new System.String(ResponseReadBuffer, 0, n_read);
                    resultString += res;
                    n_read = sr.Read(ResponseReadBuffer, 0, 256);
                    res = null;
                }
                r.Close();

                DateTime after = System.DateTime.Now;
                // d covers everything from just before the request stream opened until the
                // response was read. l is the body length in characters, not bytes.
                lastActionTime = Convert.ToInt64((after - unix_start_time).TotalSeconds);
                lastActionDelta = (long)((after - before).TotalMilliseconds);
                lastActionCommand = rUrl;
                lastActionLength = dataStr.Length;
                encoding = null;
                sr.Close();
                sr = null;
                ResponseReadBuffer = null;

                return resultString;

            }
            catch (WebException e)
            {
                debugLog("ERROR", "postData WebException error, url = " + rUrl + ", error message = " + e.Message + ", stack trace = " + e.StackTrace);
                return "<status>999</status>";
            }
            catch (Exception e)
            {
                debugLog("ERROR", "postData Exception error, url = " + rUrl + ", error message = " + e.Message + ", stack trace = " + e.StackTrace);
                return "<status>999</status>";
            }
        }

        /// <summary>
        /// FileInfo.Length throws when the file does not exist, so a file deleted during upload
        /// turns the next progress update into an exception.
        /// </summary>
        private long getFileSize(String path)
        {
            long lengthOfFile;
            System.IO.FileInfo fInfo = new FileInfo(path);
            lengthOfFile = fInfo.Length;
            fInfo = null;
            return lengthOfFile;
        }

        /// <summary>
        /// Writes one string value under the per-user File subkey named key, creating the subkey if
        /// needed.
        /// </summary>
        private void updateOnProcessingFileValue(String key, String name, String value)
        {
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\File\\" + key);
            if (value == "")
                CURVKey.SetValue(name, "");
            else
                CURVKey.SetValue(name, value);
            CURVKey.Close();
            CURVKey = null;
        }

        /// <summary>
        /// Writes under the per-user outbox subkey named key, which is the message ID from
        /// findBigPackerMessageIDFromPath. The value name is the file path and the data is the byte
        /// count.
        /// </summary>
        private void updateOnProcessingBigPackerValue(String key, String name, String value)
        {
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BigPacker\\Outbox\\" + key);
            if (value == "")
                CURVKey.SetValue(name, "");
            else
            {
                CURVKey.SetValue(name, value);
            }
            CURVKey.Close();
            CURVKey = null;
        }

        /// <summary>
        /// Returns the TransID stored for this path and hash, or "" when the parent key, the
        /// per-file key or the value is missing. OpenSubKey opens both keys read-only.
        /// </summary>
        private string getTransID(string filePath, string hashValue)
        {
            string transactionID = "";

            // A backslash separates registry levels, so it becomes "_" to keep one flat key:
            // C:\a\b.txt becomes C:_a_b.txt. The 100-character cut plus the 128-character hash
            // gives at most 228, inside the 255-character limit on key names. Two paths that share
            // their first 100 characters and have the same content share a key.
            filePath = filePath.Replace("\\", "_");
            if (filePath.Length > 100)
                filePath = filePath.Substring(0, 100);
            RegistryKey CURVKey = null;
            RegistryKey CURVKeyLocal = null;

            CURVKey = Registry.CurrentUser.OpenSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\UploadTransaction\\");
            if (CURVKey == null)
                return "";
            CURVKeyLocal = CURVKey.OpenSubKey(filePath + hashValue);
            if (CURVKeyLocal == null)
                return "";
            transactionID = (string)CURVKeyLocal.GetValue("TransID");
            if (transactionID == null)
                return "";

            CURVKey.Close();
            CURVKeyLocal.Close();
            CURVKey = null;
            CURVKeyLocal = null;
            return transactionID;
        }

        /// <summary>
        /// An empty transactionID deletes the key. DeleteSubKeyTree throws when the key is absent,
        /// and the empty catch absorbs that and every other registry error.
        /// </summary>
        private void setTransID(string filePath, string hashValue, string transactionID)
        {
            try
            {
                filePath = filePath.Replace("\\", "_");
                if (filePath.Length > 100)
                    filePath = filePath.Substring(0, 100);
                RegistryKey CURVKey = null;
                RegistryKey CURVKeyLocal = null;
                if (transactionID == "")
                {
                    CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\UploadTransaction");
                    CURVKey.DeleteSubKeyTree(filePath + hashValue);
                    return;
                }
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\UploadTransaction\\");
                CURVKeyLocal = CURVKey.CreateSubKey(filePath + hashValue);
                CURVKeyLocal.SetValue("TransID", transactionID);
                // Time is written once, when the key is first created. SetValue stores the
                // DateTime as its string form, which is why the string cast reads it back, and
                // later calls leave the first time unchanged.
                if ((string)CURVKeyLocal.GetValue("Time") == null)
                    CURVKeyLocal.SetValue("Time", System.DateTime.Now);
                CURVKeyLocal.Close();
                CURVKey.Close();
                CURVKeyLocal = null;
                CURVKey = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes a string value under the per-user Stat subkey.
        /// </summary>
        private void setBandWidth(string key, string value)
        {
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
            CURVKey.SetValue(key, value);
            CURVKey.Close();
            CURVKey = null;
        }

        /// <summary>
        /// Streams uploadfile from offset to its end as one POST and returns the server's reply. It
        /// returns null when originalFilePath disappears at a 100 KB check. It returns "" when the
        /// upload is cancelled, a write fails, the byte count differs from fileSize or an exception
        /// occurs.
        /// </summary>
        public string UploadBinaryFile(string uploadfile, string url, long offset, long fileSize)
        {

            System.IO.FileStream fs = null;
            System.Net.HttpWebRequest webrequest = null;
            DateTime before;
            try
            {
                System.Uri target = new System.Uri(url);
                webrequest = (System.Net.HttpWebRequest)
                System.Net.WebRequest.Create(target);

                #region LastActionInfo
                webrequest.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand + ";t=" + lastActionTime +
                    ";d=" + lastActionDelta + ";l=" + lastActionLength
                    + ";c=0;v=" + versionString + ";BRIVETIX_MANU=" + stringManufacturer + ";BRIVETIX_PROD="
                    + stringProductName
                    + ";OS_VER=" + Convert.ToString(System.Environment.OSVersion.Version.Major) + " "
                    + Convert.ToString(System.Environment.OSVersion.Version.Minor)
                    + ";sid=" + sid);

                #endregion
                webrequest.Method = "POST";
                webrequest.Timeout = -1; //infinite

                int iSpeed = 0;
                string strUseProxy = "";
                string strUid = "";
                string strPassword = "";
                string strHostURL = "";
                string strPort = "";
                string strDomain = "";

                RegistryKey CURVKey;
                // The key stays open through the transfer because the loop re-reads the speed and
                // writes SystemTrayStatus through it.
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                try
                {
                    iSpeed = System.Convert.ToInt32((string)CURVKey.GetValue("UploadSpeedInKbps"));
                    strUseProxy = (string)CURVKey.GetValue("UseProxy");
                    strUid = (string)CURVKey.GetValue("ProxyUID");
                    strPassword = (string)CURVKey.GetValue("ProxyPassword");
                    strHostURL = (string)CURVKey.GetValue("ProxyUrl");
                    strPort = (string)CURVKey.GetValue("ProxyPort");
                }
                catch (Exception ee)
                {
                    iSpeed = 0;
                    strUseProxy = "N";
                    strUid = "";
                    strPassword = "";
                    strHostURL = "";
                    strPort = "";
                }
                if (strUseProxy == "Y")
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string proxyUrl = "http://" + strHostURL + ":" + strPort + "/";
                    WebProxy myProxy = new WebProxy(proxyUrl);
                    if (strUid.Length > 0)
                    {
                        System.Net.NetworkCredential myCred = new System.Net.NetworkCredential(strUid, strPassword);
                        if (strDomain.Length > 0)
                        {
                            myCred.Domain = strDomain;
                        }
                        myProxy.Credentials = myCred;
                    }
                    webrequest.Proxy = myProxy;
                }
                else if (strUseProxy == "A")
                {
                    int proxyEnable = 0;
                    string proxyServer = "";
                    RegistryKey IE_CURVKey;
                    IE_CURVKey = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        proxyEnable = (int)IE_CURVKey.GetValue("ProxyEnable");
                        proxyServer = (string)IE_CURVKey.GetValue("ProxyServer");

                        string[] strs = proxyServer.Split(new char[] { ';' });
                        for (int i = 0; i < strs.Length;i++)
                        {
                            if (strs[i].IndexOf("http=") >= 0)
                            {
                                proxyServer = strs[i].Substring(strs[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception ee)
                    {
                        proxyEnable = 0;
                        proxyServer = "";
                    }
                    if (proxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy myProxy = new WebProxy(proxyServer);
                        myProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        webrequest.Proxy = myProxy;
                    }
                    else
                        webrequest.Proxy = null;
                }
                else
                    webrequest.Proxy = null;


                fs = new System.IO.FileStream(uploadfile, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                long n_length = fs.Length;
                // With write buffering off, bytes go straight to the socket, so the declared
                // length must match exactly what is written. For a 4,000,000-byte file resumed at
                // 1,000,000, it declares 3,000,000.
                webrequest.ContentLength = n_length - offset;
                webrequest.AllowWriteStreamBuffering = false;

                System.IO.Stream n_requestStream = webrequest.GetRequestStream();

                // An empty file gets an empty buffer, so the first Read returns 0 and the loop is
                // skipped.
                byte[] buffer = new Byte[Math.Min(4096L, fs.Length)];
                int readCount = 0;
                int percentComplete = 0;
                // Counting starts at offset, so progress includes bytes the server already has.
                // The first percentage for the resume above is 25.
                long finishedBytes = offset;
                long lastRecordedBytes = finishedBytes;
                fs.Position = offset;
                int slowerCounter = 0;

                before = System.DateTime.Now;

                DateTime slowerLastTimestamp = System.DateTime.Now;

                while ((readCount = fs.Read(buffer, 0, buffer.Length)) != 0)
                {
                    finishedBytes += readCount;

                    // About every 100 KB (102,400 bytes) it checks that originalFilePath still
                    // exists and re-reads the speed, so a changed limit applies mid-upload.
                    if (finishedBytes - lastRecordedBytes > 102400)
                    {
                        lastRecordedBytes = finishedBytes;
                        if (!System.IO.File.Exists(originalFilePath))
                        {
                            return null;
                        }
                        try
                        {
                            iSpeed = System.Convert.ToInt32((string)CURVKey.GetValue("UploadSpeedInKbps"));
                        }
                        catch (Exception ee)
                        {
                            iSpeed = 0;
                        }
                    }
                    // Sleeps 4096 / iSpeed ms per chunk. iSpeed 64 gives 64 ms per 4096 bytes,
                    // about 64,000 bytes a second before write time. Above 4096 the sleep is 0.
                    if (iSpeed > 0)
                    {
                        Thread.Sleep(4096 / iSpeed);
                    }
                    try
                    {
                        n_requestStream.Write(buffer, 0, readCount);

                        slowerCounter = slowerCounter + readCount;
                        // With full 4096-byte reads this runs every 20 chunks, 81,920 bytes.
                        // readCount * 20 * 8 / 1024 is integer math giving 640, divided by the
                        // seconds since the last sample. 20 chunks in 1 s give 640 and store 512,
                        // in 0.5 s give 1280 and store 1024, and in 4 s give 160 and store 256.
                        if (slowerCounter >= readCount * 20)
                        {
                            DateTime slowerNow = System.DateTime.Now;

                            float bandwidthKbps = readCount * 
                                                20 * 
                                                8 / 1024 / 
                                                (float)((slowerNow - slowerLastTimestamp).TotalMilliseconds / 1000.0);

                            if (bandwidthKbps > 1024)
                                bandwidthKbps = 1024;
                            else if (bandwidthKbps < 256)
                                bandwidthKbps = 256;
                            else
                                bandwidthKbps = 512;

                            setBandWidth("UploadBps", Convert.ToString((long)bandwidthKbps) + "|" + DateTime.Now.Ticks);
                            slowerLastTimestamp = System.DateTime.Now;
                            slowerCounter = 0;

                            // The upload stops with "" when AWSEnable is "0", when a backup upload
                            // runs with backup disabled or past its schedule window, or when a
                            // non-backup upload runs while DisableSync is "1". uploadAFile then
                            // returns 999 and keeps the transaction for a later resume.
                            if (getBackupEnable() == "0"
                                || (getRealBackEnable() == false && isBackup)
                                || ((getDisableSync() == "1" && !isBackup))
                                || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                            {
                                fs.Close();
                                return "";
                            }

                            if (!System.IO.File.Exists(originalFilePath))
                            {
                                fs.Close();
                                return "";
                            }
                        }
                    }
                    catch
                    {
                        fs.Close();
                        return "";
                    }
                    // Computed in long arithmetic against the length read when the file was
                    // opened. The loop never runs for an empty file, so this never divides by
                    // zero.
                    percentComplete = Convert.ToInt32((finishedBytes * 100) / fs.Length);

                    CURVKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);

                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", finishedBytes.ToString());
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", originalFilePath);
                    // FileSize is re-read from originalFilePath on every chunk, so a missing file
                    // throws here and the outer catch returns "".
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(originalFilePath).ToString());

                    // Names over 30 characters keep their first 30 followed by "...", so the
                    // tooltip reads, for example, the cut name followed by " 42%".
                    String tmpFileName = fileName;                    
                    if (tmpFileName.Length > 30)
                    {
                        tmpFileName = tmpFileName.Substring(0, 30) + "...";
                    }
                    setToolTip(tmpFileName + " " + Convert.ToString(percentComplete) + "%");

                    if (isBackup)
                    {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", finishedBytes.ToString());                        
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", originalFilePath);
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(originalFilePath).ToString());
                    }
                    else
                    {                        
                        if (originalFilePath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                        {
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", finishedBytes.ToString()); 
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", originalFilePath);
                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(originalFilePath).ToString());
                        }
                        else
                        {
                            // Stops at the first folder whose display name is BIGPACKER, whether
                            // or not the path is inside it. Progress is written only for paths
                            // under that folder's local path that contain BigPackerData.
                            for (int x = 0; x < specialFolderListCount; x++)
                            {
                                if (specialFolderDisplayList[x] == "BIGPACKER")
                                {
                                    if (originalFilePath.ToLower().StartsWith(specialFolderLocalPathList[x].ToLower()))
                                    {
                                        if (originalFilePath.Contains("BigPackerData"))
                                            updateOnProcessingBigPackerValue(findBigPackerMessageIDFromPath(originalFilePath, specialFolderLocalPathList[x]), originalFilePath, finishedBytes.ToString());
                                    }
                                    break;
                                }
                            }
                        }
                    }
                }

                // Clears the tooltip message once the loop ends, before the length check.
                setToolTip("");

                // fileSize is the length uploadAFile measured before the transfer. If the file
                // grew or shrank since then, the reply is never read and the finally block aborts
                // the request.
                if (finishedBytes != fileSize)
                {
                    fs.Close();
                    return "";
                }

                System.Net.WebResponse response = webrequest.GetResponse();
                // Its response ends the request; only a request left before it is aborted below.
                webrequest = null;
                // The reply is read in full by the return statement.
                System.IO.Stream s = response.GetResponseStream();
                System.IO.StreamReader sr = new System.IO.StreamReader(s);

                DateTime after = System.DateTime.Now;
                lastActionTime = Convert.ToInt64((after - unix_start_time).TotalSeconds);
                lastActionDelta = (long)((after - before).TotalMilliseconds);
                lastActionCommand = url;
                // l is the number of bytes sent by this call only, not counting what the server
                // held before.
                lastActionLength = finishedBytes - offset;
                percentComplete = 100;

                fs.Close();
                CURVKey.Close();
                CURVKey = null;
                return sr.ReadToEnd();
            }
            catch (System.Net.WebException e)
            {
                debugLog("ERROR", "UploadBinaryFile Error!" + e.Message);
                if (fs != null)
                    fs.Close();
                return "";
            }
            catch (Exception e)
            {
                debugLog("ERROR", "UploadBinaryFile Error!" + e.Message);
                if (fs != null)
                    fs.Close();
                progressValue = 100;
                return "";


            }
            finally
            {
                // A body left unfinished keeps its connection to the service busy, and once every
                // connection is busy no later request of the engine gets one.
                if (webrequest != null)
                    webrequest.Abort();
            }
        }

        /// <summary>
        /// Returns the AWSEnable string, or null when it is missing. Null never equals "0", so a
        /// missing value does not stop an upload.
        /// </summary>
        private string getBackupEnable()
        {
            string enabled;
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            enabled = (string)CURVKey.GetValue("AWSEnable");
            CURVKey.Close();
            CURVKey = null;
            return enabled;
        }

        /// <summary>
        /// The tooltip text goes to the Smsg value; UploadBinaryFile sets it per chunk and clears
        /// it at the end.
        /// </summary>
        private void setToolTip(string msg)
        {
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
            CURVKey.SetValue("Smsg", msg);
            CURVKey.Close();
            CURVKey = null;
        }

        /// <summary>
        /// True only when BackupEnable is exactly "1". A missing value or any registry error gives
        /// false, which stops backup uploads at the next bandwidth sample.
        /// </summary>
        private bool getRealBackEnable()
        {
            bool enabled = false;

            try
            {
                RegistryKey CURVKey;
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
                string realBackEnable = (string)CURVKey.GetValue("BackupEnable");

                if (realBackEnable != null)
                {
                    if (realBackEnable == "1")
                        enabled = true;
                }

                CURVKey.Close();
                CURVKey = null;
            }
            catch
            {
            }
            return enabled;
        }

        /// <summary>
        /// Returns the DisableSync string, null when it is missing, or "" when reading it fails.
        /// Only "1" stops non-backup uploads.
        /// </summary>
        private string getDisableSync()
        {
            string tempString = "";
            try
            {
                RegistryKey CURVKey;
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
                tempString = (string)CURVKey.GetValue("DisableSync");
                CURVKey.Close();
                CURVKey = null;
            }
            catch
            {; }
            return tempString;
        }

        /// <summary>
        /// Always false unless DisableBackupAutomation is "1". Times are compared as strings, which
        /// matches time order only for zero-padded HH:mm values, so "9:00" would sort after
        /// "10:00". A missing day list means all seven days, and a missing window means 00:00 to
        /// 23:59.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime()
        {
            bool retVal = false;

            if (getAutomation("DisableBackupAutomation") == "1")
            {
                RegistryKey CURVKey;
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
                string backupDay;
                string backupStartTime;
                string backupStopTime;

                try
                {
                    backupDay = (string)CURVKey.GetValue("BackupDay");
                    backupStartTime = (string)CURVKey.GetValue("BackupStartTime");
                    backupStopTime = (string)CURVKey.GetValue("BackupStopTime");
                }
                catch
                {
                    backupDay = "1,2,3,4,5,6,7";
                    backupStartTime = "00:00";
                    backupStopTime = "23:59";
                }
                if (backupDay == null)
                    backupDay = "1,2,3,4,5,6,7";
                if (backupStartTime == null)
                    backupStartTime = "00:00";
                if (backupStopTime == null)
                    backupStopTime = "23:59";

                CURVKey.Close();
                CURVKey = null;

                // DayOfWeek numbers Sunday 0, and moving it to 7 gives Monday to Sunday as 1 to 7,
                // the numbering backupDay uses.
                string currentDay = Convert.ToString((int)DateTime.Now.DayOfWeek);
                if (currentDay == "0")
                    currentDay = "7";

                // The {0:00} format zero-pads each part, so 9:05 becomes "09:05" and compares
                // correctly against stored times.
                string currentTime = String.Format("{0:00}", DateTime.Now.Hour) + ":" + String.Format("{0:00}", DateTime.Now.Minute);

                // Covers a window whose stop is not after its start, such as 22:00 to 06:00. A
                // time strictly between stop and start, such as 12:00, returns true when
                // backupDay contains yesterday (1 to 7), whose window has ended.
                if (String.Compare(backupStopTime, backupStartTime) <= 0)
                {
                    if ( (String.Compare(currentTime, backupStopTime) > 0 && String.Compare(currentTime, backupStartTime) < 0) )
                    {
                        // Moves back one day in the same 1 to 7 scheme. Sunday (0) becomes -1 and
                        // then 6, Saturday. Monday (1) becomes 0 and then 7, Sunday.
                        int dayToInt = (int)DateTime.Now.DayOfWeek - 1;
                        if (dayToInt == -1)
                            dayToInt = 6;
                        if (dayToInt == 0)
                            dayToInt = 7;
                        if (backupDay.Contains(Convert.ToString(dayToInt)))
                        {
                            return true;
                        }
                    }
                }

                // A window within one day has ended once the current time is past its stop time.
                if (String.Compare(backupStopTime, backupStartTime) > 0 && String.Compare(currentTime, backupStopTime) > 0)
                {
                    retVal = true;
                }

                // The result is also true when today's number is absent from backupDay. Contains
                // is a substring test, which works because day numbers are single digits.
                if (!backupDay.Contains(currentDay))
                {
                    retVal = true;
                }

            }
            return retVal;
        }

        /// <summary>
        /// Returns the named BackupSetting value, or null when it is missing.
        /// </summary>
        private string getAutomation(string type)
        {
            string tempString;
            RegistryKey CURVKey;
            CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            tempString = (string)CURVKey.GetValue(type);
            CURVKey.Close();
            CURVKey = null;
            return tempString;
        }

        /// <summary>
        /// Walks up the parent folders until a parent equals bigPackerPath exactly, and returns the
        /// name of the entry directly under it. For bigPackerPath D:\BP,
        /// D:\BP\m42\BigPackerData\f.bin gives "m42". A trailing separator or a difference in case
        /// never matches, and the walk then ends at the root or after 100 levels with "".
        /// </summary>
        public string findBigPackerMessageIDFromPath(string path, string bigPackerPath)
        {
            for (int i = 0; i < 100; i++)
            {
                if (Path.GetDirectoryName(path) == bigPackerPath)
                {
                    return Path.GetFileName(path);
                }
                path = Path.GetDirectoryName(path);
            }
            return "";
        }

        /// <summary>
        /// Sends the whole file in one multipart/form-data POST. Each querystring entry is sent as
        /// a form field, followed by the file part named fileFormName. The part's file name comes
        /// from the fileName field, not from uploadfile. It returns the reply text, or null when
        /// originalFilePath disappears or any exception occurs.
        /// </summary>
        public string UploadFileEx(string uploadfile, string url, string fileFormName, string contenttype, NameValueCollection querystring, CookieContainer cookies)
        {

            try
            {
                if ((fileFormName == null) ||
                        (fileFormName.Length == 0))
                {
                    fileFormName = "file";
                }

                if ((contenttype == null) ||
                        (contenttype.Length == 0))
                {
                    contenttype = "application/octet-stream";
                }

                string querystrings = "?";
                if (querystring != null)
                {
                    foreach (string key in querystring.Keys)
                    {
                        querystrings = querystrings + key + "=" + querystring.Get(key) + "&";
                    }
                }
                Uri target = new Uri(url);

                // The boundary is ten dashes followed by the current tick count in lower-case hex,
                // so a tick count of 255 would give "ff".
                string boundary = "----------" + DateTime.Now.Ticks.ToString("x");
                System.Net.HttpWebRequest webrequest = (System.Net.HttpWebRequest)
                System.Net.WebRequest.Create(target);
                webrequest.CookieContainer = cookies;
                webrequest.ContentType = "multipart/form-data; boundary=" + boundary;
                webrequest.Method = "POST";
                webrequest.Timeout = -1;

                int iSpeed = 0;
                string strUseProxy = "";
                string strUid = "";
                string strPassword = "";
                string strHostURL = "";
                string strPort = "";
                string strDomain = "";

                RegistryKey CURVKey;
                CURVKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                try
                {
                    iSpeed = System.Convert.ToInt32((string)CURVKey.GetValue("UploadSpeedInKbps"));
                    strUseProxy = (string)CURVKey.GetValue("UseProxy");
                    strUid = (string)CURVKey.GetValue("ProxyUID");
                    strPassword = (string)CURVKey.GetValue("ProxyPassword");
                    strHostURL = (string)CURVKey.GetValue("ProxyUrl");
                    strPort = (string)CURVKey.GetValue("ProxyPort");
                }
                catch (Exception ee)
                {
                    iSpeed = 0;
                    strUseProxy = "N";
                    strUid = "";
                    strPassword = "";
                    strHostURL = "";
                    strPort = "";
                }
                if (strUseProxy == "Y")
                {
                    System.Net.ServicePointManager.Expect100Continue = false;
                    string url2 = "http://" + strHostURL + ":" + strPort + "/";
                    WebProxy myProxy = new WebProxy(url2);
                    if (strUid.Length > 0)
                    {
                        System.Net.NetworkCredential myCred = new System.Net.NetworkCredential(strUid, strPassword);
                        if (strDomain.Length > 0)
                        {
                            myCred.Domain = strDomain;
                        }
                        myProxy.Credentials = myCred;
                    }
                    webrequest.Proxy = myProxy;
                }
                else if (strUseProxy == "A")
                {
                    int proxyEnable = 0;
                    string proxyServer = "";
                    RegistryKey IE_CURVKey;
                    IE_CURVKey = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        proxyEnable = (int)IE_CURVKey.GetValue("ProxyEnable");
                        proxyServer = (string)IE_CURVKey.GetValue("ProxyServer");

                        string[] strs = proxyServer.Split(new char[] { ';' });
                        for (int i = 0; i < strs.Length; i++)
                        {
                            if (strs[i].IndexOf("http=") >= 0)
                            {
                                proxyServer = strs[i].Substring(strs[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception ee)
                    {
                        proxyEnable = 0;
                        proxyServer = "";
                    }
                    if (proxyEnable == 1)
                    {
                        System.Net.ServicePointManager.Expect100Continue = false;
                        System.Net.WebProxy myProxy = new WebProxy(proxyServer);
                        myProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        webrequest.Proxy = myProxy;
                    }
                    else
                        webrequest.Proxy = null;
                }
                else
                    webrequest.Proxy = null;


                // Build up the post message header

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                if (querystring != null)
                {
                    foreach (string key in querystring.Keys)
                    {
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
                sb.Append(fileName);
                sb.Append("\"");
                sb.Append("\r\n");
                sb.Append("Content-Type: ");
                sb.Append(contenttype);
                sb.Append("\r\n");
                sb.Append("\r\n");

                String postHeader = sb.ToString();
                byte[] postHeaderBytes = System.Text.Encoding.UTF8.GetBytes(postHeader);

                // Build the trailing boundary string as a byte array

                byte[] boundaryBytes = System.Text.Encoding.ASCII.GetBytes("\r\n--" + boundary + "\r\n");
                // Create and open the file

                FileStream fs = new FileStream(uploadfile, FileMode.Open,
                                FileAccess.Read);

                // The declared length must equal the bytes written: the UTF-8 header, the whole
                // file and the trailing boundary. A non-ASCII file name therefore counts bytes,
                // not characters.
                long length = postHeaderBytes.Length + fs.Length + boundaryBytes.Length;
                webrequest.ContentLength = length;

                Stream requestStream = webrequest.GetRequestStream();

                requestStream.Write(postHeaderBytes, 0, postHeaderBytes.Length);

                byte[] buffer = new Byte[Math.Min(4096, fs.Length)];
                int bytesRead = 0;
                int percentComplete = 0;
                int totalBytes = 0;
                int lastReadCount = 0;
                while ((bytesRead = fs.Read(buffer, 0, buffer.Length)) != 0)
                {
                    totalBytes += bytesRead;

                    // Like UploadBinaryFile, it checks about every 100 KB that originalFilePath
                    // still exists and returns null when it is gone.
                    if (totalBytes - lastReadCount > 102400)
                    {
                        lastReadCount = totalBytes;
                        if (!System.IO.File.Exists(originalFilePath))
                        {
                            return null;
                        }
                    }
                    requestStream.Write(buffer, 0, bytesRead);
                    percentComplete = Convert.ToInt32((totalBytes * 100) / fs.Length);

                    CURVKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);

                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", totalBytes.ToString());

                    // Every non-backup upload reports under OnProcessingMySyncFolderFile, without
                    // the folder-prefix test that UploadBinaryFile applies.
                    if (isBackup)
                    {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", totalBytes.ToString());
                    }
                    else
                    {
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", totalBytes.ToString());
                    }
                }

                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);

                System.Net.WebResponse response = webrequest.GetResponse();
                System.IO.Stream s = response.GetResponseStream();
                System.IO.StreamReader sr = new System.IO.StreamReader(s);

                percentComplete = 100;

                fs.Close();
                CURVKey.Close();
                CURVKey = null;
                return sr.ReadToEnd();
            }
            catch (Exception ex)
            {
                // Any failure, including the request or the reply, sets progressValue to 100 and
                // returns null.
                progressValue = 100;
                return null;
            }


        }

        /// <summary>
        /// Reloads the fnormal configuration when config is not normal or no logger is set. Only
        /// the exact type "Error" logs at Error level, and "INFO" logs at Info. Anything else,
        /// including "ERROR", logs at Info with the type as a prefix, such as "ERROR init error:…".
        /// Every exception is swallowed so logging never interrupts an upload.
        /// </summary>
        private void debugLog(string type, string strLog)
        {
            try
            {
                if (config != LOGCONFIG.normal || log_net == null)
                {
                    log4net.Config.XmlConfigurator.Configure(fnormal);
                    config = LOGCONFIG.normal;
                }

                switch (type)
                {
                    case ("Error"):
                        log_net.Error(strLog);
                        break;
                    case ("INFO"):
                        log_net.Info(strLog);
                        break;
                    default:
                        log_net.Info(type + " " + strLog);
                        break;
                }
            }
            catch { ; }


        }
    }
}
