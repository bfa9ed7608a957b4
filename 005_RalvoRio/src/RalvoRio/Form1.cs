/*
 * Runs a hidden Windows Forms process that signs one user in to a storage service and keeps chosen
 * local folders synchronised and backed up. Main allows one process per name; Form1_Load reads
 * hardware identity, registry settings and UI strings, then init prepares temp and mirror folders
 * and starts the one-second tickTimer. Each tick re-reads login state from the registry and, once
 * a token exists, loads sync and backup rules, starts the scan timers and copies settings into
 * BulkProcess workers. FileSystemWatcher events are filtered and debounced through lastEvent
 * before work is handed to background BulkProcess threads. Per-file metadata lives in INI files
 * under a hidden mirror tree; settings live under HKCU registry keys.
 */
using System;

using System.Collections;

using System.Collections.Generic;

using System.Drawing;

using System.Reflection;

using Microsoft.Win32;

using System.Windows.Forms;

using System.Diagnostics;

using System.Data;

using System.Threading;

using System.Resources;

using RalvoRio.Yostore;

using Obsaza.Utility;



using System.Xml;

using System.Data.SQLite;

using System.Security.Cryptography;

using System.Net;

using System.Text;

using System.Management;

using System.IO;



namespace RalvoRio {

	/// <summary>
	/// The form is only a host for the message loop and timers: InitializeComponent makes it
	/// borderless, minimized and absent from the taskbar, and Form1_Load shrinks it to 1x1 and, in
	/// command mode, moves it off screen. All state for the signed-in user is held in fields here
	/// and pushed into BulkProcess instances by initBulkProcess, so any new setting a worker needs
	/// must be added both as a field and in that copy routine.
	/// </summary>
	public class Form1 : System.Windows.Forms.Form {

		/// <summary>
		/// Ends with a directory separator, so callers append bare names such as "Logs" or
		/// "awsservice.config" directly; Form1_Load and init both build paths from it.
		/// </summary>
		private static string logpath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)+System.IO.Path.DirectorySeparatorChar+"BRIVERIA WebStorage"+System.IO.Path.DirectorySeparatorChar;

		/// <summary>
		/// Stays null until Form1_Load configures log4net; debugLog wraps every call in a
		/// try/catch, so messages logged before that point are silently dropped instead of
		/// throwing.
		/// </summary>
		private static log4net.ILog log = null;

		/// <summary>
		/// Guards the special, backup and exclude folder arrays and their counts: loadSyncRules and
		/// loadBackupRules rebuild them under it, and initBulkProcess copies them under it, so a
		/// worker never sees a half-rebuilt list.
		/// </summary>
		private static object locker1 = new object();

		/// <summary>
		/// Serialises initBulkProcess calls coming from timer threads and watcher events;
		/// initBulkProcess takes this lock first and locker1 inside it, so any new code taking both
		/// must use the same order.
		/// </summary>
		private static object locker2 = new object();

		/// <summary>
		/// Watcher for the main sync folder, created once by loadSyncRules; the watchers for
		/// special and backup folders are created as locals in addSpecialFolder and
		/// addBackupFolder.
		/// </summary>
		System.IO.FileSystemWatcher fsw;

		System.DateTime lastSyncTime = new System.DateTime();

		/// <summary>
		/// A 16-character machine identifier built by GetPcId; it is the key for the second
		/// encryption layer on stored credentials (RegistryDecode, PutUidPwd) and for
		/// encryptedUserID.
		/// </summary>
		private string pcid;
		/// <summary>
		/// Set only after a token is obtained in tickTimer_Tick, then handed to every BulkProcess
		/// through initBulkProcess.
		/// </summary>
		private string encryptedUserID;

		private System.Windows.Forms.Button button1;

		private System.Windows.Forms.CheckBox autoPlay;

		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Maps trimmed resource keys to trimmed UI strings; filled by loadString and read by
		/// replaceLanguage to set the MSG fields.
		/// </summary>
		internal Hashtable languageString;

		private System.Windows.Forms.TextBox userIDTextBox;
		private System.Windows.Forms.TextBox userPasswordTextBox;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		/// <summary>
		/// All four are System.Timers timers, so their Elapsed handlers run on thread-pool threads
		/// concurrently with each other and with watcher events; each handler turns its own timer
		/// off while it works and back on at the end to avoid overlapping runs.
		/// </summary>
		private System.Timers.Timer syncScanTimer;
		private System.Timers.Timer backupScanTimer;
		private System.Timers.Timer tickTimer;
		private System.Timers.Timer bigPackerTimer;
		private System.Windows.Forms.CheckBox fullScreen;
		private System.Windows.Forms.TextBox trunkSize;
		private System.Windows.Forms.CheckBox haveSound;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ComboBox rootFolder;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.Button button2;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.TextBox syncFolderTB;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.CheckBox checkBox1;
		private System.Windows.Forms.CheckBox checkBox2;

		/// <summary>
		/// Path of the SQLite file used only by the one-time rule migration in init.
		/// </summary>
		private string DBPath;
		private string ComputerSeq;
		private string backupFolderName;
		/// <summary>
		/// Debounce state shared by all watcher handlers: the text is "KIND|fullpath" (CREATE,
		/// CHANGE, RENAME or DELETE) and lastEventTime is DateTime.Ticks, which count 100 ns units,
		/// so 5000000 ticks is 0.5 s and 1000000 ticks is 0.1 s.
		/// </summary>
		private string lastEvent;
		private long lastEventTime;
		private SimpleEncrypt enc;
		/// <summary>
		/// Login state: EMPTY until tickTimer_Tick gets a token, then VALID_TOKEN; every watcher
		/// handler and scan timer checks for VALID_TOKEN before doing any upload work, and a blank
		/// stored token drops it back to EMPTY.
		/// </summary>
		private STATEAAA stateAAA;

		/// <summary>
		/// Localised notification texts filled by replaceLanguage; several contain %value% or
		/// %value1% placeholders that the timers substitute, and initBulkProcess passes some to
		/// workers under different numbers (MSG4 becomes the worker's MSG1, and so on).
		/// </summary>
		private string MSG1;
		private string MSG2;
		private string MSG3;
		private string MSG4;
		private string MSG5;
		private string MSG6;
		private string MSG7;
		private string MSG8;
		private string MSG9;
		private string MSG10;
		private string MSG11;
		private string MSG12;

		/// <summary>
		/// Connection, command and adapter are fields rather than locals, so each SetConnection
		/// call replaces the previous connection object.
		/// </summary>
		private SQLiteConnection sql_con;
		private SQLiteCommand sql_cmd;
		private SQLiteDataAdapter DB;
		/// <summary>
		/// Holds the signed-in session (token and relay URLs); created on the first tick that finds
		/// stored credentials and reused on later sign-in attempts.
		/// </summary>
		private AAA handleAAA;



		/// <summary>
		/// Only builds the connection object; callers must Open it. New=False means an absent file
		/// is not created, and the journal is turned off for this connection.
		/// </summary>
		private void SetConnection()
		{
			sql_con = new SQLiteConnection ("Data Source=" + DBPath + ";Version=3;New=False;Journal Mode=Off");

		}

		/// <summary>
		/// Rebuilds the connection, runs one statement that returns no rows, then closes the
		/// connection again.
		/// </summary>
		private void ExecuteQuery(string txtQuery)
		{
			SetConnection ();
			sql_con.Open ();
			sql_cmd = sql_con.CreateCommand ();
			sql_cmd.CommandText = txtQuery;
			sql_cmd.ExecuteNonQuery ();
			sql_con.Close ();
		}

		/// <summary>
		/// True when a PrivateCloud resource file exists next to the program; copied into AAA
		/// before each token request.
		/// </summary>
		private bool isPrivate=false;
		/// <summary>
		/// Mirrors the AWSEnable registry value and is refreshed on every tick; only "1" lets
		/// watcher events, scans and the rest of the tick proceed.
		/// </summary>
		private string backupEnable ="0";
		private string logit="";
		private string logPath="";
		private string lastChangeSeq="";
		/// <summary>
		/// Seconds between sync scans; syncScanTimer_Tick re-reads it from the registry on every
		/// run.
		/// </summary>
		private int syncScanInterval=0;
		private string mainSyncFolder="";

		/// <summary>
		/// Full local path of the main sync folder, decided in init from the registry override or
		/// the default location under webStoragePath.
		/// </summary>
		private string mainSyncFolderPath="";
		/// <summary>
		/// Parallel arrays indexed together, each with a fixed capacity of 100; only indexes below
		/// specialFolderListCount hold data, and addSpecialFolder appends at that index.
		/// </summary>
		private string[]  specialFolderLastChangeSeq=new String[100];
		private string[]  specialFolderIDList=new String[100];
		private string[]  specialFolderDisplayList=new String[100];
		private string[]  specialFolderLocalPathList=new String[100];
		private int        specialFolderListCount = 0;

		/// <summary>
		/// Backup folders that currently exist, rebuilt by loadBackupRules from the registry rule
		/// list, in the same parallel-array layout as the special folders.
		/// </summary>
		private string[]  backupFolderLastChangeSeq=new String[100];
		private string[]  backupFolderIDList=new String[100];
		private string[]  backupFolderDisplayList=new String[100];
		private string[]  backupFolderLocalPathList=new String[100];
		private int        backupFolderListCount = 0;
		/// <summary>
		/// Excluded paths rebuilt by loadBackupRules from the BackupSetting exclude list;
		/// clearBackupExcluRule searches this list by exact path.
		/// </summary>
		private string[]  backupExcludeFolderLastChangeSeq=new String[100];
		private string[]  backupExcludeFolderIDList=new String[100];
		private string[]  backupExcludeFolderDisplayList=new String[100];
		private string[]  backupExcludeFolderLocalPathList=new String[100];
		private int        backupExcludeFolderListCount = 0;
		private string BrivetixStorageVersion ="";
		/// <summary>
		/// Replaced on successful sign-in by the gateway the AAA session reports, and persisted
		/// with setServiceGateway.
		/// </summary>
		private string      serviceGatewayURL="";
		private string servicePortalURL="";
		private string userID="";
		private string userLanguage="";
		private string userPassword="";
		private string encryptedAPI="";

		internal Hashtable fileList = new Hashtable();

