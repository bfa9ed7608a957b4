/*
 * Tracks per-user upload and backup state in the current user's registry and decides whether
 * backup work should go on. One LockedFile value under the user's upload-processing key marks the
 * file in progress. Clearing it with an empty path also blanks the upload progress values and
 * either the backup or the sync-folder progress values. The schedule check compares the stored
 * backup days and start/stop times with the local clock, and the cloud check posts an XML query to
 * the relay service and turns the reply into a numeric code.
 */
using System;
using System.IO;
using System.Management;
using System.Xml;
using Microsoft.Win32;
using Yostore.Lib;
using SIMPLEAESLib;
using log4net;
using System.Data.SQLite;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {

        /// <summary>
        /// Writes the path as LockedFile, creating the key if it is absent, and swallows any
        /// exception so callers never see a registry failure. An empty path also resets the
        /// companion values through updateOnProcessingFileValue: the upload set is always blanked,
        /// and isBackup chooses whether the backup set or the sync-folder set is blanked too.
        /// </summary>
        private void setLockedFile(string filepath,bool isBackup) {
            try {
                RegistryKey systemSettingRegistry = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\File\\OnProcessingUploadFile");
                systemSettingRegistry.SetValue("LockedFile", filepath);
                systemSettingRegistry.Close();
                systemSettingRegistry = null;

                if (filepath == "") {
                    //need to reset all to "" value accordingly.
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

            } catch {
            }
        }

        /// <summary>
        /// Returns the LockedFile value, or "" when the registry access throws; if the value is
        /// simply absent, GetValue yields null, so callers can receive null as well as "".
        /// </summary>
        private string getLockedFile() {
            string lockedFile = "";
            try {
                RegistryKey systemSettingRegistry = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\File\\OnProcessingUploadFile");
                lockedFile = (string)systemSettingRegistry.GetValue("LockedFile");
                systemSettingRegistry.Close();
                systemSettingRegistry = null;

            } catch {
            }
            return lockedFile;
        }
        
        /// <summary>
        /// A path counts as a root only when it equals a value name under BackupRule exactly; == is
        /// an ordinal, case-sensitive comparison, so "C:\Data" does not match "c:\data". Any
        /// registry error gives false.
        /// </summary>
        private bool IsRoot(string path)
        {
            bool isRoot = false;
            try
            {
                RegistryKey systemSettingRegistry = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\BackupRule");
                string[] roots = systemSettingRegistry.GetValueNames();                
                for (int i = 0; i < roots.Length; i++) {
                    if (roots[i] == path)
                    {
                        isRoot = true;
                        break;
                    }
                }
                systemSettingRegistry.Close();
                systemSettingRegistry = null;
            }
            catch { }
            return isRoot;            
        }

        /// <summary>
        /// Only when getAutomation("DisableBackupAutomation") returns "1" is the schedule read at
        /// all; otherwise the result is false. Missing settings fall back to every day from 00:00
        /// to 23:59.
        /// </summary>
        private bool checkIfNeedDropBackupBecauseofScheduleStopTime() {
            bool needdrop = false;
            if (getAutomation("DisableBackupAutomation") == "1") {  
                //read backup setting from registry
                RegistryKey systemSettingRegistry = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + this.userID + "\\BackupSetting");
                string days, backupstarttime, backupstoptime;
                try
                {
                    days = (string)systemSettingRegistry.GetValue("BackupDay");
                    backupstarttime = (string)systemSettingRegistry.GetValue("BackupStartTime");
                    backupstoptime = (string)systemSettingRegistry.GetValue("BackupStopTime");
                }
                catch
                {
                    days = "1,2,3,4,5,6,7";
                    backupstarttime = "00:00";
                    backupstoptime = "23:59";
                }
                if (days == null)
                    days = "1,2,3,4,5,6,7";
                if (backupstarttime == null)
                    backupstarttime = "00:00";
                if (backupstoptime == null)
                    backupstoptime = "23:59";
                systemSettingRegistry.Close();
                systemSettingRegistry = null;

                // DayOfWeek numbers Sunday as 0, so mapping it to 7 gives the Monday=1 to Sunday=7
                // numbering used by the "1,2,3,4,5,6,7" default.
                string d = Convert.ToString((int)DateTime.Now.DayOfWeek);
                if (d == "0")
                    d = "7";
                
                // Zero-padded "HH:mm" makes ordinal string comparison follow clock order, e.g.
                // "09:05" sorts before "18:00".
                string t = String.Format("{0:00}", DateTime.Now.Hour) + ":" + String.Format("{0:00}", DateTime.Now.Minute);

                // A stop time at or before the start time means the window wraps past midnight,
                // e.g. start "22:00" and stop "06:00". At "07:30" the clock is after the stop and
                // before the start, so the window that opened yesterday has closed, and the result
                // is true only if yesterday is a backup day.
                if ((String.Compare(backupstoptime, backupstarttime) <= 0) && (String.Compare(t, backupstoptime) > 0) && (String.Compare(t, backupstarttime) < 0)) {
                    //stop time lies on the following day, so check the previous day
                    int dayOfWeek = (int)DateTime.Now.DayOfWeek - 1;
                    // Yesterday is derived from the 0-based DayOfWeek: Monday gives 0, which
                    // becomes 7 (Sunday), and Sunday gives -1, which becomes 6 (Saturday), keeping
                    // the 1 to 7 numbering.
                    if (dayOfWeek == -1)
                        dayOfWeek = 6;
                    if (dayOfWeek == 0)
                        dayOfWeek = 7;
                    // Contains is a substring test on the comma-separated list, e.g. "1,3,5" with
                    // yesterday = 3 matches.
                    if (days.Contains(Convert.ToString(dayOfWeek)))
                    {                        
                        return true;
                    }
                    else
                        return false;
                }
                else if ((String.Compare(backupstoptime, backupstarttime) > 0) && (String.Compare(t, backupstoptime) > 0)) {
                    //it is expired
                    needdrop = true;
                }
            }
            // Outside the wrapped case, needdrop becomes true only for a same-day window whose
            // stop time has passed, e.g. start 09:00, stop 18:00, clock 18:30; times before the
            // start or inside the window leave it false.
            return needdrop;
        }

        /// <summary>
        /// Returns 1 when the server reports the entry under the expected parent, 2 when the entry
        /// is missing, deleted or under another parent, and 3 for any other reply or any exception.
        /// tokenString, etagString and userID must already be set, because they go into the
        /// request.
        /// </summary>
        public int checkIfFileOrFolderInCloud(string isFolder, string id, bool isBackup,string parentid) {

            string postXML;
            string result;
            int returnCode = 3;
            try
            {                
                postXML = "<getentryinfo>" +
                           "<token>" + tokenString + "</token>" +
                           "<scrip>" + etagString + "</scrip>" +
                           "<entryid>" + id + "</entryid>" +
                           "<isfolder>" + isFolder + "</isfolder>"+
                           "<userid>"+userID+"</userid>"+
                       "</getentryinfo>";

                // The status is found by substring search on the raw reply before any XML parsing,
                // so only a status-0 reply is parsed.
                result = postData(infoRelayURL + "/fsentry/getentryinfo/", postXML, isBackup);
                if (result.IndexOf("<status>0</status>") != -1)
                {
                    //file is found on the server
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(result);
                    XmlNodeList nodeList = xmlDoc.SelectNodes("getentryinfo");

                    //check parent id
                    string parentidincloud = nodeList.Item(0).SelectNodes("parent").Item(0).InnerText;
                    // The parent id read from the first parent element under the getentryinfo root
                    // is compared ordinally with the caller's parentid.
                    if(parentid != parentidincloud)
                    {
                        return (int)2;  //different parent indicates that this file isn't in cloud
                    }
                    return (int)1;
                }
                else if (result.IndexOf("<status>218</status>") != -1)
                {
                    //file is not found on the server
                    return (int)2;
                }
                else if (result.IndexOf("<status>219</status>") != -1)
                {
                    //file is deleted on the server
                    return (int)2;                
                }
                else
                {
                    //unknown error
                    return (int)3;
                }

            }
            catch
            {
                //unknown error
                return (int)3;
            }            
        }
    }
}
