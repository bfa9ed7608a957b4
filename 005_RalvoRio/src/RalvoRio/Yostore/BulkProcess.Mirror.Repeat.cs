/*
 * Keeps local folders in step with a server and records metadata for each local path.
 * syncFromServer loads the stored change sequences from the per-user registry and compares them
 * with the server's table. It downloads each folder whose sequence moved and then saves the new
 * values, while scanBackupFolders, getStat, deleteProcess and renameProcess handle backup scans
 * and local delete and rename events. Folder and file IDs, presentation and modification data live
 * in hidden ini files under mirrorFolderPath; getMirrorValue reads them and setMirrorValue writes
 * them, and a PATHKEY entry ties each ini file to the real directory it describes. Sync work takes
 * locker1 and backup work takes locker3, so a sync-side or backup-side event waits for a running
 * pass of the same side, and status flags, time stamps and change sequences sit as values under
 * per-user registry keys.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Microsoft.Win32;
using System.Collections;
using log4net;
using log4net.Config;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Obsaza.Utility;
using System.Security.Cryptography;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Pulls server changes into the main sync folder and then into each special folder,
        /// holding locker1 for the whole pass so it cannot interleave with a sync-side
        /// deleteProcess or renameProcess. For each folder the sequence stored in the registry is
        /// compared with the one in the table from getAllChangeSeq, and downloadFolder runs when
        /// they differ or when the server value is empty.
        /// </summary>
        public void syncFromServer()
        {
            // getDisableSync yields null when the value is absent, so only the exact string "1"
            // stops the pass, and it stops before any status is written.
            if (this.getDisableSync() == "1")
            {
                return;
            }

            try
            {
                // loadChangeSeq runs first inside the lock, so lastChangeSeq and
                // specialFolderLastChangeSeq hold the values saved by the previous completed pass;
                // those are the values the server table is compared against.
                lock (locker1)
                {
                    //set scan to running status
                    this.setStatus("SyncScanStatus", "1");
                    //变更值
                    this.loadChangeSeq();
                    //取得所有的变更值
                    Hashtable ht = getAllChangeSeq();
                    // With no table nothing is downloaded and nothing is saved; the scan status is
                    // cleared because the normal reset further down is skipped by this return.
                    if (ht == null)
                    {
                        this.setStatus("SyncScanStatus", "0");
                        return;
                    }
                    bool any_change;
                    string currentFolderID;
                    any_change = false;
                    //判断我的文件同步夹
                    if (mainSyncFolder != "DO_NOT_APPLY")
                    {
                        // An empty ID is resolved by folder name with "-5" as the parent argument,
                        // kept in the field and passed to setChangeSeq with the name. On
                        // "NETWORK_ERROR" the field stays empty, so the next pass tries the lookup
                        // again.
                        if (mainSyncFolderID == "")
                        {
                            currentFolderID = getCurrentFolderID(mainSyncFolder, "-5", false);
                            if (currentFolderID != "NETWORK_ERROR")
                            {
                                mainSyncFolderID = currentFolderID;
                                this.setChangeSeq(mainSyncFolderID, mainSyncFolder);
                            }
                        }
                        string mainSyncLastChangeSeq;

                        // The Hashtable maps folder IDs to sequence strings and returns null for a
                        // key it does not hold. A "NETWORK_ERROR" value skips this folder for the
                        // pass and leaves lastChangeSeq unchanged.
                        mainSyncLastChangeSeq = ((string)ht[mainSyncFolderID]);
                        if(mainSyncLastChangeSeq != "NETWORK_ERROR")
                        {
                            // An empty server sequence counts as a change on every pass. For
                            // example, stored "41" and server "42" gives a download, and
                            // lastChangeSeq becomes "42"; stored "42" and server "42" skips the
                            // folder.
                            currentChangeSeq = mainSyncLastChangeSeq;
                            //判断变更档是否有变
                            if (lastChangeSeq != currentChangeSeq || currentChangeSeq == "")
                            {
                                any_change = true;
                                // lastChangeSeq changes in memory before the download, but it
                                // reaches the registry only through saveChangeSeq at the end. If
                                // the pass returns early, the next loadChangeSeq restores the old
                                // value and the folder is compared again.
                                lastChangeSeq = currentChangeSeq;
                                debugLog("INFO", "change sequence modified, need sync! " + mainSyncFolder);
                                //有变更开始下载
                                if (!Directory.Exists(mainSyncFolderPath))
                                    Directory.CreateDirectory(mainSyncFolderPath);
                                string res;
                                res = downloadFolder(mainSyncFolderPath, mainSyncFolderID);
                                // "DROP" ends the whole pass at once: later special folders are
                                // not checked, and saveChangeSeq and the time stamps below are not
                                // reached.
                                if (res == "DROP")
                                    return;
                            }
                        }
                    }

                    //判断特别资料夹/环境设定
                    for (int specialFolderCount = 0; specialFolderCount < specialFolderListCount; specialFolderCount++)
                    {
                        // For the two bookmark entries the ID is keyed on Path.GetDirectoryName of
                        // the listed path, while other entries use the listed path itself. The
                        // same split is repeated when the ID is written back and when the download
                        // target is chosen. The ID is re-read from the mirror ini on every pass.
                        if (specialFolderDisplayList[specialFolderCount] == "CHROME_BOOKMARK" || specialFolderDisplayList[specialFolderCount] == "FF3_BOOKMARK")
                            specialFolderIDList[specialFolderCount] = getMirrorValue("FOLDER_ID",
                                Path.GetDirectoryName(specialFolderLocalPathList[specialFolderCount]));
                        else
                            specialFolderIDList[specialFolderCount] =
                                getMirrorValue("FOLDER_ID", specialFolderLocalPathList[specialFolderCount]);
                        //如果档案夹的ID为空
                        if (specialFolderIDList[specialFolderCount] == "")
                        {
                            // An ID that is still empty is looked up by display name under "-5".
                            // On success it is stored with setMirrorValue under the same key rule,
                            // so the next getMirrorValue finds it without a server call.
                            currentFolderID = getCurrentFolderID(specialFolderDisplayList[specialFolderCount], "-5", false);

                            if (currentFolderID != "NETWORK_ERROR")
                            {
                                // 判断是否是chrome 或ff3 bookmark
                                if (specialFolderDisplayList[specialFolderCount] == "CHROME_BOOKMARK" || specialFolderDisplayList[specialFolderCount] == "FF3_BOOKMARK")
                                    setMirrorValue("FOLDER_ID", Path.GetDirectoryName(specialFolderLocalPathList[specialFolderCount]), currentFolderID);
                                else
                                    setMirrorValue("FOLDER_ID", specialFolderLocalPathList[specialFolderCount], currentFolderID);
                                specialFolderIDList[specialFolderCount] = currentFolderID;
                                // Registering the new ID with setChangeSeq mirrors what the main
                                // folder does after its own lookup.
                                setChangeSeq(specialFolderIDList[specialFolderCount], specialFolderDisplayList[specialFolderCount]);
                            }
                        }
                        string specialLastChangeSeq;
                        // When the ID lookup failed, the ID here is still "", and the table is
                        // indexed with that empty key.
                        specialLastChangeSeq = ((string)ht[specialFolderIDList[specialFolderCount]]);
                        if(specialLastChangeSeq != "NETWORK_ERROR")
                        {
                            string currentSpecialFolderChangeSeq = "";
                            currentSpecialFolderChangeSeq = specialLastChangeSeq;
                            // This uses the same rule as the main folder, with the stored value
                            // taken from this index of specialFolderLastChangeSeq. loadChangeSeq
                            // turns a missing registry value into "", so a first pass compares ""
                            // with the server value.
                            if (specialFolderLastChangeSeq[specialFolderCount] != currentSpecialFolderChangeSeq || currentSpecialFolderChangeSeq == "")
                            {
                                any_change = true;
                                specialFolderLastChangeSeq[specialFolderCount] = currentSpecialFolderChangeSeq;
                                debugLog("INFO", "change sequence modified, need sync! " + specialFolderDisplayList[specialFolderCount]);
                                // Bookmark entries download into the parent directory of their
                                // listed path and do not create it. Other entries create the
                                // listed directory first when it is missing, because
                                // downloadFolder is given that path as the target.
                                if (specialFolderDisplayList[specialFolderCount] == "FF3_BOOKMARK" || specialFolderDisplayList[specialFolderCount] == "CHROME_BOOKMARK")
                                {
                                    string res;
                                    res = downloadFolder(Path.GetDirectoryName(specialFolderLocalPathList[specialFolderCount]), specialFolderIDList[specialFolderCount]);
                                    if (res == "DROP")
                                        return;
                                }
                                else
                                {
                                    if (!Directory.Exists(specialFolderLocalPathList[specialFolderCount]))
                                        Directory.CreateDirectory(specialFolderLocalPathList[specialFolderCount]);
                                    string res;
                                    res = downloadFolder(specialFolderLocalPathList[specialFolderCount], specialFolderIDList[specialFolderCount]);
                                    if (res == "DROP")
                                        return;
                                }
                            }

                        }
                    }
                    // Sequences are written only after every folder has been handled, so a pass
                    // that throws or returns early leaves the registry exactly as loadChangeSeq
                    // found it.
                    saveChangeSeq();
                    //釋放資料
                    ht = null;
                    //set scan to free status
                    this.setStatus("SyncScanStatus", "0");
                    //set the last processing time
                    this.setLastProcessingTime("LastSyncFromServerTime");
                    // The two names are stamped by separate setLastProcessingTime calls, each
                    // taking its own DateTime.Now.
                    this.setLastProcessingTime("LastSyncTime");
                }
            }
            catch (Exception e)
            {
                // An exception anywhere in the pass is logged and the scan status is cleared. The
                // sequences are not saved, so the next pass repeats the comparison from the stored
                // values.
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                this.setStatus("SyncScanStatus", "0");
            }
        }

        /// <summary>
        /// CreateSubKey opens the BackupSetting key, or creates it when missing, so the first write
        /// needs no setup. Exceptions are not caught here and reach the caller.
        /// </summary>
        private void setLocalFileSystemChangeFlag(string value)
        {
            RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "BackupSetting");
            rk.SetValue("LocalFileSystemChange", value);
            rk.Close();
            rk = null;
        }

        private string getLocalFileSystemChangeFlag()
        {
            string result = "";
            RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "BackupSetting");
            // The cast yields null when "LocalFileSystemChange" is absent, so callers can see null
            // as well as a stored string.
            result = (string)rk.GetValue("LocalFileSystemChange");
            rk.Close();
            rk = null;
            return result;
        }

        //set the last processing time
        private void setLastProcessingTime(string name)
        {
            // A DateTime passed to RegistryKey.SetValue is stored as a string value produced by
            // its ToString, so the stored text follows the current culture's date format. Failures
            // are only logged.
            try
            {
                RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "Stat");
                rk.SetValue(name, DateTime.Now);
                rk.Close();
                rk = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }
        //save change seq
        private void saveChangeSeq()
        {
            try
            {
                // The main sync folder's sequence goes under the fixed name "MySyncFolder" and
                // each special folder's under its display name; loadChangeSeq reads back exactly
                // these names.
                RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "ChangeSeq");
                // RegistryKey.SetValue throws on a null value, so null sequences are written as
                // "".
                if (lastChangeSeq != null)
                    rk.SetValue("MySyncFolder", lastChangeSeq);
                else
                    rk.SetValue("MySyncFolder", "");
                // specialFolderDisplayList and specialFolderLastChangeSeq are indexed together, so
                // both must have at least specialFolderListCount entries in the same order.
                for (int specialFolderCount = 0; specialFolderCount < specialFolderListCount; specialFolderCount++)
                {
                    if (specialFolderLastChangeSeq[specialFolderCount] != null)
                        rk.SetValue(specialFolderDisplayList[specialFolderCount], specialFolderLastChangeSeq[specialFolderCount]);
                    else
                        rk.SetValue(specialFolderDisplayList[specialFolderCount], "");
                }
                rk.Close();
                rk = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }

        //load change seq
        //读档案变更的值
        public void loadChangeSeq()
        {
            try
            {
                // CreateSubKey means a first run finds an empty ChangeSeq key rather than an
                // exception, and every GetValue below then returns null.
                RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "ChangeSeq");
                // Unlike the special folders, a missing "MySyncFolder" leaves lastChangeSeq null.
                // Null still differs from any server string, including "", so the main folder
                // downloads on the first pass.
                lastChangeSeq = (string)rk.GetValue("MySyncFolder");
                for (int specialFolderCount = 0; specialFolderCount < specialFolderListCount; specialFolderCount++)
                {
                    // A missing value becomes "", so the comparison in syncFromServer then treats
                    // a non-empty server sequence as a change.
                    specialFolderLastChangeSeq[specialFolderCount] = (string)rk.GetValue(specialFolderDisplayList[specialFolderCount]);
                    if (specialFolderLastChangeSeq[specialFolderCount] == null)
                        specialFolderLastChangeSeq[specialFolderCount] = "";
                }
                rk.Close();
                rk = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }

        private void resetRuleStat(string rule)
        {
            // Zeroes the five counters for one rule. getStat also calls this with "" for the
            // overall totals, the same empty rule name deleteProcess adjusts alongside the
            // per-path rule.
            this.updateRuleStatValue(rule, "TotalFiles", 0);
            this.updateRuleStatValue(rule, "TotalFolders", 0);
            this.updateRuleStatValue(rule, "TotalSize", 0);
            this.updateRuleStatValue(rule, "ProcessedFiles", 0);
            this.updateRuleStatValue(rule, "ProcessedSize", 0);
        }

        private void deleteAllRuleStat()
        {
            //delete all matched sub keys
            RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "Stat");
            // Every subkey of Stat is removed with its whole tree, but values stored directly on
            // Stat, such as the times from setLastProcessingTime, stay. Exceptions are not caught
            // and reach getStat.
            string[] sk = rk.GetSubKeyNames();
            for (int count = 0; count < sk.Length; count++)
            {
                rk.DeleteSubKeyTree(sk[count]);
            }
            rk.Close();
            rk = null;
        }

        private void deleteProblemFiles(bool isBackup)
        {
            try
            {
                RegistryKey rk;

                // Backup and sync problem lists live in separate subkeys, and only the one chosen
                // by isBackup is cleared; the subkey itself remains.
                if (isBackup)
                    rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "ProblemFiles\\Backup");
                else
                    rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\" + "ProblemFiles\\Sync");
                // All value names are captured before any deletion, so removing values does not
                // disturb the loop. Any failure is ignored.
                string[] valuenames = rk.GetValueNames();
                for (int count = 0; count < valuenames.Length; count++)
                {
                    rk.DeleteValue(valuenames[count]);
                }
                rk.Close();
                rk = null;
            }
            catch
            {

            }
        }

        /// <summary>
        /// Rebuilds all statistics in a fixed order: it wipes the Stat subkeys, zeroes the overall
        /// totals, and then for each backup folder, the main sync folder when applied, and each
        /// special folder, zeroes that rule and runs scanAFolder on it. It finishes by setting the
        /// get-stat value to "3".
        /// </summary>
        public void getStat()
        {
            debugLog("INFO", "getStatistics start");
            deleteAllRuleStat();
            debugLog("INFO", "delete all rule stat ok!");
            resetRuleStat("");
            for (int count = 0; count < backupFolderListCount; count++)
            {
                resetRuleStat(backupFolderLocalPathList[count]);
                // The third scanAFolder argument is true for backup folders and false for the sync
                // folders. The fourth is true in every call here, while scanBackupFolders passes
                // false for it.
                scanAFolder(backupFolderLocalPathList[count], backupFolderIDList[count], true, true);
            }
            debugLog("INFO", "getBackupStatistics ok");
            if (mainSyncFolder != "DO_NOT_APPLY")
            {
                resetRuleStat(mainSyncFolderPath);
                scanAFolder(mainSyncFolderPath, mainSyncFolderID, false, true);
            }
            for (int count = 0; count < specialFolderListCount; count++)
            {
                resetRuleStat(specialFolderLocalPathList[count]);
                scanAFolder(specialFolderLocalPathList[count], specialFolderIDList[count], false, true);
            }
            //set get stat 3..ok
            this.setGetStat("3");
            debugLog("INFO", "getSyncStatistics ok");
        }

        public void scanBackupFolders()
        {
            // locker3 is held for the whole pass, which is the same lock that backup-side
            // deleteProcess and renameProcess take. Backup problem-file values are cleared before
            // the first folder is scanned.
            lock (locker3)
            {
                this.setStatus("BackupScanStatus", "1");
                deleteProblemFiles(true);
                //判断是否第一次启动
                if (getBackupFirstRun() != "2")
                    setBackupFirstRun("1");
                try
                {
                    //整个Loop
                    for (int count = 0; count < backupFolderListCount; count++)
                    {
                        this.debugLog("BACKUPINFO", "Scan a backup folder start:" + backupFolderLocalPathList[count]);
                        // A missing ID is resolved by walking the path segment by segment from
                        // PCFolderID, and each getCurrentFolderID call uses the previous result as
                        // its parent. For example, the file "C:\Docs\a.txt" resolves "C" then
                        // "Docs" and skips "a.txt", while the folder "C:\Docs" resolves "C" then
                        // "Docs".
                        if (backupFolderIDList[count] == "")//新增resource ID
                        {
                            string currentFolderID = "";
                            string[] array = backupFolderLocalPathList[count].Split('\\');
                            currentFolderID = this.PCFolderID;
                            //判断是否為档案
                            if (File.Exists(backupFolderLocalPathList[count]))
                            {
                                //略过最後的档名
                                for (int count2 = 0; count2 < array.Length - 1; count2++)
                                {
                                    currentFolderID = this.getCurrentFolderID(array[count2].Replace(":", ""), currentFolderID, true);
                                }
                            }
                            else
                            {
                                //比对资料夹名和PCName
                                for (int count2 = 0; count2 < array.Length; count2++)
                                {
                                    currentFolderID = this.getCurrentFolderID(array[count2].Replace(":", ""), currentFolderID, true);
                                }
                            }
                            // Only a usable ID is kept and leads to a scan here.
                            if (currentFolderID != "" && currentFolderID != "system.notfund" && currentFolderID != "NETWORK_ERROR")
                            {
                                // The resolved ID is kept in backupFolderIDList in memory for
                                // later passes. An unusable result skips the scan for this entry,
                                // and the next pass resolves it again.
                                backupFolderIDList[count] = currentFolderID;
                                this.scanAFolder(backupFolderLocalPathList[count], currentFolderID, true, false);
                            }
                        }
                        else  //已有ID直接备份
                        {
                            this.scanAFolder(backupFolderLocalPathList[count], backupFolderIDList[count], true, false);
                        }
                        // The per-item pop-up is sent only when "ShowBackupPopUP_ItemFinish" is
                        // exactly "1".
                        if (this.getBackupSettingValue("ShowBackupPopUP_ItemFinish") == "1")
                            this.sendBubbleMessage("Backuped up item: " + backupFolderLocalPathList[count] + " completed!");
                        this.debugLog("BACKUPINFO", "Scan a backup folder complete:" + backupFolderLocalPathList[count]);
                    }
                }
                catch (Exception e)
                {
                    // An exception stops the remaining folders. The first-run flag, the status and
                    // the time stamps below are still written because they sit outside the try.
                    this.debugLog("BACKUPINFO", "Scan a backup folder error:" + e.Message);
                }
                this.setBackupFirstRun("2");
                //set backup to free status
                this.setStatus("BackupScanStatus", "0");
                //set the last processing time
                this.setLastProcessingTime("LastBackupScanTime");
                this.setLastProcessingTime("LastBackupTime");
            }
        }

        private string getMirrorValue(string section, string key)
        {
            // Every failure path returns "", so callers cannot tell a missing entry from an error.
            // deleteProcess and renameProcess use "" to decide between folder and file handling.
            string iniValue = "";
            try
            {
                //get mirror file path and key
                string dirPath = ".awo";
                Path.GetDirectoryName(key);
                // dirPath points at ".awo" inside the real directory that holds key, not inside
                // the mirror.
                dirPath = Path.GetDirectoryName(key) + @"\" + dirPath;

                //Check there is a file name .awo mark as system, if yes, delete it
                if (Directory.Exists(dirPath))
                {
                    // Only a System-marked ".awo" is removed, together with its contents. A failed
                    // delete is ignored and the lookup continues.
                    DirectoryInfo di = new DirectoryInfo(dirPath);
                    if ((di.Attributes & FileAttributes.System) == FileAttributes.System)
                    {
                        try
                        {
                            Directory.Delete(dirPath, true);
                        }
                        catch
                        {
                        }
                    }
                }

                string subDirName = Path.GetDirectoryName(key);

                // Removing colons turns the parent directory into a relative path under
                // mirrorFolderPath. For example, key "C:\Docs\a.txt" maps to
                // mirrorFolderPath\C\Docs\.awo\<userID>_<PCFolderID>_info.eeesync, with the two
                // IDs filled in.
                subDirName = subDirName.Replace(":", "");
                // if the sub-directory's name length is greater than 215 characters
                // replace its first 50 characters with their CRC32 value
                if (subDirName.Length > 215)
                {
                    // Worked case: a 260-character name becomes the CRC32 text of the lowercased
                    // first 50 characters, then "_", then the remaining 210 characters unchanged.
                    // Lowercasing makes the hashed prefix case-insensitive while the tail keeps
                    // its case.
                    subDirName = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subDirName.Substring(0, 50).ToLower()))) +
                                "_" + subDirName.Substring(50);
                }
                // This check comes after the ".awo" cleanup, so the cleanup runs even when no PC
                // folder ID is set.
                if (this.PCFolderID == "" || PCFolderID == "NOT_EXIST")
                    return "";
                try
                {
                    string iniFilePath = mirrorFolderPath + @"\" + subDirName + @"\.awo\" + this.userID + "_" + this.PCFolderID + "_info.eeesync";
                    if (!File.Exists(iniFilePath))
                        return "";
                    IniFile iniFile = new IniFile(iniFilePath);
                    string PathKey = iniFile.IniReadValue("PATHKEY", "PATHKEY");
                    // '=' separates key from value and brackets mark sections in ini text, so
                    // these characters are stored as "*?", "*<" and "*>"; here the stored PATHKEY
                    // is turned back into a real path.
                    PathKey = PathKey.Replace("*?", "=");
                    PathKey = PathKey.Replace("*<", "[");
                    PathKey = PathKey.Replace("*>", "]");

                    // A PATHKEY without a trailing '\' is treated as stale. A '\' is appended, and
                    // each key IniGetKeys returns in these four sections is blanked, so the file's
                    // stored metadata is dropped. An empty PATHKEY, as written at the prefix check
                    // below, also triggers this on the next lookup.
                    if (!PathKey.EndsWith(@"\"))
                    {
                        this.debugLog("INFO", "clear All Pathkay=" + PathKey);
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", PathKey + @"\");
                        List<string> keys;
                        keys = iniFile.IniGetKeys("FILE_MODIFIEDTIME");
                        for (int count = 0; count < keys.Count; count++)
                        {
                            iniFile.IniWriteValue("FILE_MODIFIEDTIME", keys[count], "");
                        }
                        keys = iniFile.IniGetKeys("PRESENTATION");
                        for (int count = 0; count < keys.Count; count++)
                        {
                            iniFile.IniWriteValue("PRESENTATION", keys[count], "");
                        }
                        keys = iniFile.IniGetKeys("FILE_ID");
                        for (int count = 0; count < keys.Count; count++)
                        {
                            iniFile.IniWriteValue("FILE_ID", keys[count], "");
                        }
                        keys = iniFile.IniGetKeys("FOLDER_ID");
                        for (int count = 0; count < keys.Count; count++)
                        {
                            iniFile.IniWriteValue("FOLDER_ID", keys[count], "");
                        }
                    }

                    //find file
                    string mirrorKey;

                    // Only the file-name part is the ini key, escaped like PATHKEY. tempKey2
                    // rebuilds the full path with that escaped name, and both sides are lowercased
                    // so the prefix test ignores case.
                    mirrorKey = Path.GetFileName(key);
                    mirrorKey = mirrorKey.Replace("=", "*?");
                    mirrorKey = mirrorKey.Replace("[", "*<");
                    mirrorKey = mirrorKey.Replace("]", "*>");

                    string tempKey2 = key;
                    tempKey2 = Path.GetDirectoryName(key) + @"\" + mirrorKey;
                    tempKey2 = tempKey2.ToLower();
                    PathKey = PathKey.ToLower();
                    // The value is read after any blanking above, so a lookup that just reset the
                    // file returns "" for those four sections.
                    iniValue = iniFile.IniReadValue(section, mirrorKey);
                    // Example: with PATHKEY "c:\old\" and key "C:\New\a.txt", the lowercased
                    // "c:\new\a.txt" does not start with "c:\old\", so PATHKEY is blanked and ""
                    // is returned.
                    if (!tempKey2.StartsWith(PathKey))
                    {
                        this.debugLog("INFO", "Clear Pathkey: pathkey=" + PathKey + ", tempKey2=" + tempKey2);
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", "");
                        iniFile = null;
                        return "";
                    }
                    iniFile = null;
                    return iniValue;
                }
                catch (Exception e)
                {
                    this.debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                    return "";
                }
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Moves the mirror directory mapped from oldPath to the one mapped from newPath. Unlike
        /// getMirrorValue, which maps the parent of its key, this maps the whole path, so for a
        /// folder it moves the mirror directory holding its children's entries.
        /// </summary>
        private void renameMirror(string oldPath, string newPath)
        {
            try
            {
                string subOldPath;
                string subNewPath;

                subOldPath = oldPath.Replace(":", "");
                subNewPath = newPath.Replace(":", "");
                // if the sub-directory's name length is greater than 215 characters
                // replace its first 50 characters with their CRC32 value
                if (subOldPath.Length > 215)
                {
                    subOldPath = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subOldPath.Substring(0, 50).ToLower()))) +
                                "_" + subOldPath.Substring(50);
                }

                if (subNewPath.Length > 215)
                {
                    subNewPath = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subNewPath.Substring(0, 50).ToLower()))) +
                                "_" + subNewPath.Substring(50);
                }
                // Directory.Move throws when the target already exists or the source is missing.
                // The empty catch then skips the presentation and PATHKEY steps below.
                Directory.Move(mirrorFolderPath + "\\" + subOldPath, mirrorFolderPath + "\\" + subNewPath);

                // The value from getPresentation(oldPath) is passed to setPresentation for
                // newPath, which happens after the move so it applies under the new name.
                setPresentation(newPath, getPresentation(oldPath));
                if (Directory.Exists(newPath))
                {
                    // After a move the stored PATHKEY values still name the old location. Without
                    // resetting them, the next getMirrorValue on the new path would fail its
                    // prefix test and blank them.
                    resetMirrorPath(newPath);
                }

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Removes the mirror directory mapped from the path, using the same colon and CRC32 rule.
        /// It returns "1" when that directory is gone afterwards, including when it never existed,
        /// and "" after a logged failure.
        /// </summary>
        private string deleteMirror(string oldPath)
        {
            try
            {
                string subOldPath = oldPath.Replace(":", "");

                // if the sub-directory's name length is greater than 215 characters
                // replace its first 50 characters with their CRC32 value
                if (subOldPath.Length > 215)
                {
                    subOldPath = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subOldPath.Substring(0, 50).ToLower()))) +
                                "_" + subOldPath.Substring(50);
                }
                if (Directory.Exists(mirrorFolderPath + "\\" + subOldPath))
                    Directory.Delete(mirrorFolderPath + "\\" + subOldPath, true);
                return "1";
            }
            catch (Exception e)
            {
                this.debugLog("ERROR", "delete mirror files error:" + e.Message + " " + e.StackTrace);
                return "";
            }
        }

        /// <summary>
        /// Walks the real directory tree under path recursively. Each directory whose mirror ini
        /// exists gets PATHKEY set to its own path with a trailing '\'; a drive root such as "D:\"
        /// already ends in one.
        /// </summary>
        private void resetMirrorPath(string path)
        {
            try
            {
                string subPath = path.Replace(":", "");

                // if the sub-directory's name length is greater than 215 characters
                // replace its first 50 characters with their CRC32 value
                if (subPath.Length > 215)
                {
                    subPath = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subPath.Substring(0, 50).ToLower()))) +
                                "_" + subPath.Substring(50);
                }
                string mirrorInfoPath = mirrorFolderPath + "\\" + subPath + "\\.awo\\" + this.userID + "_" + this.PCFolderID + "_info.eeesync";
                if (File.Exists(mirrorInfoPath))
                {
                    IniFile iniFile = new IniFile(mirrorInfoPath);
                    if (path.EndsWith(":\\"))
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", path);
                    else
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", path + "\\");
                    iniFile = null;
                }
                // Recursion follows real directories only, so mirror directories with no matching
                // real one are not updated. Each level has its own try, so a failure in one child
                // does not stop its siblings.
                string[] dirs = Directory.GetDirectories(path, "*");
                for (int count = 0; count < dirs.Length; count++)
                {
                    resetMirrorPath(dirs[count]);
                }
            }
            catch
            {
            }
        }

        private void setMirrorValue(string section, string key, string value)
        {
            // Uses the same mapping as getMirrorValue: the key's parent directory without colons,
            // shortened by CRC32 above 215 characters, then ".awo" and the per-user, per-PC ini
            // file name.
            try
            {
                //get mirror file path and key
                string subDirName = Path.GetDirectoryName(key);
                string iniFilePath;
                subDirName = subDirName.Replace(":", "");
                if (subDirName.Length > 215)
                {
                    subDirName = System.Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(subDirName.Substring(0, 50).ToLower()))) +
                                "_" + subDirName.Substring(50);
                }
                // Nothing is written, and no directory is created, when PCFolderID is "" or
                // "NOT_EXIST", which matches the read side.
                if (this.PCFolderID == "" || PCFolderID == "NOT_EXIST")
                    return;
                iniFilePath = mirrorFolderPath + "\\" + subDirName + "\\.awo\\" + this.userID + "_" + this.PCFolderID + "_info.eeesync";
                if (!File.Exists(iniFilePath))
                {
                    //not exist,may be Metadata is deleted. so create the initial file
                    if (!Directory.Exists(mirrorFolderPath + "\\" + subDirName))
                    {
                        Directory.CreateDirectory(mirrorFolderPath + "\\" + subDirName);
                        DirectoryInfo dirInfo = new DirectoryInfo(mirrorFolderPath + "\\" + subDirName);
                        // Hidden and System are set only on directories created here; existing
                        // mirror directories keep their attributes.
                        dirInfo.Attributes = FileAttributes.Hidden | FileAttributes.System;
                        dirInfo = null;
                    }
                    if (!Directory.Exists(mirrorFolderPath + "\\" + subDirName + "\\.awo"))
                    {
                        Directory.CreateDirectory(mirrorFolderPath + "\\" + subDirName + "\\.awo");
                        DirectoryInfo dirInfo = new DirectoryInfo(mirrorFolderPath + "\\" + subDirName + "\\.awo");
                        dirInfo.Attributes = FileAttributes.Hidden | FileAttributes.System;
                        dirInfo = null;
                    }
                    try
                    {
                        FileStream fs = File.Create(iniFilePath);
                        // The new file starts with 0xFF 0xFE, the UTF-16 little-endian byte order
                        // mark, before any ini entry is written to it.
                        fs.WriteByte(0xFF);
                        fs.WriteByte(0xFE);
                        fs.Close();
                    }
                    catch
                    {
                        // If the file cannot be created or marked, the value is dropped after
                        // logging; later IniFile calls are not attempted.
                        debugLog("ERROR", "Create Error");
                        return;
                    }
                    try
                    {
                        File.SetAttributes(iniFilePath, FileAttributes.Hidden | FileAttributes.System);
                    }
                    catch
                    {
                        debugLog("ERROR", "SetAttributes Error");
                        return;
                    }
                }
                IniFile iniFile = new IniFile(iniFilePath);
                string mirrorPath = iniFile.IniReadValue("PATHKEY", "PATHKEY");

                // An empty PATHKEY, from a new file or one blanked by getMirrorValue, is filled
                // from the key's parent directory, escaped, with a trailing '\'. For example, key
                // "C:\Docs\a=b.txt" gives PATHKEY "C:\Docs\" and entry name "a*?b.txt". Because
                // the '\' is added, the next getMirrorValue does not clear the sections.
                if (mirrorPath == "")
                {
                    iniFile = null;
                    iniFile = new IniFile(iniFilePath);
                    string tmpPath;
                    tmpPath = Path.GetDirectoryName(key);
                    tmpPath = tmpPath.Replace("=", "*?");
                    tmpPath = tmpPath.Replace("[", "*<");
                    tmpPath = tmpPath.Replace("]", "*>");
                    if (tmpPath.EndsWith(":\\"))
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", tmpPath);
                    else
                        iniFile.IniWriteValue("PATHKEY", "PATHKEY", tmpPath + "\\");
                }
                string mirrorKey;

                mirrorKey = Path.GetFileName(key);
                mirrorKey = mirrorKey.Replace("=", "*?");
                mirrorKey = mirrorKey.Replace("[", "*<");
                mirrorKey = mirrorKey.Replace("]", "*>");

                // Writing "" is how deleteProcess and renameProcess clear an entry; the key stays
                // in the file with an empty value, which getMirrorValue reports as "".
                iniFile.IniWriteValue(section, mirrorKey, value);
                iniFile = null;
            }
            catch (Exception e)
            {
                this.debugLog("ERROR", "setMirrorValue Error:" + e.Message + "\n" + e.StackTrace);
            }
        }

        private void setCRC32Value(string fileID, string key, string value)
        {
            // Each fileID has its own ".unique" ini file under trunkFolderPath, with values under
            // the "TRUNKVALUE" section and keys chosen by the caller.
            string filePath = this.trunkFolderPath + "\\" + fileID + ".unique";
            IniFile iniFile = new IniFile(filePath);
            iniFile.IniWriteValue("TRUNKVALUE", key, value);
            iniFile = null;
        }

        private string getCRC32Value(string fileID, string key)
        {
            string result = "";

            string filePath = this.trunkFolderPath + "\\" + fileID + ".unique";
            IniFile iniFile = new IniFile(filePath);
            result = iniFile.IniReadValue("TRUNKVALUE", key);
            iniFile = null;
            return result;
        }

        /// <summary>
        /// Blanks numbered keys from key upward and stops at the first key already empty. Example:
        /// keys 3, 4 and 5 set and 6 empty; called with 3, it blanks 3, 4 and 5 and stops at 6, and
        /// any later key past such a gap stays set.
        /// </summary>
        private void ClearCRC32Value(string fileID, int key)
        {
            int key2 = key;

            string filePath = this.trunkFolderPath + "\\" + fileID + ".unique";
            IniFile iniFile = new IniFile(filePath);
            while (iniFile.IniReadValue("TRUNKVALUE", key2.ToString()) != "")
            {
                iniFile.IniWriteValue("TRUNKVALUE", key2.ToString(), "");
                key2 += 1;
            }
            iniFile = null;
        }

        private void deleteCRC32File(string fileID)
        {
            try
            {
                string filePath = this.trunkFolderPath + "\\" + fileID + ".unique";
                // File.Delete does not throw for a missing file, so the log covers other failures,
                // such as a missing trunk folder or a locked file.
                File.Delete(filePath);
            }
            catch
            {
                debugLog("ERROR", "DeleteCRC32 Error");
            }
        }

        private bool checkCRC32File(string fileID)
        {
            string filePath = this.trunkFolderPath + "\\" + fileID + ".unique";
            // Only the file's existence is checked, not whether it holds any "TRUNKVALUE" entries.
            return File.Exists(filePath);
        }

        public void deleteProcess(string path, bool isBackup)
        {
            debugLog("INFO", "deleteProcess start:" + path);
            // && binds tighter than ||, so the event is dropped when backup is disabled ("0"),
            // when it is a backup event and getRealBackEnable() is false, when it is a sync event
            // and DisableSync is "1", or when it is a backup event and the schedule-stop check is
            // true.
            if (this.getBackupEnable() == "0" || !(this.getRealBackEnable() || !isBackup) || (this.getDisableSync() == "1" && !isBackup) || this.checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup)
            {
                debugLog("INFO", "deleteProcess dropped");
                return;
            }
            if (this.dropDeleteProcess)
            {
                this.debugLog("INFO", "dropDeleteProcess is true, deleteProcess dropped");
                return;
            }
            object _locker;
            string resourceID;
            
            // 顯示locker是local還是backup
            if (isBackup == false)
            {
                // The lock matches the pass for the same side, locker1 with syncFromServer and
                // locker3 with scanBackupFolders, so a delete waits until a running scan or
                // download finishes.
                _locker = locker1;
            }
            else
                _locker = locker3;

            //check is directory
            lock (_locker)
            {
            // if it is a folder
            if (getMirrorValue("FOLDER_ID", path) != "")
            {
                this.debugLog("INFO", "delete a folder");
                // A path counts as a folder only when its FOLDER_ID entry is non-empty. Any other
                // path goes to the file branch, which returns quietly when FILE_ID is empty too.
                resourceID = getMirrorValue("FOLDER_ID", path);
                if (resourceID == "")
                    return;

                // deleteMirror removes the mirror directory holding the folder's children's
                // entries. The folder's own FOLDER_ID and PRESENTATION live in its parent's mirror
                // file, and they are blanked only after that removal succeeds; otherwise nothing
                // else happens and no history entry is added.
                if (this.deleteMirror(path) == "1")//刪除Mirror目錄
                {
                    //empty the presentation,
                    setMirrorValue("FOLDER_ID", path, "");
                    setMirrorValue("PRESENTATION", path, "");
                    debugLog("INFO", "modify presentation ok");
                    // The server call returns "1" on success. Either outcome is recorded with
                    // addHistory, but the local entries are already blank by then.
                    if (this.deleteFolderFile("FOLDER", resourceID, isBackup) == "1")
                    {
                        debugLog("INFO", "delete cloud folder ok");
                        this.addHistory("delete:" + path, "OK", isBackup);
                    }
                    else
                    {
                        debugLog("INFO", "delete fail");
                        this.addHistory("delete:" + path, "Fail", isBackup);
                    }
                }
            }
            // if it is a file
            else
            {
                this.debugLog("INFO", "delete a file");
                if (getMirrorValue("FILE_STAT2", path) == "1")
                {
                    // Each counter is lowered once for the file's rule and once for the overall ""
                    // totals, so the per-rule and overall counts stay in step.
                    this.addRuleStatValue(path, "TotalFiles", -1);
                    this.addRuleStatValue("", "TotalFiles", -1);
                    this.addRuleStatValue(path, "ProcessedFiles", -1);
                    this.addRuleStatValue("", "ProcessedFiles", -1);
                }
                resourceID = getMirrorValue("FILE_ID", path);
                string presentationValue = getPresentation(path);
                if (resourceID == "")
                    return;
                //clear FILE_ID, PRESENTATION, FILE_MODTIME,...
                setMirrorValue("FILE_ID", path, "");
                setMirrorValue("PRESENTATION", path, "");
                setMirrorValue("FILE_MODIFIEDTIME", path, "");
                setMirrorValue("FILE_STAT", path, "");
                setMirrorValue("FILE_STAT2", path, "");
                setMirrorValue("FILE_DEVICE", path, "");
                setMirrorValue("FILE_LASTPROCESSINGTIME", path, "");
                setMirrorValue("FILE_HEADVERSION", path, "");
                debugLog("INFO", "modify presentation ok");
                if (this.deleteFolderFile("FILE", resourceID, isBackup) == "1")
                {
                    debugLog("INFO", "delete cloud file ok");
                    this.addHistory("delete:" + path, "OK", isBackup);
                }
                else
                {
                    debugLog("INFO", "delete fail");
                    this.addHistory("delete:" + path, "Fail", isBackup);
                }
            }
            }
        }

        public void renameProcess(string newPath, string oldPath, bool isBackup)
        {
            this.debugLog("INFO", "renameProcess start:" + oldPath + "->" + newPath);
            // Uses the same drop conditions as deleteProcess. Unlike deleteProcess, the
            // dropDeleteProcess flag is not consulted here.
            if (this.getBackupEnable() == "0" || !(this.getRealBackEnable() || !isBackup) || (this.getDisableSync() == "1" && !isBackup) || this.checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup)
            {
                debugLog("INFO", "renameProcess dropped");
                return;
            }
            else
            {
                object _locker;
                string resourceID;
                if (!isBackup)
                    _locker = locker1;
                else
                    _locker = locker3;
                lock (_locker)
                {
                    //check is directory
                    if (getMirrorValue("FOLDER_ID", oldPath) != "")
                    {
                        this.debugLog("INFO", "rename a folder");
                        resourceID = getMirrorValue("FOLDER_ID", oldPath);
                        if (resourceID == "")
                            return;

                        // The server receives only the last segment of newPath with the resource
                        // ID. "0" is success, "218" has its own branch, and any other value counts
                        // as a failure.
                        string renameFolderFileValue = this.renameFolderFile("FOLDER", Path.GetFileName(newPath), resourceID, isBackup);
                        if (renameFolderFileValue == "0")
                        {
                            debugLog("INFO", "rename ok!");
                            // The mirror directory moves first; then the ID is written under the
                            // new name and the old name's ID and presentation are blanked. The
                            // FOLDER_ID writes go to the parent's mirror file, which for a
                            // same-parent rename is one file with two keys.
                            this.renameMirror(oldPath, newPath);
                            setMirrorValue("FOLDER_ID", newPath, resourceID);
                            setMirrorValue("FOLDER_ID", oldPath, "");
                            setMirrorValue("PRESENTATION", oldPath, "");
                            this.changePresentation(newPath, "1", isBackup);
                            string infoPath = newPath + @"\.awo\" + this.PCFolderID + "_info.eeesync";
                            IniFile iniFile = new IniFile(infoPath);
                            iniFile.IniWriteValue("PATHKEY", "PATHKEY", newPath + @"\");
                            iniFile = null;
                                // SHChangeNotify with SHCNE_UPDATEITEM and SHCNF_PATHW asks the
                                // Windows shell to refresh the item at triggerfullPath, so
                                // Explorer redraws it after the change.
                                SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, this.triggerfullPath, new System.IntPtr(0));
                            debugLog("INFO", "modify presentation ok!");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);
                        }
                        else if (renameFolderFileValue == "218")
                        {
                            debugLog("INFO", "rename fail, parent folder id error");
                            // On "218" the new location's parent directory gets "0" for both
                            // PRESENTATION and FOLDER_ID, written into the grandparent's mirror
                            // file; no local entry of the renamed item is changed.
                            setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                            setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                            debugLog("INFO", "modify presentation ok!");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                        else
                        {
                            debugLog("INFO", "rename fail");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                    }
                    else//check is file
                    {
                        this.debugLog("INFO", "rename a file");
                        resourceID = getMirrorValue("FILE_ID", oldPath);
                        if (resourceID == "")
                            return;

                        string renameFolderFileValue = this.renameFolderFile("FILE", Path.GetFileName(newPath), resourceID, isBackup);
                        if (renameFolderFileValue == "0")
                        {
                            debugLog("INFO", "rename ok!");
                            // For a file, only FILE_ID and FILE_MODIFIEDTIME move to the new name;
                            // other entries such as FILE_STAT stay under the old name. Old values
                            // are read before being blanked, so the order matters.
                            setMirrorValue("FILE_ID", newPath, resourceID);
                            setMirrorValue("FILE_ID", oldPath, "");
                            string modifiedTime;
                            modifiedTime = getMirrorValue("FILE_MODIFIEDTIME", oldPath);
                            setMirrorValue("FILE_MODIFIEDTIME", newPath, modifiedTime);
                            setMirrorValue("FILE_MODIFIEDTIME", oldPath, "");
                            setMirrorValue("PRESENTATION", oldPath, "");
                            this.changePresentation(newPath, "1", isBackup);
                            SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, this.triggerfullPath, new System.IntPtr(0));
                            debugLog("INFO", "modify presentation ok!");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);
                        }
                        else if (renameFolderFileValue == "218")
                        {
                            debugLog("INFO", "rename fail, parent folder id error");
                            setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                            setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                            debugLog("INFO", "modify presentation ok!");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                        else
                        {
                            debugLog("INFO", "rename fail");
                            this.addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                        }
                    }
                }
            }
        }

        private void debugLog(string type, string strLog)
        {
            try
            {
                // log4net is reconfigured from fnormal whenever config is not normal or log_net is
                // null, and config is then set to normal so later calls skip this.
                if (config != LOGCONFIG.normal || log_net == null)
                {
                    log4net.Config.XmlConfigurator.Configure(fnormal);
                    config = LOGCONFIG.normal;
                }
                // Only the exact type strings "Error" and "INFO" map directly. Any other type,
                // such as "ERROR" or "BACKUPINFO", is logged at Info level with the type text in
                // front. Logging exceptions are swallowed, so logging cannot break a caller.
                switch (type)
                {
                    case "Error":
                        log_net.Error(strLog);
                        break;
                    case "INFO":
                            log_net.Info(strLog);
                        break;
                    default:
                        log_net.Info(type + " " + strLog);
                        break;
                }

            }
            catch
            {
            }

        }

        private string getDisableSync()
        {
            string result = "";
            try
            {
                RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\BackupSetting");
                // The cast yields null when "DisableSync" is absent; "" is returned only when
                // reading throws.
                result = (string)rk.GetValue("DisableSync");
                rk.Close();
                rk = null;
            }
            catch
            {

            }
            return result;
        }

        private void setDisableSync(string value)
        {
            try
            {
                RegistryKey rk = Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + this.userID + "\\BackupSetting");
                // Exceptions from opening or writing the key are swallowed, so a failed write
                // leaves the previous setting in place without notice.
                rk.SetValue("DisableSync", value);
                rk.Close();
                rk = null;
            }
            catch
            {

            }
        }
    }
}
