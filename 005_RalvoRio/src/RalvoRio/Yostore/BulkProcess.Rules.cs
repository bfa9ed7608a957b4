/*
 * Pushes a local folder tree to a remote relay service. uploadFolder creates or reuses each remote
 * folder and stores its ID and a presentation state as mirror values. It then hands every file
 * that is not excluded to uploadFile and recurses into subfolders, with retries steered by the
 * shared lasterror field. In statistics mode (computeStat) the same walk sends no requests and
 * only totals file counts and sizes. The other methods read and write per-user registry subkeys
 * for rules, exclusions, recent lists, problem files and change sequences, and push presentation
 * values up to parent folders so the shell redraws them. tokenString and etagString are shared
 * session state: every request built here sends both, status 2 clears the token, and successful
 * replies replace etagString with the returned scrip.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;
using log4net;
using log4net.Config;
using Microsoft.Win32;
using Obsaza.Utility;

namespace RalvoRio.Yostore

{
	partial class BulkProcess
	{
		/// <summary>
		/// Returns false when the folder is skipped or fails, and true otherwise. True also covers
		/// a walk cut short because backup or sync was switched off partway through. In upload mode
		/// parentFolderID must parse as Int32. Statistics mode skips that check, skips the settings
		/// check and never contacts the relay.
		/// </summary>
		public bool uploadFolder(string folderFullPath, string parentFolderID, bool isBackup, bool computeStat, bool isTriggered)
		{
			try
			{
				if (parentFolderID == "system.notfund")
				{
					debugLog("ERROR", "uploadFolder(): invalid parentFolderID");
					return false;
				}
				// Only the exception matters here; the parsed number is thrown away.
				if (computeStat == false)
				{
					try
					{
						Convert.ToInt32(parentFolderID);
					}
					catch
					{
						debugLog("ERROR!", "parentFolderID error: " + parentFolderID);
						return false;
					}
				}
				// Upload stops before any request when backup is off globally, when real backup is
				// off on a backup run, when sync is disabled on a sync run, or when the schedule
				// stop time has passed on a backup run. The same test runs again after every file
				// upload.
				if (computeStat == false && (getBackupEnable() == "0" || (getRealBackEnable() == false && isBackup == true) || (getDisableSync() == "1" && isBackup == false) || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true)))
				{
					return false;
				}
				string[] fileArray;
				string[] folderArray;
				string localFolderName;
				string folderID = "";
				string[] fileNameArray;
				string messageSent = "";
                string messageReceived;
				XmlDocument doc;
				XmlNodeList DataList;
				string computerEle;
				string creationTimeEle;
				string fileInfoEle;
				System.IO.DirectoryInfo di;
				int rNum;
				string statusEle;
				string changeSeq;
				bool success;
				
				int numOfFiles;
				long bytesOfFile;
				
				int keepSelectActiveOn;
				int jj;
				bool miniFileSuccess;
				long currentByteSize;
				System.IO.FileStream fs;
				bool isSubFolderSuccess;
				int ii;
					
				// Resolves the remote folder ID. A stored FOLDER_ID mirror value is reused as is;
				// only when none is stored is the folder created on the relay.
				if (computeStat == false)
				{
					if (tokenString == "")
					{
						return false;
					}
					if (etagString == "")
					{
						etagString = "system.new";
					}
					// The last path segment, split on either slash, becomes the Base64-encoded
					// display name; for example "C:\Data\Photos" sends "Photos".
					fileNameArray = folderFullPath.Split(new char[]{'\\', '/'});
					localFolderName = fileNameArray[fileNameArray.Length - 1];
					folderID = getMirrorValue("FOLDER_ID", folderFullPath);
					if (folderID == "" && folderID != "system.folder")
					{
						messageReceived = "";
						doc = new XmlDocument();
						doc.XmlResolver = null;
						// Marks the folder "0" before creating it. This goes through
						// changePresentation, which may also set parent folders to "0".
						changePresentation(folderFullPath, "0", isBackup);
						if (isBackup)
						{
							computerEle = "<computerseq>" + ComputerSeq + "</computerseq>";
						}
						else
						{
						    computerEle = "";
						}
						// All three timestamp elements carry this one value: the current UTC time
						// in whole seconds since unix_start_time, rounded by Convert.ToUInt64.
						creationTimeEle = Convert.ToString(Convert.ToUInt64((DateTime.UtcNow - unix_start_time).TotalSeconds));
						fileInfoEle = "";
						// Attributes are sent lower-cased, for example "hidden, directory". If
						// they cannot be read, finfo is sent empty.
						try
						{
							di = new System.IO.DirectoryInfo(folderFullPath);
							fileInfoEle = di.Attributes.ToString().ToLower();
							di = null;
						}
						catch
						{
						}
						// Repeats the create request up to 50 times, 5 seconds apart, as long as
						// the reply contains status 999; any other reply ends the loop at once.
						// After 50 such replies the last one falls through to the status checks
						// below.
						for (rNum = 0; rNum < 50; rNum++)
						{
							messageSent =	"<create>" + 
											"<token>" + tokenString + "</token>" + 
											"<scrip>" + etagString + "</scrip>" + 
											"<userid>" + userID + "</userid>" + 
											"<parent>" + parentFolderID + "</parent>" + 
											computerEle + 

											"<display>" + 
											Obsaza.Utility.SimpleBase64.Encode(localFolderName) + 
											"</display>" + 
											"<isencrypted>0</isencrypted>" + 
											"<attribute>" + 
											"<creationtime>" + creationTimeEle + "</creationtime>" + 
											"<lastaccesstime>" + creationTimeEle + "</lastaccesstime>" + 
											"<lastwritetime>" + creationTimeEle + "</lastwritetime>" + 
											"<finfo>" + fileInfoEle + "</finfo>" + 
											"</attribute>" + 
											"<issharing>0</issharing>" + 
											"</create>";
							messageReceived = postData(infoRelayURL + "/folder/create/", messageSent, isBackup);
							if (messageReceived.IndexOf("<status>999</status>") == -1)
							{
								break;
							}
							System.Threading.Thread.Sleep(5000);
						}

						// Status 2 clears the token, so later calls in this class that need it
						// return at once until a new token is set.
						if (messageReceived.IndexOf("<status>2</status>") != -1)
						{
							tokenString = "";
							fileArray = null;
							folderArray = null;
							fileNameArray = null;
							doc = null;
							return false;
						}
						// Status 218 clears the parent's FOLDER_ID and presentation and this
						// folder's presentation, then clears uploadingFlag and fails the folder.
						if (messageReceived.IndexOf("<status>218</status>") != -1)
						{
							doc = null;
							setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(folderFullPath), "");
							setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(folderFullPath), "");
							setMirrorValue("PRESENTATION", folderFullPath, "");
							uploadingFlag = false;
							return false;
						}
						else if (messageReceived.IndexOf("<status>214</status>") != -1)
						{
							// On status 214 the folder is looked up by its encoded name under the
							// same parent. Its ID is reused only when the reply's type is
							// system.folder. Status 2, status 999 or any other type clears the
							// token and fails the folder.
							messageSent =	"<propfind>" +
											"<token>" + tokenString + "</token>" +
											"<scrip>" + etagString + "</scrip>" +
											"<userid>" + userID + "</userid>" +
											"<parent>" + parentFolderID + "</parent>" +
											"<find>" + 
											Obsaza.Utility.SimpleBase64.Encode(localFolderName) + 
											"</find>" + 
											"<type>system.folder</type>" + 
											"</propfind>";
							messageReceived = postData(infoRelayURL + "/find/propfind/", messageSent, isBackup);
							if (messageReceived.IndexOf("<status>2</status>") != -1)
							{
								tokenString = "";
								fileArray = null;
								folderArray = null;
								fileNameArray = null;
								doc = null;
								return false;
							}
							else if (messageReceived.IndexOf("<status>999</status>") != -1)
							{
								tokenString = "";
								fileArray = null;
								folderArray = null;
								fileNameArray = null;
								doc = null;
								return false;
							}
							// The reply must have a propfind root with scrip, type and id
							// children. A missing node throws, and the outer catch sets the
							// presentation to "0" and returns false.
							doc.LoadXml(messageReceived);
							DataList = doc.SelectNodes("propfind");
							etagString = DataList.Item(0).SelectNodes("scrip").Item(0).InnerText;

							statusEle = DataList.Item(0).SelectNodes("type").Item(0).InnerText;
							if (statusEle == "system.folder")
							{
								folderID = DataList.Item(0).SelectNodes("id").Item(0).InnerText;
								debugLog("INFO", "reused folder, folderID = " + folderID);
							}
							else
							{
								tokenString = "";
								fileArray = null;
								folderArray = null;
								fileNameArray = null;
								doc = null;
								return false;
							}
						}
						else if (messageReceived.IndexOf("<status>0</status>") != -1)
						{
							// Status 0 means the folder was created; the new etag and ID are read
							// from the create root.
							doc.LoadXml(messageReceived);
							DataList = doc.SelectNodes("create");
							etagString = DataList.Item(0).SelectNodes("scrip").Item(0).InnerText;
							folderID = DataList.Item(0).SelectNodes("id").Item(0).InnerText;
							debugLog("INFO", "created a new folder, folderID = " + folderID);
						}
						else
						{
							// Any other reply fails the folder and leaves the token in place.
							fileArray = null;
							folderArray = null;
							fileNameArray = null;
							doc = null;
							return false;
						}
						// Only a folder that was just created or reused is stored here. It is
						// counted once under its own path and once in the overall total, which
						// uses the empty key.
						setMirrorValue("FOLDER_ID", folderFullPath, folderID);
						addRuleStatValue(folderFullPath, "TotalFolders", 1);
						addRuleStatValue("", "TotalFolders", 1);
						doc = null;
					}
				}
				else
				{
					// In statistics mode a folder counts only if it already has a stored
					// FOLDER_ID; changeSeq holds that ID.
					changeSeq = getMirrorValue("FOLDER_ID", folderFullPath);
					if (changeSeq != "")
					{
						addRuleStatValue(folderFullPath, "TotalFolders", 1);
						addRuleStatValue("", "TotalFolders", 1);
					}
				}

				// success stays true unless a file or subfolder still fails after its retries, and
				// it decides this folder's final presentation.
				success = true;
				// A folder that no longer exists is skipped, and the method still returns true.
				if (System.IO.Directory.Exists(folderFullPath))
				{
					fileArray = System.IO.Directory.GetFiles(folderFullPath, "*.*");
					folderArray = System.IO.Directory.GetDirectories(folderFullPath, "*");
					// On the first visit the folder is set to "1" when it is empty or "0" when it
					// has entries, and the shell is asked to redraw it.
					if (getPresentation(folderFullPath) == "")
					{
						if (fileArray.Length > 0 || folderArray.Length > 0)
						{
							setPresentation(folderFullPath, "0");
						}
						else
						{
							setPresentation(folderFullPath, "1");
						}
						refreshExplore(folderFullPath);
					}

					for (numOfFiles = 0; numOfFiles < fileArray.Length; numOfFiles++)
					{
						if (isInExcludeList(fileArray[numOfFiles], isBackup) == false)
						{
							// Statistics mode adds each file to the totals and sets FILE_STAT, so
							// the upload pass does not count it again. Files already at "1" also
							// count as processed and get FILE_STAT2.
							if (computeStat == true)
							{
								// Waits 5 ms per file, so a folder of 1,000 files adds about 5
								// seconds.
								System.Threading.Thread.Sleep(5);
								bytesOfFile = getFileSize(fileArray[numOfFiles]);
								addRuleStatValue(fileArray[numOfFiles], "TotalFiles", 1);
								addRuleStatValue(fileArray[numOfFiles], "TotalSize", bytesOfFile);
								addRuleStatValue("", "TotalFiles", 1);
								addRuleStatValue("", "TotalSize", bytesOfFile);
								setMirrorValue("FILE_STAT", fileArray[numOfFiles], "1");
								if (getPresentation(fileArray[numOfFiles]) == "1")
								{
									addRuleStatValue(fileArray[numOfFiles], "ProcessedFiles", 1);
									addRuleStatValue(fileArray[numOfFiles], "ProcessedSize", bytesOfFile);
									addRuleStatValue("", "ProcessedFiles", 1);
									addRuleStatValue("", "ProcessedSize", bytesOfFile);
									setMirrorValue("FILE_STAT2", fileArray[numOfFiles], "1");
								}
								else if (getPresentation(fileArray[numOfFiles]) == "")
								{
									// A file with no presentation yet is marked "0" and its
									// FILE_STAT2 is cleared, so its processed size is added when
									// it uploads.
									setPresentation(fileArray[numOfFiles], "0");
									setMirrorValue("FILE_STAT2", fileArray[numOfFiles], "");
								}
							}
							else
							{
								// Waits 15 ms per file, then calls uploadFile up to 10 times while
								// multi_retry is true. If multi_retry is false the loop never
								// runs, and the file counts as a success.
								System.Threading.Thread.Sleep(15);
								miniFileSuccess = true;
								for (keepSelectActiveOn = 0; keepSelectActiveOn < 10 && multi_retry == true; keepSelectActiveOn++)
								{
									// lasterror is shared state set outside this loop. "224" and
									// "NOT_EXIST" end the retries, and "224" is cleared, so
									// "NOT_EXIST" also stops every later file and subfolder at
									// once. "218" ends the loop too and is cleared, after calling
									// PCFolderNotExist for a backup whose PC folder check fails.
									// If any of these hits on the first pass, the file counts as a
									// success because miniFileSuccess is still true.
									if (lasterror == "224")
									{
										keepSelectActiveOn = 10;
										lasterror = "";
										break;
									}
									if (lasterror == "NOT_EXIST")
									{
										keepSelectActiveOn = 10;
										break;
									}
									if (lasterror == "218")
									{
										lasterror = "";
										keepSelectActiveOn = 9;
										if (isBackup == false || CheckPCFolder() == true)
										{
											break;
										}
										else
										{
											PCFolderNotExist();
											keepSelectActiveOn = 10;
											break;
										}
									}
									// The size is read again on every attempt. The totals use the
									// size from the attempt that first finds FILE_STAT empty; the
									// processed figures use the size from the attempt that
									// succeeds.
									currentByteSize = getFileSize(fileArray[numOfFiles]);
									if (getMirrorValue("FILE_STAT", fileArray[numOfFiles]) == "")
									{
										addRuleStatValue(fileArray[numOfFiles], "TotalFiles", 1);
										addRuleStatValue(fileArray[numOfFiles], "TotalSize", currentByteSize);
										addRuleStatValue("", "TotalFiles", 1);
										addRuleStatValue("", "TotalSize", currentByteSize);
										setMirrorValue("FILE_STAT", fileArray[numOfFiles], "1");
									}
									// The fifth argument is true only for the last file in the
									// folder, for example index 4 of 5 files.
									miniFileSuccess = uploadFile(fileArray[numOfFiles], folderID, isBackup, computeStat, numOfFiles + 1 == fileArray.Length, isTriggered);
									// If the settings change during an upload, the walk stops and
									// returns true. The remaining files and the folder's final
									// presentation are left as they are.
									if (getBackupEnable() == "0" || (getRealBackEnable() == false && isBackup == true) || (getDisableSync() == "1" && isBackup == false) || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true))
									{
										return true;
									}
									if (miniFileSuccess == true)
									{
										if (getMirrorValue("FILE_STAT2", fileArray[numOfFiles]) == "")
										{
											addRuleStatValue(fileArray[numOfFiles], "ProcessedFiles", 1);
											addRuleStatValue(fileArray[numOfFiles], "ProcessedSize", currentByteSize);
											addRuleStatValue("", "ProcessedFiles", 1);
											addRuleStatValue("", "ProcessedSize", currentByteSize);
											setMirrorValue("FILE_STAT2", fileArray[numOfFiles], "1");
										}
										break;
									}
									else
									{
										// A file deleted in the meantime stops its retries, and it
										// is still reported as failed below.
										if (System.IO.File.Exists(fileArray[numOfFiles]) == false) {
											break;
										}
										try
										{
											// On triggered runs the file is opened once for
											// reading as a test. If the open throws, the code
											// waits 3 seconds and moves the counter to at least 7.
											// After the loop's increment that leaves two more
											// attempts, at counts 8 and 9.
											if (isTriggered == true)
											{
												fs = null;
												fs = System.IO.File.Open(fileArray[numOfFiles], System.IO.FileMode.Open, System.IO.FileAccess.Read);
												fs.Close();
											}
										}
										catch (System.Exception)
										{
											System.Threading.Thread.Sleep(3000);
											if (keepSelectActiveOn < 7)
											{
												keepSelectActiveOn = 7;
											}
										}
										debugLog("INFO", "upload file error! retry=" + Convert.ToString(keepSelectActiveOn) + " " + fileArray[numOfFiles]);
										System.Threading.Thread.Sleep(100);
									}
								}
								// A failed file marks the folder as failed and clears
								// lastChangeSeq on sync runs. It also blanks the stored
								// MySyncFolder change sequence and logs a Fail entry to the backup
								// or sync history.
								if (miniFileSuccess == false)
								{
									if (isBackup == false)
									{
										lastChangeSeq = "";
									}
									success = false;
									resetMySyncFolderChangeSeq();
									addHistory("upload:" + fileArray[numOfFiles], "Fail", isBackup);
								}
							}
						}
					}

					// Each subfolder that is not excluded recurses with this folder's ID as
					// parent. It gets up to 10 tries, 5 seconds apart, and follows the same
					// lasterror rules as files. On status 218 during a backup the retries stop
					// whether or not CheckPCFolder passes.
					for (jj = 0; jj < folderArray.Length; jj++)
					{
						if (isInExcludeList(folderArray[jj], isBackup) == false)
						{
							isSubFolderSuccess = true;
							for (ii = 0; ii < 10 && multi_retry == true; ii++)
							{
								if (lasterror == "224")
								{
									ii = 10;
									lasterror = "";
									break;
								}
								if (lasterror == "NOT_EXIST")
								{
									ii = 10;
									break;
								}
								if (lasterror == "218")
								{
									lasterror = "";
									ii = 9;
									if (isBackup == false)
									{
										break;
									}
									else
									{
										if (CheckPCFolder() == false)
										{
											PCFolderNotExist();
										}
										ii = 10;
										break;
									}
								}
								// In statistics mode folderID is still "" here, so subfolders
								// receive an empty parent; statistics mode never parses or sends
								// it.
								isSubFolderSuccess = uploadFolder(folderArray[jj], folderID, isBackup, computeStat, isTriggered);
								if (isSubFolderSuccess == true)
								{
									break;
								}
								else
								{
									debugLog("INFO", "upload folder error! retry=" + Convert.ToString(ii));
									System.Threading.Thread.Sleep(5000);
								}
							}
							if (isSubFolderSuccess == false) {
								success = false;
							}
						}
					}
					// After all children are done, upload mode sets the folder to "1" only if
					// every file and subfolder succeeded. This writes the mirror value directly
					// rather than through changePresentation, so parent folders are not updated
					// here.
					if (computeStat == false)
					{
						if (success == true)
						{
							setMirrorValue("PRESENTATION", folderFullPath, "1");
						}
						else
						{
							setMirrorValue("PRESENTATION", folderFullPath, "0");
						}
						refreshExplore(folderFullPath);
					}
				}
				fileArray =  null;
				folderArray = null;
				fileNameArray = null;
				
				return true;
			}
			catch (System.Exception ex)
			{
				// Any exception, including a reply that does not parse, is logged. The folder is
				// set to "0" through changePresentation, which may also update its parents, and
				// the method returns false.
				debugLog("ERROR", "upload folder error:" + folderFullPath + "==" + ex.Message);
				changePresentation(folderFullPath, "0", isBackup);
				return false;
			}
		}

		/// <summary>
		/// Blanks the MySyncFolder value under the user's ChangeSeq subkey; CreateSubKey creates
		/// the key first if it is missing.
		/// </summary>
		private void resetMySyncFolderChangeSeq()
		{
			RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
			regCU.SetValue("MySyncFolder", "");
			regCU.Close();
			regCU = null;
		}
		
		/// <summary>
		/// Backup rules are the value names under the user's BackupRule subkey, and each name is a
		/// file or folder path.
		/// </summary>
		private string[] readBackupRule()
		{
			RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
			return regCU.GetValueNames();
		}

		/// <summary>
		/// Matches a file rule by exact case-insensitive path, or a folder rule when the path lies
		/// inside it. Slashes are normalised to backslashes, and the added separator keeps C:\Data
		/// from matching C:\Database\x. A rule whose path no longer exists never matches.
		/// </summary>
		private bool CheckBackupRules(string uploadPath)
		{
			
			string[] backupRuleList = readBackupRule();
			for (int i = 0; i < backupRuleList.Length; i++) {
				if (File.Exists(backupRuleList[i]) == true) {
					if (uploadPath.ToLower() == backupRuleList[i].ToLower()) {
						return true;
					}
				}
				if (Directory.Exists(backupRuleList[i]) == true) {
					if (uploadPath.ToLower().Replace('/', '\\').StartsWith(backupRuleList[i].ToLower().Replace('/', '\\') + "\\")) {
						return true;
					}
				}
			}
			
			return false;
		}

		private string[] readBackupExcluRule()
		{
			RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
			return regCU.GetValueNames();
		}

		/// <summary>
		/// Returns the data of the first BackupRule entry whose name is a case-insensitive prefix
		/// of path. It returns "" when nothing matches or the registry read throws. Order follows
		/// GetValueNames, and unlike CheckBackupRules there is no separator check.
		/// </summary>
		private string CheckBackupRule(string path) {
			string rtnValue = "";
			try
			{
				RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
				string[] valueNameList = regCU.GetValueNames();
				for (int i = 0; i <valueNameList.Length; i++) {
					if (path.ToLower().StartsWith(valueNameList[i].ToLower())) {
						rtnValue = (string)regCU.GetValue(valueNameList[i]);
						break;
					}
				}
				regCU.Close();
			}
			catch
			{}
			return rtnValue;
		}

		/// <summary>
		/// Puts input in slot "0" and shifts existing values down one, by their numbers, keeping
		/// at most SIZE-1 of them. A missing NumberOfFiles converts to 0 and falls back to 5.
		/// </summary>
		private void updateRecentSyncFileList(string input)
		{
			try
			{
				int SIZE = 5;
				string[] recentArray = new string[5];
				recentArray[0] = input;
				RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncFiles");
				SIZE = Convert.ToInt32((string)regCU.GetValue("NumberOfFiles"));
				if (SIZE <= 0)
				{
					SIZE = 5;
				}
				Array.Resize(ref recentArray, SIZE);
				regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncFiles\\Files");
				string[] valueNameList = regCU.GetValueNames();
				for (int i = 0; i < valueNameList.Length; i++)
				{
					if (i >= SIZE - 1)
					{
						break;
					}
					// Slot i+1 takes the value named by number i. With SIZE 5, old entries "0" to
					// "3" move to "1" to "4" and the old "4" drops off. The loop bound comes from
					// how many values exist, not from their names.
					recentArray[i + 1] = (string) regCU.GetValue(Convert.ToString(i));
				}
				for (int i2 = 0; i2 < recentArray.Length; i2++)
				{
					regCU.SetValue(Convert.ToString(i2), recentArray[i2]);
				}
				regCU.Close();
				regCU = null;
			}
			catch
			{}
		}

		/// <summary>
		/// Stores the problem under the backup or sync ProblemFiles subkey as the current local
		/// time, "|" and the status, replacing any earlier entry for the same path. Status 221 also
		/// saves a NewPop message built from the package texts and maxfilesize, and sets PC221 to
		/// "1".
		/// </summary>
		private void updateProblemFileList(string fullPath, string status, System.Boolean isBackup)
		{
			try
			{
				RegistryKey regCU;
				if (isBackup == true)
				{
					regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Backup");
				}
				else
				{
					regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Sync");
				}
				regCU.SetValue(fullPath, DateTime.Now + "|" + status);
				regCU.Close();
				regCU = null;
			}
			catch
			{}

			try
			{
				if (status == "221")
				{
					string newPopData = "";
					// The message ends with the characters 2, 2 and 1 built by Chr.
					newPopData = MSG_Normal_CurrentPackage1.Replace("%value%", maxfilesize) + " MB/n" + MSG_Normal_CurrentPackage2 + Chr(2) + Chr(2) + Chr(1);
					RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
					regCU.SetValue("NewPop", newPopData);
					regCU.SetValue("PC221", "1");
					regCU.Close();
					regCU = null;
				}
			}
			catch
			{}
		}
		/// <summary>
		/// Returns the character with code i; for example, Chr(1) gives U+0001.
		/// </summary>
		private char Chr(int i)
		{
			return Convert.ToChar(i);
		}
		/// <summary>
		/// Does the same shift as updateRecentSyncFileList but under the RecentSyncBookmark subkey,
		/// with its own NumberOfFiles limit. Any failure is swallowed.
		/// </summary>
		private void updateRecentSyncBookmarkList(string input)
		{
			try
			{
				int SIZE = 5;
				string[] recentArray = new string[5];
				recentArray[0] = input;
				RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncBookmark");
				SIZE = Convert.ToInt32((string)regCU.GetValue("NumberOfFiles"));
				if (SIZE <= 0)
				{
					SIZE = 5;
				}
				Array.Resize(ref recentArray, SIZE);
				regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncBookmark\\Files");
				string[] valueNameList = regCU.GetValueNames();
				for (int i = 0; i < valueNameList.Length; i++)
				{
					if (i >= SIZE - 1)
					{
						break;
					}
					recentArray[i + 1] = (string) regCU.GetValue(Convert.ToString(i));
				}
				for (int i2 = 0; i2 < recentArray.Length; i2++)
				{
					regCU.SetValue(Convert.ToString(i2), recentArray[i2]);
				}
				regCU.Close();
				regCU = null;
			}
			catch
			{}
		}
		/// <summary>
		/// Does the same first-prefix lookup as CheckBackupRule, but against the BackupExcluRule
		/// value names.
		/// </summary>
		private string GetBackupExcluRule(string path) {
			string rtnValue = "";
			try
			{
				RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
				string[] valueNameList = regCU.GetValueNames();
				for (int i = 0; i <valueNameList.Length; i++) {
					if (path.ToLower().StartsWith(valueNameList[i].ToLower())) {
						rtnValue = (string)regCU.GetValue(valueNameList[i]);
						break;
					}
				}
				regCU.Close();
				regCU = null;
			}
			catch
			{}
			return rtnValue;
		}

		/// <summary>
		/// Unlike the rule checks, an exclusion matches only when the path equals a value name
		/// exactly, including case.
		/// </summary>
		private bool CheckBackupExcluRule(string uploadPath)
		{
			
			string[] chackArray = readBackupExcluRule();
			for (int i = 0; i < chackArray.Length; i++) {
				if (uploadPath == chackArray[i]) {
					return true;
				}
			}
			
			return false;
		}

		/// <summary>
		/// ExcludeFileType is a list separated by "|". A missing value becomes "", which splits
		/// into one empty entry that isInExcludeList skips.
		/// </summary>
		private string[] readExcludeFileType()
		{
			string RECV;
			RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			RECV = (string)regCU.GetValue("ExcludeFileType"); 
			if (RECV == null) {
				RECV = "";
			}
			regCU.Close();
			regCU = null;
			return RECV.Split(new char[]{'|'});
		}

		/// <summary>
		/// Flags hidden .tmp and .doc files. Any error reading the attributes, such as a missing
		/// path, makes the path count as excluded.
		/// </summary>
		private bool isOfficeTempFile(string path) {
			try
			{
				if ((File.GetAttributes(path) & System.IO.FileAttributes.Hidden) == System.IO.FileAttributes.Hidden)
				{
					if (Path.GetExtension(path).ToLower() == ".tmp")
					{
						return true;
					}
					if (Path.GetExtension(path).ToLower() == ".doc")
					{
						return true;
					}
				}
				return false;
			}
			catch
			{
				return true;
			}
		}

		/// <summary>
		/// Returns true when a path should be skipped. A path that is not an existing file is
		/// treated as a folder and is skipped only if it has the System attribute. Backup runs also
		/// skip anything under the main sync folder, a special folder or a backup-excluded folder.
		/// Errors caught here return false, so the path is kept.
		/// </summary>
		private bool isInExcludeList(string path, bool isBackup)
		{
			try
			{
				string filePath = path;
				path = path.ToLower();
				string[] excludeArray;
				int i;
				// filePath keeps the original case for file-system calls, while path is
				// lower-cased for every comparison.
				if (File.Exists(filePath))
				{
					try
					{
						if ((File.GetAttributes(filePath) & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
						{
							return true;
						}
					}
					catch
					{
						debugLog("ERROR", "isInExcludeList: Unexpected Error.");
						return false;
					}
					if (path.EndsWith("info.eeesync") == true)
					{
						return true;
					}

					// Excluded file types apply only to files under a backup rule whose value is
					// "0".
					if (CheckBackupRule(path) == "0")
					{
						excludeArray = readExcludeFileType();
						for (i = 0; i < excludeArray.Length; i++)
						{
							if (excludeArray[i] == "")
							{
								continue;
							}
							// Matching is by suffix, so an entry ".log" excludes "a.log", and an
							// entry "log" would also exclude "catalog".
							if (path.EndsWith(excludeArray[i].ToLower()))
							{
								return true;
							}
						}
					}
				}
				else
				{
					System.IO.DirectoryInfo di = new System.IO.DirectoryInfo(filePath);
					if ((di.Attributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
					{
						return true;
					}
				}

				int jj, ii;
				if (isBackup == true)
				{
					if (path.StartsWith(mainSyncFolderPath.ToLower()))
					{
						return true;
					}
					for (jj = 0; jj < specialFolderListCount; jj++)
					{
						if (path.StartsWith(specialFolderLocalPathList[jj].ToLower()))
						{
							return true;
						}
					}
					for (ii = 0; ii < backupExcludeFolderListCount; ii++)
					{
						if (path.StartsWith(backupExcludeFolderLocalPathList[ii].ToLower()))
						{
							return true;
						}
					}
				}
				// Runs for folders as well as files; only the Hidden flag and the extension decide
				// the result.
				if (isOfficeTempFile(filePath) == true)
				{
					return true;
				}
				return false;
			}
			catch (System.Exception ex)
			{
				debugLog("isInExcludeList Error:", ex.Message);
				return false;
			}
		}

		/// <summary>
		/// Sends setchangeseq only when nothing is stored under currentFolderName. It returns "" in
		/// every case; status 2 clears the token, and status 0 keeps the reply's scrip.
		/// </summary>
		public string setChangeSeq(string currentFolderID, string currentFolderName) {
			RegistryKey regCU;
			string storedChangeSeq;
			string messageSent;
			string messageReceived;
			
			try
			{
				// If the registry read throws, the stored value is treated as absent and the
				// request is still sent.
				regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
				storedChangeSeq = (string)regCU.GetValue(currentFolderName);
				if (storedChangeSeq != null && storedChangeSeq != "")
				{
					return "";
				}
			}
			catch
			{}
			if (tokenString == "")
			{
				return "";
			}
			if (etagString == "")
			{
				etagString = "system.new";
			}
			
			messageSent = "" +
			"<setchangeseq>" +
			"<token>" + tokenString + "</token>" +
			"<scrip>" + etagString + "</scrip>" +
			"<folderid>" + currentFolderID + "</folderid>" +
			"</setchangeseq>";
			messageReceived = postData(infoRelayURL + "/folder/setchangeseq/", messageSent, true);
				
			if (messageReceived.IndexOf("<status>2</status>") != -1)
			{
				tokenString = "";
				return "";
			}
			else if (messageReceived.IndexOf("<status>0</status>") == -1)
			{
				return "";
			}
			try
			{
				XmlDocument doc = new XmlDocument();
				// A reply that does not parse leaves etagString unchanged.
				doc.LoadXml(messageReceived);
				etagString = doc.SelectNodes("setchangeseq").Item(0).SelectNodes("scrip").Item(0).InnerText;
			}
			catch
			{}
			
			return "";
		}
		
		/// <summary>
		/// Returns a map from folder ID to change sequence, both as strings from the reply. Before
		/// reading the folders it saves the reply's syncinterval as the SyncScanInterval backup
		/// setting. It returns null when the token is empty, on any status other than 0, or on a
		/// parse error.
		/// </summary>
		public Hashtable getAllChangeSeq()
		{
			Hashtable ht = new Hashtable();;
			
			if (tokenString == "")
			{
				return null;
			}
			if (etagString == "")
			{
				etagString = "system.new";
			}
			
			string messageSent = "" +
			"<getallchangeseq>" +
			"<token>" + tokenString + "</token>" +
			"<scrip>" + etagString + "</scrip>" +
			"</getallchangeseq>";
			string messageReceived = postData(infoRelayURL + "/folder/getallchangeseq/", messageSent, true);
			
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			if (messageReceived.IndexOf("<status>2</status>") != -1)
			{
				doc = null;
				tokenString = "";
				return null;
			}
			else if (messageReceived.IndexOf("<status>999</status>") != -1)
			{
				debugLog("Error", "getAllChangeSeq(): Unexcepted Network Error.");
				doc = null;
				return null;
			}
			else if (messageReceived.IndexOf("<status>0</status>") == -1)
			{
				doc = null;
				return null;
			}
			
			try
			{
				doc.LoadXml(messageReceived);
				
				XmlNodeList DataList = doc.SelectNodes("getallchangeseq");
				etagString = DataList.Item(0).SelectNodes("scrip").Item(0).InnerText;
				XmlNodeList SyncDataList = DataList.Item(0).SelectNodes("syncfolder");
	    
				string ss = DataList.Item(0).SelectNodes("syncinterval").Item(0).InnerText;
	    		setBackupSettingValue("SyncScanInterval", ss);

				for (int i = 0; i < SyncDataList.Count; i++)
				{
					// Hashtable.Add throws on a repeated folder ID, and the catch below then makes
					// the whole call return null.
					ht.Add(SyncDataList.Item(i).SelectNodes("folderid").Item(0).InnerText, SyncDataList.Item(i).SelectNodes("changeseq").Item(0).InnerText);
				}
				return ht;
			}
			catch
			{
				debugLog("ERROR", "getAllChangeSeq: Unexcepted Error.");
				return null;
			}
		}

		/// <summary>
		/// Writes one named string under the user's BackupSetting subkey, creating the key if
		/// needed.
		/// </summary>
		private void setBackupSettingValue(string name, string value)
		{
			RegistryKey regCU = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
			regCU.SetValue(name, value);
			regCU.Close();
			regCU = null;		
		}
		
		/// <param name="log">log</param>
		private void addHistory(string log, string status, System.Boolean isBackup)
		{
			// log4net is reconfigured for the backup or sync file only when the mode differs from
			// config. Calls that alternate between modes therefore reconfigure every time before
			// writing "log status" at Info level.
			if (isBackup == true)
			{
				if (config != LOGCONFIG.backup)
				{
					log4net.Config.XmlConfigurator.Configure(backup);
					config = LOGCONFIG.backup;
				}
				log_net.Info(log + " " + status);
			} else {
				if (config != LOGCONFIG.sync)
				{
					log4net.Config.XmlConfigurator.Configure(sync);
					config = LOGCONFIG.sync;
				}
				log_net.Info(log + " " + status);
			}
		}
		
		/// <param name="fileFullPath">fileFullPath</param>
		/// <returns>presentation</returns>
		private string getPresentation(string fileFullPath)
		{
			// "" means the presentation was never set; uploadFolder sets "1" after full success
			// and "0" otherwise.
			string presentation = "";
			presentation = getMirrorValue("PRESENTATION", fileFullPath);
			return presentation;
		}

		/// <param name="folderFullPath">folderFullPath</param>
		/// <returns>folderID</returns>
		private string getFolderID(string folderFullPath)
		{
			string folderID = "";
			folderID = getMirrorValue("FOLDER_ID", folderFullPath);
			return folderID;
		}

		private void setPresentation(string fileFullPath, string presentation)
		{
			setMirrorValue("PRESENTATION", fileFullPath, presentation);
		}

		/// <summary>
		/// Marks path "0" in every case, marks its files "0" only if they are unset, and recurses
		/// into subfolders that are not excluded. Files are not checked against the exclude list.
		/// An error is logged and ends the walk at that level.
		/// </summary>
		public void presetPresentation(string path, bool isBackup)
		{
			try
			{
				setMirrorValue("PRESENTATION", path, "0");
				if (Directory.Exists(path))
				{
					string[] fileArray = Directory.GetFiles(path, "*.*");
					string[] folderArray = Directory.GetDirectories(path, "*");
					for (int numOfFiles = 0; numOfFiles < fileArray.Length; numOfFiles++)
					{
						if (getMirrorValue("PRESENTATION", fileArray[numOfFiles]) == "")
						{
							setMirrorValue("PRESENTATION", fileArray[numOfFiles], "0");
						}
					}
					for (int jj = 0; jj < folderArray.Length; jj++)
					{
						if (isInExcludeList(folderArray[jj], isBackup) == false)
						{
							presetPresentation(folderArray[jj], isBackup);
						}
					}
				}		
			}
			catch (System.Exception ex)
			{
		   		debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
			}
		}
		
		/// <summary>
		/// Sets a path's presentation and may pass it up to the parent. Setting "1" on a folder
		/// sticks only if every non-excluded child is already "1"; otherwise the folder gets "0".
		/// Other values, and "1" on a file, are stored as given. Example: a file set to "1" with a
		/// sibling still at "0" is stored, but its parent ends up at "0" and nothing above it
		/// changes.
		/// </summary>
		private void changePresentation(string fileFullPath, string presentation, bool isBackup)
		{
			try
			{
				bool needRecursion = false; 
				bool isAllSame = true;
				if (presentation == "1" && Directory.Exists(fileFullPath))
				{
					
					string[] fileArray = Directory.GetFiles(fileFullPath, "*.*");
					string[] folderArray = Directory.GetDirectories(fileFullPath, "*");
					for (int numOfFiles = 0; numOfFiles < fileArray.Length; numOfFiles++)
					{
						if (isInExcludeList(fileArray[numOfFiles], isBackup) == false && fileArray[numOfFiles].ToLower() != fileFullPath.ToLower())
						{
							if (getPresentation(fileArray[numOfFiles]) != "1")
							{
								isAllSame = false;
								break;
							}
						}
					}
					for (int jj = 0; jj < folderArray.Length; jj++)
					{
						if (isInExcludeList(folderArray[jj], isBackup) == false && folderArray[jj].ToLower() != fileFullPath.ToLower())
						{
							if (getPresentation(folderArray[jj]) != "1")
							{
								isAllSame = false;
								break;
							}
						}
					}
					if (isAllSame == true)
					{
						setPresentation(fileFullPath, presentation);
						refreshExplore(fileFullPath);
					}
					else
					{
						if (presentation == "1")
						{
							setPresentation(fileFullPath, "0");
						}
						else
						{
							setPresentation(fileFullPath, "1");
						}
						refreshExplore(fileFullPath);
					}
				}
				else
				{
					setPresentation(fileFullPath, presentation);
					refreshExplore(fileFullPath);
				}
				// The value moves up only when the parent lies under the main sync folder, a
				// special folder or a backup folder, and only while isAllSame holds.
				if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(mainSyncFolderPath.ToLower()))
				{
					needRecursion = true;
				}
				for (int ii = 0; ii < specialFolderListCount; ii++)
				{
					if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(specialFolderLocalPathList[ii].ToLower()))
					{
						needRecursion = true;
						break;
					}
				}
				for (int ii = 0; ii < backupFolderListCount; ii++)
				{
					if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(backupFolderLocalPathList[ii].ToLower()))
					{
						needRecursion = true;
						break;
					}
				}
				if (needRecursion)
				{
					if (isAllSame == true)
					{
						changePresentation(Path.GetDirectoryName(fileFullPath), presentation, isBackup);
					}
				}
			}
			catch (System.Exception ex)
			{
		   		debugLog("ERROR", "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
			}
		}	

		/// <summary>
		/// Notifies the Windows shell with SHCNE_UPDATEITEM and a wide-string path, so Explorer
		/// redraws that item.
		/// </summary>
		public static void refreshExplore(string path) {
			SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, path, new System.IntPtr(0));
		}

		/// <summary>
		/// Fetches all change sequences and returns the one for the main sync folder. If
		/// mainSyncFolderID is still unknown, it is looked up first and cached. It returns "-1"
		/// when the main folder is "DO_NOT_APPLY" or anything throws, such as a null map. It
		/// returns null when the map has no entry for the ID.
		/// </summary>
		public string getMySyncFolderChangeSeq()
		{
			try
			{
				Hashtable ht = getAllChangeSeq();
				if (mainSyncFolder != "DO_NOT_APPLY")
				{
					if (mainSyncFolderID == "") 
					{
						string RECV = getCurrentFolderID(mainSyncFolder, "-5", false);
						if (RECV != "NETWORK_ERROR")
						{
							mainSyncFolderID = RECV;
						}
					}
					return (string)ht[mainSyncFolderID];
				}
				return "-1";
			}
			catch
			{
				return "-1";
			}
		}
	}	
}