		private string programPath="";
		/// <summary>
		/// Built from the user's application-data and documents folders; the Documents copy is
		/// where init looks for a sync folder from an older layout.
		/// </summary>
		private string webStorageApplicationDataPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)+"\\Briveria WebStorage";
		private string webStorageMyDocumentPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)+"\\BRIVERIA WebStorage";

		/// <summary>
		/// Takes only the drive letter of the application-data folder, so the root sits at the top
		/// of that drive; for example application data on drive C gives a root directly under
		/// "C:\".
		/// </summary>
		private string webStoragePath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0,1)+":\\BRIVERIA WebStorage";
		private string downloadTempPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)+"\\Briveria WebStorage\\TempDownload";
		private string uploadTempPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)+"\\Briveria WebStorage\\TempUpload";
		private string trunkFolderPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)+"\\Briveria WebStorage\\UNIQUE";
		/// <summary>
		/// Root of the hidden mirror tree on the same drive as application data; each watched
		/// directory gets a subfolder here whose ".awo" folder holds the per-user info INI files.
		/// </summary>
		private string mirrorFolderPath=System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData).Substring(0,1)+":\\aws";

		internal int realTrunkSize=256;
		/// <summary>
		/// Local-kind epoch used to turn DateTime values into whole seconds, as in lastActionTime,
		/// info timestamps and the download-check key.
		/// </summary>
		internal DateTime unix_start_time= new DateTime(1970,1,1);

		internal int packageQuota=0;
		internal int usedQuota=0;
		internal int lastUsedQuota=0;

		/// <summary>
		/// File IDs returned by getLostFileList; the same list object is handed by reference to
		/// every BulkProcess, and tickTimer_Tick reports and clears it once both initial scans have
		/// completed.
		/// </summary>
		List<String> lostFileList = new List<String>();

		/// <summary>
		/// Every path that already has a watcher, as recorded by CheckFSW; it is never cleared, so
		/// rule reloads do not create second watchers for the same path string.
		/// </summary>
		System.Collections.ArrayList path_list = new System.Collections.ArrayList();

		private int thread_alive=0;

		internal Hashtable serverFileList = new Hashtable();

		/// <summary>
		/// Facts about the previous postData call (epoch seconds, round trip in ms, body length,
		/// URL) that the next request sends in its cookie header.
		/// </summary>
		internal long lastActionTime=0;
		internal long lastActionDelta=0;
		internal long lastActionLength=0;
		internal string lastActionCommand="";

		/// <summary>
		/// True by default; Main clears it only for "-debug", and Form1_Load calls init, which
		/// starts the tick timer, only while it is true.
		/// </summary>
		public bool commandMode=true;
		public  string commandUserID="";
		public  string commandUserPassword="";
		public string defaultRootFolder="";

		internal string eth0MACAddress="";
		internal string stringUUID="";
		internal string stringManufacturer="";
		internal string stringProductName="";
		internal string stringSystemSerialNumber="";
		public string strOS="";
		internal string sequenceID="10001";
		internal string stringProgKey="";
		internal string stringLastToken="";

		internal string proxyIP="";
		internal string proxyPort="";
		internal string proxyID="";
		internal string proxyPassword="";
		internal string proxyDomain="";
		internal string enableProxy="0";

		/// <summary>
		/// PCFolderID uses "-10000" to mean no backup folder on the server yet; "" and "NOT_EXIST"
		/// are also checked specially by the watcher handlers and the mirror routines.
		/// </summary>
		private string maxBackupPC="0";
		private string PCFolderID="-10000";
		/// <summary>
		/// Day numbers 1 to 7 with Monday as 1 and Sunday as 7, matching the mapping in
		/// backupScanTimer_Tick; the start time is "HH:mm" and is compared as text.
		/// </summary>
		private string backupDay="1,2,3,4,5,6,7";
		private string backupStartTime="00:00";
		private string backupStopTime="23:59";
		/// <summary>
		/// Holds the "yyyy/MM/dd" date of the last backup scan trigger, so at most one time-based
		/// trigger happens per calendar day.
		/// </summary>
		private string backupTimeTag="";
		private string mySyncFolderPath="";
		/// <summary>
		/// Set by the first full backup scan and the first full sync scan; lost files are reported
		/// only after both are true.
		/// </summary>
		private bool isInitBackupScanCompleted=false;
		private bool isInitSyncScanCompleted=false;
		private DataSet DS = new DataSet();
		private DataTable DT = new DataTable();
		private DataSet DS2 = new DataSet();
		private DataTable DT2 = new DataTable();
		/// <summary>
		/// Long-lived worker used by both scan timers and by the rename and delete handlers;
		/// created in init and refreshed with current settings through initBulkProcess.
		/// </summary>
		private BulkProcess syncProcess1=null;
		private BulkProcess bigPackerProcess1=null;
		/// <summary>
		/// Starts at 199 so the very first sync tick takes the full-resync branch; tickTimer_Tick
		/// sets it to 200 to force another full resync after a rule reload.
		/// </summary>
		private int local_sync_count=199;
		

		public Form1() {
			//
			// The InitializeComponent() call is required for Windows Forms designer support.
			//

			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			if( disposing ) {
				if (components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}


		/// <summary>
		/// Designer code; most controls are hidden and the form is never shown to the user, but
		/// syncFolderTB.Text ("MySyncFolder") is read by init as the default sync folder name.
		/// </summary>
		private void InitializeComponent()
		{
			this.userIDTextBox = new System.Windows.Forms.TextBox();
			this.userPasswordTextBox = new System.Windows.Forms.TextBox();
			this.button1 = new System.Windows.Forms.Button();
			this.autoPlay = new System.Windows.Forms.CheckBox();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.fullScreen = new System.Windows.Forms.CheckBox();
			this.trunkSize = new System.Windows.Forms.TextBox();
			this.haveSound = new System.Windows.Forms.CheckBox();
			this.label3 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.rootFolder = new System.Windows.Forms.ComboBox();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.button2 = new System.Windows.Forms.Button();
			this.label5 = new System.Windows.Forms.Label();
			this.syncFolderTB = new System.Windows.Forms.TextBox();
			this.label6 = new System.Windows.Forms.Label();
			this.label7 = new System.Windows.Forms.Label();
			this.checkBox1 = new System.Windows.Forms.CheckBox();
			this.checkBox2 = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// userIDTextBox
			// 
			this.userIDTextBox.Location = new System.Drawing.Point(148, 29);
			this.userIDTextBox.Name = "userIDTextBox";
			this.userIDTextBox.Size = new System.Drawing.Size(117, 22);
			this.userIDTextBox.TabIndex = 0;
			this.userIDTextBox.Text = "user";
			// 
			// userPasswordTextBox
			// 
			this.userPasswordTextBox.Location = new System.Drawing.Point(149, 69);
			this.userPasswordTextBox.Name = "userPasswordTextBox";
			this.userPasswordTextBox.PasswordChar = 'x';
			this.userPasswordTextBox.Size = new System.Drawing.Size(117, 22);
			this.userPasswordTextBox.TabIndex = 1;
			this.userPasswordTextBox.Text = "1234";
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(278, 175);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(90, 38);
			this.button1.TabIndex = 3;
			this.button1.Text = "OK";
			// 
			// autoPlay
			// 
			this.autoPlay.Checked = true;
			this.autoPlay.CheckState = System.Windows.Forms.CheckState.Checked;
			this.autoPlay.Location = new System.Drawing.Point(665, 176);
			this.autoPlay.Name = "autoPlay";
			this.autoPlay.Size = new System.Drawing.Size(88, 24);
			this.autoPlay.TabIndex = 3;
			this.autoPlay.Text = "AutoPlay";
			this.autoPlay.Visible = false;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(52, 35);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(88, 23);
			this.label1.TabIndex = 4;
			this.label1.Text = "Brivetix Storage ID";
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(29, 73);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(120, 23);
			this.label2.TabIndex = 5;
			this.label2.Text = "Brivetix Storage Password";
			// 
			// fullScreen
			// 
			this.fullScreen.Location = new System.Drawing.Point(400, 200);
			this.fullScreen.Name = "fullScreen";
			this.fullScreen.Size = new System.Drawing.Size(104, 24);
			this.fullScreen.TabIndex = 6;
			this.fullScreen.Text = "Full Screen";
			this.fullScreen.Visible = false;
			// 
			// trunkSize
			// 
			this.trunkSize.Location = new System.Drawing.Point(657, 96);
			this.trunkSize.Name = "trunkSize";
			this.trunkSize.Size = new System.Drawing.Size(72, 22);
			this.trunkSize.TabIndex = 7;
			this.trunkSize.Text = "16";
			this.trunkSize.Visible = false;
			// 
			// haveSound
			// 
			this.haveSound.Checked = true;
			this.haveSound.CheckState = System.Windows.Forms.CheckState.Checked;
			this.haveSound.Location = new System.Drawing.Point(713, 160);
			this.haveSound.Name = "haveSound";
			this.haveSound.Size = new System.Drawing.Size(104, 24);
			this.haveSound.TabIndex = 8;
			this.haveSound.Text = "Sound";
			this.haveSound.Visible = false;
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(364, 122);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(120, 48);
			this.label3.TabIndex = 11;
			this.label3.Text = "Local Uploading Folder";
			this.label3.Visible = false;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(364, 88);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(120, 23);
			this.label4.TabIndex = 13;
			this.label4.Text = "Choose a Root Folder";
			this.label4.Visible = false;
			// 
			// rootFolder
			// 
			this.rootFolder.Location = new System.Drawing.Point(425, 96);
			this.rootFolder.Name = "rootFolder";
			this.rootFolder.Size = new System.Drawing.Size(200, 20);
			this.rootFolder.TabIndex = 14;
			this.rootFolder.Text = "Brivetix Storage Uploader";
			this.rootFolder.Visible = false;
			// 
			// textBox1
			// 
			this.textBox1.Location = new System.Drawing.Point(409, 160);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(216, 22);
			this.textBox1.TabIndex = 15;
			this.textBox1.Text = "textBox1";
			// 
			// button2
			// 
			this.button2.Location = new System.Drawing.Point(577, 128);
			this.button2.Name = "button2";
			this.button2.Size = new System.Drawing.Size(48, 23);
			this.button2.TabIndex = 16;
			this.button2.Text = "Browse";
			this.button2.Visible = false;
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(52, 110);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(67, 18);
			this.label5.TabIndex = 18;
			this.label5.Text = "Sync Folder";
			// 
			// syncFolderTB
			// 
			this.syncFolderTB.Location = new System.Drawing.Point(149, 107);
			this.syncFolderTB.Name = "syncFolderTB";
			this.syncFolderTB.Size = new System.Drawing.Size(116, 22);
			this.syncFolderTB.TabIndex = 2;
			this.syncFolderTB.Text = "MySyncFolder";
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Location = new System.Drawing.Point(24, 136);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(365, 12);
			this.label6.TabIndex = 19;
			this.label6.Text = "If the folder name is not in first level or Brivetix Storage, we will create it for you.";
			// 
			// label7
			// 
			this.label7.AutoSize = true;
			this.label7.Location = new System.Drawing.Point(24, 155);
			this.label7.Name = "label7";
			this.label7.Size = new System.Drawing.Size(232, 12);
			this.label7.TabIndex = 20;
			this.label7.Text = "The local folder is under My Document/BrivetixSync";
			// 
			// checkBox1
			// 
			this.checkBox1.AutoSize = true;
			this.checkBox1.Enabled = false;
			this.checkBox1.Location = new System.Drawing.Point(24, 216);
			this.checkBox1.Name = "checkBox1";
			this.checkBox1.Size = new System.Drawing.Size(147, 16);
			this.checkBox1.TabIndex = 21;
			this.checkBox1.Text = "Sync Collaboration Folder";
			this.checkBox1.UseVisualStyleBackColor = true;
			// 
			// checkBox2
			// 
			this.checkBox2.AutoSize = true;
			this.checkBox2.Location = new System.Drawing.Point(24, 238);
			this.checkBox2.Name = "checkBox2";
			this.checkBox2.Size = new System.Drawing.Size(165, 16);
			this.checkBox2.TabIndex = 22;
			this.checkBox2.Text = "Automatic launch when restart";
			this.checkBox2.UseVisualStyleBackColor = true;
			// 
			// Form1
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 15);
			this.ClientSize = new System.Drawing.Size(0, 19);
			this.ControlBox = false;
			this.Controls.Add(this.checkBox2);
			this.Controls.Add(this.checkBox1);
			this.Controls.Add(this.label7);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.syncFolderTB);
			this.Controls.Add(this.button2);
			this.Controls.Add(this.textBox1);
			this.Controls.Add(this.rootFolder);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.haveSound);
			this.Controls.Add(this.trunkSize);
			this.Controls.Add(this.fullScreen);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.autoPlay);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.userPasswordTextBox);
			this.Controls.Add(this.userIDTextBox);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.MaximizeBox = false;
			this.Name = "Form1";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "BrivetixSync";
			this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
			this.Load += new System.EventHandler(this.Form1_Load);
			this.ResumeLayout(false);
			this.PerformLayout();
		}





		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main(string[] args) {
			// The process-name check counts this process too, so a second copy exits before any
			// form or timer is created.
			if (PrevInstance()) {
				Console.WriteLine("XXX");
				Application.Exit();
				return;
			}

			Form1 f=new Form1();
			// Any first argument other than "-debug" is taken as the root folder name; commandMode
			// is already true by default, so the assignment only restates it.
			if(args.Length>0 && args[0]!="-debug") {
				f.WindowState  = FormWindowState.Minimized  ;
				f.Hide();
				f.commandMode=true;

				// must be path
				f.defaultRootFolder=args[0];

			}
			else if(args.Length>0 && args[0]=="-debug") {
				// Debug mode skips init in Form1_Load, so the tick timer never starts and no
				// sign-in, sync or backup happens.
				f.commandMode=false;
			}
			Application.Run(f);
		}

		private static bool PrevInstance() {
			// GetProcessesByName includes the current process, so a length above 1 means another
			// process with the same name is already running.
			if (Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1) {
				return true;
			}
			else {
				return false;
			}
		}


		/// <summary>
		/// Level names are matched case-sensitively: only "ERROR" and "INFO" map to their levels;
		/// anything else, including "Error", "Info" and "EVENT", is written at Info level with the
		/// type text prefixed, for example "Error init: ...".
		/// </summary>
		private void debugLog(string type, string strLog) {
			try
			{
				if(strLog==null)strLog="";

				switch(type)
				{
				case "ERROR":
					log.Error(strLog);
					break;
				case "INFO":
					log.Info(strLog);
					break;
				default:
					log.Info(type+" "+strLog);
					break;
				}
			}catch {
			}
		}



		/// <summary>
		/// Writes an empty MySyncFolder change sequence under the user's ChangeSeq key; the sync
		/// timer calls it right before each full resync from the server.
		/// </summary>
		private void resetMySyncFolderChangeSeq()
		{
			RegistryKey regChangeSeq = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
			regChangeSeq.SetValue("MySyncFolder" ,"");
			regChangeSeq.Close();
			regChangeSeq=null;
		}

		/// <summary>
		/// Seeds the sync folder with the program's sample folder only when the worker's stored
		/// change sequence for it is "0" or null and the target folder is empty or missing.
		/// </summary>
		private void copyMySyncFolderSample()
		{
			try
			{
				string mySyncFolderChangeSeq=syncProcess1.getMySyncFolderChangeSeq();
				debugLog("INFO", "Load SQL change. MySyncFolder:" +lastChangeSeq.ToString());
				if(mySyncFolderChangeSeq=="0" || mySyncFolderChangeSeq==null)
				{
					debugLog("INFO", "MySyncFolder changeseq is null, copy sample files:"+programPath+"\\MySyncFolderSample");
					DirectoryInfo source=new DirectoryInfo(programPath +"\\MySyncFolderSample");
					DirectoryInfo target=new DirectoryInfo(mainSyncFolderPath);

					string[] dirName = new string[0];
					string[] fileName = new string[0];

					// A missing folder leaves both arrays empty, so the copy still runs and
					// CopyAll creates the target.
					if(Directory.Exists(mainSyncFolderPath))
					{
						dirName=Directory.GetDirectories (mainSyncFolderPath, "*");
						fileName = Directory.GetFiles(mainSyncFolderPath, "*.*");
					}
					if(fileName.Length==0 && dirName.Length==0)
					{
						debugLog("INFO", "new is brand new");
						Form1.CopyAll(source, target);
						debugLog("INFO", "MySyncFolder sample copy done.");
					}
				}
			}
			catch(Exception ex)
			{
				debugLog("ERROR", "copyMySyncFolderSample program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
				return;
			}
		}

		/// <summary>
		/// Sends one request and returns the whole response text, or "999" on any exception;
		/// callers test for "" and "999" before parsing. Along the way it refreshes upload
		/// throttling and proxy settings from the registry and records timing facts for the next
		/// request's cookie.
		/// </summary>
		private string postData(string rUrl,string dataStr)
		{

			string sid=GetSID();

			int bw=0;
			string retstring="";
			try
			{
				// Request and response use the same switch, so the body is encrypted here and the
				// reply decrypted after it is read.
				if(encryptedAPI=="1")dataStr=enc.StringEncrypt(dataStr);

				WebRequest webReq=WebRequest.Create(rUrl);
				if(dataStr.Length>0) {
					webReq.Method="POST";
				}
				else {
					webReq.Method="GET";
				}

				// Each call stamps the current local time into SystemTrayStatus, so the value
				// shows when the last request was attempted.
				RegistryKey regTmp=Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				regTmp.SetValue("SystemTrayStatus", System.DateTime.Now.Year+"/"+System.DateTime.Now.Month+"/"+System.DateTime.Now.Day+" "+System.DateTime.Now.Hour+":"+System.DateTime.Now.Minute+":"+System.DateTime.Now.Second);
				try {
					// Convert.ToInt32 of a null string returns 0, so a missing throttle value
					// means no throttling; a missing proxy value leaves the field null, which
					// matches neither "Y" nor "A" and so means no proxy.
					bw=Convert.ToInt32( (string)regTmp.GetValue("UploadSpeedInKbps") );

					enableProxy=(string)regTmp.GetValue("UseProxy"                  );
					proxyID=(string)regTmp.GetValue("ProxyUID"                    );
					proxyPassword=(string)regTmp.GetValue("ProxyPassword"             );
					proxyIP=(string)regTmp.GetValue("ProxyUrl"                  );
					proxyPort=(string)regTmp.GetValue("ProxyPort"                 );
				}
				catch(Exception ex){
					debugLog("ERROR", "Load proxy setting from registry key failed.");
					bw=0;
					enableProxy="N";
					proxyID="";
					proxyPassword="";
					proxyIP="";
					proxyPort="";
				}
				regTmp=null;

				// "Y" uses the proxy address and optional credentials from the registry;
				// Expect100Continue is a process-wide ServicePointManager setting, so turning it
				// off affects every later request too.
				if(enableProxy=="Y") {
					System.Net.ServicePointManager.Expect100Continue = false;
					string proxyString="http://"+proxyIP+":"+proxyPort+"/";
					WebProxy wp=new WebProxy(proxyString);

					if(proxyID.Length>0) {
						NetworkCredential nc=new NetworkCredential(proxyID, proxyPassword);
						if(proxyDomain.Length>0) {
							nc.Domain=proxyDomain;
						}
						wp.Credentials=nc;
					}
					webReq.Proxy=wp;
				}
				else if(enableProxy=="A") {
					int aProxyEnable=0;
					string aProxyHost="";
					RegistryKey regTmp2=Registry.CurrentUser.CreateSubKey( @"Software\Microsoft\Windows\CurrentVersion\Internet Settings\" );
					try {
						aProxyEnable=(int)regTmp2.GetValue("ProxyEnable");
						aProxyHost=(string)regTmp2.GetValue("ProxyServer");
						string[] tmpArry=aProxyHost.Split(new char[1]{';'});
						for( int i=0;i<tmpArry.Length;i++) { if(tmpArry[i].IndexOf("http=")>=0) { aProxyHost=tmpArry[i].Substring(tmpArry[i].IndexOf("http=")+5);} }
					}
					catch(Exception ex){
						aProxyEnable=0;
						aProxyHost="";
					}
					if(aProxyEnable==1) {
						System.Net.ServicePointManager.Expect100Continue = false;
						WebProxy wp=new WebProxy(aProxyHost);
						wp.Credentials = CredentialCache.DefaultNetworkCredentials;
						webReq.Proxy=wp;
					}
					else webReq.Proxy=null;
				}
				else webReq.Proxy=null;


				WebHeaderCollection hw = webReq.Headers;
				// The cookie reports the previous request's URL, epoch time, round trip in ms and
				// body length, plus version, manufacturer, product name, OS major and minor
				// version and the value from GetSID.
				hw.Add("Cookie" ,"Cookie=OMNISTORE_VER=1_0;a="+lastActionCommand+";t="+lastActionTime+";d="+lastActionDelta+";l="+lastActionLength+";c=0;v="+BrivetixStorageVersion+";BRIVETIX_MANU="+stringManufacturer+";BRIVETIX_PROD="+stringProductName+";OS_VER="+Convert.ToString( Environment.OSVersion.Version.Major  )+" "+Convert.ToString( Environment.OSVersion.Version.Minor)+";sid="+sid);

				System.Text.UTF8Encoding encoding=new System.Text.UTF8Encoding();
				byte[] bytes =encoding.GetBytes(dataStr);

				webReq.ContentLength = bytes.Length;
				System.IO.Stream os = webReq.GetRequestStream();
				// Throttling writes 1024-byte chunks with a pause of 1000/bw ms after each; with
				// bw=4 that is 250 ms per chunk, about 4 KB per second, and any bw above 1000
				// gives a zero pause.
				if(bw>0) {
					int lb=bw;
					for(int i=0;i<bytes.Length;i+=1024) {
						if(bytes.Length-i<1024) os.Write(bytes,i,bytes.Length-i);
						else os.Write(bytes,i,1024);
						Thread.Sleep(1000/lb);
					}
				}
				else os.Write(bytes, 0, bytes.Length);
				os.Close();

				DateTime sendTime=System.DateTime.Now;
				WebResponse webRes = (WebResponse)webReq.GetResponse();
				StreamReader sr = new StreamReader(webRes.GetResponseStream(), encoding);

				// The response is appended in blocks of up to 256 characters until Read returns 0.
				Char[] readBuff= new Char[256+1];
				int count;

				count = sr.Read(readBuff, 0, 256);

				while(count > 0) {
					String outputData = new String(readBuff, 0, count);
					retstring+=outputData;
					count = sr.Read(readBuff, 0, 256);
				}
				webRes.Close();

				DateTime receiveTime=System.DateTime.Now;

				// Timing is measured from after the body was sent to after the response was read;
				// these values only go out on the next call, in its cookie.
				lastActionTime=Convert.ToInt64((receiveTime-unix_start_time).TotalSeconds);
				lastActionDelta=(long)(receiveTime-sendTime).TotalMilliseconds;
				lastActionCommand=rUrl;
				lastActionLength=dataStr.Length;


				if(encryptedAPI=="1")retstring=enc.StringDecrypt(retstring);

				encoding=null;
				sr.Close();
				sr=null;
				readBuff=null;
				return retstring;
			}
			catch(System.Net.WebException we)
			{
				debugLog("ERROR", "program error, message = "+we.Message+", stack trace = "+we.StackTrace);
				return "999";
			}
			catch(Exception ex)
			{
				debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
				return "999";
			}
		}

		/// <summary>
		/// Prefers the device ID from WmiHandler and falls back to the processor ID, then forces
		/// the result to exactly 16 characters; an empty result stays empty.
		/// </summary>
		private string GetPcId()
		{

			string pcid = WmiHandler.getPNPDeviceID();

			if (pcid.Length == 0)
				pcid = WmiHandler.getProcessorId();

			if (pcid.Length == 0) {
			}
			else if (pcid.Length > 16) {
				// Longer IDs keep their last 16 characters.
				pcid = pcid.Substring(pcid.Length - 16, 16);
			}
			else {
				// Shorter IDs are doubled until they reach 16 and then cut: "ABC123" becomes 12
				// then 24 characters, and the first 16 are "ABC123ABC123ABC1".
				while (pcid.Length < 16) {
					pcid = pcid + pcid;
				}

				pcid = pcid.Substring(0, 16);
			}
			return pcid;
		}


		private void SystemEvents_PowerModeChanged(object sender, Microsoft.Win32.PowerModeChangedEventArgs e)
		{
			debugLog("INFO", "Power mode changed:"+Convert.ToString(e.Mode) );


			// On suspend the process kills itself at once, so no finally blocks, timers or
			// registry writes get to finish.
			if(e.Mode == Microsoft.Win32.PowerModes.Suspend)
			{
				debugLog("INFO", "Application exiting...");
				Process.GetCurrentProcess().Kill();
			}
		}

		private void Application_ApplicationExit(object sender, System.EventArgs e)
		{
		}

		/// <summary>
		/// BitConverter gives "1F-A0" for {0x1F, 0xA0}; removing the dashes yields "1FA0", in upper
		/// case.
		/// </summary>
		string ByteArrayToString(byte[] ba)
		{
			string hex = BitConverter.ToString(ba);
			return hex.Replace("-", "");
		}

		/// <summary>
		/// UnicodeEncoding is UTF-16 little endian, so each ASCII character becomes four hex
		/// digits: "1.0" gives "31002E003000".
		/// </summary>
		string StringToHex(string str)
		{
			UnicodeEncoding e = new UnicodeEncoding ();
			byte[] ba = e.GetBytes (str);

			return ByteArrayToString(ba);
		}

		/// <summary>
		/// Runs in two stages: the first gathers hardware identity, configures logging, reads
		/// registry settings, resolves the user, creates the timers and loads UI strings; the
		/// second, in command mode, hides the form and calls init. The hardware queries run before
		/// log4net is configured, so anything they would log is lost.
		/// </summary>
		private void Form1_Load(object sender, System.EventArgs e)
		{
			try {
				enc=new SimpleEncrypt();
				Hide();
				FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
				ShowInTaskbar = false;
				this.Width = 1;
				this.Height = 1;
				this.Refresh();



				// Manufacturer Information
				stringManufacturer=GetManufacturer();

				// Machine ID Information
				stringSystemSerialNumber=GetMachineID();

				// UUID Information
				stringUUID=GetUUID();

				// Product Name Information
				stringProductName=GetProductName();

				// Mac
				eth0MACAddress=GetMacAddress();

				strOS=OSInfo.GetOSCode().ToString();

				int si=0;

				// clean manufacturer information 
				si=stringManufacturer.IndexOf("  ");
				// Manufacturer text is cut at the first double space and the serial number at the
				// first single space, so "Vendor   " becomes "Vendor" and "ABC 123" becomes "ABC".
				if(si>=0)stringManufacturer=stringManufacturer.Substring(0,si);

				// clean machine id Information 
				si=stringSystemSerialNumber.IndexOf(" ");
				if(si>=0)stringSystemSerialNumber=stringSystemSerialNumber.Substring(0,si);

				// Enable log
				log4net.GlobalContext.Properties["LogPath"] = logpath+"Logs";
				log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(logpath+"awsservice.config"));
				log = log4net.LogManager.GetLogger("TorviNia");

				Microsoft.Win32.SystemEvents.PowerModeChanged += new Microsoft.Win32.PowerModeChangedEventHandler(SystemEvents_PowerModeChanged);
				Application.ApplicationExit += new EventHandler(Application_ApplicationExit);

				debugLog("INFO", "program start");
				debugLog("INFO", "command mode = "+commandMode);


				RegistryKey regTmp=Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");

				servicePortalURL=(string)regTmp.GetValue("servicePortalURL");
				// A missing portal URL falls back to a built-in default, and any http URL is
				// rewritten to https before it is used for sign-in.
				if(servicePortalURL==null)servicePortalURL="https://portal.example";

				// force https login
				if(servicePortalURL.StartsWith("http://"))servicePortalURL=servicePortalURL.Replace("http://","https://");

				debugLog("INFO", "service portal url = "+servicePortalURL);


				serviceGatewayURL=(string)regTmp.GetValue("serviceGatewayURL");
				debugLog("INFO",  "saved service gateway url = "+serviceGatewayURL );


				// The program folder read here is the base for the LANGUAGE, ICON and
				// MySyncFolderSample paths used later.
				programPath=(string)regTmp.GetValue("PATH");
				debugLog("INFO", "program path = "+programPath);


				BrivetixStorageVersion=(string)regTmp.GetValue("Version");
				debugLog("INFO", "eeestorageversion = "+BrivetixStorageVersion);

				Assembly asm = System.Reflection.Assembly.GetExecutingAssembly();
				System.Diagnostics.FileVersionInfo a= System.Diagnostics.FileVersionInfo.GetVersionInfo(asm.Location);
				// Publishes this executable's product version to the registry under
				// ComponentVersion.
				regTmp.SetValue("ComponentVersion",a.ProductVersion);







				// pcid must be known before GetUid, because the stored user ID is decrypted with
				// it.
				pcid=GetPcId();

				if(File.Exists(programPath +"\\LANGUAGE\\PrivateCloud.resx")) isPrivate=true;

				// An empty ID or one starting with "@@" ends the program; PutUidPwd also treats
				// "@@" IDs differently when it sets the Ext flag.
				userID=GetUid(pcid);
				debugLog("INFO", "current userid =" + userID);
				if(userID==""||userID.StartsWith("@@"))
				{
					debugLog("INFO", "userid error:" + userID );
					Application.Exit();
				}

				// CurrentUser is written blank and then set to the user ID; tickTimer_Tick treats
				// a blank CurrentUser as a sign-out.
				regTmp.SetValue("CurrentUser" ,"" );
				regTmp.SetValue("CurrentUser" , userID  );


				// clear firefox bookmark mirror
				clearBookmarkMirror(userID);



				// A missing AWSEnable value means the user's BackupSetting key was never set up,
				// so defaults are written: both enable switches on, overlay icons shown, tray icon
				// disabled and the no-folder PCFolderID sentinel.
				regTmp=Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				// if invalid backup setting then reinit
				if((string)regTmp.GetValue("AWSEnable")==null) {
					debugLog("INFO",  "Can't find AWSEnable" );
					regTmp.SetValue("AWSEnable" ,"1" );
					regTmp.SetValue("BackupEnable" ,"1" );
					regTmp.SetValue("HideBackupOverlayIcon" ,"0" );
					regTmp.SetValue("HideSyncOverlayIcon" ,"0" );
					regTmp.SetValue("DisableSystemTrayIcon" ,"1" );
					regTmp.SetValue("PCFolderID" ,"-10000" );

					debugLog("INFO",  "reset Registry ok!" );
				}

				mySyncFolderPath=(string)regTmp.GetValue("MySyncFolderPath"                  );
				// A trailing backslash is removed so later prefix tests and path comparisons
				// against the configured sync folder line up.
				if(mySyncFolderPath!=null) if(mySyncFolderPath.EndsWith("\\")) mySyncFolderPath=mySyncFolderPath.Substring(0,mySyncFolderPath.Length-1);  
				regTmp.SetValue("MainSyncFolder",mainSyncFolderPath);
				regTmp.SetValue("PCOverLimit" ,"");




				syncScanInterval=30;

				regTmp=null;
				try
				{
					// Directory creation failures are only logged, so start-up continues without
					// the temp or mirror folders.
					Directory.CreateDirectory(downloadTempPath);
					Directory.CreateDirectory(uploadTempPath);
					Directory.CreateDirectory(trunkFolderPath);
					Directory.CreateDirectory(mirrorFolderPath);

					debugLog("Info", "My Path: " + webStoragePath);
					debugLog("Info", "Download Path: " + downloadTempPath);
					debugLog("InfoR", "Upload Path: " + uploadTempPath);
					debugLog("Info", "TrunkFolder Path: " + trunkFolderPath);
					debugLog("Info", "mirrorFolderPath Path: " + mirrorFolderPath);
				}
				catch
				{
					debugLog("ERROR", "Directory creation error.");
					debugLog("ERROR", "My Path: " + webStoragePath);
					debugLog("ERROR", "Download Path: " + downloadTempPath);
					debugLog("ERROR", "Upload Path: " + uploadTempPath);
					debugLog("ERROR", "TrunkFolder Path: " + trunkFolderPath);
				}

				// Timers are created with the default interval and not started; init sets
				// one-second intervals and starts only tickTimer, and the scan timers are started
				// after sign-in.
				syncScanTimer = new System.Timers.Timer();
				syncScanTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.syncScanTimer_Tick);

				backupScanTimer = new System.Timers.Timer();
				backupScanTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.backupScanTimer_Tick);

				bigPackerTimer = new System.Timers.Timer();
				bigPackerTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.bigPackerTimer_Tick);

				tickTimer = new System.Timers.Timer();
				tickTimer.Elapsed  += new System.Timers.ElapsedEventHandler(this.tickTimer_Tick);
				debugLog("INFO", "Init timer ok!");

				debugLog("INFO", "SyncScanTimer interval: "+syncScanTimer.Interval.ToString());
				debugLog("INFO", "BackupScanTimer interval: "+backupScanTimer.Interval.ToString());
				debugLog("INFO", "TickTimer interval: "+tickTimer.Interval.ToString());

				languageString=new Hashtable();
				userLanguage=LanguageSetCheck();

				// LanguageSetCheck already returns lower case with hyphens, so this normalisation
				// leaves its result unchanged.
				string userLanguage2=userLanguage.ToLower().Replace("_", "-");
				loadString( userLanguage2 );

				replaceLanguage();

				debugLog("INFO", "Init locale ok! current locale="+userLanguage);

				try {
					// Runs only while TrayOK is blank and only when the OS reports major version 6
					// with a minor version of at least 1.
					if(getTrayOK()=="") {
						if(Environment.OSVersion.Version.Major==6 && Environment.OSVersion.Version.Minor>=1) {
							debugLog("INFO", "this is a windows 7 system");
							RegistryKey key = Registry.CurrentUser.OpenSubKey ("Software\\Classes\\Local Settings\\Software\\Microsoft\\Windows\\CurrentVersion\\TrayNotify", true);

							// The IconStreams binary value is converted to upper-case hex text so
							// it can be searched and patched as a string.
							string org=ByteArrayToString((byte[])key.GetValue("IconStreams"));
							debugLog("INFO", "Read IconStreams ok! length ="+org.Length);

							// The search pattern is a fixed hex prefix, then the UTF-16 hex of the
							// registry Version string, then a fixed hex suffix, so it only matches
							// the entry that carries the running version.
							string target="7B003700500035004E0034003000520053002D004E00300053004F002D0034004F00530050002D003800370034004E002D005000300053003200520030004F00390053004E00380052007D005C004E004600480046005C004E0046004800460020004A0072006F0046006700620065006E00740072005C00"+StringToHex(BrivetixStorageVersion)+"5C004E006600680066004A00460043006E006100720079002E0072006B0072";

							// The match has to start after position 0; when it is found,
							// setTrayOK("1") stops later starts from patching again, and when it
							// is not, the flag stays blank and the search repeats next start.
							if(org.IndexOf(target) > 0) {
								debugLog("INFO", "Found WebStorage key, index = " + org.IndexOf(target));
								// Both offsets count hex digits from the start of the match; one
								// digit is replaced with "2" and then two digits with "36", so the
								// text length is unchanged and converts back to the same number of
								// bytes.
								int idx=org.IndexOf(target) + 1057;
								string front=org.Substring(0,idx);
								string src=front+"2"+org.Substring(idx+1);

								idx= src.IndexOf(target) + 2128;
								front=src.Substring(0,idx);
								src=front+"36"+src.Substring(idx+2);

								key.SetValue("IconStreams",StringToByteArray(src) );

								debugLog("INFO", "Save to IconStream ok!");
								setTrayOK("1");
							}
							else {
								setTrayOK("");
							}
							key=null;
						}
					}
				}
				catch(Exception e4r) {
					debugLog("ERROR", "system tray always on error!"+e4r.Message);
				}
			}
			catch(Exception e1) {
				debugLog("Error", "Form_Load: Unexpected Error. " + e1.Message+";"+e1.StackTrace );
				Application.Exit();
			}

			try {
				// This block runs even if the first one failed, so init can still run with
				// whatever settings were read before the failure.
				stateAAA=STATEAAA.EMPTY;

				if(commandMode==true) {
					Hide();
					try {
						FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
						ShowInTaskbar = false;
						this.Width = 1;
						this.Height = 1;
						this.Refresh();
						// In command mode the 1x1 window is also moved above the top of the
						// screen.
						this.Top=-100;
						this.Left=1;

					}
					catch(Exception e3) {
						debugLog("Error", "Form_Load: Hide Error." + e3.Message+";"+e3.StackTrace );
					}


					init();
					debugLog("INFO", "Form_Load and init complete");
				}
			}
			catch(Exception e2) {
				debugLog("Error", "Form_Load: Unexpected Error." + e2.Message+";"+e2.StackTrace );
			}




		}




		/// <summary>
		/// Parses two hex digits per byte: "1FA0" gives {0x1F, 0xA0}; an odd-length string makes
		/// the last Substring throw.
		/// </summary>
		public byte[] StringToByteArray(string hex)
		{
			int NumberChars = hex.Length;
			byte[] bytes = new byte[NumberChars / 2];
			for (int i = 0; i < NumberChars; i += 2)
				bytes[i / 2] = Convert.ToByte(hex.Substring(i, 2), 16);
			return bytes;
		}





		/// <summary>
		/// Maps a directory to its mirror ".awo" folder by removing colons: "C:\Users\me\Favorites"
		/// becomes mirrorFolderPath + "\C\Users\me\Favorites\.awo\". Paths longer than 215
		/// characters replace their first 50 characters with the decimal CRC32 of those characters'
		/// lowercased UTF-16 bytes plus "_"; setMirrorValue and getMirrorValue use the same rule
		/// and must stay in step with it.
		/// </summary>
		private string getMirrorFolder(string path) {
			string folder=path.Replace(":","");
			if(folder.Length>215) folder=Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(folder.Substring(0,50).ToLower()))) +"_"+folder.Substring(50);
			return this.mirrorFolderPath +"\\"+ folder+"\\.awo\\";
		}


		/// <summary>
		/// Info files are named with the user ID first, so this removes every file in one mirror
		/// folder that belongs to another user; a missing folder is ignored.
		/// </summary>
		private void deleteSingleBookMarkMirror(string path) {
			if(Directory.Exists(path)==false) 
				return ;
			string[] files=Directory.GetFiles(path);		
			for(int i=0;i<files.Length;i++) {
				if(Path.GetFileName(files[i]).StartsWith(userID)==false) File.Delete(files[i]);
			}
		}

		/// <summary>
		/// Clears other users' mirror files for the Favorites folder and for two browsers' bookmark
		/// folders, mirroring the places loadSyncRules can watch; any failure ends the cleanup
		/// quietly.
		/// </summary>
		private void clearBookmarkMirror(string userID) {
			try {
				if(Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Favorites))) 
					deleteSingleBookMarkMirror(getMirrorFolder(Environment.GetFolderPath(Environment.SpecialFolder.Favorites)));

				if(File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks")) 
					deleteSingleBookMarkMirror(getMirrorFolder(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks")));

				string cfgFile=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Mozilla\\Firefox\\profiles.ini";
				IniFile appSettingINIFile = new IniFile(cfgFile);
				// The profile path comes from the first profile entry in profiles.ini, with
				// forward slashes turned into backslashes before places.sqlite is appended.
				string tempPath=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Mozilla\\Firefox\\"+appSettingINIFile.IniReadValue("Profile0","Path").Replace("/","\\")+"\\places.sqlite";
				if(File.Exists(tempPath)) 
					deleteSingleBookMarkMirror(getMirrorFolder(Path.GetDirectoryName(tempPath)));
			}
			catch {
				return;
			}
		}


		/// <summary>
		/// Each lookup dereferences the table entry, so a missing key throws; the catch logs it and
		/// every MSG field after the failing one stays null.
		/// </summary>
		private void replaceLanguage() {
			try
			{
				MSG1=languageString["starting_schedule_backup_now"].ToString();
				MSG2=languageString["schedule_backup_completed"].ToString();
				MSG3=languageString["your_backup_hasn’t_happen_for_xx_days"].ToString();
				MSG4=languageString["bigpacker_uploading_completed"].ToString();
				MSG5=languageString["bigpacker_is_failed_to_deliver_the_package"].ToString();

				MSG6=languageString["have_been_synced_from_cloud"].ToString();
				MSG7=languageString["have_been_synced_to_cloud"].ToString();

				MSG8=languageString["Form_BackupSetup_Fail_2_TransparentRichTextBox_Msg1"].ToString();

				MSG9=languageString["Msg_NS_Status226"].ToString();
				MSG10=languageString["Msg_SpaceOver"].ToString();
				MSG11=languageString["we_are_unable_to_find_mysyncfolder"].ToString();
				MSG12=languageString["Form_remind_verification_welcome_title"].ToString();
			}
			catch(Exception ex)
			{
				debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
				return;
			}
		}





		private void loadString(string language) {
			try
			{

				// Forcing English version.
				if(File.Exists(programPath +"\\LANGUAGE\\"+language+".resx")==false) language="en-us";
				ResXResourceReader rsxr=new ResXResourceReader(programPath +"\\LANGUAGE\\"+language+".resx");
				foreach(DictionaryEntry d in rsxr) {
					// Keys and values are trimmed; Hashtable.Add throws on a duplicate key, which
					// ends the load with only the entries read so far.
					languageString.Add(((string)d.Key).Trim()  ,((string)d.Value).Trim() );
				}
			}
			catch(Exception ex)
			{
				debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
				return;
			}
		}

		/// <summary>
		/// Registers a sync-only extra folder or single file: CheckFSW both tests and records the
		/// path, so a repeat call for the same path string changes nothing. The entry is appended
		/// to the special-folder arrays with empty ID and change sequence for the worker to fill.
		/// </summary>
		private void addSpecialFolder(String localPath,String name) {
			// check for dup FSW (for special folder)
			if(CheckFSW(localPath)==false)
			{
				specialFolderLocalPathList[specialFolderListCount]=localPath;
				specialFolderDisplayList[specialFolderListCount]=name;
				specialFolderIDList[specialFolderListCount]="";
				specialFolderLastChangeSeq[specialFolderListCount]="";

				// A path without a PRESENTATION value in its mirror INI gets "0".
				if(getPresentation(localPath)=="") {
					setPresentation(localPath,"0");
				}

				// Create a new FileSystemWatcher and set its properties.
				System.IO.FileSystemWatcher fsw =new System.IO.FileSystemWatcher();

				// A directory is watched recursively; a single file such as a bookmarks file is
				// watched through its parent folder, non-recursively, with the file name as the
				// filter.
				if(System.IO.Directory.Exists(localPath) )
				{
					fsw.IncludeSubdirectories =true;
					fsw.Path=localPath;
				}
				else
				{
					fsw.IncludeSubdirectories =false;
					fsw.Path=Path.GetDirectoryName(localPath);
					fsw.Filter=Path.GetFileName(localPath);
				}

				// Add event handlers.
				fsw.Created += new System.IO.FileSystemEventHandler(this.fsw_Created);
				fsw.Changed += new System.IO.FileSystemEventHandler(this.fsw_Changed);
				fsw.Renamed += new System.IO.RenamedEventHandler(this.fsw_Renamed);
				fsw.Deleted += new System.IO.FileSystemEventHandler(this.fsw_Deleted);

				// Begin watching.
				fsw.EnableRaisingEvents = true;
				// The count is raised only after the watcher is running, so indexes below the
				// count always refer to watched paths.
				specialFolderListCount++;
				debugLog("INFO",  "Add a sync folder ok:"+name+", local path ="+localPath );
			}
		}

		/// <summary>
		/// Only creates a watcher for a backup path; the backup arrays themselves are filled by
		/// loadBackupRules, which calls this once per existing rule.
		/// </summary>
		private void addBackupFolder(String localPath,String name) {
			// Create a new FileSystemWatcher and set its properties.
			System.IO.FileSystemWatcher fsw =new System.IO.FileSystemWatcher();
			try
			{
				if(CheckFSW(localPath)==false)
				{
					// The default presentation is written, and the shell told to refresh the path,
					// only once a backup folder ID exists on the server.
					if(getPresentation(localPath)=="" && PCFolderID!="-10000") {
						setPresentation(localPath,"0");
						BulkProcess.refreshExplore(localPath);
					}

					if(System.IO.Directory.Exists(localPath) )
					{
						fsw.IncludeSubdirectories =true;
						fsw.Path=localPath;
					}
					else
					{
						fsw.IncludeSubdirectories =false;
						fsw.Path=Path.GetDirectoryName(localPath);
						fsw.Filter=Path.GetFileName(localPath);
					}

					// Add event handlers.
					fsw.Created += new System.IO.FileSystemEventHandler(this.fsw_Created);
					fsw.Changed += new System.IO.FileSystemEventHandler(this.fsw_Changed);
					fsw.Renamed += new System.IO.RenamedEventHandler(this.fsw_Renamed);
					fsw.Deleted += new System.IO.FileSystemEventHandler(this.fsw_Deleted);

					// Begin watching.
					fsw.EnableRaisingEvents = true;
					debugLog("INFO",  "Add a backup folder ok:"+name+", local path ="+localPath );
				}
			}
			catch(Exception)
			{
				debugLog("Error", "addBackupFolder I/O failed.");
				return;
			}
		}

		/// <summary>
		/// Prepares the local environment once per start: empties the temp folders, migrates rules
		/// from the old SQLite file when the Upgarage flag is set, creates the mirror root, settles
		/// the sync folder path, creates the sync worker and starts the tick timer. Sync and backup
		/// scan timers get one-second intervals here but are enabled only after sign-in.
		/// </summary>
		private void init () {
			try {
				try { // Clear temp folder
					Directory.Delete( downloadTempPath, true );
					Directory.Delete( uploadTempPath, true );
					Directory.CreateDirectory(downloadTempPath);
					Directory.CreateDirectory(uploadTempPath);
					debugLog("INFO", "Clear temp folder ok!" );
				}
				catch{}

				DBPath=logpath +"\\client.db";


				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				string aNewDBneedload=(string)regTmp.GetValue("Upgarage");
				debugLog("INFO","Upgarage:"+aNewDBneedload);
				try
				{
					// The flag is cleared before migrating, so a failing migration is not
					// attempted again on the next start.
					if(aNewDBneedload!=null && aNewDBneedload!="")
					{
						debugLog("INFO", "Need upgrade 2.2 to 3.0");
						regTmp.SetValue("Upgarage","");
						if(File.Exists(DBPath))
						{
							debugLog("INFO", "DB file found:" + DBPath );
							regTmp=Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\BackupRule");

							SetConnection();
							sql_con.Open();
							sql_cmd = sql_con.CreateCommand();
							string CommandText = "select * from RuleTable";
							try
							{
								DB=new SQLiteDataAdapter(CommandText,sql_con);
								DS.Reset();
								DB.Fill(DS);
								DT=DS.Tables[0];
								for(int i=0;i<DT.Rows.Count;i++)
								{
									// Each rule's path in column 1 of RuleTable becomes a value
									// name in the BackupSetting BackupRule key with empty data;
									// the exclude table below uses column 2 the same way.
									regTmp.SetValue(Convert.ToString(DT.Rows[i][1]),"");
								}
							}
							catch(Exception ex)
							{
								// No data
							}
							sql_con.Close();

							debugLog("INFO", "BackupRule upgraded" );

							regTmp=Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
							try {
							// The old exclude key is removed first so only the rules read from the
							// database remain.
							regTmp.DeleteSubKeyTree("BackupExcluRule");
							}
							catch {
							}
							regTmp=Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\BackupExcluRule");

							SetConnection();
							sql_con.Open();
							sql_cmd = sql_con.CreateCommand();
							CommandText = "select * from ExcludeRuleTable";
							try
							{
								DB=new SQLiteDataAdapter(CommandText,sql_con);
								DS.Reset();
								DB.Fill(DS);
								DT=DS.Tables[0];
								for(int i=0;i<DT.Rows.Count;i++)
								{
									regTmp.SetValue(Convert.ToString(DT.Rows[i][2]),"");
								}
							}
							catch(Exception ex)
							{
								// No data
							}
							sql_con.Close();

							sql_con.Dispose();
							sql_con=null;
							debugLog("INFO", "BackupExcluRule upgraded"  );


							// After closing the connection the code waits one second before
							// deleting the file and, if it still exists, retries once after three
							// more seconds.
							System.Threading.Thread.Sleep(1000);
							File.Delete(DBPath);


							if(File.Exists(DBPath))
							{
								debugLog("INFO", "DB file deleted error, retry!" );
								System.Threading.Thread.Sleep(3000);
								File.Delete(DBPath);
							}
							else
							{
								debugLog("INFO", "DB file deleted ok!" );
							}
						}
					}
				}
				catch(Exception e1)
				{
					debugLog("INFO", "upgrade 2.2 error:"+e1.Message );
				}
				regTmp=null;


				// The mirror root is created hidden and system, with a readme, only when it does
				// not exist yet.
				if(Directory.Exists(mirrorFolderPath) ==false) {
					Directory.CreateDirectory(mirrorFolderPath);
					DirectoryInfo df=new DirectoryInfo(mirrorFolderPath);
					df.Attributes = FileAttributes.Hidden | FileAttributes.System;
					df=null;
					if(File.Exists(mirrorFolderPath+"\\readme.txt")==false) {
						StreamWriter sw=new StreamWriter(mirrorFolderPath+"\\readme.txt");
						sw.WriteLine("This folder is used by BRIVERIA WebStorage, please do not delete!");
						sw.Close();
					}
				}






				mainSyncFolder=defaultRootFolder;
				if(mainSyncFolder==""||mainSyncFolder==null)mainSyncFolder="MySyncFolder";
				mainSyncFolderPath=Path.GetFullPath(this.webStoragePath+ "\\" +userID +"\\" + syncFolderTB.Text);
				if(mySyncFolderPath!=null&& mySyncFolderPath!="") {
					mainSyncFolderPath=mySyncFolderPath;
				}
				else {
					try {
						// Only for a user already recorded in CurrentUser: a sync folder left
						// under Documents is copied into an empty new location, its mirror data
						// deleted, a shortcut made, and the old folder sent to the Recycle Bin.
						if(getCurrentUser()!="") {
							debugLog("INFO", "version > 1.3.13, start to check if to move old mysyncfolder");
							string oldMySyncFolderPath=(Environment.GetFolderPath(Environment.SpecialFolder.Personal))+ "\\BRIVERIA WebStorage\\" +userID +"\\MySyncFolder";
							if(Directory.Exists(oldMySyncFolderPath)) {
								debugLog("INFO", "old mysyncfolder exist");
								DirectoryInfo sourceX=new DirectoryInfo(oldMySyncFolderPath);
								DirectoryInfo targetX=new DirectoryInfo(mainSyncFolderPath);

								if(oldMySyncFolderPath!=mainSyncFolderPath) {
									debugLog("INFO", "old != new");
									string[] dirName = new string[0];
									string[] fileName = new string[0];

									if(Directory.Exists(mainSyncFolderPath))
									{
										dirName=Directory.GetDirectories (mainSyncFolderPath, "*");
										fileName = Directory.GetFiles(mainSyncFolderPath, "*.*");
									}
									if(fileName.Length==0 && dirName.Length==0)
									{
										debugLog("INFO", "new is brand new");
										if(Directory.Exists(this.mirrorFolderPath+"\\"+oldMySyncFolderPath.Replace(":","")))Directory.Delete( mirrorFolderPath+"\\"+oldMySyncFolderPath.Replace(":",""),true);
										Form1.CopyAll(sourceX, targetX);
										createMySyncFolderShortCut();
										debugLog("INFO", "init mainsyncfolderpath ok");
										Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(oldMySyncFolderPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
										debugLog("INFO", "move MySyncFolder ok! from "+oldMySyncFolderPath + " to "+mainSyncFolderPath);   
									}
								}
							}
						}
					}
					catch {
					}
				}


				try {
					// With DisableSync set to "1" the folder is not created.
					if( getDisableSync()!="1" ) Directory.CreateDirectory(mainSyncFolderPath);
				}
				catch {
					debugLog("Error", "init() Create sync folder failed. Folder name: "+mainSyncFolderPath);
				}
				debugLog("INFO", "init mainsyncfolderpath ok");

				// init MySyncFolder Shortcut
				if(getCurrentUser()!="") {
					createMySyncFolderShortCut();
					debugLog("INFO", "init mysyncfolder shortcut ok");
				}



				syncProcess1=new BulkProcess ();
				debugLog("INFO", "init syncprocess ok");


				// All four scan and event statuses are reset to "0" under the user's Stat key at
				// every start.
				setStatus("BackupScanStatus","0");
				setStatus("SyncScanStatus","0");
				setStatus("BackupEventStatus","0");
				setStatus("SyncEventStatus","0");
				debugLog("INFO", "reset sync and backup status ok");

				syncScanTimer.Interval=1000;
				backupScanTimer.Interval=1000;
				tickTimer.Interval=1000;
				tickTimer.Enabled=true;
				debugLog("INFO", "start timer ok");

				debugLog("INFO", "init ok!");
			} catch(Exception e) {
				debugLog("Error", "init: Unexpected Error. " + e.Message );
				return;
			}
		}

		/// <summary>
		/// Writes one value under the user's Stat subkey named by key; any registry error is
		/// ignored.
		/// </summary>
		private void updateOnProcessingFileValue(string key, string name, string value) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat\\" + key);
				if(value=="")regTmp.SetValue(name ,"" );
				else regTmp.SetValue(name ,value );
				regTmp=null;
			}
			catch{}
		}

		/// <summary>
		/// Copies the whole sign-in and folder configuration into a worker. The token comes from
		/// the registry via getToken(true), not from the AAA object, so setToken must run before
		/// this for a new token to reach workers. The lost-file list is shared by reference, and
		/// the folder arrays are copied element by element up to the current counts.
		/// </summary>
		private void initBulkProcess (AAA AAAprocess, BulkProcess process) {
			lock(locker2)
			{
				process.encryptedUserID=encryptedUserID;
				process.userID = AAAprocess.userID;
				process.userPassword= AAAprocess.userPassword;
				process.etagString=AAAprocess.etagString;
				process.tokenString=getToken(true);
				process.infoRelayURL=AAAprocess.infoRelayURL;
				process.fileRelayURL=AAAprocess.fileRelayURL;
				process.serviceGatewayURL=AAAprocess.serviceGatewayURL;
				process.servicePortalURL=AAAprocess.servicePortalURL;
				process.webRelayURL=AAAprocess.webRelayURL;
				process.mainSyncFolder=mainSyncFolder;
				process.mainSyncFolderPath=mainSyncFolderPath;
				process.specialFolderListCount = specialFolderListCount;
				process.PCFolderID=PCFolderID;
				process.ComputerSeq=ComputerSeq;
				process.downloadTempPath=downloadTempPath;
				process.uploadTempPath=uploadTempPath;
				process.logit = logit;
				process.logPath= logPath;
				process.sequenceID=sequenceID;
				process.stringProgKey=stringProgKey;
				process.userLanguage=userLanguage;
				process.stringManufacturer=stringManufacturer;
				process.stringSystemSerialNumber=stringSystemSerialNumber;
				process.stringUUID=stringUUID;
				process.stringProductName=stringProductName;
				process.eth0MACAddress=eth0MACAddress;
				// The worker's message numbering differs from this class's: its MSG1 to MSG6
				// receive this class's MSG4, MSG5, MSG7, MSG9, MSG10 and MSG11.
				process.MSG1=MSG4;
				process.MSG2=MSG5;
				process.MSG3=MSG7;
				process.MSG4=MSG9;
				process.MSG5=MSG10;
				process.MSG6=MSG11;
				process.lostFileList=lostFileList;
				process.BackupFolderName=this.backupFolderName;

				lock(locker1)
				{
					for (int i=0; i < this.specialFolderListCount; i++) {
						process.specialFolderLocalPathList[i] = this.specialFolderLocalPathList[i];
						process.specialFolderDisplayList[i] = this.specialFolderDisplayList[i];
						process.specialFolderIDList[i] = this.specialFolderIDList[i];
						process.specialFolderLastChangeSeq[i] = this.specialFolderLastChangeSeq[i];
					}
					process.backupFolderListCount = this.backupFolderListCount;
					for (int i=0; i < this.backupFolderListCount; i++) {
						process.backupFolderLocalPathList[i] = this.backupFolderLocalPathList[i];
						process.backupFolderDisplayList[i] = this.backupFolderDisplayList[i];
						process.backupFolderIDList[i] = this.backupFolderIDList[i];
						process.backupFolderLastChangeSeq[i] = this.backupFolderLastChangeSeq[i];

					}
					process.backupExcludeFolderListCount = this.backupExcludeFolderListCount;
					for (int i=0; i < this.backupExcludeFolderListCount; i++) {
						process.backupExcludeFolderLocalPathList[i] = this.backupExcludeFolderLocalPathList[i];
						process.backupExcludeFolderDisplayList[i] = this.backupExcludeFolderDisplayList[i];
						process.backupExcludeFolderIDList[i] = this.backupExcludeFolderIDList[i];
						process.backupExcludeFolderLastChangeSeq[i] = this.backupExcludeFolderLastChangeSeq[i];

					}
				}
			}
		}

		/// <summary>
		/// Test-and-register in one call: it returns true for a path already recorded and otherwise
		/// records it and returns false, so a caller that gets false must go on to create the
		/// watcher. The match is exact and case-sensitive; an exception returns false.
		/// </summary>
		private bool CheckFSW(string path)
		{
			try
			{
				for(int i=0; i<path_list.Count; i++)
				{
					if( (string)path_list[i]==path )
						return true;
				}
				path_list.Add(path);
				return false;
			}
			catch
			{
				return false;
			}
		}

		
		/// <summary>
		/// Loads the sync side: the main folder watcher and rule entries first, then one entry per
		/// Normal and Misc registry value. Every special path is also written as a type "1" rule
		/// and removed from the backup exclude list before its watcher is added.
		/// </summary>
		private void loadSyncRules()
		{

			if(getDisableSync()=="1")return;

			lock (locker1) {
				try {

					if(CheckFSW(mainSyncFolderPath)==false) {

						if(getPresentation(mainSyncFolderPath)=="") {
							setPresentation(mainSyncFolderPath,"0");
						}




						fsw=new System.IO.FileSystemWatcher();
						fsw.Path=mainSyncFolderPath;
						fsw.IncludeSubdirectories =true;
						// Add event handlers.
						fsw.Created += new System.IO.FileSystemEventHandler(this.fsw_Created);
						fsw.Changed += new System.IO.FileSystemEventHandler(this.fsw_Changed);
						fsw.Renamed += new System.IO.RenamedEventHandler(this.fsw_Renamed);
						fsw.Deleted += new System.IO.FileSystemEventHandler(this.fsw_Deleted);
						fsw.NotifyFilter = System.IO.NotifyFilters.FileName | System.IO.NotifyFilters.DirectoryName | System.IO.NotifyFilters.Attributes | System.IO.NotifyFilters.Size | System.IO.NotifyFilters.LastWrite | System.IO.NotifyFilters.Security;

						// Begin watching.
						fsw.EnableRaisingEvents = true;

						// BackupRule stores both kinds of rule with the data "1" for sync and "0"
						// for backup, so only sync entries are cleared and the main folder is
						// written back. This runs only when the main folder is newly registered,
						// not on later reloads.
						clearRegistryRules("1");
						setRegistryRules("1",mainSyncFolderPath);
						clearBackupExcluRule(mainSyncFolderPath);

						debugLog("INFO",  "loadSyncRules: Add a sync folder ok: local path ="+mainSyncFolderPath );
					}


				}
				catch {
					debugLog("ERROR", "loadSyncRules error: mainSyncFolderPath = "+mainSyncFolderPath);
					// On failure the special-folder count is set to zero, so workers stop
					// receiving special folders, while any watchers already created keep running.
					specialFolderListCount=0;
					return;
				}

				try {

					RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" +userID +"\\BackupSetting\\SyncRule\\Normal");
					string[] normalArry=regTmp.GetValueNames();
					RegistryKey regMisc  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" +userID +"\\BackupSetting\\SyncRule\\Misc");
					string[] miscArry=regMisc.GetValueNames();
					debugLog("INFO", "normal items:"+Convert.ToString( normalArry.Length) );
					debugLog("INFO", "misc items:"+Convert.ToString( miscArry.Length ) );
					// Each Normal value name is the display name and its data is the folder path
					// in SimpleBase64; an empty name or empty data skips the entry.
					for(int i=0; i <=normalArry.Length-1; i++ ) {
						if((string)regTmp.GetValue(normalArry[i])==""||normalArry[i]=="") { //dislpayname is required
						}
						else if(normalArry[i]!="") {
							setRegistryRules("1",SimpleBase64.Decode((string)regTmp.GetValue(normalArry[i])));
							clearBackupExcluRule(SimpleBase64.Decode((string)regTmp.GetValue(normalArry[i])));
							addSpecialFolder(SimpleBase64.Decode((string)regTmp.GetValue(normalArry[i])),normalArry[i]);
						}
					}

					// For Misc entries the value data picks a known location and the value name
					// becomes the display name, except for the two history kinds, which use fixed
					// names.
					for(int i=0; i <=miscArry.Length-1; i++ ) {
						if((string)regMisc.GetValue(miscArry[i])=="") {
						}
						else if((string)regMisc.GetValue(miscArry[i])=="MSN_HISTORY") {
							RegistryKey regTmp2              = Registry.CurrentUser.CreateSubKey( "Software\\Microsoft\\MSNMessenger\\PerPassportSettings");
							string[] tmpArr=regTmp2.GetSubKeyNames();
							for(int j=0;j<tmpArr.Length;j++) {
								// Subkeys named "0" are skipped; any other subkey without a
								// MessageLogPath value is skipped inside the loop.
								if(tmpArr[j]=="0") { // empty key
									continue;
								}
								RegistryKey regTmp3              = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\MSNMessenger\\PerPassportSettings\\"+tmpArr[j]);
								string value=(string)regTmp3.GetValue("MessageLogPath");
								if( value==""|| value == null )continue;
								setRegistryRules("1",value);
								clearBackupExcluRule(value);
								addSpecialFolder(value,"SYNC_MSNHISTORY_"+tmpArr[j]);
								regTmp3=null;
							}
							regTmp2=null;
						}
						else if((string)regMisc.GetValue(miscArry[i])=="IE_FAVORITES") {
							string displayname=miscArry[i];
							debugLog("INFO",Environment.GetFolderPath(Environment.SpecialFolder.Favorites));
							setRegistryRules("1",Environment.GetFolderPath(Environment.SpecialFolder.Favorites));
							clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.Favorites));
							addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.Favorites),displayname);
						}
						else if((string)regMisc.GetValue(miscArry[i])=="CHROME_BOOKMARK") {
							string displayname=miscArry[i];
							debugLog("INFO",Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks");
							// The browser bookmark file is added only when it exists; as a single
							// file it is watched through its parent folder by addSpecialFolder.
							if(File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks")) {
								setRegistryRules("1",Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks"));
								clearBackupExcluRule(Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks"));
								addSpecialFolder(Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)+ "\\Google\\Chrome\\User Data\\Default\\Bookmarks"),displayname);
							}
						}
						else if((string)regMisc.GetValue(miscArry[i])=="FF3_BOOKMARK") {
							string cfgFile=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Mozilla\\Firefox\\profiles.ini";
							IniFile appSettingINIFile = new IniFile(cfgFile);
							string tempPath=Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Mozilla\\Firefox\\"+appSettingINIFile.IniReadValue("Profile0","Path").Replace("/","\\")+"\\places.sqlite");
							if(File.Exists(tempPath)) {
								string displayname=miscArry[i];
								debugLog("INFO",tempPath);
								setRegistryRules("1",tempPath);
								clearBackupExcluRule(tempPath);
								addSpecialFolder(tempPath,displayname);
							}
						}
						else if((string)regMisc.GetValue(miscArry[i])=="IE_HISTORY") {
							setRegistryRules("1",Environment.GetFolderPath(Environment.SpecialFolder.History));
							clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.History));
							addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.History),"SYNC_HISTORY");
						}
						else if((string)regMisc.GetValue(miscArry[i])=="BIGPACKER") {
							string displayname=miscArry[i];
							// The two app-data folders are created on demand so they can be
							// watched even before anything is placed in them.
							if(Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID +  "\\BigPacker")==false)Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID +  "\\BigPacker");
							debugLog("INFO",Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID +  "\\BigPacker");
							setRegistryRules("1",Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID +  "\\BigPacker");
							clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID +  "\\BigPacker");

							addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\BigPacker",displayname);
						}
						else if((string)regMisc.GetValue(miscArry[i])=="CALENDAR") {
							string displayname=miscArry[i];
							if(Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+  "\\BRIVERIA WebStorage\\" + userID + "\\Calendar")==false)Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
							debugLog("INFO",Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
							setRegistryRules("1",Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");
							clearBackupExcluRule(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\Calendar");

							addSpecialFolder(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\BRIVERIA WebStorage\\" + userID + "\\Calendar",displayname);
						}
						else if((string)regMisc.GetValue(miscArry[i])=="WINDOWS_CONTACT") {
							string displayname=miscArry[i];
							// The contacts folder is taken as a sibling of Documents:
							// "C:\Users\me\Documents" gives "C:\Users\me\Contacts".
							setRegistryRules("1",Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))+ "\\Contacts");
							clearBackupExcluRule(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))+ "\\Contacts");
							addSpecialFolder(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))+ "\\Contacts",displayname);
						}


					}
				}
				catch(Exception ex) {
					debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
					specialFolderListCount=0;
					return;
				}
				debugLog("INFO", "Exit load sync rules");
			}
		}

		/// <summary>
		/// Writes to the derived exclude key directly under the user, which loadBackupRules
		/// rebuilds from the BackupSetting copy; the value name is the path and the data is the
		/// type.
		/// </summary>
		private void setRegistryExcluRules(string type, string key) {
			
			RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
			regTmp.SetValue(key,type);
			regTmp=null;

		}

		private void clearRegistryExcluRules() {
			
			RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
			string[] value=regTmp.GetValueNames();
			for(int i=0;i<value.Length;i++) {
				regTmp.DeleteValue(value[i],false);
			}
			regTmp=null;
		}


		/// <summary>
		/// Removes only entries whose data equals type, so the sync entries ("1") and backup
		/// entries ("0") in the shared key can be rebuilt separately.
		/// </summary>
		private void clearRegistryRules(string type)
		{
			
			RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
			string[] value=regTmp.GetValueNames();
			for(int i=0;i<value.Length;i++) {
				if((string)regTmp.GetValue(value[i])==type) regTmp.DeleteValue(value[i],false);
			}
			regTmp=null;
		}

		private void setRegistryRules(string type,string key) {
			
			RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
			regTmp.SetValue(key,type);
			regTmp=null;


		}

		
		/// <summary>
		/// A path that becomes a sync folder must not stay excluded from backup: when it exactly
		/// matches an exclude entry, the name with a trailing backslash is removed from both
		/// exclude keys. A failed delete is logged and the loop keeps searching.
		/// </summary>
		private void clearBackupExcluRule(string path) {
			try {

				for(int i=0;i<backupExcludeFolderListCount;i++) {
					if(path==backupExcludeFolderLocalPathList[i]) {
						// clear exclude rule from both registry
						try {
							RegistryKey regTmp2  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
							regTmp2.DeleteValue(path+"\\");
							regTmp2=null;
							regTmp2  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\BackupExcluRule");
							regTmp2.DeleteValue(path+"\\");
							regTmp2=null;
							break;
						}
						catch(Exception ex) {
							debugLog("ERROR", "clearBackupExcluRule Error. "+ex.Message  );
						}
					}
				}
			}
			catch {
			}
		}

		
		/// <summary>
		/// A ComputerNickname set in the registry takes precedence over the machine name.
		/// </summary>
		private string getMachineName() {
			try {
				RegistryKey regComptuerName  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				string retComputer=(string)regComptuerName.GetValue("ComputerNickname");
				regComptuerName=null;
				if(retComputer==null) {
					return System.Environment.MachineName;
				}
				else {
					return retComputer;
				}
			}
			catch {
				return System.Environment.MachineName;
			}
		}

		/// <summary>
		/// Rebuilds the backup side under locker1: folder name and PCFolderID, the schedule, the
		/// exclude list, then the backup rules and their watchers, and finally asks the server for
		/// a backup folder when none is known. Each stage catches its own errors and the later
		/// stages still run, except that a stored "NOT_EXIST" ID returns early after resetting it
		/// to the sentinel.
		/// </summary>
		private void loadBackupRules()
		{
			// Load Config.
			lock (locker1) {
				debugLog("INFO", "Entering loadBackupRules" );
				RegistryKey regTmp;

				PCFolderID=getBackupSettingValue("PCFolderID");

				ComputerSeq=getBackupSettingValue("ComputerSeq");

				backupFolderName=getBackupSettingValue("BackupFolderName");
				if(backupFolderName == "") {
					backupFolderName = getMachineName( );
					this.setBackupSettingValue("BackupFolderName",backupFolderName);
				}


				// When the machine name or nickname no longer matches the stored backup folder
				// name, the folder ID is reset to the sentinel so a new backup folder is requested
				// for the new name.
				if(backupFolderName!=getMachineName()) // computer name changed then clear PCFolderID
				{
					PCFolderID="-10000";
					setPCFolderID("-10000");
					backupFolderName = getMachineName( );
					this.setBackupSettingValue("BackupFolderName",backupFolderName);
				}



				RegistryKey regSchedule  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");

				try {
					backupDay=(string)regSchedule.GetValue("BackupDay");
					backupStartTime=(string)regSchedule.GetValue("BackupStartTime");
					backupStopTime=(string)regSchedule.GetValue("BackupStopTime");
				} catch {
					backupDay="1,2,3,4,5,6,7";
					backupStartTime="00:00";
					backupStopTime="23:59";
				}
				if(backupDay==null) backupDay="1,2,3,4,5,6,7";

				if(backupStartTime==null) backupStartTime="00:00";
				if(backupStopTime==null) backupStopTime="23:59";

				regSchedule=null;

				debugLog("INFO",  "load schedule backup info ok." );
				debugLog("INFO",  "backupDay="+backupDay );
				debugLog("INFO",  "backupStartTime="+backupStartTime );
				debugLog("INFO",  "backupStopTime="+backupStopTime );

				try
				{
					if(getPCFolderID()=="NOT_EXIST") {
						debugLog("ERROR", "PC Folder does not exist. Recovering..." );
						setPCFolderID("-10000");
						PCFolderID="-10000";
						return;
					}
				}
				catch
				{
					debugLog("ERROR", "Recover error." );
				}

				try
				{
					if( syncProcess1!=null) {
						// When the worker reports NOT_EXIST and holds a different folder ID, the
						// worker's ID and folder name are adopted and saved.
						if( PCFolderID != syncProcess1.PCFolderID && syncProcess1.lasterror=="NOT_EXIST"){
							debugLog("INFO",  "PCFolderID = "+PCFolderID +" SPCFolderID = "+syncProcess1.PCFolderID);
							debugLog("INFO",  "backupFolderName = "+backupFolderName +" SbackupFolderName = "+syncProcess1.BackupFolderName );
							setPCFolderID(syncProcess1.PCFolderID);
							PCFolderID=syncProcess1.PCFolderID;
							backupFolderName=syncProcess1.BackupFolderName;
						}
					}
				}
				catch
				{
					debugLog("ERROR", "Update Error. " );
				}



				try {
					// Load Exclude Rule Table
					debugLog("INFO",  "load ExcludeRuleTable." );
					backupExcludeFolderListCount=0;

					clearRegistryExcluRules();
					regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\BackupExcluRule");
					string[] value=regTmp.GetValueNames();
					// Existing files are written with type "0" and their path as is; anything
					// else, including missing paths, is treated as a folder and written with type
					// "1" and a trailing backslash.
					for(int i=0;i<value.Length;i++) {
						backupExcludeFolderLocalPathList[i]=value[i];
						backupExcludeFolderDisplayList[i]=Path.GetFileName(value[i]);
						backupExcludeFolderIDList[i]="";
						backupExcludeFolderListCount++;

						if(File.Exists(backupExcludeFolderLocalPathList[i]))
							setRegistryExcluRules("0",backupExcludeFolderLocalPathList[i]);
						else {
							setRegistryExcluRules("1",backupExcludeFolderLocalPathList[i]+"\\");
						}

					}
					regTmp=null;
				}
				catch(Exception ex) {
					debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
					PCFolderID="-10000";
					ComputerSeq="";
				}


				try {

					// Load Rule Table
					debugLog("INFO",  "load RuleTable." );
					backupFolderListCount=0;
					clearRegistryRules("0");
					regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting\\BackupRule");
					string[] value=regTmp.GetValueNames();
					for(int i=0;i<value.Length;i++) {
						debugLog("INFO",  "Add Rule: "+value[i]);
						// Rules whose path no longer exists are skipped, so the backup list holds
						// only existing paths.
						if(File.Exists(value[i]) || Directory.Exists(value[i])) {
							debugLog("INFO",  "Existed Rule: "+value[i]);
							backupFolderLocalPathList[backupFolderListCount]=value[i];
							backupFolderDisplayList[backupFolderListCount]=Path.GetFileName(backupFolderLocalPathList[backupFolderListCount]);
							backupFolderIDList[backupFolderListCount]="";

							setRegistryRules("0",backupFolderLocalPathList[backupFolderListCount]);

							addBackupFolder(backupFolderLocalPathList[backupFolderListCount],"");

							backupFolderListCount++;
						}

					}
				}
				catch(Exception ex) {
					debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
					PCFolderID="-10000";
					ComputerSeq="";
				}

				//only perform "needinit" when backup is enabled
				try {
					if(getRealBackEnable()) {
						ulong computerFolderID=0;
						try {
							// "-10000" is negative, so Convert.ToUInt64 throws and the catch gives
							// 0; an empty string gives 0 the same way. Either case makes a server
							// backup folder get requested below.
							computerFolderID=Convert.ToUInt64(PCFolderID);
						}
						catch{
							computerFolderID=0;
						}
						if(computerFolderID==0) {
							debugLog("INFO", "Call initBackupFolder()" );
							initBackupFolder();
							debugLog("INFO",  "initBackupFolder() complete. PCFolderID = "+PCFolderID+", ComputerSeq = "+ComputerSeq+", backupFolderName = "+backupFolderName );
						}
					}
				}
				catch(Exception ex) {
					debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
					PCFolderID="-10000";
					ComputerSeq="";
				}
			}
		}

		/// <summary>
		/// Asks the server for this computer's backup folder and stores the returned ID as
		/// PCFolderID. A fresh ComputerSeq GUID is saved before the request is sent, so every call,
		/// successful or not, replaces it.
		/// </summary>
		private void initBackupFolder()
		{
			if(getRealBackEnable()==false) {
				return;
			}
			try {
				string token=getToken(true);
				string scrip="0";

				string tmpString="";
				XmlDocument tempXmlDoc = new XmlDocument();

				ComputerSeq = Guid.NewGuid().ToString();
				setBackupSettingValue("ComputerSeq",ComputerSeq);

				// Epoch seconds for the three timestamps; the machine name is sent
				// SimpleBase64-encoded as the display name.
				string timeStamp=Convert.ToString(Convert.ToUInt32((System.DateTime.Now-unix_start_time).TotalSeconds));
				string finalInitBackup="<create><token>"+token+"</token><scrip>"+scrip+"</scrip><userid>"+userID+"</userid><isencrypted>0</isencrypted><display>"+SimpleBase64.Encode(getMachineName())+"</display><attribute><creationtime>"+timeStamp +"</creationtime><lastaccesstime>"+timeStamp +"</lastaccesstime><lastwritetime>"+timeStamp +"</lastwritetime></attribute><issharing>0</issharing><computerseq>"+ComputerSeq+"</computerseq><createnew>0</createnew></create>";
				tmpString=postData(handleAAA.infoRelayURL+ "/folder/initbackup/",finalInitBackup);

				if(tmpString==""||tmpString=="999") {
					debugLog("Error", "initBackupFolder: empty XML from "+handleAAA.infoRelayURL+"/folder/initbackup/" + "\n" + tmpString);
					return;
				}
				else if(tmpString.IndexOf("<status>2</status>")!=-1) {
					token="";
					scrip="";
				}
				else if(tmpString.IndexOf("<status>241</status>")!=-1) {
					// Status 241 marks the account as over its backup-computer limit in
					// PCOverLimit and resets the folder ID to the sentinel.
					RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
					regTmp.SetValue("PCOverLimit","1" );
					regTmp=null;
					debugLog("Error", "initBackupFolder: Backuped computers exceed limits!" );
					PCFolderID="-10000";
					setPCFolderID("-10000");
				}
				else {
					// Any other response must be a create element with scrip and id children; the
					// id becomes PCFolderID in memory and in the registry.
					tempXmlDoc.LoadXml(tmpString);
					XmlNodeList nodeList = tempXmlDoc.SelectNodes("create");
					scrip=nodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
					PCFolderID=nodeList.Item(0).SelectNodes("id").Item(0).InnerText;
					setPCFolderID(PCFolderID);

					setBackupSettingValue("BackupFolderName",backupFolderName);

					debugLog("INFO",  "initBackupFolder: Initialize backup successfully." );
				}
			}
			catch(Exception ex) {
				debugLog("Error", "initBackupFolder: Unexcepted Error." + ex.Message+":"+ex.StackTrace);
				return;
			}
		}


		/// <summary>
		/// Starts a background upload for one path. Paths from watcher events are kept only if they
		/// fall under a backup, main sync or special folder and pass the debounce checks;
		/// backup-now items skip both and keep isBackupItem false.
		/// </summary>
		private void processNow(string path,bool isBackupNowItem) {
			bool tmpFound=false;
			bool isBackupItem=false;
			debugLog("Info", "process now:"+path);


			if(isBackupNowItem==false) {
				int i;

				// Matching is a case-insensitive prefix test, and later checks override earlier
				// ones, so a path under both a backup folder and a sync or special folder is
				// treated as sync.
				for(i=0; i<this.backupFolderListCount;i++) {
					if(path.ToLower().StartsWith(this.backupFolderLocalPathList[i].ToLower())) {
						tmpFound=true;
						isBackupItem=true;
						break;
					}
				}
				if(path.ToLower().StartsWith(this.mainSyncFolderPath.ToLower())) {
					tmpFound=true;
					isBackupItem=false;
				}
				for(i=0; i<this.specialFolderListCount;i++) {
					if(path.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower())) {
						tmpFound=true; // root folder is not sync special folder
						isBackupItem=false; // root folder is not sync special folder
						break;
					}
				}
				if(tmpFound==false) return;
			}

			debugLog("Info", "trigger process 0:"+path);

			string parentFolderID="";

			if(isBackupNowItem==false) {

				// A repeat event for the same path within half a second is dropped, whatever kind
				// of event recorded it.
				if(lastEvent=="CREATE|"+path && DateTime.Now.Ticks-lastEventTime<5000000) {
					debugLog("Info", "double create");
					debugLog("Info", "CREATE|"+path);
					return;
				}
				if(lastEvent=="CHANGE|"+path && DateTime.Now.Ticks-lastEventTime<5000000 ) {
					debugLog("Info", "double change");
					debugLog("Info", "CHANGE|"+path);

					return;
				}
				if(lastEvent=="RENAME|"+path && DateTime.Now.Ticks-lastEventTime<5000000 ) {
					debugLog("Info", "double rename");
					debugLog("Info", "RENAME|"+path);
					return;
				}

				// Any path under the last event's path within half a second is dropped too, so a
				// new folder's children do not each start their own upload.
				if(lastEvent!=null && path.ToLower().StartsWith(lastEvent.ToLower().Split('|')[1]) && DateTime.Now.Ticks-lastEventTime<5000000 ) { // if current is child of last
					debugLog("Info", "double something");
					return;
				}


				// Recorded as CREATE even when the caller was a rename or delete handler.
				lastEvent="CREATE|"+path;
				lastEventTime=DateTime.Now.Ticks;
			}

			BulkProcess bp1=new BulkProcess ();
			initBulkProcess(handleAAA,bp1);
			debugLog("Info", "trigger process:"+path);
			if(this.getPresentation(path)=="") setPresentation(path,"0");

			bp1.triggerfullPath=path;
			bp1.triggerParentFolderID=parentFolderID;
			bp1.triggerBackupStatus=isBackupItem;
			bp1.isBackupNowItem=isBackupNowItem;

			// A background thread per trigger, so pending uploads do not keep the process alive at
			// exit.
			Thread a=new Thread(new ThreadStart(bp1.triggerProcess));
			a.IsBackground=true;
			a.Start();
		}

		/// <summary>
		/// The stored value is a full path with the file's epoch write-time seconds appended; the
		/// watcher handlers compare it to drop events for a file whose path and write time match.
		/// </summary>
		private string getLastDownloadFile() {
			try {
				string value="";
				RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				value=(string)regTmp.GetValue("LastDownloadFile");
				regTmp=null;
				return value;
			} catch {
				return "";
			}
		}

		/// <summary>
		/// Filters a creation event before processNow: nothing happens without a folder ID, for a
		/// file matching the last download, for system-attribute items, the mirror info file, or
		/// office temp files, without a token, or when the service is disabled.
		/// </summary>
		private void fsw_Created(object sender, FileSystemEventArgs e) {
			if(PCFolderID=="") {
				return;
			}




			try
			{
				FileInfo tempFile = new FileInfo(e.FullPath);
				// For a path that no longer exists the write time falls before the epoch, so the
				// conversion throws and the catch lets the event continue.
				string tempLastWriteTimeUtc = Convert.ToString(Convert.ToUInt64((tempFile.LastWriteTimeUtc - unix_start_time).TotalSeconds));
				string lastCheckFileName = e.FullPath + tempLastWriteTimeUtc;
				string lastDownloadFile = getLastDownloadFile();
				if(lastCheckFileName.ToLower() == lastDownloadFile.ToLower())
				{
					return;
				}
			}
			catch{}

			if(File.Exists(e.FullPath)) {
				try {
					// System-attribute files are recorded as problem files with status "-20"
					// rather than uploaded, under the sync list when inside the main or a special
					// folder and under the backup list otherwise.
					if( ( File.GetAttributes(e.FullPath) & FileAttributes.System )  == FileAttributes.System ) {
						bool isBackupItem=true;
						if(e.FullPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower())) {
							isBackupItem=false;
						}
						for(int i=0; i<this.specialFolderListCount;i++) {
							if(e.FullPath.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower())) {
								isBackupItem=false;
							}
						}
						updateProblemFileList(e.FullPath,"-20",isBackupItem);
						return;

					}
					else if(e.FullPath.EndsWith("info.eeesync")) {
						return;
					}

				}
				catch {
					debugLog("ERROR", "fsw_Created: Unexcepted Error.");
					return;
				}
			}
			else if(Directory.Exists(e.FullPath)) {
				DirectoryInfo di = new DirectoryInfo(e.FullPath);
				if( ( di.Attributes & FileAttributes.System )  == FileAttributes.System ) {
					return;
				}
			}
			else
				return;

			if(isOfficeTempFile(e.FullPath))
				return;

			// Prevent from uploading when no token is available
			if(stateAAA!=STATEAAA.VALID_TOKEN)
				return;

			if (this.backupEnable != "1" ) return;

			debugLog("INFO", "fsw_Created: "+e.FullPath );

			this.processNow(e.FullPath,false);
		}

		/// <summary>
		/// Starts an upload for a changed file only when its parent folder already has a FOLDER_ID
		/// in the mirror data; directories pass the filters but are not processed.
		/// </summary>
		private void fsw_Changed(object sender, FileSystemEventArgs e) {
			bool status=false;
			bool isBackupItem=false;

			if(PCFolderID=="") {
				return;
			}



			try
			{
				FileInfo tempFile = new FileInfo(e.FullPath);
				string tempLastWriteTimeUtc = Convert.ToString(Convert.ToUInt64((tempFile.LastWriteTimeUtc - unix_start_time).TotalSeconds));
				string lastCheckFileName = e.FullPath + tempLastWriteTimeUtc;
				string lastDownloadFile = getLastDownloadFile();

				if(lastCheckFileName.ToLower() == lastDownloadFile.ToLower())
				{
					return;
				}
			}
			catch{}


			if(File.Exists(e.FullPath)) {
				try {
					if( ( File.GetAttributes(e.FullPath) & FileAttributes.System )  == FileAttributes.System ) {
						return;
					}
					else if(e.FullPath.EndsWith("info.eeesync")) {
						return;
					}
				}
				catch {
					debugLog("ERROR", "fsw_Changed: Unexcepted Error.");
					return;
				}
			}
			else if(Directory.Exists(e.FullPath)) {
				DirectoryInfo di = new DirectoryInfo(e.FullPath);
				if( ( di.Attributes & FileAttributes.System )  == FileAttributes.System ) {
					return;
				}
			}
			else  // a deleted object, ignore it.
				return;

			if(isOfficeTempFile(e.FullPath))
				return;


			// Prevent from uploading when no token is available
			if(stateAAA!=STATEAAA.VALID_TOKEN)
				return;

			if (this.backupEnable != "1" ) return;
			if(e.FullPath.Contains("info.eeesync") || e.FullPath.EndsWith(".awo") ) {
				return;
			}


			if(e.FullPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower())) {
				status=true;
			}
			for(int i=0; i<this.specialFolderListCount;i++) {
				if(e.FullPath.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower())) {
					status=true;
					break;
				}
			}
			// The backup check runs last here, so a path under both a backup folder and a sync
			// folder counts as backup, the opposite order from processNow.
			for(int i=0; i<this.backupFolderListCount;i++) {
				if(e.FullPath.ToLower().StartsWith(this.backupFolderLocalPathList[i].ToLower())) {
					status=true;
					isBackupItem=true;
					break;
				}
			}

			if(status==false)return;

			string folderid="";
			BulkProcess bp1=new BulkProcess ();
			initBulkProcess(handleAAA,bp1);

			// "system.notfund" is checked alongside empty as a folder ID meaning no usable ID.
			folderid=getFolderID(Path.GetDirectoryName(e.FullPath));
			if(folderid==""||folderid=="system.notfund") {
				return;
			}

			if(File.Exists(e.FullPath)) {
				setPresentation(e.FullPath,"0"); // fire by windows, set to default=0
				// Drops a change within 0.1 s of a CHANGE or CREATE for the same file, which
				// covers the change that usually follows a create.
				if( lastEvent=="CHANGE|"+e.FullPath && DateTime.Now.Ticks-lastEventTime<1000000 ) return;
				if( lastEvent=="CREATE|"+e.FullPath && DateTime.Now.Ticks-lastEventTime<1000000 ) return;
				lastEvent="CHANGE|"+e.FullPath;
				lastEventTime=DateTime.Now.Ticks;

				bp1.triggerfullPath=e.FullPath;
				bp1.triggerParentFolderID=folderid;
				bp1.triggerBackupStatus=isBackupItem;

				Thread a=new Thread(new ThreadStart(bp1.triggerProcess));
				a.IsBackground=true;
				a.Start();
			}

		}

		/// <summary>
		/// Handles three cases: the old path still exists as a file, the old name is an office temp
		/// file and the new file exists, or a normal rename. The first two go through processNow
		/// with the old path; the last, after filtering and a 0.1 s debounce, goes to
		/// syncProcess1.renameProcess with new and old paths.
		/// </summary>
		private void fsw_Renamed(object sender, RenamedEventArgs e) {
			if(PCFolderID=="") {
				return;
			}

			if(File.Exists(e.OldFullPath)) {
				debugLog("INFO", "fsw_Renamed: processNow passed." );
				// Prevent from uploading when no token is available
				if(stateAAA!=STATEAAA.VALID_TOKEN)
					return;
				if (this.backupEnable != "1" ) return;
				debugLog("INFO", "fsw_Renamed" );
				this.processNow(e.OldFullPath,false);
			}
			else if(isOfficeTempFile(e.OldFullPath) && File.Exists(e.FullPath)) {
				debugLog("INFO", "e.OldFullPath:"+e.OldFullPath );
				debugLog("INFO", "e.FullPath:"+e.FullPath );
				debugLog("INFO", "fsw_Renamed: processNow passed2." );
				// Prevent from uploading when no token is available
				if(stateAAA!=STATEAAA.VALID_TOKEN)
					return;
				if (this.backupEnable != "1" ) return;

				this.processNow(e.OldFullPath,false);
			}

			else {
				if(File.Exists(e.FullPath)) {
					try {
						if( ( File.GetAttributes(e.FullPath) & FileAttributes.System )  == FileAttributes.System ) {
							return;
						}
						else if(e.FullPath.EndsWith("info.eeesync")) {
							return;
						}

					}
					catch {
						debugLog("ERROR", "fsw_Renamed: Unexcepted Error.");
						return;
					}
				}
				else if(Directory.Exists(e.FullPath)) {
					DirectoryInfo di = new DirectoryInfo(e.FullPath);
					if( ( di.Attributes & FileAttributes.System )  == FileAttributes.System ) {
						return;
					}
				}
				else
					return;

				if(isOfficeTempFile(e.FullPath))
					return;


				bool tmpFound=false;
				bool isBackupItem=false;

				// Prevent from uploading when no token is available
				if(stateAAA!=STATEAAA.VALID_TOKEN)
					return;

				if (this.backupEnable != "1" ) return;

				int i;

				for(i=0; i<this.backupFolderListCount;i++) {
					if(e.FullPath.ToLower().StartsWith(this.backupFolderLocalPathList[i].ToLower())) {
						tmpFound=true;
						isBackupItem=true;
						break;
					}
				}
				if(e.FullPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower())) {
					isBackupItem=false;
					tmpFound=true;
				}
				for(i=0; i<this.specialFolderListCount;i++) {
					if(e.FullPath.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower())) {
						tmpFound=true;
						isBackupItem=false;
						break;
					}
				}
				if(tmpFound==false) {
					return;
				}


				if( lastEvent=="RENAME|"+e.FullPath && DateTime.Now.Ticks-lastEventTime<1000000 ) return;
				lastEvent="RENAME|"+e.FullPath;
				lastEventTime=DateTime.Now.Ticks;

				debugLog("EVENT", "rename event:"+e.FullPath );
				setPresentation(e.FullPath,"0"); // fire by windows, set to default=0
				syncProcess1.renameProcess(e.FullPath,e.OldFullPath ,isBackupItem);
			}
		}

		/// <summary>
		/// A deleted path that exists again is processed only when it exactly equals a special
		/// folder path; otherwise the path is classified and passed to syncProcess1.deleteProcess
		/// after a 0.1 s debounce.
		/// </summary>
		private void fsw_Deleted(object sender, FileSystemEventArgs e) {
			if(PCFolderID=="") {
				return;
			}

			// Prevent from uploading when no token is available
			if(stateAAA!=STATEAAA.VALID_TOKEN)
				return;

			if (this.backupEnable != "1" ) return;

			if(File.Exists(e.FullPath) || Directory.Exists(e.FullPath)) {

				bool tmpFound=false;
				// Scans the whole array, including empty slots beyond the count; comparisons with
				// those null entries are simply false.
				for(int i=0; i<this.specialFolderLocalPathList.Length ; i++) {
					if(e.FullPath==this.specialFolderLocalPathList[i]) {
						tmpFound=true;
						break;
					}
				}

				if(tmpFound==true)
					this.processNow(e.FullPath,false);
			}
			else {

				bool status=false;
				bool isBackupItem=false;

				if(e.FullPath.Contains("info.eeesync") || e.FullPath.EndsWith(".awo") ) {
					return;
				}
				int i;

				for(i=0; i<this.backupFolderListCount;i++) {
					if(e.FullPath.ToLower().StartsWith(this.backupFolderLocalPathList[i].ToLower())) {
						status=true; // it does not matter, all use the hashtable file list
						isBackupItem=true;
						break;
					}
				}
				if(e.FullPath.ToLower().StartsWith(this.mainSyncFolderPath.ToLower())) {
					isBackupItem=false;
					status=true;
				}
				for(i=0; i<this.specialFolderListCount;i++) {
					if(e.FullPath.ToLower().StartsWith(this.specialFolderLocalPathList[i].ToLower())) {
						isBackupItem=false;
						status=true;
						break;
					}
				}
				if(status==false)return;

				if(lastEvent=="DELETE|"+e.FullPath && DateTime.Now.Ticks-lastEventTime<1000000 ) return;
				lastEvent="DELETE|"+e.FullPath;
				lastEventTime=DateTime.Now.Ticks;
				debugLog("EVENT", "delete event:"+e.FullPath );
				syncProcess1.deleteProcess(e.FullPath,isBackupItem);
			}
		}



		/// <summary>
		/// Returns true for hidden .tmp or .doc files, false for missing or other files, and true
		/// when an attribute read throws, which makes callers drop the event. Files named "~*.tmp"
		/// cause a 300 ms pause first, giving the saving program time to finish before the
		/// attributes are read.
		/// </summary>
		private bool isOfficeTempFile(string path) {
			// replace with lower case for comparison
			path = path.ToLower();

			try {
				if(File.Exists(path)) {
					if(Path.GetExtension(path)==".tmp") {
						if(Path.GetFileName(path).StartsWith("~" )) Thread.Sleep(300);
					}

					if((File.GetAttributes(path)&FileAttributes.Hidden)==FileAttributes.Hidden) {
						if	(Path.GetExtension( path )==".tmp")  return true;
						if	(Path.GetExtension( path )==".doc")  return true;
					}
				}
				return false;
			}
			catch {
				debugLog("INFO", "try catch");
				return true;
			}

		}

		private string getPresentation(string fileFullPath) {
			string strPresentation="";
			strPresentation=getMirrorValue("PRESENTATION",fileFullPath);

			return strPresentation;
		}

		private string getOnProcessingFileValue(string key,string name)
		{
			RegistryKey regTmp;
			string value="";
			regTmp=Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat\\"+key );
			value=(string)regTmp.GetValue(name);
			regTmp=null;
			return value;
		}

		private void setPresentation(string fileFullPath,string presentation) {
			setMirrorValue("PRESENTATION",fileFullPath,presentation);
		}

		/// <summary>
		/// Writes one value for a file or folder into the INI of its parent directory in the mirror
		/// tree, creating the hidden folders and info file on first use. Once a real folder ID
		/// exists, info files for the sentinel ID and any other user or computer are deleted first.
		/// </summary>
		private void setMirrorValue(string section,string key,string value) {

			// rewrite pathkey
			string folder=Path.GetDirectoryName(key).Replace(":","");
			if(folder.Length>215) folder=Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(folder.Substring(0,50).ToLower()))) +"_"+folder.Substring(50);

			// if another user then delete
			if(PCFolderID!="-10000") {
				string infoPath1;
				try {
					infoPath1=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+"-10000"+"_info.eeesync";

					if(File.Exists(infoPath1))File.Delete(infoPath1);    
				}
				catch {
				}

				string infoPath;
				try {
					infoPath=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+PCFolderID+"_info.eeesync";
					string[] files=Directory.GetFiles(mirrorFolderPath +"\\" +folder+"\\.awo\\","*.*");    
					foreach(string file in files) {
						if(Path.GetFileName(file)!=Path.GetFileName(infoPath))File.Delete(file);
					}
				}
				catch {
				}
			}

			// With no folder ID or "NOT_EXIST" nothing is written; with the sentinel, values go to
			// an info file named with "-10000".
			if(PCFolderID==""||PCFolderID=="NOT_EXIST")return;
			string infoPath2=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+PCFolderID+"_info.eeesync";
			if(File.Exists(infoPath2)==false) {
				if(Directory.Exists(mirrorFolderPath +"\\" +folder)==false) {
					Directory.CreateDirectory(mirrorFolderPath +"\\" +folder);
					DirectoryInfo df=new DirectoryInfo(mirrorFolderPath +"\\" +folder);
					df.Attributes = FileAttributes.Hidden | FileAttributes.System;
					df=null;


				}
				if(Directory.Exists(mirrorFolderPath +"\\" +folder+"\\.awo")==false) {
					Directory.CreateDirectory(mirrorFolderPath +"\\" +folder+"\\.awo");
					DirectoryInfo df=new DirectoryInfo(mirrorFolderPath +"\\" +folder+"\\.awo");
					df.Attributes = FileAttributes.Hidden | FileAttributes.System;
					df=null;
				}



				try {
					FileStream infoFile  = File.Create(infoPath2);
					// The new info file starts with the bytes FF FE, the UTF-16 little-endian
					// byte-order mark.
					infoFile.WriteByte(255);
					infoFile.WriteByte(254);
					infoFile.Close();

				}
				catch {
					debugLog("ERROR", "Create Error");
					return;
				}
				try {
					File.SetAttributes(infoPath2, FileAttributes.Hidden | FileAttributes.System);
				}
				catch {
					debugLog("ERROR", "SetAttributes Error");
					return;
				}
			}



			IniFile appSettingINIFile = new IniFile(infoPath2);

			// PATHKEY records which real directory the INI describes, with a trailing backslash; a
			// drive root such as "C:\" already ends with one.
			string tempPath=appSettingINIFile.IniReadValue("PATHKEY","PATHKEY");
			if(tempPath=="") {
				appSettingINIFile=null;
				appSettingINIFile = new IniFile(infoPath2);
				string presentationIniPath=Path.GetDirectoryName(key);
				presentationIniPath=presentationIniPath.Replace("=","*?");
				presentationIniPath=presentationIniPath.Replace("[","*<");
				presentationIniPath=presentationIniPath.Replace("]","*>");
				if(presentationIniPath.EndsWith(":\\"))appSettingINIFile.IniWriteValue("PATHKEY","PATHKEY", presentationIniPath); else appSettingINIFile.IniWriteValue("PATHKEY","PATHKEY", presentationIniPath+"\\");
			}


			string fileName=Path.GetFileName(key);
			// INI key syntax reserves '=' and brackets, so they are escaped: "a=b[1].txt" is
			// stored as "a*?b*<1*>.txt"; getMirrorValue applies the same escaping.
			fileName=fileName.Replace("=","*?");
			fileName=fileName.Replace("[","*<");
			fileName=fileName.Replace("]","*>");

			appSettingINIFile.IniWriteValue(section,fileName,value);


			appSettingINIFile=null;




			return;



		}




		/// <summary>
		/// folderFullPath is the folder itself, so its ID is read from the parent directory's INI
		/// under the folder's own name.
		/// </summary>
		private string getFolderID(string folderFullPath) {
			return getMirrorValue("FOLDER_ID", folderFullPath);
		}



		/// <summary>
		/// Reads one value for a file or folder from its parent directory's mirror INI, returning
		/// "" when there is no folder ID, no info file, or the INI's PATHKEY does not cover the
		/// path. A ".awo" folder with the system attribute inside the real directory is deleted
		/// first, and other users' info files are removed as in setMirrorValue.
		/// </summary>
		private string getMirrorValue(string section,string key) {

			// rewrite pathkey
			string dirPath=Path.GetDirectoryName(key) +"\\.awo";
			if(Directory.Exists(dirPath)) {
				DirectoryInfo df=new DirectoryInfo(dirPath);
				if( ( df.Attributes & FileAttributes.System )  == FileAttributes.System ) {
					try {
						Directory.Delete(dirPath,true);
					}
					catch {
					}
				}
			}


			string folder=Path.GetDirectoryName(key).Replace(":","");

			if(folder.Length>215) folder=Convert.ToString(CRC32.CalcCRC32Byte(System.Text.Encoding.Unicode.GetBytes(folder.Substring(0,50).ToLower()))) +"_"+folder.Substring(50);




			// if another user then delete
			if(PCFolderID!="-10000") {
				string infoPath1;
				try {
					infoPath1=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+"-10000"+"_info.eeesync";

					if(File.Exists(infoPath1))File.Delete(infoPath1);    
				}
				catch {
				}

				string infoPath;
				try {
					infoPath=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+PCFolderID+"_info.eeesync";
					string[] files=Directory.GetFiles(mirrorFolderPath +"\\" +folder+"\\.awo\\","*.*");    
					foreach(string file in files) {
						if(Path.GetFileName(file)!=Path.GetFileName(infoPath))File.Delete(file);
					}
				}
				catch {
				}
			}

			if(PCFolderID==""||PCFolderID=="NOT_EXIST")return "";



			string fullPath;
			try {
				fullPath=this.mirrorFolderPath +"\\"+ folder+"\\.awo\\"+userID+"_"+PCFolderID+"_info.eeesync";
				if(File.Exists(fullPath)==false) {
					return "";
				}
				IniFile appSettingINIFile = new IniFile(fullPath);



				string tempPath=appSettingINIFile.IniReadValue("PATHKEY","PATHKEY");
				tempPath=tempPath.Replace("*?","=");
				tempPath=tempPath.Replace("*<","[");
				tempPath=tempPath.Replace("*>","]");
				// A PATHKEY without a trailing backslash is rewritten with one and the values in
				// all four data sections are blanked; the local copy used in the test below keeps
				// its old text.
				if(tempPath.EndsWith("\\")==false) {
					debugLog("INFO", "clear All Pathkay="+tempPath);
					appSettingINIFile.IniWriteValue("PATHKEY","PATHKEY",tempPath+"\\");   // workaround for root

					List<string> keys;
					keys=appSettingINIFile.IniGetKeys("FILE_MODIFIEDTIME");
					for(int i=0;i<keys.Count;i++) {
						appSettingINIFile.IniWriteValue("FILE_MODIFIEDTIME",keys[i],"");    
					}
					keys=appSettingINIFile.IniGetKeys("PRESENTATION");
					for(int i=0;i<keys.Count;i++) {
						appSettingINIFile.IniWriteValue("PRESENTATION",keys[i],"");    
					}
					keys=appSettingINIFile.IniGetKeys("FILE_ID");
					for(int i=0;i<keys.Count;i++) {
						appSettingINIFile.IniWriteValue("FILE_ID",keys[i],"");    
					}
					keys=appSettingINIFile.IniGetKeys("FOLDER_ID");
					for(int i=0;i<keys.Count;i++) {
						appSettingINIFile.IniWriteValue("FOLDER_ID",keys[i],"");    
					}
				}

				string fileName=Path.GetFileName(key);

				fileName=fileName.Replace("=","*?");
				fileName=fileName.Replace("[","*<");
				fileName=fileName.Replace("]","*>");

				string tempKey2=key;
				tempKey2=Path.GetDirectoryName(key)+"\\"+fileName;

				tempKey2=tempKey2.ToLower();
				tempPath=tempPath.ToLower();


				string ret=appSettingINIFile.IniReadValue(section,fileName);
				// If the lowercased path with escaped file name does not start with the lowercased
				// PATHKEY, the INI is treated as describing another directory: PATHKEY is cleared
				// and "" returned, even though a value was read.
				if(tempKey2.StartsWith(tempPath)==false) {
					debugLog("INFO","Clear Pathkey: pathkey="+tempPath+", tempKey2="+tempKey2);
					appSettingINIFile.IniWriteValue("PATHKEY","PATHKEY","");   // workaround for mode error
					appSettingINIFile=null;
					return "";
				}
				appSettingINIFile=null;
				return ret;
			}
			catch(Exception ex) {
				debugLog("ERROR", "program error, message = "+ex.Message+", stack trace = "+ex.StackTrace);
				return "";
			}
		}



		private void setDBNeedReload(string status) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				regTmp.SetValue("DBNeedReload" ,status );
				regTmp=null;
			}
			catch {
			}
		}

		private void setHasBackupNowItem(string status) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				regTmp.SetValue("HasBackupNowItem" ,status );
				regTmp=null;
			}
			catch {
			}
		}


		/// <summary>
		/// Like most setters below, it creates the user's BackupSetting key when missing and
		/// ignores every registry error.
		/// </summary>
		private void setPCFolderID(string value) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				regTmp.SetValue("PCFolderID",value);
				regTmp=null;
			}
			catch {
			}
		}

		private string getPCFolderID() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				ret=(string)regTmp.GetValue("PCFolderID");
				regTmp=null;
				return ret;
			}
			catch {
				return ret;
			}
		}

		private void setTrayOK(string value) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				regTmp.SetValue("TrayOK" ,value );
				regTmp=null;
			}
			catch {
			}
		}

		private string getTrayOK() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				ret=(string)regTmp.GetValue("TrayOK");
				regTmp=null;
				if(ret==null) ret="";
				return ret;
			}
			catch {
				return ret;
			}
		}




		private void setServiceGateway(string value) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				regTmp.SetValue("serviceGatewayURL",value);
				regTmp=null;
			}
			catch {
			}
		}



		private void setToken(string token) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				if(token=="") regTmp.SetValue("Token" ,"" );
				else regTmp.SetValue("Token" ,enc.StringEncrypt(token) );
				regTmp=null;
			}
			catch {
			}
		}

		/// <summary>
		/// With isDecode the stored token is decrypted with enc; any failure returns "".
		/// </summary>
		private string getToken( bool isDecode) {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				if(isDecode) ret = enc.StringDecrypt( (string)regTmp.GetValue("Token"));
				else ret=(string)regTmp.GetValue("Token");
				regTmp=null;
			}
			catch {
			}
			return ret;
		}

		private string getSyncOnly() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				ret=(string)regTmp.GetValue("SyncOnly");
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return ret;
		}




		private string getDBNeedReload() {
			string hasBackupNowItem="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				hasBackupNowItem=(string)regTmp.GetValue("DBNeedReload");
				regTmp=null;
			}
			catch {
			}
			return hasBackupNowItem;
		}

		private string getGetStat() {
			string getStat="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				getStat=(string)regTmp.GetValue("GetStat");
				regTmp=null;
			}
			catch {
			}
			return getStat;
		}


		private string getAutomation(string type) {
			string getStat="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				getStat=(string)regTmp.GetValue(type);
				regTmp=null;
			}
			catch {
			}
			return getStat;
		}


		private void setBackupEnable(bool enabled) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				if(enabled==false)regTmp.SetValue("AWSEnable" ,"0" ); else regTmp.SetValue("AWSEnable" ,"1" );
				regTmp=null;
			}
			catch {
			}
		}

		private void setOldAWSServiceEnable(bool enabled) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				if(enabled==false)regTmp.SetValue("OldAWSEnable" ,"0" ); else regTmp.SetValue("OldAWSEnable" ,"1" );
				regTmp=null;
			}
			catch {
			}
		}

		/// <summary>
		/// Unlike most getters here it has no try/catch, so registry errors reach the caller.
		/// </summary>
		private string getOldAWSEnablee() {
			string ret="";
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			ret=(string)regTmp.GetValue("OldAWSEnable");
			regTmp=null;
			return ret;
		}

		private string getBackupEnable() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				ret=(string)regTmp.GetValue("AWSEnable");
				regTmp=null;
			}
			catch {
			}
			return ret;
		}










		/// <summary>
		/// BackupEnable gates backup scans and server folder creation, while AWSEnable (the
		/// backupEnable field) gates all event handling and ticks; both must be "1" for a backup
		/// scan.
		/// </summary>
		private bool getRealBackEnable() {
			bool ret=false;
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				string ret2;
				ret2=(string)regTmp.GetValue("BackupEnable");
				if(ret2!=null) {
					if(ret2=="1") ret=true;
				}
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return ret;
		}



		private void setRealBackEnable(bool enabled) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				if(enabled==false) regTmp.SetValue("BackupEnable" ,"0" ); else regTmp.SetValue("BackupEnable" ,"1" );
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
		}


		private string getDisableSync() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				ret=(string)regTmp.GetValue("DisableSync");
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return ret;
		}




		private string getNoNeedWin7ShortCut() {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				ret=(string)regTmp.GetValue("NoNeedWin7ShortCut");
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return ret;
		}

		private void setDisableSync(string value) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				regTmp.SetValue("DisableSync",value);
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
		}

		private string getStatus(string name) {
			string ret="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
				ret=(string)regTmp.GetValue(name);
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return ret;
		}

		private string getHasBackupNowItem() {
			string hasBackupNowItem="";
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				hasBackupNowItem=(string)regTmp.GetValue("HasBackupNowItem");
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return hasBackupNowItem;
		}

		private void bigPackerTimer_Tick(object sender, System.Timers.ElapsedEventArgs e) {
			bigPackerTimer.Enabled = false;

			if(stateAAA==STATEAAA.VALID_TOKEN) {
				if(bigPackerProcess1==null) {
					bigPackerProcess1=new BulkProcess ();
					initBulkProcess(handleAAA,bigPackerProcess1);
				}
				bigPackerProcess1.processBigPacker();
			}
			bigPackerTimer.Enabled = true;
		}

		/// <summary>
		/// A missing value comes back as ""; registry errors are not caught here.
		/// </summary>
		private string getBackupSettingValue(string name) {
			string value;
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			value=(string)regTmp.GetValue(name);
			regTmp.Close();
			regTmp=null;
			if(value==null) value="";
			return value;
		}

		private void setBackupSettingValue(string name,string value) {
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			regTmp.SetValue(name ,value);
			regTmp.Close();
			regTmp=null;

		}

		private void setLocalFileSystemChangeFlag(string value) {
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			regTmp.SetValue("LocalFileSystemChange" ,value);
			regTmp.Close();
			regTmp=null;

		}

		/// <summary>
		/// Unlike getBackupSettingValue, a missing value comes back as null, which
		/// backupScanTimer_Tick relies on to create NoBackupCountDown.
		/// </summary>
		private string getStatValue(string name) {
			string value;
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
			value=(string)regTmp.GetValue(name);
			regTmp.Close();
			regTmp=null;
			return value;
		}

		private void setStatValue(string name,string value) {
			RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
			regTmp.SetValue(name ,value);
			regTmp.Close();
			regTmp=null;
		}

		/// <summary>
		/// Runs only with a token, the service enabled and sync not disabled; otherwise it returns
		/// without touching the timer, which keeps firing at its current interval.
		/// </summary>
		private void syncScanTimer_Tick(object sender, System.Timers.ElapsedEventArgs e) {
			if(stateAAA==STATEAAA.VALID_TOKEN && this.backupEnable == "1"  && getDisableSync()!="1")
			{

				syncScanTimer.Enabled = false;

				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				// A missing, unparsable or non-positive SyncScanInterval falls back to 30, so "45"
				// gives a 45 000 ms interval and "abc" gives 30 000 ms.
				if((string)regTmp.GetValue("SyncScanInterval")==null) syncScanInterval = 30;
				else {
					try {
						syncScanInterval = Convert.ToInt32((string)regTmp.GetValue("SyncScanInterval"));
					}
					catch {
						syncScanInterval = 30;
					}
				}
				regTmp.Close();
				regTmp=null;

				if(syncScanInterval <=0) syncScanInterval=30;

				syncScanTimer.Interval = 1000*syncScanInterval;

				initBulkProcess(handleAAA,this.syncProcess1);

				if(getAutomation("DisableSyncAutomation")!="1") {
					// local_sync_count is checked before it is raised, so a full resync runs on
					// the first tick and then on every 199th tick; at the 30-second default that
					// is about every 99.5 minutes. That tick calls syncFromServer twice, once with
					// the full scan and once more below.
					if(local_sync_count >=199) {
						resetMySyncFolderChangeSeq();
						syncProcess1.syncFromServer();

						syncProcess1.scanSyncFolders();
						isInitSyncScanCompleted=true;

						local_sync_count=0;
					}
					local_sync_count++;

					syncProcess1.syncFromServer();
				}

				// With DisableSyncAutomation set the timer stays off until a DBNeedReload in
				// tickTimer_Tick turns it back on.
				if(getAutomation("DisableSyncAutomation")!="1") syncScanTimer.Enabled = true;

				syncProcess1.lasterror="";

				string mySyncFolderNotification="";
				if(syncProcess1.scanMainSyncUploadFileCount>0) {
					mySyncFolderNotification=MSG7.Replace("%value%",Convert.ToString(syncProcess1.scanMainSyncUploadFileCount));
					syncProcess1.scanMainSyncUploadFileCount=0;
				}
				// When both counts are positive the download message replaces the upload message,
				// so only one notification is sent per tick.
				if(syncProcess1.scanMainSyncDownloadFileCount>0) {
					mySyncFolderNotification=MSG6.Replace("%value%",Convert.ToString(syncProcess1.scanMainSyncDownloadFileCount));
					syncProcess1.scanMainSyncDownloadFileCount=0;
				}
				if(mySyncFolderNotification!="") if(this.getBackupSettingValue("HideMySyncFolderPopUP")!="1")this.sendBubbleMessage(mySyncFolderNotification);


			}
		}

		/// <summary>
		/// Maintains a no-backup countdown in the Stat key and, while signed in with both switches
		/// on, starts a backup scan once per day, on the schedule when DisableBackupAutomation is
		/// "1" or on the first tick of each date otherwise; a NeedBackup flag forces a scan at any
		/// time.
		/// </summary>
		private void backupScanTimer_Tick(object sender, System.Timers.ElapsedEventArgs e)
		{
			backupScanTimer.Enabled = false;

			// Setup No Backup Countdown
			if(getStatValue("NoBackupCountDown")==null)setStatValue("NoBackupCountDown","-1");
			// NoBackupCountDown is "-1" while idle; it starts from the configured interval or
			// 604800 when processed and total file counts differ with no scan or event running,
			// and returns to "-1" once the counts match.
			if(getStatValue("NoBackupCountDown")=="-1" && getStatValue("ProcessedFiles")!=getStatValue("TotalFiles") && getStatValue("BackupEventStatus")=="0" && getStatValue("BackupScanStatus")=="0")
			{
				if(getBackupSettingValue("ShowBackupPopUP_NoBackupInterval")!="")
					setStatValue("NoBackupCountDown",getBackupSettingValue("ShowBackupPopUP_NoBackupInterval"));
				else
					setStatValue("NoBackupCountDown","604800");
			}
			if(getStatValue("NoBackupCountDown")!="-1" && getStatValue("ProcessedFiles")==getStatValue("TotalFiles") && getStatValue("BackupEventStatus")=="0" && getStatValue("BackupScanStatus")=="0")
				setStatValue("NoBackupCountDown","-1");

			int noBackupCountDown=-1;
			try
			{
				noBackupCountDown=Convert.ToInt32(getStatValue("NoBackupCountDown"));
			}
			catch
			{
				noBackupCountDown=-1;
			}

			// It drops by one per tick and the timer runs every second, so the value counts
			// seconds; at zero the message shows the interval in whole days, 604800 / 86400 = 7.
			if(noBackupCountDown==0)
			{
				if(getBackupSettingValue("HideBackupPopUP_NoBackup")!="1")
				{
					string noBackupInterval=getBackupSettingValue("ShowBackupPopUP_NoBackupInterval");
					int noBackupCountDownSet=noBackupInterval!="" ? Convert.ToInt32(noBackupInterval) : 604800;
					this.sendBubbleMessage(MSG3.Replace("%value1%",Convert.ToString(noBackupCountDownSet/86400)));
				}
				setStatValue("NoBackupCountDown","-1");
			}
			else if(noBackupCountDown>0) {
				setStatValue("NoBackupCountDown",Convert.ToString(--noBackupCountDown));
			}

			if(stateAAA==STATEAAA.VALID_TOKEN && this.backupEnable == "1"  && getRealBackEnable()) {
				try {
					bool isTimeUp=false;

					string weekDay=System.Convert.ToString((int)DateTime.Now.DayOfWeek);
					// DayOfWeek gives Sunday as 0, so it becomes 7 to match backupDay; Contains is
					// a plain substring test on the list text.
					if(weekDay=="0") weekDay="7"; // weekDay starting from 0

					string strTime = string.Format("{0:00}", DateTime.Now.Hour)+":" + string.Format("{0:00}", DateTime.Now.Minute);

					string backDate = string.Format("{0:0000}", DateTime.Now.Year) + "/"
						+ string.Format("{0:00}", DateTime.Now.Month) + "/"
						+ string.Format("{0:00}", DateTime.Now.Day);

					if(getAutomation("DisableBackupAutomation")=="1") {
						if(backupDay.Contains(weekDay)==false) {
							backupScanTimer.Enabled = true;
							return ;
						}
						else if(String.Compare(strTime,this.backupStartTime)>=0 && backDate!=this.backupTimeTag) {
							isTimeUp=true;
							this.backupTimeTag = backDate;
						}
					}
					else { // when not sch, direct backupchange to 1
						if(backDate!=this.backupTimeTag) {
							isTimeUp=true;
							this.backupTimeTag = backDate;
						}
					}

					if(getBackupSettingValue("NeedBackup")=="1") {
						setBackupSettingValue("NeedBackup","0");
						isTimeUp = true;
					}

					// fire an scan
					if(PCFolderID!="" && isTimeUp == true ) {
						if(getBackupSettingValue("HideBackupPopUP_Schedule")!="1" && getAutomation("DisableBackupAutomation")=="1") this.sendBubbleMessage(MSG1.Replace("%value1%",DateTime.Now.ToString()));
						syncProcess1.scanBackupFolders();


						isInitBackupScanCompleted = true;
						if(getBackupSettingValue("HideBackupPopUP_Schedule")!="1" && getAutomation("DisableBackupAutomation")=="1")this.sendBubbleMessage(MSG2.Replace("%value1%",DateTime.Now.ToString()));
					}

					syncProcess1.lasterror="";
				}
				catch
				{
					// Any exception in the scan turns the BackupEnable switch on.
					setRealBackEnable(true);
				}
			}

			backupScanTimer.Enabled = true;

		}

		private void setStatus(string type, string status)
		{
			try
			{
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
				if(status=="")regTmp.SetValue(type ,"" );
				else regTmp.SetValue(type ,status );
				regTmp.Close();
				regTmp=null;
			}
			catch
			{
			}
		}





		/// <summary>
		/// Hands the text to the NewPop registry value and also writes it to the Application event
		/// log; failures, such as an unregistered event source, are ignored.
		/// </summary>
		private void sendBubbleMessage(string message) {
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				regTmp.SetValue("NewPop",message );
				regTmp.Close();
				regTmp=null;


				EventLog myLog=new EventLog();
				myLog.Log   = "Application";
				myLog.Source = "BRIVERIA WebStorage";
				myLog.WriteEntry(message);
				myLog=null;
			}
			catch {
			}
		}

		private string getProductName() {
			try {
				RegistryKey regTmp;
				string value="";
				regTmp      		= Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				value=(string)regTmp.GetValue("PRODUCT_NAME");
				return value;
			}
			catch {
				return "";
			}
		}

		private string getCurrentUser() {
			try {
				RegistryKey regTmp;
				string value="";
				regTmp      		= Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
				value=(string)regTmp.GetValue("CurrentUser");
				if(value==null)value="";
				regTmp.Close();
				regTmp=null;
				return value;
			}
			catch {
				return "";
			}
		}


		/// <summary>
		/// Sends referral data once per registry hive: the Rb flag stops repeats, and getBonusKey
		/// returns "1" on a registry error, which also skips the call. The password is sent as the
		/// lowercase hex MD5 of the lowercased password, and statuses 0 and 250 both set the flag.
		/// </summary>
		private void applyRefereeBonus() {
			string finalApplyCMD;
			string resp ="";

			if(getBonusKey()!="1") {
				debugLog("INFO", "send referral information");

				XmlDocument tempXmlDoc = new XmlDocument();

				// checksum
				MD5 md5=new MD5CryptoServiceProvider();
				string hashPassowrd=  BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(userPassword.ToLower()))).Replace("-","");
				md5=null;



				finalApplyCMD= "<?xml version=\"1.0\" encoding=\"utf-8\" ?><applyrefereebonus><userid>"+userID+"</userid><password>"+hashPassowrd.ToLower()+"</password><provision><clienttype>0</clienttype><clientversion>"+this.BrivetixStorageVersion+"</clientversion><manufacturer>"+stringManufacturer+"</manufacturer><productname>"+stringProductName+"</productname><machineid>"+stringSystemSerialNumber+"</machineid><uuid>"+stringUUID+"</uuid><mac>"+eth0MACAddress+"</mac></provision></applyrefereebonus>";
				resp=postData(servicePortalURL+ "/member/applyrefereebonus/",finalApplyCMD);

				if(resp.IndexOf("<status>0</status>")!=-1||resp.IndexOf("<status>250</status>")!=-1)
				{
					debugLog("INFO", "set referral key");
					setBonusKey("1");
				}
			}
		}

		private string setBonusKey(string status) {
			try {
				RegistryKey regTmp;
				string value="";
				regTmp      		= Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA");

				regTmp.SetValue("Rb",status);
				return value;
			}
			catch {
				return "1";
			}
		}

		private string getBonusKey() {
			try {
				RegistryKey regTmp;
				string value="";
				regTmp      		= Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA");

				value=(string)regTmp.GetValue("Rb");
				return value;
			}
			catch {
				return "1";
			}
		}


		/// <summary>
		/// The main state machine, run every second: it detects sign-out, refreshes the enable
		/// switch, tries to sign in while stateAAA is EMPTY, and once signed in handles rule
		/// reloads, backup-now requests and lost-file reports. The timer is re-enabled on every
		/// path except sign-out, which ends the application.
		/// </summary>
		private void tickTimer_Tick(object sender, System.Timers.ElapsedEventArgs e) {
			try
			{
				tickTimer.Enabled = false;

				// Under Mono a read of a key finds no value when another thread of the engine closes the
				// same key at that moment, so a user read as none is read once more before signing out.
				if(this.getCurrentUser()=="" && this.getCurrentUser()=="") { // logout
					debugLog("INFO","userid = null, set userID, userPassword is null and exit application!"); // leave
					// Sign-out clears the stored ID and password before exit, so the next start
					// finds no credentials and exits early.
					RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
					regTmp.SetValue("USERPASSWORD","" );
					regTmp.SetValue("USERID" ,"" );
					regTmp.Close();
					Application.Exit();
					return;
				}

				backupEnable=getBackupEnable();


				if(stateAAA==STATEAAA.EMPTY)
				{
					userID=GetUid(pcid);
					// Sign-in is attempted on every tick while credentials are stored and no token
					// is held.
					userPassword = GetPwd(pcid);

					if(userID!="" && userPassword!="") {
						debugLog("INFO", "check id/pwd:"+userID );


						if(this.handleAAA==null)this.handleAAA=new AAA();
						this.handleAAA.isPrivate=this.isPrivate;
						handleAAA.userID=userID;
						handleAAA.userPassword=userPassword;
						handleAAA.servicePortalURL=servicePortalURL;
						handleAAA.serviceGatewayURL=serviceGatewayURL;
						handleAAA.sequenceID=this.sequenceID;
						handleAAA.stringProgKey=this.stringProgKey;
						handleAAA.userLanguage=this.userLanguage;
						handleAAA.lastTokenString=GetLTINFO(pcid);
						// The first attempt uses the saved gateway and last-token info; on failure
						// the gateway is cleared and the request repeated once with fresh
						// last-token info.
						handleAAA.requestToken();

						handleAAA.stringManufacturer=stringManufacturer;
						handleAAA.stringSystemSerialNumber=stringSystemSerialNumber;
						handleAAA.stringUUID=stringUUID;
						handleAAA.stringProductName=stringProductName;
						handleAAA.eth0MACAddress=eth0MACAddress;

						if(handleAAA.tokenString!="") {
							stateAAA=STATEAAA.VALID_TOKEN; 
							setServiceGateway(handleAAA.serviceGatewayURL);
							debugLog("INFO", "id/pwd ok, state change to "+this.stateAAA );

							sendBubbleMessage(MSG12);

							// The user ID is encrypted twice, the second time keyed with pcid, and
							// '/', '=' and ':' are then replaced; the colon in the prefix is
							// replaced too, so the result starts "Encrypt_".
							encryptedUserID="Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(userID),pcid);
							encryptedUserID=encryptedUserID.Replace("/","-");
							encryptedUserID=encryptedUserID.Replace("=","_");
							encryptedUserID=encryptedUserID.Replace(":","_");


							applyRefereeBonus();
							getLostFileList(handleAAA.infoRelayURL,handleAAA.tokenString);
							// setToken must come before initBulkProcess, because workers read the
							// token from the registry.
							setToken(handleAAA.tokenString);

							maxBackupPC=handleAAA.maxBackupPC;

							// In sync-only mode backup rules are not loaded and the folder ID is
							// pinned to the sentinel.
							if(getSyncOnly()!="1")loadBackupRules(); else setPCFolderID("-10000");
							this.loadSyncRules();

							initBulkProcess(handleAAA,this.syncProcess1);	

							if(getSyncOnly()!="1")this.syncProcess1.getStat();


							try {
								copyMySyncFolderSample();
								moveOldSyncFiles();

							}
							catch {
							}
							if(getSyncOnly()!="1") backupScanTimer.Enabled = true;
							syncScanTimer.Enabled = true;
						}
						else {
							handleAAA.serviceGatewayURL="";
							setServiceGateway("");
							debugLog("INFO", "reset serviceGatewayURL" );

							handleAAA.lastTokenString=GetLTINFO(pcid);
							if(handleAAA.lastTokenString!="")debugLog("INFO", "get lastToken ok!" );
							handleAAA.requestToken();

							if(handleAAA.tokenString!="") {
								setServiceGateway(handleAAA.serviceGatewayURL);

								stateAAA=STATEAAA.VALID_TOKEN; 
								sendBubbleMessage(MSG12);

								encryptedUserID="Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(userID),pcid);
								encryptedUserID=encryptedUserID.Replace("/","-");
								encryptedUserID=encryptedUserID.Replace("=","_");
								encryptedUserID=encryptedUserID.Replace(":","_");
								applyRefereeBonus();
								getLostFileList(handleAAA.infoRelayURL,handleAAA.tokenString);
								setToken(handleAAA.tokenString);

								maxBackupPC=handleAAA.maxBackupPC;

								if(getSyncOnly()!="1")loadBackupRules(); else setPCFolderID("-10000");
								this.loadSyncRules();

								initBulkProcess(handleAAA,this.syncProcess1);	

								if(getSyncOnly()!="1")this.syncProcess1.getStat();

								try {
									copyMySyncFolderSample();
									moveOldSyncFiles();


								}
								catch {
								}
								if(getSyncOnly()!="1")backupScanTimer.Enabled = true;
								syncScanTimer.Enabled = true;
							}
							else {
								// Statuses 2 and 5 clear the stored password and last-token info,
								// so no further attempts happen until new credentials are saved.
								if(handleAAA.status=="2" || handleAAA.status=="5") { 
									debugLog("INFO", "id/pwd fail(2 or 5) , reset pwd to null" );
									try {

										RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
										regTmp.SetValue("USERPASSWORD","" );
										clearLTINFO();
										regTmp.Close();
									}
									catch {
										debugLog("ERROR", "Unexpected Registry key error." );
									}
								}
								else if(handleAAA.status=="504" || handleAAA.status=="508") {
									debugLog("INFO", "id/pwd fail(504 or 508)" );
									// clear ltinfo if ltinfo is expired
									if(handleAAA.lastTokenString!="")
										clearLTINFO();
									else {
										RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore");
										regTmp.SetValue("USERPASSWORD","" );
										regTmp.SetValue("CurrentUser" ,"" );
										regTmp.Close();
									}

								}
								else {
									debugLog("ERROR", "Unexpected Error: Unable to connect to internet." );
								}

							}

						}
					}
				}

				// A token removed from the registry elsewhere drops the state to EMPTY, so the
				// next tick signs in again.
				if(getToken(false)=="") {
					stateAAA=STATEAAA.EMPTY;
				}

				if (this.backupEnable != "1" )
				{
					tickTimer.Enabled = true;
					return;
				}

				if(stateAAA==STATEAAA.VALID_TOKEN) {
					// DBNeedReload reloads sync and backup rules, refreshes the worker, and makes
					// both scans run at once: NeedBackup forces a backup and local_sync_count of
					// 200 forces a full resync.
					if(getDBNeedReload()=="1") {
						debugLog("INFO", "DBNeedReload = 1, reload backup rules" );
						setDBNeedReload("0");

						// load sync folder
						this.loadSyncRules();

						if(getSyncOnly()!="1") {
							// load backup and exclude rules
							loadBackupRules();
							initBulkProcess(handleAAA,this.syncProcess1);

							setBackupSettingValue("NeedBackup","1");
							backupScanTimer.Interval = 1000;
							backupScanTimer.Enabled = true;
						}
						local_sync_count=200;
						syncScanTimer.Interval = 1000;
						syncScanTimer.Enabled = true;

						debugLog("INFO", "tickTimer_Tick, VALID_TOKEN end");
					}

					if(getHasBackupNowItem()=="1") {
						setHasBackupNowItem("0");
						string[] backupNowItems =  findBackupNowItems();
						debugLog("INFO", "HasBackupNowItem has "+Convert.ToString( backupNowItems.Length  )+" items");
						// Backup-now paths are value names under the BackupNow key; they are
						// processed in reverse order and the key is then emptied.
						for (int i = backupNowItems.Length-1;i >=0 ; i --) {
							debugLog("INFO", "Process backup now item:"+backupNowItems[i]);
							processNow(backupNowItems[i],true);
						}
						deleteBackupNowItems();
					}

					// set unrecoverable list
					if(isInitBackupScanCompleted && isInitSyncScanCompleted) {
						foreach(string a in lostFileList) {
							debugLog("INFO", "setClientUnRe:"+a);
							setClientUnrecoverableFile(a);
						}
						lostFileList.Clear();
					}
				}


				tickTimer.Enabled = true;
			}
			catch(Exception ex)
			{
				debugLog("INFO","timetick error "+ ex.Message+" "+ex.Source+" "+ex.StackTrace );
				tickTimer.Enabled = true;
			}
		}


		/// <summary>
		/// Reports one lost file to the server; the response is not examined.
		/// </summary>
		private void setClientUnrecoverableFile(string fileID) {

			string finalCMD;
			string resp = "";
			XmlDocument tempXmlDoc = new XmlDocument();

			try {
				finalCMD = "<setclientunrecoverablefiles><token>" + handleAAA.tokenString + "</token><userid>" + userID + "</userid><fileid>" + fileID + "</fileid></setclientunrecoverablefiles>";
				resp = postData(handleAAA.infoRelayURL + "/file/setclientunrecoverablefiles/", finalCMD);
			}
			catch {
			}
		}

		/// <summary>
		/// Collects the id of each file element in the response into lostFileList; without status 0
		/// in the response nothing is added.
		/// </summary>
		private void getLostFileList(string infoRelayURL,string tokenString ) {
			string finalCMD;
			string resp="";

			debugLog("INFO", "aa information");
			XmlDocument tempXmlDoc = new XmlDocument();

			XmlNodeList nodeList;
			finalCMD= "<?xml version=\"1.0\" encoding=\"utf-8\" ?><getlostfiles><userid>"+userID+"</userid><token>"+tokenString+"</token></getlostfiles>";
			resp=postData(infoRelayURL+ "/file/getlostfiles/",finalCMD);				


			// start to parse files
			if(resp.IndexOf("<status>0</status>")!=-1) {

				tempXmlDoc.LoadXml(resp);
				nodeList = tempXmlDoc.SelectNodes("getlostfiles");
				tempXmlDoc=null;


				XmlNodeList resultChild=nodeList.Item(0).SelectNodes("file");

				for(int j=0;j<resultChild.Count;j++) {
					lostFileList.Add(resultChild.Item(j).SelectNodes("id").Item(0).InnerText);
				}
			}
		}

		/// <summary>
		/// Recursive copy that overwrites files of the same name and creates the target and its
		/// subfolders as needed.
		/// </summary>
		public static  void CopyAll(DirectoryInfo source, DirectoryInfo target){
			if (!Directory.Exists(target.FullName)){
				Directory.CreateDirectory(target.FullName);
			}

			foreach (FileInfo fi in source.GetFiles()) {
				fi.CopyTo(Path.Combine(target.ToString(), fi.Name), true);
			}

			foreach (DirectoryInfo sourceSubDir in source.GetDirectories()){
				DirectoryInfo targetSubDir =target.CreateSubdirectory(sourceSubDir.Name);
				Form1.CopyAll(sourceSubDir, targetSubDir);
			}
		}

		/// <summary>
		/// Stores lastChangeSeq as the sync folder's change sequence, then, if a sync folder still
		/// exists at the old default location and differs from the current one (ignoring case),
		/// deletes its mirror data, copies it to the current folder and sends the old folder to the
		/// Recycle Bin.
		/// </summary>
		private void moveOldSyncFiles()
		{
			try {
				RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
				regTmp.SetValue("MySyncFolder" ,lastChangeSeq);
				regTmp.Close();
				regTmp=null;

				string oldMySyncFolderPath=Path.GetFullPath(this.webStoragePath + "\\" +userID +"\\MySyncFolder");
				if(Directory.Exists(oldMySyncFolderPath)==false)return;
				DirectoryInfo sourceX=new DirectoryInfo(oldMySyncFolderPath);
				DirectoryInfo targetX=new DirectoryInfo(mainSyncFolderPath);
				if(oldMySyncFolderPath.ToLower()==mainSyncFolderPath.ToLower()) {
					return;
				}
				Directory.Delete(mirrorFolderPath+"\\"+oldMySyncFolderPath.Replace(":","") ,true);
				Form1.CopyAll(sourceX, targetX);
				Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(oldMySyncFolderPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
				debugLog("INFO", "move MySyncFolder ok! from "+oldMySyncFolderPath + " to "+mainSyncFolderPath);	
			}
			catch(Exception e1) {
				debugLog("ERROR", "move old MySyncFolder error:"+e1.Message);
			}
		}

		private void createMySyncFolderShortCut()
		{
			try {
				RegistryKey regTmp  = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
				string quickStart=(string)regTmp.GetValue("CreateMySyncFolderShortcut" );
				regTmp.Close();
				regTmp=null;

				IWshRuntimeLibrary.WshShellClass shell=new IWshRuntimeLibrary.WshShellClass();
				string tdk_shortcut="" ;
				// CreateMySyncFolderShortcut set to "1" puts the shortcut on the Desktop; any
				// other value or none puts it in the application-data folder.
				if(quickStart!=null) {
					if(quickStart!="1") tdk_shortcut=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Briveria WebStorage\\MySyncFolder.lnk";
					else tdk_shortcut=Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)+ "\\MySyncFolder.lnk";
				}
				else tdk_shortcut=Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)+ "\\Briveria WebStorage\\MySyncFolder.lnk";
				IWshRuntimeLibrary.IWshShortcut shortcut=(IWshRuntimeLibrary.IWshShortcut)shell.CreateShortcut(tdk_shortcut);
				shortcut.TargetPath =mainSyncFolderPath;
				shortcut.Description="BRIVERIA WebStorage MySyncFolder";
				shortcut.IconLocation =this.programPath+ "\\ICON\\SyncFolderBlue.ico";
				shortcut.Save();

				// copy link to recent
				string directorypath=Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.Personal))+ "\\Links";
				if(Directory.Exists(directorypath)) {


					if(getNoNeedWin7ShortCut()!="1")File.Copy(tdk_shortcut,directorypath+"\\MySyncFolder.lnk",true);
				}





			}
			catch(Exception ex) {
				debugLog("ERROR", "create shortcut error:"+ex.Message);
			}
		}

		private string[] findBackupNowItems() {
			string[] value= new string[1];
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey( "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupNow");
				value=regTmp.GetValueNames();
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
			return value;
		}


		private void deleteBackupNowItems() {
			string[] value= new string[1];
			try {
				RegistryKey regTmp  =  Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupNow");
				value=regTmp.GetValueNames();
				for(int i=0;i<value.Length;i++) {
					regTmp.DeleteValue(value[i]);
				}
				regTmp.Close();
				regTmp=null;
			}
			catch {
			}
		}

		/// <summary>
		/// The three credential readers share RegistryDecode with pcid, so all of them return ""
		/// when the machine ID changes or the value is absent.
		/// </summary>
		private string GetUid(string pcid) {
			try {
				RegistryKey regTmp              = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore");
				String userid = RegistryDecode(pcid, (String) regTmp.GetValue("USERID"));
				return userid;
			}
			catch {
				return "";
			}
		}

		private string GetPwd(string pcid) {
			try {
				RegistryKey regTmp              =Registry.CurrentUser.CreateSubKey(   "Software\\OBSAZA\\OmniStore\\YoStore"  );
				String password = RegistryDecode(pcid, (String) regTmp.GetValue("USERPASSWORD"));
				return password;
			}
			catch {
				return "";
			}
		}


		private string GetLTINFO(string pcid) {
			try {
				RegistryKey regTmp              =Registry.CurrentUser.CreateSubKey(   "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID);
				String ltinfo = RegistryDecode(pcid, (String) regTmp.GetValue("LTINFO"));
				return ltinfo;
			}
			catch {
				return "";
			}
		}

		private void clearLTINFO() {
			try {
				RegistryKey regTmp              =Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID  );
				regTmp.SetValue("LTINFO" ,"");
			}
			catch {
			}
		}

		/// <summary>
		/// The value name is the full path and the data is the current local time, in the current
		/// culture's format, followed by "|" and the status.
		/// </summary>
		private void updateProblemFileList(String fullPath, string status, bool isBackup) {
			try{

				RegistryKey regTmp;
				if(isBackup)regTmp              = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID  +"\\ProblemFiles\\Backup");
				else regTmp              = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID  +"\\ProblemFiles\\Sync");
				regTmp.SetValue(fullPath ,DateTime.Now+"|"+status );
				regTmp.Close();
				regTmp=null;
			}

			catch {
			}



		}

		/// <summary>
		/// Stores each value as "Encrypt:" plus a double encryption whose outer layer is keyed with
		/// pcid, the exact reverse of RegistryDecode; Ext is "" for "@@" IDs and "1" otherwise.
		/// </summary>
		public void PutUidPwd( String uid, String pwd, String pcid) {
			try {
				RegistryKey regTmp              = Registry.CurrentUser.CreateSubKey(  "Software\\OBSAZA\\OmniStore\\YoStore");
				regTmp.SetValue("USERID" ,"Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(uid),pcid ));
				regTmp.SetValue("USERPASSWORD" ,"Encrypt:"+enc.StringEncrypt(enc.StringEncrypt(pwd),pcid ));
				regTmp.SetValue("REMIDPWD" ,"1" );

				if(uid.StartsWith("@@"))regTmp.SetValue("Ext" ,"");  else regTmp.SetValue("Ext","1");
				regTmp=null;
			}
			catch {
			}
		}

		/// <summary>
		/// Values of 8 characters or fewer, including a bare "Encrypt:", decode to ""; longer ones
		/// have their first 8 characters dropped without checking them, then the pcid layer is
		/// removed before the inner one. A null value throws and comes back as "".
		/// </summary>
		private string RegistryDecode(string pcid,string value) {
			try {
				if(value.Length>8) {
					value=value.Substring("Encrypt:".Length);
					value=enc.StringDecrypt( enc.StringDecrypt(value,pcid ));
				}
				else {
					value="";
				}
				return value;
			}
			catch {
				return "";
			}
		}

		private string LanguageSetCheck() {
			string languageString="";
			// An explicit UserLanguage setting wins; otherwise the first entry of the
			// AcceptLanguage list is used, then the installed UI culture.
			languageString=(string)Registry.CurrentUser.OpenSubKey("Software\\OBSAZA\\OmniStore\\YoStore").GetValue("UserLanguage", "");
			if(languageString==""||languageString==null) {
				// change to default language form registry for webstorage
				languageString=(string)Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\International", "AcceptLanguage", "") ?? "";


				//return en-US only
				string[] tmpList=languageString.Split(',');
				if(tmpList!=null && tmpList.Length>0)
					languageString=tmpList[0];
				if(languageString==null || languageString.Length==0)
					languageString=System.Globalization.CultureInfo.InstalledUICulture.Name;
			}
			else {
				languageString=languageString.Replace("_","-");
			}

			languageString=languageString.ToLower();

			// Tags are matched by prefix against a fixed list and anything unmatched becomes
			// English: "de-AT" becomes "de-de", "zh-HK" becomes "zh-tw", "pt-BR" skips the pt
			// branch and becomes "pt-br", and a bare "zh" becomes "en-us".
			if(languageString.StartsWith("ar"))languageString="ar_AE";
			else if(languageString.StartsWith("cs"))languageString="cs_CZ";
			else if(languageString.StartsWith("da"))languageString="da_DK";
			else if(languageString.StartsWith("de"))languageString="de_DE";
			else if(languageString.StartsWith("el"))languageString="el_GR";
			else if(languageString.StartsWith("es"))languageString="es_ES";
			else if(languageString.StartsWith("fi"))languageString="fi_FI";
			else if(languageString.StartsWith("fr"))languageString="fr_FR";
			else if(languageString.StartsWith("hu"))languageString="hu_HU";
			else if(languageString.StartsWith("it"))languageString="it_IT";
			else if(languageString.StartsWith("ja"))languageString="ja_JP";
			else if(languageString.StartsWith("ko"))languageString="ko_KR";
			else if(languageString.StartsWith("nb"))languageString="nb_NO";
			else if(languageString.StartsWith("nl"))languageString="nl_NL";
			else if(languageString.StartsWith("pl"))languageString="pl_PL";
			else if(languageString.StartsWith("pt") && !languageString.StartsWith("pt-br"))languageString="pt_PT";
			else if(languageString.StartsWith("ru"))languageString="ru_RU";
			else if(languageString.StartsWith("sk"))languageString="sk_SK";
			else if(languageString.StartsWith("sv"))languageString="sv_SE";
			else if(languageString.StartsWith("th"))languageString="th_TH";
			else if(languageString.StartsWith("tr"))languageString="tr_TR";
			else if(languageString.StartsWith("vi"))languageString="vi_VN";
			else if(languageString.StartsWith("en"))languageString="en_US";
			else if(languageString.StartsWith("pt-br"))languageString="pt_BR";
			else if(languageString.StartsWith("pt-br"))languageString="pt_BR";

			else if(languageString.StartsWith("zh-cn"))languageString="zh_CN";
			else if(languageString.StartsWith("zh-sg"))languageString="zh_CN";
			else if(languageString.StartsWith("zh-tw"))languageString="zh_TW";
			else if(languageString.StartsWith("zh-hk"))languageString="zh_TW";
			else if(languageString.StartsWith("zh-mo"))languageString="zh_TW";
			else languageString="en_US";

			languageString=languageString.ToLower().Replace("_","-");
			return languageString;
		}

		/// <summary>
		/// Takes the Manufacturer property of the last Win32_ComputerSystem instance; any WMI error
		/// or null property returns "unknow".
		/// </summary>
		private string GetManufacturer()
		{
			try {
				String Manufacturer="";

				if(Manufacturer=="" )
				{
					ManagementClass managementClass =new ManagementClass("Win32_ComputerSystem");
					ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();

					foreach (ManagementObject managementObject in managementObjectCollection)
					{
						Manufacturer=managementObject.Properties["Manufacturer"].Value.ToString() ;
					}
					managementObjectCollection=null;
					managementClass=null;
				}

				return Manufacturer;
			}
			catch
			{
				return "unknow";
			}
			finally
			{
			}
		}

		private string GetProductName()
		{
			try {
				String ProductName="";

				if(ProductName=="" )
				{
					ManagementClass managementClass =new ManagementClass("Win32_ComputerSystem");
					ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();

					foreach (ManagementObject managementObject in managementObjectCollection)
					{
						ProductName=managementObject.Properties["Model"].Value.ToString() ;
					}
					managementObjectCollection=null;
					managementClass=null;
				}

				return ProductName;
			}
			catch
			{
				return "unknow";
			}
			finally
			{
			}
		}

		/// <summary>
		/// Picks the first adapter whose description contains "10/100" or "Ethernet" after its
		/// first character, and strips colons: "00:1A:2B:3C:4D:5E" becomes "001A2B3C4D5E". A null
		/// MAC or other error returns "unknow", and no match returns "".
		/// </summary>
		private string GetMacAddress()
		{
			try {
				String MACAddress="";
				string tDesc;

				ManagementClass managementClass =new ManagementClass("Win32_NetworkAdapter");
				ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();

				foreach (ManagementObject managementObject in managementObjectCollection)
				{
					tDesc=managementObject.Properties["Description"].Value.ToString();
					if(tDesc.IndexOf("10/100")>0 || tDesc.IndexOf("Ethernet")>0) {
						MACAddress=managementObject.Properties["MACAddress"].Value.ToString();
						MACAddress=MACAddress.Replace(":","");
						break;
					}
				}

				managementObjectCollection=null;
				managementClass=null;

				return MACAddress;
			}
			catch
			{
				return "unknow";
			}
			finally
			{
			}
		}

		/// <summary>
		/// IdentifyingNumber of the last Win32_ComputerSystemProduct instance; Form1_Load later
		/// cuts it at the first space.
		/// </summary>
		private string GetMachineID()
		{
			try {
				String MachineID="";

				ManagementClass managementClass =new ManagementClass("Win32_ComputerSystemProduct");
				ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();

				foreach (ManagementObject managementObject in managementObjectCollection)
				{
					MachineID=managementObject.Properties["IdentifyingNumber"].Value.ToString();
				}

				managementObjectCollection=null;
				managementClass=null;

				return MachineID;
			}
			catch
			{
				return "unknow";
			}
			finally
			{
			}
		}

		/// <summary>
		/// Reverses the byte order of every group except the last:
		/// "00112233-4455-6677-8899-AABBCCDDEEFF" becomes "33221100-5544-7766-9988-AABBCCDDEEFF".
		/// </summary>
		private string GetUUID()
		{
			try {
				String UUID="";

				ManagementClass managementClass =new ManagementClass("Win32_ComputerSystemProduct");
				ManagementObjectCollection managementObjectCollection = managementClass.GetInstances();

				foreach (ManagementObject managementObject in managementObjectCollection)
				{
					UUID=managementObject.Properties["UUID"].Value.ToString();
				}
				string[] tmpArr=null;
				int i = 0;
				int j = 0;                
				tmpArr=UUID.Split('-');
				UUID="";
				for(i=0;i<tmpArr.Length-1;i++) {
					for(j=1; j<=tmpArr[i].Length/2; j++ ) {
						UUID+=tmpArr[i].Substring(tmpArr[i].Length-j*2,2);
					}
					UUID+="-";
				}
				UUID+=tmpArr[tmpArr.Length-1];


				managementObjectCollection=null;
				managementClass=null;

				return UUID;
			}
			catch
			{
				return "unknow";
			}
			finally
			{
			}
		}

		/// <summary>
		/// Returns a fixed value that postData places in the sid field of its cookie header.
		/// </summary>
		private string GetSID()
		{
			string sid="10001";
			return sid;
		}

		/// <summary>
		/// EMPTY and VALID_TOKEN are the only states the code sets.
		/// </summary>
		private enum STATEAAA {
			EMPTY = 0,
			VALID_TOKEN = 2,
		}
	}
}
