/*
 * Talks to a remote storage service through XML messages over HTTP and keeps local status in the
 * current user's registry. postData is the single path for every request: it applies the proxy and
 * upload-speed settings from the registry, encrypts plain http traffic, and turns some status
 * codes into registry side effects. getCurrentFolderID, getAccountInfo and deleteFolderFile build
 * request XML from tokenString, etagString and userID, then read the replies. The remaining
 * helpers write tokens, counters and timestamps under per-user registry keys. The logging and the
 * one-second heartbeat timer are set up in the constructor, which must run before postData.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;
using System.Threading;
using System.Xml;
using System.Net;
using System.Web;
using System.Diagnostics;
using Obsaza.Utility;
using System.Xml.XPath;
using System.Timers;

namespace RalvoRio.Yostore
{
    internal partial class BulkProcess
    {
        /// <summary>
        /// Imports the shell32 SHChangeNotify function so the Windows shell can be told about a
        /// change; dwItem1 is marshalled as a wide (UTF-16) string.
        /// </summary>
        [DllImport("shell32.dll", EntryPoint = "SHChangeNotify")]
        public static extern void SHChangeNotify(HChangeNotifyEventID eventID, HChangeNotifyFlags flags,
			[MarshalAs(UnmanagedType.LPWStr)] string dwItem1, IntPtr item2);


        private bool multi_retry = true;

        /// <summary>
        /// Shell change event codes passed as the first argument of SHChangeNotify.
        /// </summary>
        public enum HChangeNotifyEventID
        {
            SHCNE_NONE = 0x00000000,
            SHCNE_CREATE = 0x00000002,
            SHCNE_MKDIR = 0x00000008,
            SHCNE_RMDIR = 0x00000010,
            SHCNE_MEDIAINSERTED = 0x00000020,
            SHCNE_MEDIAREMOVED = 0x00000040,
            SHCNE_RENAMEFOLDER = 0x00020000,
            SHCNE_FREESPACE = 0x00040000,
            SHCNE_ATTRIBUTES = 0x00000800,
            SHCNE_DRIVEADDGUI = 0x00010000,
            SHCNE_ASSOCCHANGED = 0x08000000,
            SHCNE_EXTENDED_EVENT = 0x04000000,
        }

        /// <summary>
        /// Flags for the second argument of SHChangeNotify, describing how the item arguments are
        /// to be read and whether the call waits for the shell.
        /// </summary>
        [Flags]
        public enum HChangeNotifyFlags
        {
            SHCNF_IDLIST = 0x0000,
            SHCNF_PATHA = 0x0001,
            SHCNF_PRINTERA = 0x0002,
            SHCNF_DWORD = 0x0003,
            SHCNF_PATHW = 0x0005,
            SHCNF_PRINTERW = 0x0006,
            SHCNF_FLUSH = 0x1000,
            SHCNF_FLUSHNOWAIT = 0x3000
        }


        /// <summary>
        /// Prefix for the log folder and the log4net config file names. Because it is empty, "Logs"
        /// and the config files resolve against the process working directory.
        /// </summary>
        static string logpath = "";
        static log4net.ILog log_net = null;
        LOGCONFIG config = LOGCONFIG.normal;
        FileInfo fnormal;
        FileInfo backup;
        FileInfo sync;

        /// <summary>
        /// The lock objects are static, so every BulkProcess instance in the process shares them.
        /// </summary>
        static object locker1 = new object();
        static object locker3 = new object();
        static object lockerBigPacker = new object();
        static object lockerCalendar = new object();
        static object lockerBookmark = new object();
        static object lockerBackupNow = new object();

        public string triggerfullPath = "";
        public string triggerParentFolderID = "";
        public bool triggerBackupStatus = false;
        /// <summary>
        /// Folder under the roaming AppData directory.
        /// </summary>
        private string trunkFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + 
										"\\Briveria WebStorage\\UNIQUE";
        private string mirrorFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0,1) + ":\\aws";
        public string logit = "";
        public string logPath = "";
        public string versionString = "";
        public string serviceGatewayURL = "";
        public string servicePortalURL = "";
        public string fileRelayURL = "";
        public string infoRelayURL = "";
        public string webRelayURL = "";

        public string userID = "";
        public string userPassword = "";
        public string userLanguage = "";
        public string userEmail = "";
        public string encryptedAPI = "1";
        public string tokenString = "";
        public string etagString = "";
        public string packageDisplay = "";
        public string proxyIP = "";
        public string proxyPort = "";
        public string proxyID = "";
        public string proxyPassword = "";
        public string proxyDomain = "";
        public string enableProxy = "0";
        /// <summary>
        /// Not used as the request sid: postData overwrites its copy with the value from GetSID.
        /// </summary>
        public string sequenceID = "10001";
        public string stringProgKey = "";
        private string lastChangeSeq = "";
        private string currentChangeSeq = "";
        private string mainSyncFolderID = "";
        public string mainSyncFolderPath = "";

        /// <summary>
        /// Metrics for the most recent completed request. postData fills them after each response
        /// and sends them in the Cookie header of the next request.
        /// </summary>
        private long lastActionTime = 0;
        private long lastActionDelta = 0;
        private long lastActionLength = 0;
        private string lastActionCommand = "";
        /// <summary>
        /// Unix epoch, used to turn DateTime values into whole seconds since 1970.
        /// </summary>
        private System.DateTime unix_start_time = new System.DateTime(1970, 1, 1);

        public string eth0MACAddress = "";
        public string stringUUID = "";
        public string stringManufacturer = "";
        public string stringProductName = "";
        public string stringSystemSerialNumber = "";
        public string strOS = "";
        public string downloadTempPath = "";
        public string uploadTempPath = "";
        private int realTrunkSize = 256;
        public int packageQuota = 0;
        public int usedQuota = 0;
        public bool uploadingFlag = false;
        public string mainSyncFolder = "";
        /// <summary>
        /// Fixed arrays of 100 slots each; only the first specialFolderListCount entries, or the
        /// matching backup count, are read, for example by updateRuleStatValue.
        /// </summary>
        public string[] specialFolderLastChangeSeq = new string[100];
        public string[] specialFolderIDList = new string[100];
        public string[] specialFolderDisplayList = new string[100];
        public string[] specialFolderLocalPathList = new string[100];
        public int specialFolderListCount = 0;
        public string[] backupFolderLastChangeSeq = new string[100];
        public string[] backupFolderIDList = new string[100];
        public string[] backupFolderDisplayList = new string[100];
        public string[] backupFolderLocalPathList = new string[100];
        public int backupFolderListCount = 0;
        public string[] backupExcludeFolderLastChangeSeq = new string[100];
        public string[] backupExcludeFolderIDList = new string[100];
        public string[] backupExcludeFolderDisplayList = new string[100];
        public string[] backupExcludeFolderLocalPathList = new string[100];
        public int backupExcludeFolderListCount = 0;
        public string PCFolderID = "";
        public string lasterror = "";
        private int triggerMainSyncUploadFileCount = 0;
        public int scanMainSyncUploadFileCount = 0;
        public int scanMainSyncDownloadFileCount = 0;

        public string MSG1 = "";
        public string MSG2 = "";
        public string MSG3 = "";
        public string MSG4 = "";
        public string MSG5 = "";
        public string MSG6 = "";

        public string ComputerSeq;
        public string encryptedUserID;
        public bool isBackupNowItem = false;
        public string BackupFolderName;
        public string strError200MSG;

        private bool dropDeleteProcess = false;
        public bool dropTriggerProcess = false;

        /// <summary>
        /// Heartbeat timer. postData enables it for the length of each request, so the tray status
        /// timestamp keeps moving while a long upload runs.
        /// </summary>
        System.Timers.Timer postTimer;

        public List<string> lostFileList;

        Obsaza.Utility.SimpleEncrypt enc;
        //-------------------------------------------------
        public BulkProcess()
        {
            // Shared by postData, which encrypts and decrypts plain http traffic, and by setToken,
            // which encrypts the stored token.
            enc = new SimpleEncrypt();

            // log4net reads this global property when the config file refers to it, so it has to
            // be set before Configure is called.
            log4net.GlobalContext.Properties["LogPath"] = logpath + "Logs";

            #region log	
            fnormal = new FileInfo(logpath + "awsservice.config");
            backup = new FileInfo(logpath + "backuplog.config");
            sync = new FileInfo(logpath + "synclog.config");

            // Loads the log4net settings from awsservice.config. The backup and sync FileInfo
            // objects are created here but not applied.
            log4net.Config.XmlConfigurator.Configure(fnormal);
            log_net = log4net.LogManager.GetLogger("BulkProcess");
            config = LOGCONFIG.normal;
            #endregion


            // The timer is created disabled. postData toggles postTimer.Enabled, and each tick
            // runs postTimer_Tick on a thread-pool thread.
            postTimer = new System.Timers.Timer();
            //Hook up timer's elapsed event
            postTimer.Elapsed += new ElapsedEventHandler(postTimer_Tick);
            // Set to 1 second (1000 millisecond) intervals
            postTimer.Interval = 1000;


            strOS = OSInfo.GetOSCode().ToString();
            // Cuts each hardware string at its first double space (manufacturer) or single space
            // (serial, product). For example "Model X" becomes "Model". These values go into the
            // Cookie header.
            int i = stringManufacturer.IndexOf("  ");
            if (i >= 0)
                stringManufacturer = stringManufacturer.Substring(0, i);

            i = stringSystemSerialNumber.IndexOf(" ");
            if (i >= 0)
                stringSystemSerialNumber = stringSystemSerialNumber.Substring(0, i);

            i = stringProductName.IndexOf(" ");
            if (i >= 0)
                stringProductName = stringProductName.Substring(0, i);

            RegistryKey regGWSetting;
            try
            {
                // CreateSubKey opens the key and creates it if it is missing. If no "Version"
                // value exists, GetValue returns null, and any exception is swallowed, leaving
                // versionString unchanged.
                regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                versionString = (string)regGWSetting.GetValue("Version");
                regGWSetting.Close();
                regGWSetting = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs once a second while postData has the timer enabled. It stamps the current local
        /// time as yyyy/MM/dd HH:mm:ss into SystemTrayStatus.
        /// </summary>
        private void postTimer_Tick(object sender, ElapsedEventArgs e)
        {
            RegistryKey regGWSetting;
            System.DateTime now = DateTime.Now;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
            regGWSetting.SetValue("SystemTrayStatus", now.ToString("yyyy/MM/dd HH:mm:ss"));
            regGWSetting.Close();
            regGWSetting = null;
        }

        //-------------------------------------------------
        public string getCurrentFolderID(string currentFolderName, string parentFolderID, bool isBackup)
        {
            // Finds the ID of a child folder by name under parentFolderID and creates the folder
            // on the server when it is not found. It tries at most 50 times and waits 5 seconds
            // after each network or XML failure. It returns the ID, or "" on a login or other
            // error. After 50 network failures it returns "NETWORK_ERROR". If nothing set an ID,
            // it returns the type string reported by propfind.
            string currentFolderID = "";
            string folderAttribute = "";
            string timestamp = "";
            string PostString;
            string returnString;
            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList xmlNodeList = null;
            // "system.notfund" is a marker value for a parent that could not be resolved, so the
            // lookup is refused and "" is returned.
            if (parentFolderID == "system.notfund")
            {
                debugLog("ERROR", "getCurrentFolderID(): invalid parentFolderID");
                return currentFolderID;
            }

            // get folder id
            for (int i = 0; i < 50; i++)
            {
                string contentString;
                string computerSeqString;
                System.IO.DirectoryInfo di;

                PostString = "<propfind><token>" + tokenString +
                                "</token><scrip>" + etagString +
                                "</scrip><userid>" + userID + "</userid>" +
                                "<parent>" + parentFolderID +"</parent>" +
                                "<find>" + SimpleBase64.Encode (currentFolderName) + "</find>" +
                                "<type>system.folder</type></propfind>";

                returnString = this.postData(this.infoRelayURL + "/find/propfind/", PostString, true);
                // These checks test for the full tag, so "<status>2</status>" does not match
                // "<status>200</status>". Status 2 means the login was rejected; postData has
                // already cleared the stored token, and it is cleared again here.
                if (returnString.IndexOf("<status>2</status>") != -1)
                {
                    debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                    setToken("");
                    xmlDoc = null;
                    return "";
                }
                // postData returns 999 for any transport exception. The loop waits and retries
                // without reaching the sleep at the bottom of the loop.
                if (returnString.IndexOf("<status>999</status>") != -1)
                {
                    debugLog("Error", "getCurrentFolderID: Unexcepted Network Error.");
                    currentFolderID = "NETWORK_ERROR";
                    Thread.Sleep(5000);
                    continue;
                }
                // Any status other than 0 (success), 2 or 999 ends the lookup at once with "".
                if (returnString.IndexOf("<status>0</status>") == -1)
                {
                    debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                    xmlDoc = null;
                    return "";
                }
                try
                {
                    // The reply's <scrip> replaces etagString, so the next request must carry this
                    // new value. The timestamp is taken now for use as the creation and access
                    // times if the folder has to be created.
                    xmlDoc.LoadXml(returnString);
                    xmlNodeList = xmlDoc.SelectNodes("propfind");
                    etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                    folderAttribute = xmlNodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                    timestamp = Convert.ToString(Convert.ToUInt64(
                        (DateTime.UtcNow - unix_start_time).TotalSeconds));
                }
                catch (System.Exception ex)
                {
                    debugLog("Error", "getCurrentFolderID: Invalid XML.");
                    currentFolderID = "NETWORK_ERROR";
                    Thread.Sleep(5000);
                    continue;
                }

                // A type other than "system.folder" means the lookup did not find a folder, so the
                // code falls through to creation. For backups it adds <computerseq> so the folder
                // is tied to this computer.
                if (folderAttribute == "system.folder")
                {
                    currentFolderID = xmlNodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                }
                else
                {
                    // Create folder if expect type folder is not found.
                    if (isBackup)
                        computerSeqString = "<computerseq>" + ComputerSeq + "</computerseq>";
                    else
                        computerSeqString = "";
                    contentString = "";
                    di = new System.IO.DirectoryInfo(currentFolderName);
                    // Resolves currentFolderName as a local path and sends its attributes in lower
                    // case, for example "readonly, directory", as <finfo>.
                    contentString = di.Attributes.ToString().ToLower();
                    di = null;
                    PostString = "<create><token>" + tokenString + 
                                    "</token><scrip>" + etagString +
                                    "</scrip><userid>" + userID + "</userid>" +
                                    "<parent>" + parentFolderID + "</parent>" + 
                                    computerSeqString +
                                    "<display>" + SimpleBase64.Encode (currentFolderName) + "</display>" + 
                                    "<isencrypted>0</isencrypted><issharing>0</issharing>" +
                                    "<attribute><creationtime>" + timestamp + "</creationtime>" +
                                    "<lastaccesstime>" + timestamp + "</lastaccesstime>" +
                                    "<lastwritetime>" + timestamp + "</lastwritetime>" +
                                    "<finfo>" + contentString + "</finfo></attribute></create>";
                    returnString = this.postData(this.infoRelayURL + "/folder/create/", PostString, true);
                    // Status 2 on create ends the lookup with "". postData has already cleared the
                    // token.
                    if (returnString.IndexOf("<status>2</status>") != -1)
                    {
                        xmlDoc = null;
                        return "";
                    }
                    // Status 218 on create is treated as a sign that the computer's folder may be
                    // gone. For backups, PCFolderNotExist is called when CheckPCFolder returns
                    // false. The method then returns "".
                    if (returnString.IndexOf("<status>218</status>") != -1)
                    {
                        // The specified computer folder in sync folder may deleted, 
                        // check specified computer folder in sync folder again.
                        if (isBackup)
                        {
                            if (!CheckPCFolder())
                                PCFolderNotExist();
                        }
                        xmlDoc = null;
                        return "";
                    }
                    // A network failure on create waits and restarts the whole loop, so the next
                    // attempt begins again with propfind.
                    if (returnString.IndexOf("<status>999</status>") != -1)
                    {
                        debugLog("Error", "getCurrentFolderID: Unexcepted Network Error on /folder/create. " +
							    currentFolderName);
                        currentFolderID = "NETWORK_ERROR";
                        Thread.Sleep(5000);
                        continue;
                    }
                    // If the create reply cannot be parsed, the error is only logged.
                    // currentFolderID keeps its earlier value, which is "" on the first pass or
                    // "NETWORK_ERROR" after a retry.
                    try
                    {
                        xmlDoc.LoadXml(returnString);
                        xmlNodeList = xmlDoc.SelectNodes("create");
                        etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                        currentFolderID = xmlNodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                    }
                    catch
                    {
                        debugLog("Error", "getCurrentFolderID: Invalid XML format.");
                    }
                }
                // Only a "NETWORK_ERROR" value left over from an earlier pass reaches this point,
                // and it causes another wait and retry. Any other value, including "", ends the
                // loop.
                if (currentFolderID == "NETWORK_ERROR")
                    Thread.Sleep(5000);
                else
                    break;
            }
            // When no ID was set, the result falls back to the type string from propfind. It can
            // also be "" if nothing was parsed.
            if (currentFolderID == "")
                currentFolderID = folderAttribute;

            return currentFolderID;
        }
        /// <summary>
        /// Writes the local time without zero padding, for example "2024/3/5 9:7:2", into
        /// SystemTrayStatus.
        /// </summary>
        private void updateSystemTrayStatus()
        {
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
            regGWSetting.SetValue("SystemTrayStatus",
                        System.DateTime.Now.Year + "/" +
                        System.DateTime.Now.Month + "/" +
                        System.DateTime.Now.Day + " " +
                        System.DateTime.Now.Hour + ":" +
                        System.DateTime.Now.Minute + ":" +
                        System.DateTime.Now.Second);
            regGWSetting.Close();
            regGWSetting = null;
        }
        /// <summary>
        /// Backup requests use sid "10001" and all other requests use "10010". postData sends this
        /// value in the Cookie header.
        /// </summary>
        private string GetSID(bool isBackup)
        {
            string id = "";
            if (isBackup)
                id = "10001";
            else
                id = "10010";
            return id;
        }
        //------------------------------------------------------------
        public string postData(string rUrl, string dataStr, bool isBackup)
        {
            // The sid chosen by GetSID replaces sequenceID for this request.
            string sid = sequenceID;
            sid = GetSID(isBackup);
            string normalDataStr = dataStr;
            // Starts the one-second heartbeat. Every return path below disables it again,
            // including both exception handlers.
            postTimer.Enabled = true;

            int defaultUploadSpeed = 0;
            string returnStr = "";
            try
            {
                // Only plain http URLs have their body encrypted with SimpleEncrypt. The same test
                // decrypts the reply later.
                if (rUrl.StartsWith("http://"))
                    dataStr = enc.StringEncrypt(dataStr);

                WebRequest req = WebRequest.Create(rUrl);
                // An empty body gives a GET, but the body is still written through
                // GetRequestStream below.
                if (dataStr.Length > 0)
                {
                    req.Method = "POST";
                }
                else
                {
                    req.Method = "GET";
                }

                RegistryKey regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");

                // Requests whose URL contains browse, getallchangeseq or propfind do not update
                // the tray status timestamp. All other requests do.
                if ((rUrl.IndexOf("/browse") < 0) && (rUrl.IndexOf("/getallchangeseq") < 0) && (rUrl.IndexOf("/propfind") < 0))
                {
                    regGWSetting.SetValue("SystemTrayStatus",
                        System.DateTime.Now.Year + "/" +
                        System.DateTime.Now.Month + "/" +
                        System.DateTime.Now.Day + " " +
                        System.DateTime.Now.Hour + ":" +
                        System.DateTime.Now.Minute + ":" +
                        System.DateTime.Now.Second);
                }

                try
                {
                    // Reads the speed limit and proxy settings on each request, so registry
                    // changes apply without a restart. A missing UploadSpeedInKbps gives 0, which
                    // means no limit. Any exception resets all of them and turns the proxy off.
                    defaultUploadSpeed = System.Convert.ToInt32((string)regGWSetting.GetValue("UploadSpeedInKbps"));
                    enableProxy = (string)regGWSetting.GetValue("UseProxy");
                    proxyID = (string)regGWSetting.GetValue("ProxyUID");
                    proxyPassword = (string)regGWSetting.GetValue("ProxyPassword");
                    proxyIP = (string)regGWSetting.GetValue("ProxyUrl");
                    proxyPort = (string)regGWSetting.GetValue("ProxyPort");
                }
                catch (System.Exception gwe)
                {
                    defaultUploadSpeed = 0;
                    enableProxy = "N";
                    proxyID = "";
                    proxyPassword = "";
                    proxyIP = "";
                    proxyPort = "";
                    debugLog("Error", "postData: Read proxy setting failed.");
                }
                regGWSetting.Close();
                regGWSetting = null;
                // "Y" uses the proxy host and port from the registry, plus credentials when a user
                // ID is set. "A" uses the Windows Internet Settings. Any other value sends the
                // request with no proxy.
                if (enableProxy == "Y")
                {
                    ServicePointManager.Expect100Continue = false;
                    string proxyUrl = "http://" + proxyIP + ":" + proxyPort + "/";
                    WebProxy my_WebProxy = new WebProxy(proxyUrl);
                    if (proxyID.Length > 0)
                    {
                        System.Net.NetworkCredential MyCredentials = new System.Net.NetworkCredential(proxyID, proxyPassword);
                        if (proxyDomain.Length > 0)
                        {
                            MyCredentials.Domain = proxyDomain;
                        }
                        my_WebProxy.Credentials = MyCredentials;
                    }
                    req.Proxy = my_WebProxy;
                }
                else if (enableProxy == "A")
                {
                    int proxyEnableValue = 0;
                    string proxyServerValue = "";
                    RegistryKey regGWSetting2 = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Internet Settings\");
                    try
                    {
                        proxyEnableValue = (int)regGWSetting2.GetValue("ProxyEnable");
                        proxyServerValue = (string)regGWSetting2.GetValue("ProxyServer");
                        // ProxyServer can hold per-protocol entries. For
                        // "http=p1:8080;https=p2:443" the loop keeps "p1:8080". With no "http="
                        // entry the whole string is used as it is.
                        string[] list_proxy = proxyServerValue.Split(new char[] { ';' });
                        for (int i = 0; i < list_proxy.Length; i++)
                        {
                            if (list_proxy[i].IndexOf("http=") >= 0)
                            {
                                proxyServerValue = list_proxy[i].Substring(list_proxy[i].IndexOf("http=") + 5);
                            }
                        }
                    }
                    catch (System.Exception gwe2)
                    {
                        proxyEnableValue = 0;
                        proxyServerValue = "";
                    }
                    // The system proxy is used only when ProxyEnable is 1, together with the
                    // current user's default network credentials.
                    if (proxyEnableValue == 1)
                    {
                        ServicePointManager.Expect100Continue = false;
                        WebProxy my_WebProxy = new WebProxy(proxyServerValue);
                        my_WebProxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                        req.Proxy = my_WebProxy;
                    }
                    else
                        req.Proxy = null;
                }
                else
                    req.Proxy = null;

                // The Cookie header sends the previous request's URL, finish time, duration and
                // body length, along with the program version, the hardware strings, the OS major
                // and minor version, and the sid.
                req.Headers.Add ("Cookie", "Cookie=OMNISTORE_VER=1_0;a=" + lastActionCommand +
                    ";t=" + lastActionTime +
                        ";d=" + lastActionDelta +
                        ";l=" + lastActionLength +
                        ";c=0;v=" + versionString +
                        ";BRIVETIX_MANU=" + stringManufacturer +
                        ";BRIVETIX_PROD=" + stringProductName +
                        ";OS_VER=" + Convert.ToString(Environment.OSVersion.Version.Major) + " " +
                        Convert.ToString(Environment.OSVersion.Version.Minor) +
                        ";sid=" + sid);

                UTF8Encoding encoding = new UTF8Encoding();
				byte[] bytesPost = encoding.GetBytes(dataStr);

				// POST 
				req.ContentLength = bytesPost.Length;
				// Stream
                DateTime before_time = DateTime.Now;
				// before_time is taken before the body is sent, so lastActionDelta covers the
				// upload and the response.
				System.IO.Stream requestStream = req.GetRequestStream();

				// With a limit set, the body goes out in 1024-byte chunks, each followed by a
				// pause of 1000/maxSpeed ms in integer division. For example, 100 gives 10 ms per
				// chunk, about 100 KB per second. Any value above 1000 gives a 0 ms pause.
				if (defaultUploadSpeed > 0)						// Upload speed control active
				{
					int maxSpeed = defaultUploadSpeed; 	// kilobytes/second
	
					// Chop up transmission into chunks and write each out as-is
					int sent = 0;
					while (sent < bytesPost.Length)
					{
						if ((bytesPost.Length - sent) < 1024)
							requestStream.Write(bytesPost, sent, bytesPost.Length - sent);
						else
							requestStream.Write(bytesPost, sent, 1024);

						// Pause a little based on speed config
						System.Threading.Thread.Sleep(1000 / maxSpeed);
						// Adding a full 1024 after the shorter last chunk still ends the loop,
						// because sent then reaches or passes the body length.
						sent += 1024;
					}
				} 
				else 											// Upload speed control inactive
				{
					// Without a limit, the whole body is written in a single call.
					requestStream.Write(bytesPost, 0, bytesPost.Length);
				}
				requestStream.Close();

				// The response is decoded as UTF-8 and read 256 characters at a time until Read
				// returns 0.
				System.Net.WebResponse webResponse = req.GetResponse();
				System.IO.StreamReader sr = new System.IO.StreamReader(webResponse.GetResponseStream(), encoding);
				Char[] charbuff = new Char[257];
				int counter = sr.Read(charbuff, 0, 256);
				while (counter > 0)
				{
					String strtemp = new String(charbuff, 0, counter);
					returnStr += strtemp;
					counter = sr.Read(charbuff, 0, 256);
					strtemp = null;
				}
				webResponse.Close();

                DateTime after_time = DateTime.Now;
                // Records the completion time in epoch seconds, the elapsed milliseconds, the URL,
                // and the length of the body as sent (after encryption, if any) for the next
                // Cookie header.
                lastActionTime = Convert.ToInt64((after_time - unix_start_time).TotalSeconds);
                lastActionDelta = (long)((after_time - before_time).TotalMilliseconds);
                lastActionCommand = rUrl;
                lastActionLength = dataStr.Length;

				// The reply is decrypted before any status is checked, so the checks below see
				// plain XML.
				if (rUrl.StartsWith("http://"))
                    returnStr = enc.StringDecrypt(returnStr);

				encoding = null;
				sr.Close();
				sr = null;
				charbuff = null;

                
				// Status 200 means the folder name is used by another computer. It copies
				// strError200MSG into BubbleMessage and returns only the bare status tag, not the
				// server reply.
				if (returnStr.IndexOf("<status>200</status>") != -1)
				{
                    RegistryKey regGWSetting2 = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                    regGWSetting2.Close();
                    regGWSetting2 = null;
                    regGWSetting2 = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                    regGWSetting2.SetValue("BubbleMessage", strError200MSG);
                    regGWSetting2.Close();
                    regGWSetting2 = null;
					debugLog("ERROR", "ComputerSeq Error: Foldername is already in use by other computer.");
					postTimer.Enabled = false;
					return "<status>200</status>";
				}

				// Status 241 means there are too many computers. It sets PCOverLimit to "1" under
				// the user's BackupSetting key and returns only the bare status tag.
				if (returnStr.IndexOf("<status>241</status>") != -1)
				{
                    RegistryKey regGWSetting2 = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                    regGWSetting2.SetValue("PCOverLimit", "1");
                    regGWSetting2.Close();
                    regGWSetting2 = null;
					debugLog("ERROR", "OverLimit: Too many computer.");
					postTimer.Enabled = false;
					return "<status>241</status>";
				}
					
				// Status codes 218 and 224 are saved in lasterror, but the full reply is still
				// returned.
				if (returnStr.IndexOf("<status>218</status>") != -1)
				{
				    lasterror = "218";
				}

                if (returnStr.IndexOf("<status>224</status>") != -1)
                {
                    lasterror = "224";
                }

				// Status 2 clears the stored registry token for every caller. The in-memory
				// tokenString is not changed here.
				if (returnStr.IndexOf("<status>2</status>") != -1)
				{
					setToken("");
				}

				postTimer.Enabled = false;
				return returnStr;
            }
            catch (WebException ex)
            {
                // Every exception is reported as "<status>999</status>", which callers such as
                // getCurrentFolderID treat as a retryable network error.
                postTimer.Enabled = false;
                debugLog("ERROR", "postData WebException error, url = " + rUrl + ", error message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                return "<status>999</status>";
            }
            catch (Exception exx )
            {
                postTimer.Enabled = false;
                debugLog("ERROR", "postData Exception error, url = " + rUrl + ", error message = " + exx.Message + ", stack trace = " + exx.StackTrace);
                return "<status>999</status>";
            }
        }
        /// <summary>
        /// Fetches the used and total quota for a user from the given gateway URL. An empty URL or
        /// a 999 reply leaves the quota fields unchanged. Any parse or conversion error clears the
        /// in-memory tokenString.
        /// </summary>
        public void getAccountInfo(string usr, string token, string sgURL)
        {
            string PostString;
            string returnString;
            XmlDocument x = new XmlDocument();
            XmlNodeList xmlNodeList;
            try
            {
                if (sgURL == "")
                    return;

                // The <time> value is a fixed date string sent with every request.
                PostString = "<getinfo><token>" + token + "</token><userid>" + usr + "</userid><time>2008/1/1</time></getinfo>";
                returnString = this.postData(sgURL + "/member/getinfo/", PostString, true);

                if (returnString.IndexOf("<status>999</status>") != -1)
                {
                    debugLog("Error", "getAccountInfo: Server return 999.");
                    return;
                }

                x.LoadXml(returnString);
                xmlNodeList = x.SelectNodes("getinfo");
                // The total capacity is read from getinfo/package/capacity and the used amount
                // from getinfo/usedcapacity. Both must be integers, or Convert.ToInt32 throws and
                // the catch block runs.
                XmlNodeList nl1 = xmlNodeList.Item(0).SelectNodes("package");
                usedQuota = Convert.ToInt32(xmlNodeList.Item(0).SelectNodes("usedcapacity").Item(0).InnerText);
                packageQuota = Convert.ToInt32(nl1.Item(0).SelectNodes("capacity").Item(0).InnerText);

                x = null;
            }
            catch (System.Exception ex)
            {
                debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                tokenString = "";
            }
        }
        /// <summary>
        /// Saves the token under the current userID's BackupSetting key. An empty token is stored
        /// as "", and any other value is stored encrypted with SimpleEncrypt.
        /// </summary>
        private void setToken(string token)
        {
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
            if (token == "")
                regGWSetting.SetValue("Token", "");
            else
                regGWSetting.SetValue("Token", enc.StringEncrypt(token));

            regGWSetting.Close();
            regGWSetting = null;

            return;
        }
        /// <summary>
        /// Writes a named status value under the user's Stat key. Registry errors are swallowed.
        /// </summary>
        private void setStatus(string type, string status)
        {
            try
            {
                RegistryKey regGWSetting;
                regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat");
                if (status == "")
                    regGWSetting.SetValue(type, "");
                else
                    regGWSetting.SetValue(type, status);

                regGWSetting.Close();
                regGWSetting = null;
            }
            catch
            {
            }
        }
        /// <summary>
        /// Writes a value under the user's File\&lt;key&gt; subkey, creating the subkey when
        /// needed.
        /// </summary>
        private void updateOnProcessingFileValue(string key,string name, string value)
        {
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\File\" + key);
            if (value == "")
                regGWSetting.SetValue(name, "");
            else
                regGWSetting.SetValue(name, value);

            regGWSetting.Close();
            regGWSetting = null;

            return;
        }

        /// <summary>
        /// Returns the raw string value named by type from the user's BackupSetting key. It returns
        /// null when the value is absent.
        /// </summary>
        private string getAutomation(string type)
        {
            string version;
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
            version = (string)regGWSetting.GetValue(type);
            regGWSetting.Close();
            regGWSetting = null;

            return version;
        }
        /// <summary>
        /// Stores the BackupFirstRun flag under the user's Stat key.
        /// </summary>
        private void setBackupFirstRun(string status)
        {
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat");
            if (status == "")
                regGWSetting.SetValue("BackupFirstRun", "");
            else
                regGWSetting.SetValue("BackupFirstRun", status);

            regGWSetting.Close();
            regGWSetting = null;

            return;
        }

        /// <summary>
        /// Writes the given key and value under the user's Stat key.
        /// </summary>
        private void setBandWidth(string key, string value)
        {
            RegistryKey regGWSetting;
            regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat");
            regGWSetting.SetValue(key, value);

            regGWSetting.Close();
            regGWSetting = null;

            return;
        }

        /// <summary>
        /// Stores a counter for the root folder that contains path. The candidates are tried in
        /// order: the main sync folder, then the special folders, then the backup folders. The
        /// root's backslashes become underscores in the subkey name, so "C:\Docs" becomes
        /// "C:_Docs". Errors are only logged.
        /// </summary>
        private void updateRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey regGWSetting;
                string rootFolder = "";

                // The main sync folder is matched by a case-insensitive prefix test, with no
                // trailing backslash added.
                if (path.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                    rootFolder = mainSyncFolderPath;

                if (rootFolder == "")
                {
                    for (int i = 0; i < this.specialFolderListCount; i++)
                    {
                        string foldername = this.specialFolderLocalPathList[i];
                        // When the folder exists, a trailing backslash is added before the prefix
                        // test, so "C:\Docs" does not match "C:\Docs2\a.txt".
                        if (System.IO.Directory.Exists(foldername))
                            foldername = foldername + @"\";

                        if (path.ToLower().StartsWith(foldername.ToLower()))
                        {
                            rootFolder = this.specialFolderLocalPathList[i];
                            break;
                        }
                    }
                }

                if (rootFolder == "")
                {
                    for (int i = 0; i < this.backupFolderListCount; i++)
                    {
                        string foldername = this.backupFolderLocalPathList[i];
                        if (System.IO.Directory.Exists(foldername))
                            foldername = foldername + @"\";

                        if (path.ToLower().StartsWith(foldername.ToLower()))
                        {
                            rootFolder = this.backupFolderLocalPathList[i];
                            break;
                        }
                    }
                }

                // With no matching root, rootFolder stays empty and the value is written under the
                // user's Stat key path with nothing after "Stat\".
                regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat\" + rootFolder.Replace(@"\", @"_"));
                regGWSetting.SetValue(key, System.Convert.ToString(value));
                regGWSetting.Close();
                regGWSetting = null;
            }
            catch (System.Exception gwe)
            {
                debugLog("Error", "updateRuleStatValue: Unexpected error. " + gwe.Message);
            }
        }

        /// <summary>
        /// Adds value to a stored counter for the root folder that contains path, found the same
        /// way as in updateRuleStatValue. For example, a stored "10" plus 5 becomes "15".
        /// </summary>
        private void addRuleStatValue(string path, string key, long value)
        {
            try
            {
                RegistryKey regGWSetting;
                long r, newvalue;
                string rootFolder = "";

                // An empty path skips the root search, so the counter is updated under the path
                // that ends at "Stat\".
                if (path != "")
                {
                    if (path.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                        rootFolder = mainSyncFolderPath;

                    if (rootFolder == "")
                    {
                        for (int i = 0; i < this.specialFolderListCount; i++)
                        {
                            string foldername = this.specialFolderLocalPathList[i];
                            if (System.IO.Directory.Exists(foldername))
                                foldername = foldername + @"\";

                            if (path.ToLower().StartsWith(foldername.ToLower()))
                            {
                                rootFolder = this.specialFolderLocalPathList[i];
                                break;
                            }
                        }
                    }

                    if (rootFolder == "")
                    {
                        for (int i = 0; i < this.backupFolderListCount; i++)
                        {
                            string foldername = this.backupFolderLocalPathList[i];
                            if (System.IO.Directory.Exists(foldername))
                                foldername = foldername + @"\";

                            if (path.ToLower().StartsWith(foldername.ToLower()))
                            {
                                rootFolder = this.backupFolderLocalPathList[i];
                                break;
                            }
                        }
                    }
                }

                regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat\" + rootFolder.Replace(@"\", @"_"));
                // Convert.ToInt64 of a null string returns 0, so a missing counter starts from 0.
                // A non-numeric value throws, and the catch block only logs it.
                r = Convert.ToInt64((string)regGWSetting.GetValue(key));
                newvalue = r + value;
                regGWSetting.SetValue(key, System.Convert.ToString(newvalue));

                regGWSetting.Close();
                regGWSetting = null;
            }
            catch (Exception ex)
            {
                debugLog("Error", "addRuleStatValue: Unexpected error. " + ex.Message);
            }
        }

        /// <summary>
        /// Adds value to a counter under Stat\&lt;key&gt;, which is a different key from the
        /// File\&lt;key&gt; used by updateOnProcessingFileValue. A missing counter starts at 0.
        /// </summary>
        private void addOnProcessingFileValue(string key, string name, long value)
        {
            try
            {
                RegistryKey regGWSetting;
                long r, newvalue;

                regGWSetting = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\Stat\" + key);
                r = Convert.ToInt64((string)regGWSetting.GetValue(name));
                newvalue = r + value;
                regGWSetting.SetValue(name, System.Convert.ToString(newvalue));

                regGWSetting.Close();
                regGWSetting = null;
            }
            catch (System.Exception gwe)
            {
                debugLog("Error", "addOnProcessingFileValue: Unexpected error. " + gwe.Message);
            }
        }


        /// <summary>
        /// Asks the server to remove a file or folder by its ID. It returns "" when there is no
        /// token, "1" when the reply contains status 0, and "0" for any other reply, including a
        /// network failure.
        /// </summary>
        public string deleteFolderFile(string type, string currentID, bool isBackup)
        {
            if (tokenString == "")
                return "";

            // An empty etag is sent as "system.new". The etag returned in this reply is not
            // stored.
            if (etagString == "")
                etagString = "system.new";
            string PostString;
            string returnString;
            XmlDocument x = new XmlDocument();
            string computerSeqString;

            if (isBackup)
                computerSeqString = "<computerseq>" + ComputerSeq + "</computerseq>";
            else
                computerSeqString = "";

            PostString = "<remove><token>" + tokenString +
                           "</token><scrip>" + etagString +
                           "</scrip><userid>" + userID + "</userid>" +
                            computerSeqString +
                           "<id>" + currentID + "</id><isencrypted>0</isencrypted><issharing>0</issharing></remove>";

            // Only a type of exactly "FOLDER" uses the folder endpoint; any other type goes to the
            // file endpoint.
            if (type == "FOLDER")
                returnString = this.postData(this.infoRelayURL + "/folder/remove/", PostString, isBackup);
            else
                returnString = this.postData(this.infoRelayURL + "/file/remove/", PostString, isBackup);
            if (returnString.IndexOf("<status>0</status>") != -1)
            {
                return "1";
            }
            else
                return "0";
        }

    }
}
