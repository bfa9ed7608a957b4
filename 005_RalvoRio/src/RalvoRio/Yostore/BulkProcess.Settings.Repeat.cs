/*
 * Partial-class helpers for per-user settings under the current user's registry, plus an outbox
 * processor for shared-file messages. Settings live under a BackupSetting subkey per userID and
 * are read and written as "0"/"1" strings or raw values. processBigPacker walks the outbox subkeys
 * in the registry and loads each message's .info XML. For a message with no link yet, it gets
 * share codes from the relay service, builds a link and a file list into that XML, and queues one
 * mail per recipient plus a copy to the sender. On success it deletes the outbox key and saves the
 * XML. On any failed step it stores "FAIL" as the url and ends the pass.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Timers;
using System.Web;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Data;
using System.Data.SQLite;
using System.Windows.Forms;
using System.Xml;
using Obsaza.Utility;
using System.Xml.XPath;
using System.IO;
using System.Xml.Xsl;
using System.Management;
using SQLite;
using OpenNETCF.Media.Dvd;
using IWshRuntimeLibrary;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Returns the ComputerNickname value if one is set, otherwise the Windows machine name.
        /// The same fallback is used when the registry access throws.
        /// </summary>
        private string getMachineName()
        {
            try
            {
                // CreateSubKey opens the key or creates it if absent, so a first run reaches the
                // null check instead of failing.
                RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                string cn = (string)rk.GetValue("ComputerNickname");
                rk.Close();
                rk = null;
                if (cn == null)
                    return System.Environment.MachineName;
                return cn;
            }
            catch
            {
                return System.Environment.MachineName;
            }
        }

        /// <summary>
        /// Reports fileID to the relay service as unrecoverable, then drops it from lostFileList.
        /// Any exception is swallowed, so if postData throws the ID stays in lostFileList.
        /// </summary>
        private void setClientUnrecoverableFile(string fileID, bool isBackup)
        {
            try
            {
                //Send to Service
                string queryString = "<setclientunrecoverablefiles>" +
                    "<token>" + tokenString + "</token>" +
                    "<userid>" + userID + "</userid>" +
                    "<fileid>" + fileID + "</fileid>" +
                    "</setclientunrecoverablefiles>";

                string returnString = postData(infoRelayURL + "/file/setclientunrecoverablefiles/", queryString, isBackup);

                // The list is only pruned after postData returns; its response is not inspected.
                foreach (string s in lostFileList)
                    if (s == fileID)
                        lostFileList.Remove(fileID);
            }
            catch
            {
            }
        }



        /// <summary>
        /// Each subkey name under Outbox is a message ID, which also names a folder and a sibling
        /// .info XML file in the user's application-data area. Only messages whose PRESENTATION
        /// value is "1" and whose stored url is empty are processed. A message marked "FAIL" or
        /// already sent is skipped on later passes, although its outbox key stays in place.
        /// </summary>
        public void processBigPacker()
        {
            RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BigPacker\Outbox");
            string[] keys = new string[0];
            keys = rk.GetSubKeyNames();
            rk.Close();
            rk = null;
            // A FAIL result or an empty folder or file ID uses return, not continue, so later
            // outbox entries wait for the next call.
            for (int index = 0; index < (keys).Length; index++)
            {
                string path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + userID + @"\BigPacker\" + keys[index];
                if (getMirrorValue("PRESENTATION", path) != "1")
                {
                    continue;
                }
                try
                {
                    // The .info file holds the message fields and receives the generated url,
                    // idinfo, parent and files values.
                    string path2 = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + userID + @"\BigPacker\" + keys[index] + ".info";

                    XmlDocument xDoc1 = new XmlDocument();
                    xDoc1.Load(path2);

                    // The root element must be named message, with sender, subject, recipient,
                    // body, password and url children. If any of these is missing, Item(0) yields
                    // null, and the resulting exception is caught below, skipping to the next key.
                    XmlNodeList items = xDoc1.SelectNodes("message");
                    string sender = items.Item(0).SelectNodes("sender").Item(0).InnerText;
                    string subject = items.Item(0).SelectNodes("subject").Item(0).InnerText;
                    string recipient = items.Item(0).SelectNodes("recipient").Item(0).InnerText;
                    string body = items.Item(0).SelectNodes("body").Item(0).InnerText;
                    string password = items.Item(0).SelectNodes("password").Item(0).InnerText;
                    string url = items.Item(0).SelectNodes("url").Item(0).InnerText;
                    string idinfo = "";
                    string downloadUrl = "";

                    if (url == "")
                    {
                        string passwordString = "";
                        // The password element is added to the share-code requests only when a
                        // password was given.
                        if (password != "")
                            passwordString = "<password>" + password + "</password>";

                        string folderID = getMirrorValue("FOLDER_ID", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\BRIVERIA WebStorage\" + userID + @"\BigPacker\" + keys[index] + "\\BigPackerData");
                        string fileID = getMirrorValue("FILE_ID", path2);

                        if (folderID == "")
                             return;

                        if (fileID == "")
                           return; 

                        // The first request asks for a share code on the file entry (entrytype 1).
                        // Its response is overwritten by the folder request that follows, and only
                        // the folder result (entrytype 0) is parsed.
                        string queryString2 = "<getsharecode>" +
                            "<token>" + tokenString + "</token>" +
                            "<scrip>" + etagString + "</scrip>" +
                            "<userid>" + userID + "</userid>" +
                            "<entrytype>1</entrytype>" +
                            "<entryid>" + fileID + "</entryid>" +
                            passwordString +
                            "<actiontype>0</actiontype>" +
                            "</getsharecode>";

                        string returnString2 = postData(infoRelayURL + "/fsentry/getsharecode/", queryString2, true);

                        queryString2 = "<getsharecode>" +
                           "<token>" + tokenString + "</token>" +
                           "<scrip>" + etagString + "</scrip>" +
                           "<userid>" + userID + "</userid>" +
                           "<entrytype>0</entrytype>" +
                           "<entryid>" + folderID + "</entryid>" +
                           passwordString +
                           "<actiontype>0</actiontype>" +
                           "</getsharecode>";

                        returnString2 = postData(infoRelayURL + "/fsentry/getsharecode/", queryString2, true);

                        XmlDocument xDoc2 = new XmlDocument();
                        // The response is parsed before the status check, so a non-XML reply
                        // throws. The catch then moves on without writing FAIL.
                        xDoc2.LoadXml(returnString2);

                        // Success is detected by searching the raw reply text for a zero status
                        // element, not by reading the parsed document.
                        if (returnString2.IndexOf("<status>0</status>") == -1)
                        {
                            items.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
                            StreamWriter sr = new StreamWriter(path2, false);
                            sr.Write(xDoc1.InnerXml);
                            sr.Close();
                            return;
                        }

                        XmlNodeList shareItems = xDoc2.SelectNodes("getsharecode");
                        downloadUrl = shareItems.Item(0).SelectNodes("uri").Item(0).InnerText;

                        // The server's flag is normalised so it can be compared with the local
                        // password. Traces: flag "0" with no password gives "" == "" and no
                        // re-request. Flag "0" with password "x" gives "" != "x" and a re-request.
                        // Flag "1" with no password gives "1" != "" and a re-request. Flag "1"
                        // with password "x" gives "x" == "x" and no re-request.
                        string isPasswordNeeded = shareItems.Item(0).SelectNodes("ispasswordneeded").Item(0).InnerText;
                        if (isPasswordNeeded == "0")
                            isPasswordNeeded = "";
                        else if (password != "")
                            isPasswordNeeded = password;

                        if (password != isPasswordNeeded)
                        {
                            // A re-request with actiontype 2 is sent on the folder so its password
                            // protection matches the message. The uri from this reply replaces the
                            // earlier one.
                            queryString2 = "<getsharecode>" +
                               "<token>" + tokenString + "</token>" +
                               "<scrip>" + etagString + "</scrip>" +
                               "<userid>" + userID + "</userid>" +
                               "<entrytype>0</entrytype>" +
                               "<entryid>" + folderID + "</entryid>" +
                               passwordString +
                               "<actiontype>2</actiontype>" +
                               "</getsharecode>";

                            returnString2 = postData(infoRelayURL + "/fsentry/getsharecode/", queryString2, true);

                            xDoc2 = new XmlDocument();
                            xDoc2.LoadXml(returnString2);

                            if (returnString2.IndexOf("<status>0</status>") == -1)
                            {
                                items.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
                                StreamWriter sr = new StreamWriter(path2, false);
                                sr.Write(xDoc1.InnerXml);
                                sr.Close();
                                return;
                            }

                            shareItems = xDoc2.SelectNodes("getsharecode");
                            downloadUrl = shareItems.Item(0).SelectNodes("uri").Item(0).InnerText;
                        }

                        // The share uri, with its fixed host prefix removed, is passed as the u
                        // parameter of the download link. The FILE_ID of the .info file is passed
                        // as fid.
                        url = "http://www.webstorage.example/navigate/bigpacker/" + "?u="+ downloadUrl.Replace("http://share.example/","") + "&fid=" + getMirrorValue("FILE_ID", path2);


                        //idinfo
                        MD5 md5Hasher = new MD5CryptoServiceProvider();

                        // The lower-cased user password is MD5-hashed as UTF-8. BitConverter gives
                        // upper-case hex with dashes, so dashes are stripped here and the result
                        // is lower-cased wherever it is sent.
                        string encpass = BitConverter.ToString(md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(userPassword.ToLower()))).Replace("-", "");
                        // The userID, password hash and current tick count are joined with
                        // newlines, passed through enc.StringEncrypt and URL-encoded for storage
                        // in idinfo.
                        idinfo = HttpUtility.UrlEncode(enc.StringEncrypt(userID + "\n" + encpass.ToLower() + "\n" + Convert.ToString(DateTime.Now.Ticks)));
                        md5Hasher = null;

                        items.Item(0).SelectNodes("url").Item(0).InnerText = url;
                        items.Item(0).SelectNodes("idinfo").Item(0).InnerText = idinfo;
                        // parent takes the FOLDER_ID of the directory that contains the .info
                        // file.
                        items.Item(0).SelectNodes("parent").Item(0).InnerText = getMirrorValue("FOLDER_ID", Path.GetDirectoryName(path2));

                        string linkinfo = "";
                        // Recipients are split on commas only, so spaces around addresses are kept
                        // in each receiver value.
                        string[] to = recipient.Split(',');
                        string[] files = Directory.GetFiles(path + "\\BigPackerData");
                        string fname = "";

                        // Up to five names are joined with ", ". The loop breaks after index 4,
                        // and "..." is appended whenever there are five or more files. For
                        // example, files a to e give "a, b, c, d, e...".
                        for (int i = 0; i < files.Length; i++)
                        {
                            if (fname == "")
                                fname = Path.GetFileName(files[i]);
                            else
                                fname += ", " + Path.GetFileName(files[i]);
                            if (i == 4)
                                break;
                        }

                        if (files.Length >= 5)
                            fname = fname + "...";

                        string wfile = "";
                        for (int i = 0; i < files.Length; i++)
                        {
                            // Each entry carries the Base64-encoded file name, its FILE_ID and its
                            // size. getFileSize reports 0 for files it cannot read.
                            wfile += "<file><name>" + SimpleBase64.Encode(Path.GetFileName(files[i])) + "</name><id>" + getMirrorValue("FILE_ID", files[i]) + "</id><size>" + getFileSize(files[i]) + "</size></file>";
                        }
                        // Setting InnerXml replaces any earlier files content in the .info XML
                        // with the freshly built list.
                        items.Item(0).SelectNodes("files").Item(0).InnerXml = wfile;

                        for (int i = 0; i < to.Length; i++)
                        {
                            // Folder's fileList, sizeInBytes and totalCount are cleared before
                            // each Count and Size call. This repeats per recipient so every call
                            // starts from the same values.
                            Folder.fileList = "";
                            Folder.sizeInBytes = 0;
                            Folder.totalCount = 0;

                            // This builds the type-48 mail parameters for one recipient. File
                            // names, the link and the body are tagged *b64*. The link gets rid set
                            // to the 1-based recipient position, so the second address gets rid=2.
                            linkinfo = "l=" + userLanguage + "&t=48&se=" + sender + "&fc=" + Folder.Count(path + @"\BigPackerData", true) + "&fn=*b64*" + SimpleBase64.Encode(fname) +
                           "&fs=" + SizeStrFromLength(Convert.ToInt64(Folder.Size(path + @"\BigPackerData", true))) + "&fd=*b64*" + SimpleBase64.Encode(url + "&rid=" + (i + 1).ToString())
                            + "&esj=" + SimpleBase64.Decode(subject) + "&msg=*b64*" + body;

                            // The ampersands are escaped so the query-style parameter string can
                            // sit inside the parameters XML element.
                            linkinfo = linkinfo.Replace("&", "&amp;");
                            queryString2 = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + userID + "</userid>" +
                                "<password>" + encpass.ToLower() + "</password>" +
                                "<serviceid>1</serviceid>" +
                                "<sender>" + sender + "</sender>" +
                                "<receiver>" + to[i] + "</receiver>" +
                                "<type>48</type><parameters>" + linkinfo +
                                "</parameters></enqueuemail>";
                            returnString2 = postData(servicePortalURL + "/util/enqueuemail/", queryString2, true);

                            // If any single recipient's mail fails, the message is marked FAIL and
                            // the user is notified with the decoded subject. Mails already queued
                            // for earlier recipients are not withdrawn.
                            if (returnString2.IndexOf("<status>0</status>") == -1)
                            {
                                items.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
                                sendBubbleMessage(MSG2.Replace("%value1%", SimpleBase64.Decode(subject)));
                                StreamWriter sr = new StreamWriter(path2, false);
                                sr.Write(xDoc1.InnerXml);
                                sr.Close();
                                return;
                            }

                            XmlDocument xDoc3 = new XmlDocument();
                            xDoc3.LoadXml(returnString2);
                            XmlNodeList items2 = xDoc3.SelectNodes("enqueuemail");
                        }

                        Folder.fileList = "";
                        Folder.sizeInBytes = 0;
                        Folder.totalCount = 0;

                        // The sender's own copy uses type 49, lists all recipients and uses rid=0
                        // in the link.
                        linkinfo = "l=" + userLanguage + "&t=49&es=" + recipient + "&sj=" + SimpleBase64.Decode(subject) + "&fl=*b64*" + SimpleBase64.Encode(fname) +
                       "&fs=" + SizeStrFromLength(Convert.ToInt64(Folder.Size(path + @"\BigPackerData", true))) + "&fd=*b64*" + SimpleBase64.Encode(url + "&rid=0")
                        + "&msg=*b64*" + body;

                        linkinfo = linkinfo.Replace("&", "&amp;");
                        queryString2 = "<?xml version=\"1.0\" encoding=\"utf-8\"?><enqueuemail><userid>" + userID + "</userid>" +
                            "<password>" + encpass.ToLower() + "</password>" +
                            "<serviceid>1</serviceid>" +
                            "<sender>" + sender + "</sender>" +
                            "<receiver>" + sender + "</receiver>" +
                            "<type>49</type><parameters>" + linkinfo +
                            "</parameters></enqueuemail>";
                        returnString2 = postData(servicePortalURL + "/util/enqueuemail/", queryString2, true);

                        if (returnString2.IndexOf("<status>0</status>") == -1)
                        {
                            items.Item(0).SelectNodes("url").Item(0).InnerText = "FAIL";
                            sendBubbleMessage(MSG2.Replace("%value1%", SimpleBase64.Decode(subject)));
                            StreamWriter sr = new StreamWriter(path2, false);
                            sr.Write(xDoc1.InnerXml);
                            sr.Close();
                            return;
                        }
                        // The outbox key is removed only after every mail has been queued. The
                        // updated .info XML, now holding the real url, is written afterwards.
                        deleteBigPackerOutbox(keys[index]);

                        StreamWriter sr2 = new StreamWriter(path2, false);
                        sr2.Write(xDoc1.InnerXml);
                        sr2.Close();

                        sendBubbleMessage(MSG1.Replace("%value1%", SimpleBase64.Decode(subject)));
                    }
                    items = null;
                    xDoc1 = null;
                }
                catch
                {
                    continue;
                }
            }
        }

        /// <summary>
        /// Uses decimal units, not 1024-based ones. The thresholds are strict, so 1000 gives "1000
        /// Byte" and 1001 gives "1 KB". The "#,0" format rounds to a whole number with group
        /// separators: 2,400,000 gives "2 MB" and 1,234,000,000 gives "1,234 MB".
        /// </summary>
        public string SizeStrFromLength(Int64 length)
        {
            float fLen = length;
            if (length > 1000000)
                return (string.Format("{0:#,0}", fLen / 1000000) + " MB");
            else if (length > 1000)
                return (string.Format("{0:#,0}", fLen / 1000) + " KB");
            else
                return Convert.ToString(length) + " Byte";
        }

        /// <summary>
        /// Deletes the message's whole subkey tree under Outbox. Errors, such as the key already
        /// being gone, are ignored.
        /// </summary>
        private void deleteBigPackerOutbox(string messageID)
        {
            try
            {
                RegistryKey sk1 = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BigPacker\Outbox\");
                sk1.DeleteSubKeyTree(messageID);
                sk1.Close();
                sk1 = null;
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Stores the flag as the string "1" or "0" under BackupEnable. getRealBackEnable reads it
        /// back.
        /// </summary>
        private void setRealBackEnable(bool enabled)
        {
            try
            {
                RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                if (enabled == false)
                    rk.SetValue("BackupEnable", "0");
                else
                    rk.SetValue("BackupEnable", "1");
                rk.Close();
                rk = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same pattern as setRealBackEnable, writing the OldAWSEnable value. Registry errors are
        /// swallowed.
        /// </summary>
        private void setOldAWSServiceEnable(bool enabled)
        {
            try
            {
                RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                if (enabled == false)
                    rk.SetValue("OldAWSEnable", "0");
                else
                    rk.SetValue("OldAWSEnable", "1");
                rk.Close();
                rk = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes the AWSEnable value that getBackupEnable returns as a raw string.
        /// </summary>
        private void setBackupEnable(bool enabled)
        {
            try
            {
                RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                if (enabled == false)
                    rk.SetValue("AWSEnable", "0");
                else
                    rk.SetValue("AWSEnable", "1");
                rk.Close();
                rk = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Yields true only when BackupEnable is exactly "1". A missing value, any other text or a
        /// registry error all give false.
        /// </summary>
        private bool getRealBackEnable()
        {
            bool result = false;
            try
            {
                RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                string v = (string)rk.GetValue("BackupEnable");
                if (v != null)
                {
                    if (v == "1")
                        result = true;
                }
                rk.Close();
                rk = null;
            }
            catch
            {
            }
            return result;
        }

        /// <summary>
        /// Returns the raw AWSEnable string, or null if it was never set. Unlike the setters, this
        /// method has no try block, so registry exceptions reach the caller.
        /// </summary>
        private string getBackupEnable()
        {
            string result;
            RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
            result = (string)rk.GetValue("AWSEnable");
            rk.Close();
            rk = null;
            return result;
        }

        /// <summary>
        /// Returns the raw OldAWSEnable string or null. Exceptions propagate to the caller.
        /// </summary>
        private string getOldAWSEnablee()
        {
            string result;
            RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
            result = (string)rk.GetValue("OldAWSEnable");
            rk.Close();
            rk = null;
            return result;
        }

        /// <summary>
        /// A generic reader for any value under BackupSetting. The cast means a non-string registry
        /// value throws.
        /// </summary>
        private string getBackupSettingValue(string name)
        {
            string result;
            RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
            result = (string)rk.GetValue(name);
            rk.Close();
            rk = null;
            return result;
        }

        /// <summary>
        /// Reads BackupFirstRun from the sibling Stat key, not from BackupSetting. It returns null
        /// until that value is written.
        /// </summary>
        private string getBackupFirstRun()
        {
            string result;
            RegistryKey rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\Stat");
            result = (string)rk.GetValue("BackupFirstRun");
            rk.Close();
            rk = null;
            return result;
        }



        /// <summary>
        /// Returns the file length in bytes. If the lookup fails, for example because the file is
        /// missing, it logs the path and message and returns 0.
        /// </summary>
        private long getFileSize(string path)
        {
            try
            {
                FileInfo f1 = new FileInfo(path);
                long len= f1.Length;
                f1 = null;

                return len;
            }
            catch (Exception ex)
            {
                debugLog("ERROR", "getFileSize error:" + path + "==" + ex.Message);
                return 0;
            }
        }
    }

}
