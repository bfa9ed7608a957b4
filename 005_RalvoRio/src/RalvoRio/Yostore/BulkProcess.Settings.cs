/*
 * Stores per-user settings as string values under a current-user registry key built from userID,
 * and sends the queued file-sharing messages kept in the BigPacker outbox. processBigPacker walks
 * the outbox subkeys and reads each message's .info XML from the roaming application data folder.
 * For each one it gets a share code from the relay, emails every recipient and then the sender,
 * removes the outbox entry and writes the updated XML back. A message that fails gets "FAIL" in
 * its url node, and only messages whose url is empty are sent. The setters and getRealBackEnable
 * swallow exceptions; the other getters let them propagate.
 */
namespace RalvoRio.Yostore
{
	using Obsaza.Utility;
	using Microsoft.Win32;
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Security.Cryptography;
	using System.Text;
	using System.Web;
	using System.Xml;

	internal partial class BulkProcess
	{
		/// <summary>
		/// Returns the ComputerNickname value, or the machine name when that value is absent or any
		/// step throws, including a non-string value that makes the cast fail.
		/// </summary>
		private string getMachineName()
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
				string nickname = (string) key.GetValue("ComputerNickname");
				key.Close();
				key = null;
				if (nickname == null)
				{
					return Environment.MachineName;
				}
				return nickname;
			}
			catch
			{
				return Environment.MachineName;
			}
		}

		/// <summary>
		/// Reports fileID to the relay as unrecoverable, then drops it from lostFileList; any
		/// exception is ignored, so the caller cannot tell whether either step happened.
		/// </summary>
		private void setClientUnrecoverableFile(string fileID, bool isBackup)
		{
			new XmlDocument();
			try
			{
				// The token, user ID and file ID are inserted without escaping, so none of them
				// may contain XML markup characters.
				string request = "<setclientunrecoverablefiles><token>" + this.tokenString + "</token><userid>" + this.userID + "</userid><fileid>" + fileID + "</fileid></setclientunrecoverablefiles>";
				this.postData(this.infoRelayURL + "/file/setclientunrecoverablefiles/", request, isBackup);
				foreach (string lostFileID in this.lostFileList)
				{
					if (lostFileID == fileID)
					{
						this.lostFileList.Remove(fileID);
					}
				}
			}
			catch
			{
			}
		}

		public void processBigPacker()
		{
			string bodyInfoContent = "";
			// CreateSubKey makes sure Outbox exists, so on a first run GetSubKeyNames returns an
			// empty array and the loop does nothing.
			RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BigPacker\Outbox");
			string[] subKeyNames = new string[0];
			subKeyNames = key.GetSubKeyNames();
			key.Close();
			key = null;
			for (int j = 0; j < subKeyNames.Length; j++)
			{
				string mirrorString;
				string sender;
				string folderID;
				string pass;
				string shareURL;
				string shareURLIDInfo;
				string passwordHash;
				string infoContent;
				XmlDocument doc = new XmlDocument();
				XmlDocument responseDoc;
				StreamWriter writer;
				string passwordTag;
				string shareURLResponse;
				XmlNodeList list = null;
				mirrorString = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + this.userID + @"\BigPacker\" + subKeyNames[j];
				// Only messages whose PRESENTATION mirror value is "1" are handled; others are
				// skipped and left in the outbox.
				if (this.getMirrorValue("PRESENTATION", mirrorString) == "1")
				{
					try
					{
						bodyInfoContent = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + this.userID + @"\BigPacker\" + subKeyNames[j] + ".info";
						doc.Load(bodyInfoContent);
						list = doc.SelectNodes("message");
						// SelectNodes("message") from the document matches the root element. A
						// missing child node gives a null Item(0), and the resulting exception is
						// swallowed below, which skips this message.
						sender = list.Item(0).SelectNodes("sender").Item(0).InnerText;
						string subject = list.Item(0).SelectNodes("subject").Item(0).InnerText;
						string recipients = list.Item(0).SelectNodes("recipient").Item(0).InnerText;
						string body = list.Item(0).SelectNodes("body").Item(0).InnerText;
						string password = list.Item(0).SelectNodes("password").Item(0).InnerText;
						string outXml = list.Item(0).SelectNodes("url").Item(0).InnerText;
						string idInfo = "";
						// A url of "FAIL" or a link from an earlier run keeps the message from
						// being sent again.
						if (outXml == "")
						{
							passwordTag = "";
							if (password != "")
							{
								passwordTag = "<password>" + password + "</password>";
							}
							folderID = this.getMirrorValue("FOLDER_ID", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + this.userID + @"\BigPacker\" + subKeyNames[j] + @"\BigPackerData");
							pass = this.getMirrorValue("FILE_ID", bodyInfoContent);
							if (folderID == "")
							{
								// break leaves the outer loop, so every remaining outbox message
								// waits for the next call.
								break;
							}
							if (pass == "")
							{
								break;
							}
							// Entry type 1 requests a code for the file ID and type 0 for the
							// folder ID; only the folder response is parsed, because the second
							// call overwrites the first.
							string commandWord = "<getsharecode><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + this.userID + "</userid><entrytype>1</entrytype><entryid>" + pass + "</entryid>" + passwordTag + "<actiontype>0</actiontype></getsharecode>";
							shareURLResponse = this.postData(this.infoRelayURL + "/fsentry/getsharecode/", commandWord, true);
							commandWord = "<getsharecode><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + this.userID + "</userid><entrytype>0</entrytype><entryid>" + folderID + "</entryid>" + passwordTag + "<actiontype>0</actiontype></getsharecode>";
							shareURLResponse = this.postData(this.infoRelayURL + "/fsentry/getsharecode/", commandWord, true);
							responseDoc = new XmlDocument();
							responseDoc.LoadXml(shareURLResponse);
							// Success is detected by the literal "<status>0</status>" appearing
							// anywhere in the response text.
							if (shareURLResponse.IndexOf("<status>0</status>") == -1)
							{
								list.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
								writer = new StreamWriter(bodyInfoContent, false);
								writer.Write(doc.InnerXml);
								writer.Close();
								break;
							}
							XmlNodeList shareNodes = responseDoc.SelectNodes("getsharecode");
							shareURL = shareNodes.Item(0).SelectNodes("uri").Item(0).InnerText;
							shareURLIDInfo = shareNodes.Item(0).SelectNodes("ispasswordneeded").Item(0).InnerText;
							// Works out whether the server's password state matches the user's.
							// For example, if ispasswordneeded is "0" and the password is "abc",
							// then "" differs from "abc" and the code is requested again with
							// action type 2. If the server needs a password and the user gave
							// none, the flag text stays and also differs from "".
							if (shareURLIDInfo == "0")
							{
								shareURLIDInfo = "";
							}
							else if (password != "")
							{
								shareURLIDInfo = password;
							}
							if (password != shareURLIDInfo)
							{
								commandWord = "<getsharecode><token>" + this.tokenString + "</token><scrip>" + this.etagString + "</scrip><userid>" + this.userID + "</userid><entrytype>0</entrytype><entryid>" + folderID + "</entryid>" + passwordTag + "<actiontype>2</actiontype></getsharecode>";
								shareURLResponse = this.postData(this.infoRelayURL + "/fsentry/getsharecode/", commandWord, true);
								responseDoc = new XmlDocument();
								responseDoc.LoadXml(shareURLResponse);
								if (shareURLResponse.IndexOf("<status>0</status>") == -1)
								{
									list.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
									writer = new StreamWriter(bodyInfoContent, false);
									writer.Write(doc.InnerXml);
									writer.Close();
									break;
								}
								shareNodes = responseDoc.SelectNodes("getsharecode");
								shareURL = shareNodes.Item(0).SelectNodes("uri").Item(0).InnerText;
							}
							// The link combines the share URI, with its host prefix removed, and
							// the file ID of the .info entry.
							outXml = "http://www.webstorage.example/navigate/bigpacker/?u=" + shareURL.Replace("http://short.example/", "") + "&fid=" + this.getMirrorValue("FILE_ID", bodyInfoContent);
							MD5 md = new MD5CryptoServiceProvider();
							// Hex MD5 of the lower-cased account password, with the dashes
							// removed; it is lower-cased again wherever it is sent.
							passwordHash = BitConverter.ToString(md.ComputeHash(Encoding.UTF8.GetBytes(this.userPassword.ToLower()))).Replace("-", "");
							// idinfo holds userID, the hash and the current tick count separated
							// by newlines, encrypted and then URL-encoded.
							idInfo = HttpUtility.UrlEncode(this.enc.StringEncrypt(this.userID + "\n" + passwordHash.ToLower() + "\n" + Convert.ToString(DateTime.Now.Ticks)));
							md = null;
							list.Item(0).SelectNodes("url").Item(0).InnerText = outXml;
							list.Item(0).SelectNodes("idinfo").Item(0).InnerText = idInfo;
							list.Item(0).SelectNodes("parent").Item(0).InnerText = this.getMirrorValue("FOLDER_ID", Path.GetDirectoryName(bodyInfoContent));
							infoContent = "";
							string recipientText = recipients;
							char[] separator = new char[] { ',' };
							string[] recipientList = recipientText.Split(separator);
							string[] files = Directory.GetFiles(mirrorString + @"\BigPackerData");
							string fileNames = "";
							// Collects at most five names: the loop stops after index 4. With
							// seven files the result is the first five names plus "...", and with
							// exactly five files "..." is added too.
							for (int k = 0; k < files.Length; k++)
							{
								if (fileNames == "")
								{
									fileNames = Path.GetFileName(files[k]);
								}
								else
								{
									fileNames = fileNames + ", " + Path.GetFileName(files[k]);
								}
								if (k == 4)
								{
									break;
								}
							}
							if (files.Length >= 5)
							{
								fileNames = fileNames + "...";
							}
							string filesXml = "";
							for (int m = 0; m < files.Length; m++)
							{
								// Names are Base64-encoded so they can go inside XML; the full
								// list, not only the first five, goes into the files node.
								filesXml = filesXml + "<file><name>" + SimpleBase64.Encode(Path.GetFileName(files[m])) + "</name><id>" + this.getMirrorValue("FILE_ID", files[m]) + "</id><size>" + this.getFileSize(files[m]) + "</size></file>";
							}
							list.Item(0).SelectNodes("files").Item(0).InnerXml = filesXml;
							for (int n = 0; n < recipientList.Length; n++)
							{
								// The static Folder counters are cleared before the Count and Size
								// calls that read the data folder.
								Folder.fileList = "";
								Folder.sizeInBytes = 0.0;
								Folder.totalCount = 0.0;
								// Type 48 is the recipient mail; rid is n+1, so recipients are
								// numbered from 1 and 0 is left for the sender summary. The
								// subject is decoded here, while the body is used as stored after
								// the *b64* marker.
								infoContent = "l=" + this.userLanguage + "&t=48&se=" + sender + "&fc=" + Folder.Count(mirrorString + @"\BigPackerData", true) + "&fn=*b64*" + SimpleBase64.Encode(fileNames) + "&fs=" + this.SizeStrFromLength(Convert.ToInt64(Folder.Size(mirrorString + @"\BigPackerData", true))) + "&fd=*b64*" + SimpleBase64.Encode(outXml + "&rid=" + (n + 1).ToString()) + "&esj=" + SimpleBase64.Decode(subject) + "&msg=*b64*" + body;
								// Escapes ampersands so the query-style parameters survive as text
								// inside the XML parameters element.
								infoContent = infoContent.Replace("&", "&amp;");
								string mailRequest = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + this.userID + "</userid><password>" + passwordHash.ToLower() + "</password><serviceid>1</serviceid><sender>" + sender + "</sender><receiver>" + recipientList[n] + "</receiver><type>48</type><parameters>" + infoContent + "</parameters></enqueuemail>";
								commandWord = this.postData(this.servicePortalURL + "/util/enqueuemail/", mailRequest, true);
								// A failure for any recipient marks the message FAIL, shows MSG2
								// and returns. This ends the whole run, and mails already queued
								// for earlier recipients stay queued.
								if (commandWord.IndexOf("<status>0</status>") == -1)
								{
									list.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
									this.sendBubbleMessage(this.MSG2.Replace("%value1%", SimpleBase64.Decode(subject)));
									writer = new StreamWriter(bodyInfoContent, false);
									writer.Write(doc.InnerXml);
									writer.Close();
									return;
								}
								XmlDocument mailResponseDoc = new XmlDocument();
								mailResponseDoc.LoadXml(commandWord);
								mailResponseDoc.SelectNodes("enqueuemail");
							}
							Folder.fileList = "";
							Folder.sizeInBytes = 0.0;
							Folder.totalCount = 0.0;
							// Type 49 summary to the sender, listing all recipients and using
							// rid=0.
							infoContent = "l=" + this.userLanguage + "&t=49&es=" + recipients + "&sj=" + SimpleBase64.Decode(subject) + "&fl=*b64*" + SimpleBase64.Encode(fileNames) + "&fs=" + this.SizeStrFromLength(Convert.ToInt64(Folder.Size(mirrorString + @"\BigPackerData", true))) + "&fd=*b64*" + SimpleBase64.Encode(outXml + "&rid=0") + "&msg=*b64*" + body;
							infoContent = infoContent.Replace("&", "&amp;");
							string summaryRequest = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + this.userID + "</userid><password>" + passwordHash.ToLower() + "</password><serviceid>1</serviceid><sender>" + sender + "</sender><receiver>" + sender + "</receiver><type>49</type><parameters>" + infoContent + "</parameters></enqueuemail>";
							shareURLResponse = this.postData(this.servicePortalURL + "/util/enqueuemail/", summaryRequest, true);
							if (shareURLResponse.IndexOf("<status>0</status>") == -1)
							{
								list.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
								this.sendBubbleMessage(this.MSG2.Replace("%value1%", SimpleBase64.Decode(subject)));
								writer = new StreamWriter(bodyInfoContent, false);
								writer.Write(doc.InnerXml);
								writer.Close();
								break;
							}
							// The outbox entry is removed before the .info file is rewritten, so
							// the stored url, idinfo, parent and files nodes survive after the
							// entry is gone.
							this.deleteBigPackerOutbox(subKeyNames[j]);
							writer = new StreamWriter(bodyInfoContent, false);
							writer.Write(doc.InnerXml);
							writer.Close();
							this.sendBubbleMessage(this.MSG1.Replace("%value1%", SimpleBase64.Decode(subject)));
						}
						list = null;
						doc = null;
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// Uses decimal units and the current culture's grouping. For example, 1,234,567 becomes "1
		/// MB" and exactly 1,000,000 becomes "1,000 KB", because the tests are strict; 1000 stays
		/// "1000 Byte".
		/// </summary>
		public string SizeStrFromLength(long length)
		{
			float num = length;
			if (length > 0xf4240L)
			{
				return (string.Format("{0:#,0}", num / 1000000f) + " MB");
			}
			if (length > 0x3e8L)
			{
				return (string.Format("{0:#,0}", num / 1000f) + " KB");
			}
			return (Convert.ToString(length) + " Byte");
		}

		/// <summary>
		/// Deletes the message's whole subtree under Outbox; any error, such as a missing subkey,
		/// is ignored.
		/// </summary>
		private void deleteBigPackerOutbox(string messageID)
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BigPacker\Outbox");
				key.DeleteSubKeyTree(messageID);
				key.Close();
				key = null;
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Stores the flag as the string "0" or "1", the form getRealBackEnable compares against.
		/// </summary>
		private void setRealBackEnable(bool enabled)
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
				if (!enabled)
				{
					key.SetValue("BackupEnable", "0");
				}
				else
				{
					key.SetValue("BackupEnable", "1");
				}
				key.Close();
				key = null;
			}
			catch
			{
			}
		}

		private void setOldAWSServiceEnable(bool enabled)
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
				if (!enabled)
				{
					key.SetValue("OldAWSEnable", "0");
				}
				else
				{
					key.SetValue("OldAWSEnable", "1");
				}
				key.Close();
				key = null;
			}
			catch
			{
			}
		}

		/// <summary>
		/// Writes AWSEnable, the value that getBackupEnable reads back.
		/// </summary>
		private void setBackupEnable(bool enabled)
		{
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
				if (!enabled)
				{
					key.SetValue("AWSEnable", "0");
				}
				else
				{
					key.SetValue("AWSEnable", "1");
				}
				key.Close();
				key = null;
			}
			catch
			{
			}
		}

		/// <summary>
		/// True only when BackupEnable is the string "1"; an absent value or any exception gives
		/// false.
		/// </summary>
		private bool getRealBackEnable()
		{
			bool enabled = false;
			try
			{
				RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
				string value = (string) key.GetValue("BackupEnable");
				if ((value != null) && (value == "1"))
				{
					enabled = true;
				}
				key.Close();
				key = null;
			}
			catch
			{
			}
			return enabled;
		}

		/// <summary>
		/// Returns the raw string, or null when the value is absent; registry errors and non-string
		/// values throw to the caller.
		/// </summary>
		private string getBackupEnable()
		{
			RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
			string value = (string) key.GetValue("AWSEnable");
			key.Close();
			key = null;
			return value;
		}

		private string getOldAWSEnablee()
		{
			RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
			string value = (string) key.GetValue("OldAWSEnable");
			key.Close();
			key = null;
			return value;
		}

		private string getBackupSettingValue(string name)
		{
			RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\BackupSetting");
			string value = (string) key.GetValue(name);
			key.Close();
			key = null;
			return value;
		}

		/// <summary>
		/// Reads from the Stat subkey rather than BackupSetting; opening it creates that subkey if
		/// it is missing.
		/// </summary>
		private string getBackupFirstRun()
		{
			RegistryKey key = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + @"\Stat");
			string value = (string) key.GetValue("BackupFirstRun");
			key.Close();
			key = null;
			return value;
		}

		/// <summary>
		/// A missing or unreadable file is logged and reported as 0, the same result as an empty
		/// file.
		/// </summary>
		private long getFileSize(string path)
		{
			try
			{
				FileInfo info = new FileInfo(path);
				long length = info.Length;
				info = null;
				return length;
			}
			catch (Exception exception)
			{
				this.debugLog("ERROR", "getFileSize error:" + path + "==" + exception.Message);
				return 0L;
			}
		}
	}
}
