/*
 * Keeps per-user upload and backup state in the current user's registry hive, and asks the cloud
 * service whether an entry is where it is expected to be. The locked-file methods store and read
 * one path under the OnProcessingUploadFile key; clearing it also wipes the stored progress
 * values. IsRoot and the schedule check read backup rules and backup settings from sibling keys.
 * Registry failures are swallowed, so callers get a default result instead of an exception.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Security.Cryptography;

using System.Xml;
using System.Xml.Serialization;

using System.Data;
using System.Security;
using System.Web;
using Microsoft.Win32;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Stores the path as LockedFile. The isBackup flag only matters when the path is empty,
        /// where it picks which second group of progress values is cleared alongside the upload
        /// group.
        /// </summary>
        private void setLockedFile(string filepath, bool isBackup)
        {
            try
            {
                RegistryKey myKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\File\OnProcessingUploadFile");
                myKey.SetValue("LockedFile", filepath);
                myKey.Close();
                myKey = null;

                // An empty path means nothing is locked, so the saved path, size and progress
                // values are blanked to keep stale progress from being read later.
                if (filepath == "") {
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "");
                    updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "");
                    if (isBackup) {
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", "");
                        updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", "");
                        updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", "");
                    } else {
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", "");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", "");
                    }
                }
            }
            catch { }
        }
        /// <summary>
        /// CreateSubKey creates the key if it is missing. If the LockedFile value is absent,
        /// GetValue gives null, so the result can be null rather than "". An exception leaves it
        /// "".
        /// </summary>
        private string getLockedFile() {
            string fp = "";
            try
            {
                RegistryKey myKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\File\OnProcessingUploadFile");
                fp = (string)myKey.GetValue("LockedFile");
                myKey.Close();
                myKey = null;
            }
            catch { }
            return fp;
        }

        /// <summary>
        /// A path counts as a root only when it exactly equals a value name under BackupRule. The
        /// match is a case-sensitive string equality, so a different letter case or a trailing
        /// separator does not match. Any error yields false.
        /// </summary>
        private bool IsRoot(string path)
        {
            bool b = false;
            try
            {
                RegistryKey myKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupRule");
                foreach (string key in myKey.GetValueNames()) {
                    if (key == path) {
                        b = true;
                        break;
                    }
                }
                myKey.Close();
                myKey = null;
            }
            catch { }
            return b;
        }
        /// <summary>
        /// Returns true only when getAutomation gives "1" and the current time has passed the end
        /// of today's scheduled backup window.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime()
        {
            bool b = false;
            if (getAutomation("DisableBackupAutomation") == "1") {
                RegistryKey myKey = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                string day, starttime, stoptime;
                try
                {
                    day = (string)myKey.GetValue("BackupDay");
                    starttime = (string)myKey.GetValue("BackupStartTime");
                    stoptime = (string)myKey.GetValue("BackupStopTime");
                }
                catch {
                    // The defaults mean every day, all day, so a missing or unreadable setting
                    // never ends the window early.
                    day = "1,2,3,4,5,6,7"; starttime = "00:00"; stoptime = "23:59";
                }
                if (day == null) { day = "1,2,3,4,5,6,7"; }
                if (starttime == null) { starttime = "00:00"; }
                if (stoptime == null) { stoptime = "23:59"; }
                myKey.Close();
                myKey = null;
                
                string today = Convert.ToString((int)DateTime.Now.DayOfWeek);
                if (today == "0") { today = "7"; }
                // Zero-padded "HH:mm" strings let string comparison follow clock order, for
                // example "09:05" sorts before "23:59".
                string now = string.Format("{0:00}", DateTime.Now.Hour) + ":" + string.Format("{0:00}", DateTime.Now.Minute);
                // A stop time at or before the start time means the window crosses midnight. Past
                // the stop time and before the start time, the window began yesterday, so
                // yesterday's day must be in the schedule; from the start time to midnight it still
                // runs. Example: 22:00–02:00, now Tuesday 03:00, so Monday (1) is checked.
                if (string.Compare(stoptime, starttime) <= 0 && string.Compare(now, stoptime) > 0 && string.Compare(now, starttime) < 0) {
                    // Yesterday is mapped to the day list's 1–7 numbering. Sunday (0) becomes -1
                    // and then 6, Saturday. Monday (1) becomes 0 and then 7, Sunday.
                    int d = (int)DateTime.Now.DayOfWeek - 1;
                    if (d == -1) { d = 6; }
                    if (d == 0) { d = 7; }
                    // This is a substring test on the comma-separated list, which works because
                    // each day is one digit.
                    if (day.Contains(Convert.ToString(d))) {
                        return true;
                    } else {
                        return false;
                    }
                } else if (string.Compare(stoptime, starttime) > 0 && string.Compare(now, stoptime) > 0) {
                    b = true;
                }
            }
            return b;
        }
        // return 1: exist, 2: not exist, 3: failed
        public int checkIfFileOrFolderInCloud(string isFolder, string id, bool isBackup, string parentid)
        {
            try
            {
                // The request carries the session token, the etag as scrip, the entry id, the
                // folder flag and the user id, and it is sent through postData.
                string getentryinfoXmlString = "<getentryinfo>"
                                            + "<token>" + tokenString + "</token>"
                                            + "<scrip>" + etagString + "</scrip>"
                                            + "<entryid>" + id + "</entryid>"
                                            + "<isfolder>" + isFolder + "</isfolder>"
                                            + "<userid>" + userID + "</userid>"
                                            + "</getentryinfo>";
                string GetEntryInfoRelayResult = postData(infoRelayURL + @"/fsentry/getentryinfo/", getentryinfoXmlString, isBackup);
                // The status is found by a substring search before the XML is parsed, so only a
                // status-0 reply is loaded into an XmlDocument.
                if (GetEntryInfoRelayResult.IndexOf("<status>0</status>") != -1)
                {
                    XmlDocument getentryinfoXml = new XmlDocument();
                    getentryinfoXml.LoadXml(GetEntryInfoRelayResult);
                    XmlNodeList getentryinfoXmlNodeList = getentryinfoXml.SelectNodes("getentryinfo");

                    // An entry that exists under a different parent than parentid is reported as
                    // 2, not existing. A reply without a parent node throws and ends up as 3.
                    string folder0_id = getentryinfoXmlNodeList.Item(0).SelectNodes("parent").Item(0).InnerText;
                    if (parentid != folder0_id) {
                        return 2;
                    }

                    return 1;
                }
                else if (GetEntryInfoRelayResult.IndexOf("<status>218</status>") != -1)
                {
                    return 2;
                }
                else if (GetEntryInfoRelayResult.IndexOf("<status>219</status>") != -1)
                {
                    return 2;
                }
                else {
                    // Any other reply is reported as 3, failed, which lets callers tell an unknown
                    // result apart from a confirmed absence.
                    return 3;
                }
            }
            catch {
                return 3;
            }
        }
    }
}
