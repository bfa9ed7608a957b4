/*
 * Keeps the session and device state for one user of a remote folder service and exchanges XML
 * envelopes with its relay URLs. postData is the single request path: the other methods build an
 * envelope from fields such as tokenString, etagString, userID and ComputerSeq, send it, and
 * branch on the `<status>` code found in the reply text. Folder lookups and creates store the
 * returned scrip value back into etagString, and later envelopes send it again. Proxy,
 * upload-speed and version settings are read from the current user's registry key, while status
 * text, counters and flags are written to per-user BackupSetting, Stat and File subkeys. A
 * one-second timer runs while a request is in flight so a tray-status timestamp keeps moving.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Timers;
using System.Xml;
using log4net;
using log4net.Config;
using Microsoft.Win32;
using Obsaza.Utility;

namespace RalvoRio.Yostore
{
    internal partial class BulkProcess
    {
        /// <summary>
        /// Windows shell change-notification entry point, imported from shell32 with the string
        /// item marshalled as a UTF-16 pointer.
        /// </summary>
        [DllImport("shell32.dll")]
        public static extern void SHChangeNotify(HChangeNotifyEventID eventID, HChangeNotifyFlags flags, [MarshalAs(UnmanagedType.LPWStr)] string dwItem1, IntPtr item2);

        /// <summary>
        /// Static prefix for the log directory and the log config file names, shared by every
        /// instance; the constructor prepends it to each of those names.
        /// </summary>
        private static string logpath;
        private static ILog log_net;
        private FileInfo fnormal;
        private FileInfo backup;
        private FileInfo sync;
        private LOGCONFIG config;
        public bool triggerBackupStatus;
        /// <summary>
        /// The lock objects are static, so one lock is shared by every BulkProcess instance in the
        /// process.
        /// </summary>
        private static object locker1 = new object();
        private static object locker3 = new object();
        private static object lockerBigPacker = new object();
        private static object lockerCalendar = new object();
        private static object lockerBookmark = new object();
        private static object lockerBackupNow = new object();
        /// <summary>
        /// The three lastAction fields describe the previous completed request (end time in seconds
        /// since 1970, duration in milliseconds, request body length), and postData sends them in
        /// the next request's Cookie header.
        /// </summary>
        private long lastActionTime;
        private long lastActionDelta;
        private long lastActionLength;

        public string ComputerSeq;
        public int packageQuota;
        public int usedQuota;
        public bool uploadingFlag;
        public string encryptedUserID;
        public int specialFolderListCount;
        public int backupFolderListCount;
        public int backupExcludeFolderListCount;
        public string BackupFolderName;
        /// <summary>
        /// Starts true.
        /// </summary>
        private bool multi_retry = true;
        public string strError200MSG;
        public string triggerfullPath = "";
        public string triggerParentFolderID = "";
        /// <summary>
        /// Turned on at the start of postData and off on each of its return paths; while enabled it
        /// rewrites the SystemTrayStatus timestamp once a second.
        /// </summary>
        private System.Timers.Timer postTimer;
        private int triggerMainSyncUploadFileCount;
        /// <summary>
        /// Resolves under the roaming application-data folder of the current user.
        /// </summary>
        private string trunkFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\Briveria WebStorage\\UNIQUE";
        /// <summary>
        /// Takes only the drive letter of the application-data path and adds ":\aws". With
        /// application data on drive D this gives "D:\aws".
        /// </summary>
        private string mirrorFolderPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":\\aws";

        public int scanMainSyncUploadFileCount;
        public int scanMainSyncDownloadFileCount;
        public bool isBackupNowItem;

        /// <summary>
        /// Not created by the constructor, so it stays null until assigned elsewhere.
        /// </summary>
        public List<string> lostFileList;

        private bool dropDeleteProcess;
        public bool dropTriggerProcess;
        public bool syncFromServerinProcess;
        public bool dropSyncFromServer;
        private Obsaza.Utility.SimpleEncrypt enc;

        /// <summary>
        /// Unix epoch with an unspecified Kind. Both UTC and local times are subtracted from it in
        /// this class.
        /// </summary>
        private DateTime unix_start_time = new DateTime(1970, 1, 1);
        public string logit;
        public string logPath;
        public string versionString;
        public string serviceGatewayURL;
        public string servicePortalURL;
        public string fileRelayURL;
        public string infoRelayURL;
        public string webRelayURL;
        public string userID;
        public string userPassword;
        public string userLanguage;
        public string userEmail;
        public string encryptedAPI;
        public string tokenString;
        public string etagString;
        public string packageDisplay;
        public string maxfilesize;
        public string proxyIP;
        public string proxyPort;
        public string proxyID;
        public string proxyPassword;
        public string proxyDomain;
        public string enableProxy;
        public string sequenceID;
        public string stringProgKey;
        private string lastChangeSeq;
        private string currentChangeSeq;
        private string mainSyncFolderID;
        public string mainSyncFolderPath;
        private string lastActionCommand;
        public string eth0MACAddress;
        public string stringUUID;
        public string stringManufacturer;
        public string stringProductName;
        public string stringSystemSerialNumber;
        public string strOS;
        public string downloadTempPath;
        public string uploadTempPath;
        public string[] specialFolderLastChangeSeq;
        public string[] specialFolderIDList;
        public string[] specialFolderDisplayList;
        public string[] specialFolderLocalPathList;
        public string[] backupFolderLastChangeSeq;
        public string[] backupFolderIDList;
        public string[] backupFolderDisplayList;
        public string[] backupFolderLocalPathList;
        public string[] backupExcludeFolderLastChangeSeq;
        public string[] backupExcludeFolderIDList;
        public string[] backupExcludeFolderDisplayList;
        public string[] backupExcludeFolderLocalPathList;
        public string PCFolderID;
        public string lasterror;
        public string mainSyncFolder;
        public string MSG1;
        public string MSG2;
        public string MSG3;
        public string MSG4;
        public string MSG5;
        public string MSG6;
        public string MSG_Normal_CurrentPackage;
        public string MSG_Normal_CurrentPackage1;
        public string MSG_Normal_CurrentPackage2;
        private int realTrunkSize;

        /// <summary>
        /// Sets each string field to a known value so later concatenations into envelopes and
        /// headers start from text. Logging is configured from the awsservice.config file, and the
        /// install version is read from the registry.
        /// </summary>
        public BulkProcess()
        {
            logit = "";
            logPath = "";
            versionString = "";
            serviceGatewayURL = "";
            servicePortalURL = "";
            fileRelayURL = "";
            infoRelayURL = "";
            webRelayURL = "";
            userID = "";
            userPassword = "";
            userLanguage = "";
            userEmail = "";
            // "1" and "0" defaults. postData overwrites enableProxy from the registry on each
            // call.
            encryptedAPI = "1";
            tokenString = "";
            etagString = "";
            packageDisplay = "";
            maxfilesize = "";
            proxyIP = "";
            proxyPort = "";
            proxyID = "";
            proxyPassword = "";
            proxyDomain = "";
            enableProxy = "0";
            // Default sequence ID. postData does not read it: GetSID picks the sid from the backup
            // flag.
            sequenceID = "10001";
            stringProgKey = "";
            lastChangeSeq = "";
            currentChangeSeq = "";
            mainSyncFolderID = "";
            mainSyncFolderPath = "";
            lastActionCommand = "";
            eth0MACAddress = "";
            stringUUID = "";
            stringManufacturer = "";
            stringProductName = "";
            stringSystemSerialNumber = "";
            strOS = "";
            downloadTempPath = "";
            uploadTempPath = "";
            // Fixed capacity of 100 entries per list. The matching *ListCount fields say how many
            // entries are in use, and loops such as updateRuleStatValue stop at those counts.
            specialFolderLastChangeSeq = new string[100];
            specialFolderIDList = new string[100];
            specialFolderDisplayList = new string[100];
            specialFolderLocalPathList = new string[100];
            backupFolderLastChangeSeq = new string[100];
            backupFolderIDList = new string[100];
            backupFolderDisplayList = new string[100];
            backupFolderLocalPathList = new string[100];
            backupExcludeFolderLastChangeSeq = new string[100];
            backupExcludeFolderIDList = new string[100];
            backupExcludeFolderDisplayList = new string[100];
            backupExcludeFolderLocalPathList = new string[100];
            PCFolderID = "";
            lasterror = "";
            mainSyncFolder = "";

            MSG1 = "";
            MSG2 = "";
            MSG3 = "";
            MSG4 = "";
            MSG5 = "";
            MSG6 = "";
            MSG_Normal_CurrentPackage = "";
            MSG_Normal_CurrentPackage1 = "";
            MSG_Normal_CurrentPackage2 = "";
            realTrunkSize = 256;
            enc = new Obsaza.Utility.SimpleEncrypt();
            // The LogPath property is set before XmlConfigurator.Configure runs, so any pattern in
            // the config that reads it sees the value.
            GlobalContext.Properties["LogPath"] = logpath + "Logs";
            // Three config files are described, but only fnormal is applied here, matching config
            // = LOGCONFIG.normal.
            fnormal = new FileInfo(logpath + "awsservice.config");
            backup = new FileInfo(logpath + "backuplog.config");
            sync = new FileInfo(logpath + "synclog.config");
            XmlConfigurator.Configure(fnormal);
            log_net = LogManager.GetLogger("BulkProcess");
            config = LOGCONFIG.normal;

            // Interval 1000 ms. The timer is only created and wired here, not started; postData
            // enables it per request.
            postTimer = new System.Timers.Timer();
            postTimer.Elapsed += new ElapsedEventHandler(postTimer_Tick);
            postTimer.Interval = 1000;
            strOS = Obsaza.Utility.OSInfo.GetOSCode().ToString();
            // Keeps only the text before the first double space (manufacturer) or single space
            // (serial, product). For example, "Model X 15" becomes "Model".
            int pos = stringManufacturer.IndexOf("  ");
            if (pos >= 0)
            {
                stringManufacturer = stringManufacturer.Substring(0, pos);
            }
            pos = stringSystemSerialNumber.IndexOf(" ");
            if (pos >= 0)
            {
                stringSystemSerialNumber = stringSystemSerialNumber.Substring(0, pos);
            }
            pos = stringProductName.IndexOf(" ");
            if (pos >= 0)
            {
                stringProductName = stringProductName.Substring(0, pos);
            }
            // CreateSubKey opens the key, creating it if missing. Any registry failure is
            // swallowed and leaves versionString as "". A missing Version value makes it null,
            // which concatenates as empty text in the Cookie header.
            RegistryKey regKey;
            try
            {
                regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                versionString = (string)regKey.GetValue("Version");
                regKey.Close();
                regKey = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread from System.Timers.Timer. It stamps the current local time
        /// with zero-padded fields, so 9:05:03 on the fifth of March is written as "…/03/05
        /// 09:05:03".
        /// </summary>
        private void postTimer_Tick(object sender, ElapsedEventArgs e)
        {
            DateTime registrationRunTime;
            registrationRunTime = DateTime.Now;
            RegistryKey key;
            key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
            key.SetValue("SystemTrayStatus", registrationRunTime.ToString("yyyy/MM/dd HH:mm:ss"));
            key.Close();
            key = null;
        }

        /// <summary>
        /// Finds the server ID of the folder named currentFolderName under parentFolderID, and
        /// creates it when the lookup does not return a folder. It returns the ID. It returns "" on
        /// an auth error (status 2), on an unexpected status, or when create is refused (2 or 218).
        /// It returns "NETWORK_ERROR" if all 50 attempts hit network or XML errors. When no ID was
        /// parsed, it returns the type text from the lookup instead.
        /// </summary>
        public string getCurrentFolderID(string currentFolderName, string parentFolderID, bool isBackup)
        {
            string currentFolderID;
            currentFolderID = "";
            string type;
            type = "";
            string tempStatus;
            tempStatus = "";
            XmlDocument xmlDoc;
            XmlNodeList nodeList;
            nodeList = null;
            // The parent ID "system.notfund" is rejected before any request is sent.
            if (parentFolderID == "system.notfund")
            {
                debugLog("ERROR", "getCurrentFolderID(): invalid parentFolderID");
                return currentFolderID;
            }
            // Up to 50 passes with 5-second sleeps between failed ones, so a persistent network
            // error can block the caller for roughly four minutes or more.
            for (int i = 0; i < 50; i++)
            {
                // A fresh document each pass: a network error drops the last one.
                xmlDoc = new XmlDocument();
                string returnData;
                // The folder name is Base64-encoded before it goes into the envelope, so
                // characters such as < or & in the name do not break the XML.
                returnData = postData(infoRelayURL + "/find/propfind/", "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><parent>" + parentFolderID + "</parent><find>" + SimpleBase64.Encode(currentFolderName) + "</find><type>system.folder</type></propfind>", true);
                // The substring checks include the closing tag, so "<status>2</status>" does not
                // match a reply carrying "<status>200</status>" or "<status>218</status>".
                if (returnData.IndexOf("<status>2</status>") != -1)
                {
                    debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                    // On status 2, postData has already cleared the stored token. This call clears
                    // it again before giving up.
                    setToken("");
                    xmlDoc = null;
                    return "";
                }
                else if (returnData.IndexOf("<status>999</status>") != -1)
                {
                    debugLog("Error", "getCurrentFolderID: Unexcepted Network Error.");
                    xmlDoc = null;
                    currentFolderID = "NETWORK_ERROR";
                    Thread.Sleep(5000);
                    continue;
                }
                else if (returnData.IndexOf("<status>0</status>") == -1)
                {
                    debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                    xmlDoc = null;
                    return "";
                }
                else
                {
                    try
                    {
                        xmlDoc.LoadXml(returnData);
                        nodeList = xmlDoc.SelectNodes("propfind");
                        // The reply's scrip replaces etagString, so the next envelope, including
                        // the create below, carries the new value.
                        etagString = nodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                        type = nodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                        // Current UTC time as whole seconds since 1970. The create envelope sends
                        // it as the creation, access and write time.
                        tempStatus = Convert.ToString(Convert.ToUInt64((DateTime.UtcNow - unix_start_time).TotalSeconds));
                    }
                    catch (Exception)
                    {
                        debugLog("Error", "getCurrentFolderID: Invalid XML.");
                        xmlDoc = null;
                        currentFolderID = "NETWORK_ERROR";
                        Thread.Sleep(5000);
                        continue;
                    }
                    // Only a reply typed system.folder is treated as found. Any other type leads
                    // to a create request.
                    if (type == "system.folder")
                    {
                        currentFolderID = nodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                    }
                    else
                    {
                        string tempComputerSeq;
                        // Backup folders carry a computerseq element, so the server ties the
                        // folder to this computer.
                        if (isBackup)
                        {
                            tempComputerSeq = "<computerseq>" + ComputerSeq + "</computerseq>";
                        }
                        else
                        {
                            tempComputerSeq = "";
                        }
                        string currentFolderAttribute;
                        currentFolderAttribute = "";
                        DirectoryInfo di;
                        di = new DirectoryInfo(currentFolderName);
                        // Attributes are read from a DirectoryInfo built from the bare folder
                        // name, so that name is resolved against the process's current directory.
                        // A flags value such as "Directory, Hidden" is lower-cased to "directory,
                        // hidden".
                        currentFolderAttribute = di.Attributes.ToString().ToLower();
                        di = null;
                        returnData = postData(infoRelayURL + "/folder/create/", "<create><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><parent>" + parentFolderID + "</parent>" + tempComputerSeq + "<display>" + SimpleBase64.Encode(currentFolderName) + "</display><isencrypted>0</isencrypted><issharing>0</issharing><attribute><creationtime>" + tempStatus + "</creationtime><lastaccesstime>" + tempStatus + "</lastaccesstime><lastwritetime>" + tempStatus + "</lastwritetime><finfo>" + currentFolderAttribute + "</finfo></attribute></create>", true);
                        if (returnData.IndexOf("<status>2</status>") != -1)
                        {
                            xmlDoc = null;
                            return "";
                        }
                        else if (returnData.IndexOf("<status>218</status>") != -1)
                        {
                            if (isBackup && !CheckPCFolder())
                            {
                                PCFolderNotExist();
                            }
                            xmlDoc = null;
                            return "";
                        }
                        else if (returnData.IndexOf("<status>999</status>") != -1)
                        {
                            debugLog("Error", "getCurrentFolderID: Unexcepted Network Error on /folder/create. " + currentFolderName);
                            xmlDoc = null;
                            currentFolderID = "NETWORK_ERROR";
                            Thread.Sleep(5000);
                            continue;
                        }
                        // A create reply that cannot be parsed is only logged. currentFolderID
                        // then keeps its prior value: "" from the start ends the loop, and
                        // "NETWORK_ERROR" from an earlier pass causes another sleep and retry.
                        try
                        {
                            xmlDoc.LoadXml(returnData);
                            nodeList = xmlDoc.SelectNodes("create");
                            etagString = nodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            currentFolderID = nodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                        }
                        catch
                        {
                            debugLog("Error", "getCurrentFolderID: Invalid XML format.");
                        }
                    }
                    if (currentFolderID != "NETWORK_ERROR")
                    {
                        break;
                    }
                    Thread.Sleep(5000);
                }
            }
            // Example: if the lookup reports a non-folder type and the create reply cannot be
            // parsed on the first pass, currentFolderID is still "", and the caller receives that
            // type string.
            if (currentFolderID == "")
            {
                currentFolderID = type;
            }
            return currentFolderID;
        }

        /// <summary>
        /// Writes the same SystemTrayStatus value as the timer, but without zero padding. 9:05:03
        /// on the fifth of March becomes "…/3/5 9:5:3".
        /// </summary>
        private void updateSystemTrayStatus()
        {
            RegistryKey key;
            key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
            key.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
            key.Close();
            key = null;
        }

        /// <summary>
        /// Chooses the sid cookie value: "10001" for backup traffic and "10010" otherwise.
        /// </summary>
        private string GetSID(bool isBackup)
        {
            if (isBackup)
            {
                return "10001";
            }
            else
            {
                return "10010";
            }
        }

        public string postData(string rUrl, string dataStr, bool isBackup)
        {
            // The sequenceID field is read and then discarded: the sid sent in the cookie comes
            // only from isBackup.
            string sid = sequenceID;
            sid = GetSID(isBackup);
            
            // Enabled before the try block and disabled on each return inside it, so the tray
            // timestamp keeps ticking for the whole request, including slow uploads.
            this.postTimer.Enabled = true;

            int maxUploadRateKbps;
            string returnData;
            maxUploadRateKbps = 0;
            returnData = "";
            DateTime startTime;
            DateTime endTime;
            try
            {
                if (rUrl.StartsWith("http://"))
                {
                    dataStr = this.enc.StringEncrypt(dataStr);
                }
                HttpWebRequest myRequest = (HttpWebRequest)WebRequest.Create(rUrl);
                
                
                // An empty body selects GET. The code below still sets ContentLength and opens a
                // request stream in that case.
                if (dataStr.Length > 0)
                {
                    myRequest.Method = "POST";
                }
                else
                {
                    myRequest.Method = "GET";
                }

                RegistryKey regKey;
                regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                // Browse, getallchangeseq and propfind requests skip this immediate stamp. The
                // timer enabled above can still write one if such a call lasts past a second.
                if (rUrl.IndexOf("/browse") < 0 && rUrl.IndexOf("/getallchangeseq") < 0 && rUrl.IndexOf("/propfind") < 0)
                {
                    regKey.SetValue("SystemTrayStatus", DateTime.Now.Year + "/" + DateTime.Now.Month + "/" + DateTime.Now.Day + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute + ":" + DateTime.Now.Second);
                }
                // A missing or non-numeric UploadSpeedInKbps, or a non-string value, throws. The
                // catch then resets all proxy fields and sets enableProxy to "N", which disables
                // both throttling and the proxy.
                try
                {
                    maxUploadRateKbps = Convert.ToInt32((string)regKey.GetValue("UploadSpeedInKbps"));
                    enableProxy = (string)regKey.GetValue("UseProxy");
                    proxyID = (string)regKey.GetValue("ProxyUID");
                    proxyPassword = (string)regKey.GetValue("ProxyPassword");
                    proxyIP = (string)regKey.GetValue("ProxyUrl");
                    proxyPort = (string)regKey.GetValue("ProxyPort");
                }
                catch (Exception)
                {
                    maxUploadRateKbps = 0;
                    enableProxy = "N";
                    proxyID = "";
                    proxyPassword = "";
                    proxyIP = "";
                    proxyPort = "";
                    debugLog("Error", "postData: Read proxy setting failed.");
                }
                regKey.Close();
                regKey = null;
                // "Y" uses the proxy host and port stored in the registry, with optional
                // credentials. "A" follows the system Internet Settings. Any other value,
                // including null, sends the request without a proxy.
                if (enableProxy == "Y")
                {
                    // Expect100Continue is a process-wide ServicePointManager setting, so turning
                    // it off here affects other requests in the process too.
                    ServicePointManager.Expect100Continue = false;
                    string proxyURL;
                    proxyURL = "http://" + proxyIP + ":" + proxyPort + "/";
                    WebProxy webProxy;
                    webProxy = new WebProxy(proxyURL);
                    if (proxyID.Length > 0)
                    {
                        NetworkCredential proxyCredential;
                        proxyCredential = new NetworkCredential(proxyID, proxyPassword);
                        // proxyDomain is not read from the registry in this method. It is applied
                        // only when some other code has set it.
                        if (proxyDomain.Length > 0)
                        {
                            proxyCredential.Domain = proxyDomain;
                        }
                        webProxy.Credentials = proxyCredential;
                    }
                    myRequest.Proxy = webProxy;
                }
                else if (enableProxy == "A")
                {
                    int rCode;
                    string setProxyIP;
                    rCode = 0;
                    setProxyIP = "";
                    RegistryKey regKey2;
                    regKey2 = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings\\");
                    try
                    {
                        rCode = (int)regKey2.GetValue("ProxyEnable");
                        setProxyIP = (string)regKey2.GetValue("ProxyServer");
                        string[] proxys;
                        // When ProxyServer holds per-scheme entries, the entry with "http=" is
                        // used. For example, "http=proxyhost:8080;https=proxyhost:8443" gives
                        // "proxyhost:8080". A single plain entry is used as it stands.
                        proxys = setProxyIP.Split(';');
                        for (int p = 0; p < proxys.Length; p++)
                        {
                            if (proxys[p].IndexOf("http=") >= 0)
                            {
                                setProxyIP = proxys[p].Substring(proxys[p].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (Exception)
                    {
                        rCode = 0;
                        setProxyIP = "";
                    }
                    // The system proxy is used only when ProxyEnable is 1. A missing value makes
                    // the cast throw, and the catch then turns the proxy off.
                    if (rCode == 1)
                    {
                        ServicePointManager.Expect100Continue = false;
                        WebProxy webProxy2;
                        webProxy2 = new WebProxy(setProxyIP);
                        webProxy2.Credentials = CredentialCache.DefaultNetworkCredentials;
                        myRequest.Proxy = webProxy2;
                    }
                    else
                    {
                        myRequest.Proxy = null;
                    }
                }
                else
                {
                    myRequest.Proxy = null;
                }
                // The cookie reports the previous request's URL, end time, duration and body
                // length, because those fields are only updated after this request's reply
                // arrives. The first request sends empty and zero values.
                myRequest.Headers.Add("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + this.lastActionCommand + ";t=" + this.lastActionTime + ";d=" + this.lastActionDelta + ";l=" + this.lastActionLength + ";c=" + 0 + ";v=" + this.versionString + ";BRIVETIX_MANU=" + this.stringManufacturer + ";BRIVETIX_PROD=" + this.stringProductName + ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " + Convert.ToString(Environment.OSVersion.Version.Minor) + ";sid=" + sid);
                UTF8Encoding encoding;
                encoding = new UTF8Encoding();
                byte[] sourceBytes;
                sourceBytes = encoding.GetBytes(dataStr);
                // ContentLength is the UTF-8 byte count, not dataStr.Length. A body with non-ASCII
                // text has more bytes than characters.
                myRequest.ContentLength = (long)sourceBytes.Length;
                startTime = DateTime.Now;
                Stream postDataStream;
                postDataStream = myRequest.GetRequestStream();
                // The throttle writes in 1024-byte blocks and pauses 1000 / UploadSpeedInKbps ms
                // after each block, using integer division. A setting of 200 gives a 5 ms pause,
                // and any setting above 1000 gives 0 ms, so no pause at all.
                if (maxUploadRateKbps > 0)
                {
                    int chunkSize;
                    chunkSize = maxUploadRateKbps;
                    for (int i = 0; i < sourceBytes.Length; i = i + 1024)
                    {
                        // The last block writes only the remaining bytes. For a 2500-byte body the
                        // writes are 1024, 1024 and 452 bytes.
                        if (sourceBytes.Length - i < 1024)
                        {
                            postDataStream.Write(sourceBytes, i, sourceBytes.Length - i);
                        }
                        else
                        {
                            postDataStream.Write(sourceBytes, i, 1024);
                        }
                        Thread.Sleep(1000 / chunkSize);
                    }
                }
                else
                {
                    postDataStream.Write(sourceBytes, 0, sourceBytes.Length);
                }
                postDataStream.Close();
                WebResponse myResponse;
                myResponse = myRequest.GetResponse();
                StreamReader reader;
                reader = new StreamReader(myResponse.GetResponseStream(), encoding);
                char[] Buffer;
                // The reply is read in 256-character blocks and concatenated until Read returns 0.
                // The buffer is one character longer than the read size.
                Buffer = new char[256 + 1];
                int byteCount;
                byteCount = reader.Read(Buffer, 0, 256);
                while (byteCount > 0)
                {
                    string tempString;
                    tempString = new string(Buffer, 0, byteCount);
                    returnData = returnData + tempString;
                    byteCount = reader.Read(Buffer, 0, 256);
                    tempString = null;
                }
                myResponse.Close();
                endTime = DateTime.Now;
                // The end time is local DateTime.Now measured from the epoch. It feeds the next
                // request's cookie along with the duration in milliseconds.
                this.lastActionTime = Convert.ToInt64((endTime - this.unix_start_time).TotalSeconds);
                this.lastActionDelta = (long)((endTime - startTime).TotalMilliseconds);
                this.lastActionCommand = rUrl;
                // The length recorded is the body's character count after any encryption, not the
                // byte count sent.
                this.lastActionLength = dataStr.Length;
                if (rUrl.StartsWith("http://"))
                {
                    returnData = this.enc.StringDecrypt(returnData);
                }
                encoding = null;
                reader.Close();
                reader = null;
                // Status 200 is read as the folder name being in use by another computer. The
                // stored bubble message is shown, and the caller gets only "<status>200</status>",
                // without the rest of the reply.
                if (returnData.IndexOf("<status>200</status>") != -1)
                {
                    RegistryKey key;
                    // The BackupSetting key is only created or opened and then closed here. No
                    // value under it is changed.
                    key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\BackupSetting");
                    key.Close();
                    key = null;
                    key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
                    key.SetValue("BubbleMessage", strError200MSG);
                    key.Close();
                    key = null;

                    this.debugLog("ERROR", "ComputerSeq Error: Foldername is already in use by other computer.");
                    postTimer.Enabled = false;
                    return "<status>200</status>";
                }
                else if (returnData.IndexOf("<status>241</status>") != -1)
                {
                    RegistryKey key;
                    key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\BackupSetting");
                    key.SetValue("PCOverLimit", "1");
                    key.Close();
                    key = null;

                    this.debugLog("ERROR", "OverLimit: Too many computer.");
                    postTimer.Enabled = false;
                    return "<status>241</status>";
                }
                // lasterror is set for 218 or 224 and is never cleared in this method, so it keeps
                // the last such code across later successful calls. When a reply carries both, 224
                // is the one kept.
                if (returnData.IndexOf("<status>218</status>") != -1)
                {
                    lasterror = "218";
                }
                if (returnData.IndexOf("<status>224</status>") != -1)
                {
                    lasterror = "224";
                }
                // An auth failure clears the stored token in the registry. The reply is still
                // returned so the caller can react to status 2.
                if (returnData.IndexOf("<status>2</status>") != -1)
                {
                    setToken("");
                }
                postTimer.Enabled = false;
                return returnData;
            }
            catch (WebException error)
            {
                postTimer.Enabled = false;
                debugLog("ERROR", "postData WebException error, url = " + rUrl + ", error message = " + error.Message + ", stack trace = " + error.StackTrace);
                return "<status>999</status>";
            }
            catch (Exception error)
            {
                postTimer.Enabled = false;
                debugLog("ERROR", "postData Exception error, url = " + rUrl + ", error message = " + error.Message + ", stack trace = " + error.StackTrace);
                return "<status>999</status>";
            }
        }

        /// <summary>
        /// Loads used and package capacity into usedQuota and packageQuota. An empty sgURL or a 999
        /// reply returns early and leaves both unchanged. Any parse or conversion error, such as a
        /// missing node or a non-integer value, is logged and clears the in-memory tokenString.
        /// </summary>
        public void getAccountInfo(string usr, string token, string sgURL)
        {
            string envelope;
            XmlDocument xmlDoc;
            try
            {
                if (sgURL == "")
                {
                    return;
                }
                string returnData;
                envelope = "<getinfo><token>" + token + "</token><userid>" + usr + "</userid><time>2008/1/1</time></getinfo>";
                // The request goes through postData with the backup sid, so auth-failure and
                // status-flag handling applies here too.
                returnData = this.postData(sgURL + "/member/getinfo/", envelope, true);
                if (returnData.IndexOf("<status>999</status>") != -1)
                {
                    debugLog("Error", "getAccountInfo: Server return 999.");
                    return;
                }
                xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(returnData);
                XmlNodeList nodeList;
                nodeList = xmlDoc.SelectNodes("getinfo");
                XmlNodeList xmlNodes;
                xmlNodes = nodeList.Item(0).SelectNodes("package");
                // Used capacity is a direct child of getinfo, while the quota comes from the first
                // package element's capacity. Both must fit Int32, or the catch clears the token.
                usedQuota = Convert.ToInt32(nodeList.Item(0).SelectNodes("usedcapacity").Item(0).InnerText);
                packageQuota = Convert.ToInt32(xmlNodes.Item(0).SelectNodes("capacity").Item(0).InnerText);
                xmlDoc = null;
            }
            catch (Exception error)
            {
                debugLog("ERROR", "program error, message = " + error.Message + ", stack trace = " + error.StackTrace);
                tokenString = "";
            }
        }

        /// <summary>
        /// Writes the token under the current user's BackupSetting key, encrypted with the same
        /// encryptor as the request bodies. An empty token is stored as an empty string to mark it
        /// cleared.
        /// </summary>
        private void setToken(string token)
        {
            RegistryKey key;
            // The key path includes userID, so calling this before userID is set writes under a
            // path segment built from an empty user ID.
            key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            if (token == "")
            {
                key.SetValue("Token", "");
            }
            else
            {
                key.SetValue("Token", enc.StringEncrypt(token));
            }
            key.Close();
            key = null;
        }

        /// <summary>
        /// Writes a named status string under the per-user Stat key. Registry errors are swallowed,
        /// so the call never throws.
        /// </summary>
        private void setStatus(string type, string status)
        {
            try
            {
                RegistryKey key;
                key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");

                if (status == "")
                {
                    key.SetValue(type, "");
                }
                else
                {
                    key.SetValue(type, status);
                }
                key.Close();
                key = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Stores a named value under File\&lt;key&gt; for the current user. This is a different
        /// branch from addOnProcessingFileValue, which writes under Stat\&lt;key&gt;.
        /// </summary>
        private void updateOnProcessingFileValue(string key, string name, string value)
        {
            RegistryKey regKey;
            regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\File\\" + key);
            if( value == "" ) {
                regKey.SetValue(name, "");
            } else {
                regKey.SetValue(name, value);
            }
            regKey.Close();
            regKey = null;
        }

        /// <summary>
        /// Returns the named BackupSetting value, or null when it is missing. A value that is not a
        /// string makes the cast throw out to the caller.
        /// </summary>
        private string getAutomation(string type)
        {
            string status;
            RegistryKey key;
            key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            status = (string)key.GetValue(type);
            key.Close();
            key = null;
            return status;
        }

        /// <summary>
        /// Records the BackupFirstRun marker in the per-user Stat key. Unlike setStatus, errors
        /// here are not caught.
        /// </summary>
        private void setBackupFirstRun(string status)
        {
            RegistryKey key;
            key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");

            if (status == "")
            {
                key.SetValue("BackupFirstRun", "");
            }
            else
            {
                key.SetValue("BackupFirstRun", status);
            }
            key.Close();
            key = null;
        }

        /// <summary>
        /// Writes a bandwidth figure straight into the Stat key. The caller supplies it already as
        /// text.
        /// </summary>
        private void setBandWidth(string key, string value)
        {
            RegistryKey regKey;
            regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
            regKey.SetValue(key, value);
            regKey.Close();
            regKey = null;
        }

        /// <summary>
        /// Overwrites a statistic stored under the root folder that contains path. The Stat subkey
        /// name is that root path with backslashes replaced by underscores, so "D:\Data\Photos"
        /// becomes "D:_Data_Photos". Errors are logged and swallowed.
        /// </summary>
        private void updateRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey regKey;
                string triggerBasePath = "";
                // The main sync folder is checked first. If mainSyncFolderPath is "", every path
                // starts with it, so all statistics land under the empty-root name and the lists
                // below are never searched.
                if (path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                {
                    triggerBasePath = this.mainSyncFolderPath;
                }
                if (triggerBasePath == "")
                {
                    // Special folders are checked before backup folders, and the first match wins.
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        string lookatme = specialFolderLocalPathList[i];
                        // A separator is added only for folders that exist, so "D:\Data" does not
                        // claim "D:\Data2\x.txt". For a folder that no longer exists, the bare
                        // prefix is compared.
                        if (Directory.Exists(lookatme))
                        {
                            lookatme += Path.DirectorySeparatorChar;
                        }
                        if (path.ToLower().StartsWith(lookatme.ToLower()))
                        {
                            triggerBasePath = specialFolderLocalPathList[i];
                            break;
                        }
                    }
                }
                if (triggerBasePath == "")
                {
                    for (int j = 0; j < backupFolderListCount; j++)
                    {
                        string lookatme = backupFolderLocalPathList[j];
                        if (Directory.Exists(lookatme))
                        {
                            lookatme += Path.DirectorySeparatorChar;
                        }
                        if (path.ToLower().StartsWith(lookatme.ToLower()))
                        {
                            triggerBasePath = backupFolderLocalPathList[j];
                            break;
                        }
                    }
                }
                // When no root matches, triggerBasePath stays "" and an empty name is appended to
                // the Stat path.
                regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\Stat\\" + triggerBasePath.Replace("\\", "_"));
                regKey.SetValue(key, Convert.ToString(value));
                regKey.Close();
                regKey = null;
            }
            catch (Exception error)
            {
                this.debugLog("Error", "updateRuleStatValue: Unexpected error. " + error.Message);
            }
        }

        /// <summary>
        /// Adds value to a statistic stored under the root folder containing path, with the same
        /// root search as updateRuleStatValue. An empty path goes straight to the empty root name.
        /// </summary>
        private void addRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey regKey;
                long number;
                long result;
                string triggerBasePath = "";
                if (path != "")
                {
                    if (path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                    {
                        triggerBasePath = this.mainSyncFolderPath;
                    }
                    if (triggerBasePath == "")
                    {
                        for (int i = 0; i < specialFolderListCount; i++)
                        {
                            string lookatme = specialFolderLocalPathList[i];
                            if (Directory.Exists(lookatme))
                            {
                                lookatme += Path.DirectorySeparatorChar;
                            }
                            if (path.ToLower().StartsWith(lookatme.ToLower()))
                            {
                                triggerBasePath = specialFolderLocalPathList[i];
                                break;
                            }
                        }
                    }
                    if (triggerBasePath == "")
                    {
                        for (int j = 0; j < backupFolderListCount; j++)
                        {
                            string lookatme = backupFolderLocalPathList[j];
                            if (Directory.Exists(lookatme))
                            {
                                lookatme += Path.DirectorySeparatorChar;
                            }
                            if (path.ToLower().StartsWith(lookatme.ToLower()))
                            {
                                triggerBasePath = backupFolderLocalPathList[j];
                                break;
                            }
                        }
                    }
                }
                else
                {
                    triggerBasePath = "";
                }

                regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\Stat\\" + triggerBasePath.Replace("\\", "_"));
                // A missing value is read as null, and Convert.ToInt64 turns it into 0, so the
                // first add starts from zero. If "1500" is stored and value is 500, "2000" is
                // written back. Stored text that is not a number throws FormatException, which is
                // logged, and the value stays unchanged.
                number = Convert.ToInt64((string)regKey.GetValue(key));
                // This read-add-write is not locked, so two concurrent adds to the same statistic
                // can each read the old number.
                result = number + value;
                regKey.SetValue(key, Convert.ToString(result));
                regKey.Close();
                regKey = null;
            }
            catch (Exception error)
            {
                this.debugLog("Error", "addRuleStatValue: Unexpected error. " + error.Message);
            }
        }

        /// <summary>
        /// Adds to a counter under Stat\&lt;key&gt; by reading it as text, adding, and writing
        /// back. A missing value counts as 0, and errors are logged rather than thrown.
        /// </summary>
        private void addOnProcessingFileValue(string key, string name, long value)
        {
            try
            {
                RegistryKey regKey;
                regKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\Stat\\" + key);
                long number = Convert.ToInt64((string)regKey.GetValue(name));
                long result = number + value;
                regKey.SetValue(name, Convert.ToString(result));
                regKey.Close();
                regKey = null;
            }
            catch (Exception error)
            {
                this.debugLog("Error", "addOnProcessingFileValue: Unexpected error. " + error.Message);
            }
        }

        /// <summary>
        /// Removes a server item by ID and returns "1" when the reply has status 0. It returns "0"
        /// for any other reply, including 999 from a transport failure. With no token it returns ""
        /// without sending a request.
        /// </summary>
        public string deleteFolderFile(string type, string currentID, bool isBackup)
        {
            if (tokenString == "")
            {
                return "";
            }
            // An empty etag is replaced by "system.new" and kept in the field, so later envelopes
            // also send that value.
            if (etagString == "")
            {
                etagString = "system.new";
            }
            string envelope;
            string returnData;
            XmlDocument xmlDoc = new XmlDocument();
            // As with folder creation, backup removals carry this computer's computerseq.
            if (isBackup)
            {
                envelope = "<computerseq>" + ComputerSeq + "</computerseq>";
            }
            else
            {
                envelope = "";
            }
            envelope = "<remove><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid>" + envelope + "<id>" + currentID + "</id><isencrypted>0</isencrypted><issharing>0</issharing></remove>";
            // Only the exact string "FOLDER" selects the folder endpoint. Any other type,
            // including "folder", is sent to the file remove endpoint.
            if (type == "FOLDER")
            {
                returnData = this.postData(infoRelayURL + "/folder/remove/", envelope, isBackup);
            }
            else
            {
                returnData = this.postData(infoRelayURL + "/file/remove/", envelope, isBackup);
            }
            // The reply's scrip is not parsed here, so etagString is left as it was before the
            // call.
            if (returnData.IndexOf("<status>0</status>") != -1)
            {
                return "1";
            }
            return "0";
        }
    }
}
