/*
 * Keeps local folders and a server-side store in step, and records sync state for each item. A
 * pull pass compares server change sequences with the ones saved in the per-user registry tree,
 * and downloads each folder whose sequence moved. Backup scans resolve each backup path to a
 * server folder id and pass it to the scanner. Ids, presentation flags and timestamps for each
 * item live in hidden INI files, one per directory, in a mirror tree that parallels the local
 * paths; getMirrorValue and setMirrorValue read and write them. The sync pull and sync-side
 * renames share locker1, while backup scans and backup-side renames share locker3.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Collections;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;
using System.Xml.Serialization;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using IWshRuntimeLibrary;
using Obsaza.Utility;
using log4net;
using log4net.Util;
using log4net.Config;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Pulls server changes for the main sync folder and each special folder. When sync is
        /// disabled it returns at once, without taking the lock. Inside locker1 it sets
        /// syncFromServerinProcess, which makes deleteProcess drop its server call, and sets
        /// SyncScanStatus to "1"; every exit inside the lock puts both back. Change sequences are
        /// reloaded from the registry first, so comparisons use the last saved values and not what
        /// an earlier failed pass left in memory.
        /// </summary>
        public void syncFromServer()
        {
            if (getDisableSync() == "1")
            {
                return;
            }

            Hashtable changeSeqList;
            lock (locker1)//only one thread at a time
            {
                try
                {
                    string changeSeq;

                    syncFromServerinProcess = true;
                    setStatus("SyncScanStatus", "1");
                    loadChangeSeq();
                    // A null table from the server ends the pass with no folder touched and
                    // nothing saved.
                    changeSeqList = getAllChangeSeq();
                    if (changeSeqList == null) { syncFromServerinProcess = false; setStatus("SyncScanStatus", "0"); return; }

                    //my sync folder
                    if (mainSyncFolder != "DO_NOT_APPLY")
                    {
                        if (mainSyncFolderID == "")//maybe deleted when unicore offline or rule error
                        {
                            // An empty id is looked up again by the folder's name. A
                            // "NETWORK_ERROR" answer keeps it empty so the next pass retries; a
                            // found id is stored and passed to setChangeSeq.
                            string tempID = getCurrentFolderID(mainSyncFolder, "-5", false);
                            if (tempID != "NETWORK_ERROR")
                            {
                                mainSyncFolderID = tempID;
                                setChangeSeq(mainSyncFolderID, mainSyncFolder);
                            }
                        }
                        // A Hashtable lookup with an id the table lacks gives null, which is not
                        // equal to "NETWORK_ERROR" and so still reaches the comparison below.
                        changeSeq = (string)changeSeqList[mainSyncFolderID];
                        if (changeSeq != "NETWORK_ERROR")
                        {
                            currentChangeSeq = changeSeq;
                            // Downloads when the server sequence differs from the last stored one
                            // or is empty, so an empty sequence forces a download on every pass.
                            // Example: stored "41" and server "42" set lastChangeSeq to "42" and
                            // download; a second pass that again sees "42" skips. The value in
                            // memory changes before the download but reaches the registry only
                            // through saveChangeSeq at the end of the pass.
                            if (lastChangeSeq != currentChangeSeq || currentChangeSeq == "")
                            {

                                lastChangeSeq = currentChangeSeq;
                                debugLog("INFO", "change sequence modified, need sync! " + mainSyncFolder);
                                // downloadFolder is given an existing target, so a sync folder
                                // removed locally is created again first.
                                if (!Directory.Exists(mainSyncFolderPath))
                                {
                                    Directory.CreateDirectory(mainSyncFolderPath);
                                }
                                downloadFolder(mainSyncFolderPath, mainSyncFolderID);
                            }
                        }
                    }
                    //special folders
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        // Bookmark entries point at a file, so their folder id is keyed by the
                        // file's directory and not by the path itself. The same substitution is
                        // made when storing a new id and when choosing the download target.
                        if (specialFolderDisplayList[i] == "CHROME_BOOKMARK" || specialFolderDisplayList[i] == "FF3_BOOKMARK")
                        {
                            specialFolderIDList[i] = getMirrorValue("FOLDER_ID", Path.GetDirectoryName(specialFolderLocalPathList[i]));
                        }
                        else
                        {
                            specialFolderIDList[i] = getMirrorValue("FOLDER_ID", specialFolderLocalPathList[i]);
                        }
                        //maybe deleted when unicore offline or rule error
                        if (specialFolderIDList[i] == "")
                        {
                            // The id found is written both to the mirror INI, keyed the same way
                            // as the read above, and to the list in memory, then passed with the
                            // display name to setChangeSeq. A "NETWORK_ERROR" answer leaves the
                            // entry empty for the next pass.
                            string tempID = getCurrentFolderID(specialFolderDisplayList[i], "-5", false);
                            if (tempID != "NETWORK_ERROR")
                            {
                                if (specialFolderDisplayList[i] == "CHROME_BOOKMARK" || specialFolderDisplayList[i] == "FF3_BOOKMARK")
                                {
                                    setMirrorValue("FOLDER_ID", Path.GetDirectoryName(specialFolderLocalPathList[i]), tempID);
                                }
                                else
                                {
                                    setMirrorValue("FOLDER_ID", specialFolderLocalPathList[i], tempID);
                                }
                                specialFolderIDList[i] = tempID;
                                setChangeSeq(specialFolderIDList[i], specialFolderDisplayList[i]);
                            }
                        }
                        changeSeq = (string)changeSeqList[specialFolderIDList[i]];
                        if (changeSeq != "NETWORK_ERROR")
                        {
                            string tempContent = "";
                            tempContent = changeSeq;
                            // Same rule as for the main folder, tracked for each index in
                            // specialFolderLastChangeSeq.
                            if (specialFolderLastChangeSeq[i] != tempContent || tempContent == "")
                            {
                                specialFolderLastChangeSeq[i] = tempContent;
                                debugLog("INFO", "change sequence modified, need sync! " + specialFolderDisplayList[i]);
                                if (specialFolderDisplayList[i] == "FF3_BOOKMARK" || specialFolderDisplayList[i] == "CHROME_BOOKMARK")
                                {
                                    // For bookmarks, the directory holding the file is downloaded
                                    // and is not created if missing. Other special folders get
                                    // their directory created first.
                                    downloadFolder(Path.GetDirectoryName(specialFolderLocalPathList[i]), specialFolderIDList[i]);
                                }
                                else
                                {
                                    if (!Directory.Exists(specialFolderLocalPathList[i]))
                                    {
                                        Directory.CreateDirectory(specialFolderLocalPathList[i]);
                                    }
                                    downloadFolder(specialFolderLocalPathList[i], specialFolderIDList[i]);
                                }
                            }
                        }
                    }
                    // Reached only when every folder above finished without throwing. After an
                    // exception the registry keeps the earlier sequences, so the next pass sees
                    // the same difference and downloads again.
                    saveChangeSeq();
                    changeSeqList = null;
                    setStatus("SyncScanStatus", "0");
                    setLastProcessingTime("LastSyncFromServerTime");
                    setLastProcessingTime("LastSyncTime");
                    // dropSyncFromServer is acted on and cleared only by a pass that completes;
                    // the catch branch leaves it set for the next pass.
                    if (dropSyncFromServer)
                    {
                        resetMySyncFolderChangeSeq();
                    }
                    syncFromServerinProcess = false;
                    dropSyncFromServer = false;
                }
                catch (Exception e)
                {
                    // The failure is logged and the flag and status are reset, but no change
                    // sequence is saved.
                    debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                    syncFromServerinProcess = false;
                    setStatus("SyncScanStatus", "0");
                }
            }
        }
        /// <summary>
        /// Writes the LocalFileSystemChange flag under the user's BackupSetting key; CreateSubKey
        /// opens the key, or creates it when absent. There is no exception handling, so registry
        /// errors reach the caller.
        /// </summary>
        private void setLocalFileSystemChangeFlag(string value)
        {
            RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            key.SetValue("LocalFileSystemChange", value);
            key.Close();
            key = null;
        }
        /// <summary>
        /// Returns null when the value was never written, since GetValue gives null for a missing
        /// name and the cast keeps it. A stored value that is not a string makes the cast throw.
        /// </summary>
        private string getLocalFileSystemChangeFlag()
        {
            string str = "";
            RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            str = (string)key.GetValue("LocalFileSystemChange");
            key.Close();
            key = null;
            return str;
        }
        /// <summary>
        /// Stamps a named value under the user's Stat key with the current local time; SetValue
        /// stores a DateTime as its text form. These are values on Stat, not subkeys, so
        /// deleteAllRuleStat leaves them in place. Errors are logged and swallowed.
        /// </summary>
        private void setLastProcessingTime(string name)
        {
            try
            {
                RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
                key.SetValue(name, DateTime.Now);
                key.Close();
                key = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }
        /// <summary>
        /// Saves the change sequences that syncFromServer compares against: the main folder under
        /// "MySyncFolder" and each special folder under its display name. Nulls are stored as empty
        /// strings, so a missing sequence reads back as empty and the next non-empty server value
        /// starts a download.
        /// </summary>
        private void saveChangeSeq()
        {
            try
            {
                RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
                if (lastChangeSeq != null)
                    key.SetValue("MySyncFolder", lastChangeSeq);
                else
                    key.SetValue("MySyncFolder", "");
                for (int i = 0; i < specialFolderListCount; i++)
                {
                    if (specialFolderLastChangeSeq[i] != null)
                        key.SetValue(specialFolderDisplayList[i], specialFolderLastChangeSeq[i]);
                    else
                        key.SetValue(specialFolderDisplayList[i], "");
                }
                key.Close();
                key = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }
        /// <summary>
        /// Counterpart of saveChangeSeq, run at the start of each pull. A missing special-folder
        /// value becomes "", but a missing "MySyncFolder" value leaves lastChangeSeq null. Values
        /// are read by display name, so an entry whose display name changes finds no stored
        /// sequence, and the next pull downloads that folder.
        /// </summary>
        public void loadChangeSeq()
        {
            try
            {
                RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
                lastChangeSeq = (string)key.GetValue("MySyncFolder");
                for (int i = 0; i < specialFolderListCount; i++)
                {
                    specialFolderLastChangeSeq[i] = (string)key.GetValue(specialFolderDisplayList[i]);
                    if (specialFolderLastChangeSeq[i] == null)
                    {
                        specialFolderLastChangeSeq[i] = "";
                    }
                }
                key.Close();
                key = null;
            }
            catch (Exception e)
            {
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
            }
        }

        /// <summary>
        /// Zeroes the five counters of one rule. getStat and deleteProcess use the empty rule name
        /// next to each folder path, so "" holds the totals across all rules.
        /// </summary>
        private void resetRuleStat(string rule)
        {
            updateRuleStatValue(rule, "TotalFiles", 0);
            updateRuleStatValue(rule, "TotalFolders", 0);
            updateRuleStatValue(rule, "TotalSize", 0);
            updateRuleStatValue(rule, "ProcessedFiles", 0);
            updateRuleStatValue(rule, "ProcessedSize", 0);
        }

        /// <summary>
        /// Removes every subkey under the user's Stat key, one per rule, with all of its counters.
        /// Values set directly on Stat, such as the processing timestamps, remain. There is no try,
        /// so a failure here ends getStat.
        /// </summary>
        private void deleteAllRuleStat()
        {
            RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\Stat");
            string[] statNames = key.GetSubKeyNames();
            for (int i = 0; i < statNames.Length; i++)
            {
                key.DeleteSubKeyTree(statNames[i]);
            }
            key.Close();
            key = null;
        }

        /// <summary>
        /// Empties the backup or the sync problem-file list by deleting every value under the
        /// matching key; the key itself stays. Any error is swallowed silently.
        /// </summary>
        private void deleteProblemFiles(bool isBackup)
        {
            try
            {
                RegistryKey key;
                if (isBackup)
                {
                    key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Backup");
                }
                else
                {
                    key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Sync");
                }
                string[] valueNames = key.GetValueNames();
                for (int i = 0; i < valueNames.Length; i++)
                {
                    key.DeleteValue(valueNames[i]);
                }
                key.Close();
                key = null;
            }
            catch
            { }
        }

        /// <summary>
        /// Rebuilds all statistics from scratch. The old rule subkeys are dropped and the combined
        /// counters zeroed. Then each backup folder, the main sync folder when it applies, and each
        /// special folder is zeroed and scanned again. The third scanAFolder argument tells backup
        /// folders from sync folders, and getStat passes true as the last argument where
        /// scanBackupFolders passes false. setGetStat("3") runs only after every scan returns; an
        /// exception skips it. No lock is taken.
        /// </summary>
        public void getStat()
        {
            debugLog("INFO", "getStatistics start");
            deleteAllRuleStat();
            debugLog("INFO", "delete all rule stat ok!");
            resetRuleStat("");
            for (int i = 0; i < backupFolderListCount; i++)
            {
                resetRuleStat(backupFolderLocalPathList[i]);
                scanAFolder(backupFolderLocalPathList[i], backupFolderIDList[i], true, true);
            }
            debugLog("INFO", "getBackupStatistics ok");
            if (mainSyncFolder != "DO_NOT_APPLY")
            {
                resetRuleStat(mainSyncFolderPath);
                scanAFolder(mainSyncFolderPath, mainSyncFolderID, false, true);
            }
            for (int i = 0; i < specialFolderListCount; i++)
            {
                resetRuleStat(specialFolderLocalPathList[i]);
                scanAFolder(specialFolderLocalPathList[i], specialFolderIDList[i], false, true);
            }
            setGetStat("3");
            debugLog("INFO", "getSyncStatistics ok");
        }

        /// <summary>
        /// Scans every backup folder under locker3, the same lock renameProcess takes for backup
        /// renames. BackupScanStatus is "1" during the scan, and the backup problem-file list is
        /// cleared before it starts. The first-run value is set to "1" at the start unless it is
        /// already "2", and to "2" at the end even when the loop threw, so after any scan it reads
        /// "2".
        /// </summary>
        public void scanBackupFolders()
        {
            lock (locker3)
            {
                setStatus("BackupScanStatus", "1");
                deleteProblemFiles(true);
                if (getBackupFirstRun() != "2")
                {
                    setBackupFirstRun("1");
                }
                // An exception ends the whole loop, so folders after the failing one wait for the
                // next scan. Status and timestamps below are still updated.
                try
                {
                    for (int i = 0; i < backupFolderListCount; i++)
                    {
                        debugLog("BACKUPINFO", "Scan a backup folder start:" + backupFolderLocalPathList[i]);
                        if (backupFolderIDList[i] == "") //first time or deleted by other pc
                        { //maybe deleted when unicore offline
                            string tempFolderID = "";
                            // Walks the path one component at a time from PCFolderID, with colons
                            // removed. For "C:\Users\a\Docs", the names "C", "Users", "a" and
                            // "Docs" are resolved in turn, each under the previous id. For a file,
                            // the last component (its name) is skipped. Either separator
                            // splits, and a path from the root ("/home/a") starts with its first name.
                            string[] folderArr = backupFolderLocalPathList[i].Split(new char[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
                            // The walk starts from PCFolderID. Each getCurrentFolderID call gets
                            // the previous result as its parent, so an error value from one step
                            // is passed into the next.
                            tempFolderID = PCFolderID;
                            // For a file, the id wanted is that of its containing folder, so the
                            // last component is left out.
                            if (File.Exists(backupFolderLocalPathList[i]))
                            {
                                for (int j = 0; j < folderArr.Length - 1; j++)
                                {
                                    tempFolderID = getCurrentFolderID(folderArr[j].Replace(":", ""), tempFolderID, true);
                                }
                            }
                            else
                            {
                                for (int j = 0; j < folderArr.Length; j++)
                                {
                                    tempFolderID = getCurrentFolderID(folderArr[j].Replace(":", ""), tempFolderID, true);
                                }
                            }

                            // An id is cached in backupFolderIDList only if it passed every step,
                            // so later scans skip the walk. Otherwise the entry stays empty, the
                            // folder is not scanned this time, and the lookup is retried on the
                            // next scan.
                            if (tempFolderID != "" && tempFolderID != "system.notfund" && tempFolderID != "NETWORK_ERROR")
                            {
                                backupFolderIDList[i] = tempFolderID;
                                scanAFolder(backupFolderLocalPathList[i], tempFolderID, true, false);
                            }
                        }
                        else
                        {
                            scanAFolder(backupFolderLocalPathList[i], backupFolderIDList[i], true, false);
                        }
                        // The pop-up for each item appears only when the backup setting
                        // "ShowBackupPopUP_ItemFinish" is "1".
                        if (getBackupSettingValue("ShowBackupPopUP_ItemFinish") == "1")
                        {
                            sendBubbleMessage("Backuped up item: " + backupFolderLocalPathList[i] + " completed!");
                        }
                        debugLog("BACKUPINFO", "Scan a backup folder complete:" + backupFolderLocalPathList[i]);
                    }
                }
                catch (Exception e)
                {
                    debugLog("BACKUPINFO", "Scan a backup folder error:" + e.Message);
                }

                setBackupFirstRun("2");
                setStatus("BackupScanStatus", "0");
                setLastProcessingTime("LastBackupScanTime");
                setLastProcessingTime("LastBackupTime");
            }
        }

        /// <summary>
        /// Reads one entry for a path from the mirror INI of its directory, and returns "" whenever
        /// anything is missing or fails. Example: key "C:\Docs\a=b.txt" reads
        /// mirrorFolderPath\C\Docs\.awo\{userID}_{PCFolderID}_info.eeesync, in the given section,
        /// under the name "a*?b.txt". deleteProcess and renameProcess treat "" as no entry.
        /// </summary>
        private string getMirrorValue(string section, string key)
        {
            try
            {
                // This .awo sits in the key's real directory, not in the mirror tree. If it exists
                // with the System attribute it is deleted, and a failed delete is ignored.
                string mp = Path.GetDirectoryName(key) + "\\.awo";
                //if folder existed and is system attribute , delete
                if (Directory.Exists(mp))
                {
                    DirectoryInfo di = new DirectoryInfo(mp);
                    if ((di.Attributes & FileAttributes.System) == FileAttributes.System)
                    {
                        try
                        {
                            Directory.Delete(mp, true);
                        }
                        catch { }
                    }
                }

                // Colons are stripped, so a drive letter becomes a plain folder name under
                // mirrorFolderPath. Paths over 215 characters are shortened: the first 50
                // characters, lower-cased and encoded as UTF-16, are replaced by their CRC32 text
                // and "_". A 230-character path becomes that text, "_" and its last 180
                // characters. The same rule appears in renameMirror, deleteMirror, resetMirrorPath
                // and setMirrorValue, and must stay identical in all of them or lookups miss.
                string parentPath = Path.GetDirectoryName(key).Replace(":", "");
                if (parentPath.Length > 215)
                {
                    parentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(parentPath.Substring(0, 50).ToLower()))) + "_" + parentPath.Substring(50);
                }
                // Without a known PC folder id no mirror file name can be built, so nothing is
                // read.
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST")
                {
                    return "";
                }
                else
                {
                    try
                    {
                        string value;
                        string filename = mirrorFolderPath + "\\" + parentPath + "\\.awo\\" + userID + "_" + PCFolderID + "_info.eeesync";
                        if (!File.Exists(filename))
                        {
                            return "";
                        }
                        Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(filename);
                        // PATHKEY records the directory the INI file describes. It is stored with
                        // "=", "[" and "]" escaped because those characters are INI syntax, and
                        // the replacements below undo setMirrorValue's escaping.
                        string pathKey = ini.IniReadValue("PATHKEY", "PATHKEY");

                        //restore "="
                        pathKey = pathKey.Replace("*?", "=");
                        //restore "["
                        pathKey = pathKey.Replace("*<", "[");
                        //restore "]"
                        pathKey = pathKey.Replace("*>", "]");
                        // A PATHKEY that does not end with a separator, an empty one included, is
                        // treated as invalid. A separator is appended in the file, and every
                        // FILE_MODIFIEDTIME, PRESENTATION, FILE_ID and FOLDER_ID entry is
                        // overwritten with "". The local pathKey is not updated, so the prefix
                        // check below still uses the old text.
                        if (!pathKey.EndsWith("\\"))
                        {
                            debugLog("INFO", "clear All Pathkay=" + pathKey);
                            ini.IniWriteValue("PATHKEY", "PATHKEY", pathKey + "\\");

                            List<string> keylist;
                            keylist = ini.IniGetKeys("FILE_MODIFIEDTIME");
                            for (int i = 0; i < keylist.Count; i++)
                            {
                                ini.IniWriteValue("FILE_MODIFIEDTIME", keylist[i], "");
                            }
                            keylist = ini.IniGetKeys("PRESENTATION");
                            for (int i = 0; i < keylist.Count; i++)
                            {
                                ini.IniWriteValue("PRESENTATION", keylist[i], "");
                            }
                            keylist = ini.IniGetKeys("FILE_ID");
                            for (int i = 0; i < keylist.Count; i++)
                            {
                                ini.IniWriteValue("FILE_ID", keylist[i], "");
                            }
                            keylist = ini.IniGetKeys("FOLDER_ID");
                            for (int i = 0; i < keylist.Count; i++)
                            {
                                ini.IniWriteValue("FOLDER_ID", keylist[i], "");
                            }
                        }
                        //replace "="
                        string filename2 = Path.GetFileName(key);
                        filename2 = filename2.Replace("=", "*?");
                        //replace "["
                        filename2 = filename2.Replace("[", "*<");
                        //replace "]"
                        filename2 = filename2.Replace("]", "*>");
                        // The lookup name is escaped the same way setMirrorValue writes it; for
                        // example "x[1].txt" becomes "x*<1*>.txt".
                        string tempKey2 = key;
                        tempKey2 = Path.GetDirectoryName(key) + "\\" + filename2;
                        // Both sides are lower-cased, so the check ignores case. If the key's
                        // directory does not start with the stored PATHKEY, the INI is treated as
                        // belonging to another path. PATHKEY is then cleared, so the next
                        // setMirrorValue writes a fresh one, and "" is returned even though a
                        // value was already read.
                        tempKey2 = tempKey2.ToLower();
                        pathKey = pathKey.ToLower();
                        value = ini.IniReadValue(section, filename2);
                        if (!tempKey2.StartsWith(pathKey))
                        {
                            debugLog("INFO", "Clear Pathkey: pathkey=" + pathKey + ", tempKey2=" + tempKey2);
                            ini.IniWriteValue("PATHKEY", "PATHKEY", "");
                            ini = null;
                            return "";
                        }
                        ini = null;
                        return value;
                    }
                    catch (Exception e)
                    {
                        debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                        return "";
                    }
                }
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Moves the mirror directory of oldPath to that of newPath and carries the presentation
        /// value over. When newPath is a directory, it rewrites PATHKEY throughout the moved
        /// subtree so getMirrorValue's prefix check accepts the new place. Any failure, including a
        /// missing source, is swallowed without a log, and the steps after it are skipped.
        /// </summary>
        private void renameMirror(string oldPath, string newPath)
        {
            try
            {
                string parentPath = oldPath.Replace(":", "");
                string newParentPath = newPath.Replace(":", "");
                if (parentPath.Length > 215)
                {
                    parentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(parentPath.Substring(0, 50).ToLower()))) + "_" + parentPath.Substring(50);
                }
                if (newParentPath.Length > 215)
                {
                    newParentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(newParentPath.Substring(0, 50).ToLower()))) + "_" + newParentPath.Substring(50);
                }
                // A folder's mirror directory holds its own INI and those of all its subfolders,
                // so one move relocates the entries of every item below it.
                Directory.Move(mirrorFolderPath + "\\" + parentPath, mirrorFolderPath + "\\" + newParentPath);
                setPresentation(newPath, getPresentation(oldPath));
                if (Directory.Exists(newPath))
                {
                    resetMirrorPath(newPath);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Deletes the mirror subtree of a path with all of its INI files. Returns "1" on success,
        /// also when there was nothing to delete, and "" after logging a failure; deleteProcess
        /// goes on only on "1".
        /// </summary>
        private string deleteMirror(string oldPath)
        {
            try
            {
                string parentPath = oldPath.Replace(":", "");
                if (parentPath.Length > 215)
                {
                    parentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(parentPath.Substring(0, 50).ToLower()))) + "_" + parentPath.Substring(50);
                }
                if (Directory.Exists(mirrorFolderPath + "\\" + parentPath))
                {
                    Directory.Delete(mirrorFolderPath + "\\" + parentPath, true);
                }
                return "1";
            }
            catch (Exception e)
            {
                debugLog("ERROR", "delete mirror files error:" + e.Message + " " + e.StackTrace);
                return "";
            }
        }

        /// <summary>
        /// Rewrites PATHKEY in the mirror INI of path, and recursively in that of each real
        /// subdirectory found on disk. The INI is located from path itself, not its parent, because
        /// it describes the items inside path. A drive root such as "C:\" is stored as is; any
        /// other path gets a trailing separator. The value is written without escaping. An error
        /// ends the walk below that directory only, silently.
        /// </summary>
        private void resetMirrorPath(string path)
        {
            try
            {
                string parentPath = path.Replace(":", "");
                if (parentPath.Length > 215)
                {
                    parentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(parentPath.Substring(0, 50).ToLower()))) + "_" + parentPath.Substring(50);
                }
                string filename = mirrorFolderPath + "\\" + parentPath + "\\.awo\\" + userID + "_" + PCFolderID + "_info.eeesync";
                if (File.Exists(filename))
                {
                    Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(filename);
                    if (path.EndsWith(":\\"))
                    {
                        ini.IniWriteValue("PATHKEY", "PATHKEY", path);
                    }
                    else
                    {
                        ini.IniWriteValue("PATHKEY", "PATHKEY", path + "\\");
                    }
                    ini = null;
                }
                string[] dirs = Directory.GetDirectories(path, "*");
                for (int i = 0; i < dirs.Length; i++)
                {
                    resetMirrorPath(dirs[i]);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes one entry for a path into the mirror INI of its directory, and creates the mirror
        /// directories and the INI file on first use. Nothing is written while PCFolderID is empty
        /// or "NOT_EXIST". Errors are logged, not thrown, so callers cannot tell whether a write
        /// took effect.
        /// </summary>
        private void setMirrorValue(string section, string key, string value)
        {
            try
            {
                // A root such as "C:\" has no directory, so GetDirectoryName returns null, the
                // Replace call throws, and the write is logged and skipped.
                string parentPath = Path.GetDirectoryName(key).Replace(":", "");
                if (parentPath.Length > 215)
                {
                    parentPath = Convert.ToString(CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(parentPath.Substring(0, 50).ToLower()))) + "_" + parentPath.Substring(50);
                }
                if (PCFolderID == "" || PCFolderID == "NOT_EXIST")
                {
                    return;
                }
                else
                {
                    string filename = mirrorFolderPath + "\\" + parentPath + "\\.awo\\" + userID + "_" + PCFolderID + "_info.eeesync";
                    if (!File.Exists(filename))
                    {
                        // Both mirror directories are marked Hidden and System when created here;
                        // directories that already exist keep their attributes.
                        if (!Directory.Exists(mirrorFolderPath + "\\" + parentPath))
                        {
                            Directory.CreateDirectory(mirrorFolderPath + "\\" + parentPath);
                            DirectoryInfo d = new DirectoryInfo(mirrorFolderPath + "\\" + parentPath);
                            d.Attributes = FileAttributes.Hidden | FileAttributes.System;
                            d = null;
                        }
                        if (!Directory.Exists(mirrorFolderPath + "\\" + parentPath + "\\.awo"))
                        {
                            Directory.CreateDirectory(mirrorFolderPath + "\\" + parentPath + "\\.awo");
                            DirectoryInfo d = new DirectoryInfo(mirrorFolderPath + "\\" + parentPath + "\\.awo");
                            d.Attributes = FileAttributes.Hidden | FileAttributes.System;
                            d = null;
                        }
                        try
                        {
                            // The new file is seeded with two fixed bytes before the IniFile
                            // helper writes to it, then marked Hidden and System. A failure at
                            // either step logs and abandons the write.
                            FileStream fs = File.Create(filename);
                            fs.WriteByte(0xFF);
                            fs.WriteByte(0xFE);
                            fs.Close();
                        }
                        catch
                        {
                            debugLog("ERROR", "Create Error");
                            return;
                        }
                        try
                        {
                            File.SetAttributes(filename, FileAttributes.Hidden | FileAttributes.System);
                        }
                        catch
                        {
                            debugLog("ERROR", "SetAttributes Error");
                            return;
                        }

                    }
                    Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(filename);
                    string pathKey = ini.IniReadValue("PATHKEY", "PATHKEY");
                    // An empty PATHKEY is filled from the key's directory, escaped, with a
                    // trailing separator unless it already ends in ":\". An existing PATHKEY is
                    // left as it is even if it names another directory; getMirrorValue is where
                    // such a mismatch is caught.
                    if (pathKey == "")
                    {
                        ini = null;
                        ini = new Obsaza.Utility.IniFile(filename);
                        string dirKey = Path.GetDirectoryName(key);

                        //replace "="
                        dirKey = dirKey.Replace("=", "*?");
                        //replace "["
                        dirKey = dirKey.Replace("[", "*<");
                        //replace "]"
                        dirKey = dirKey.Replace("]", "*>");

                        if (dirKey.EndsWith(":\\"))
                        {
                            ini.IniWriteValue("PATHKEY", "PATHKEY", dirKey);
                        }
                        else
                        {
                            ini.IniWriteValue("PATHKEY", "PATHKEY", dirKey + "\\");
                        }
                    }
                    //replace "="
                    string filename2 = Path.GetFileName(key);
                    filename2 = filename2.Replace("=", "*?");
                    //replace "["
                    filename2 = filename2.Replace("[", "*<");
                    //replace "]"
                    filename2 = filename2.Replace("]", "*>");
                    // The entry name is the escaped file name alone; which INI file is used
                    // identifies the directory.
                    ini.IniWriteValue(section, filename2, value);
                    ini = null;
                }
            }
            catch (Exception e)
            {
                debugLog("ERROR", "setMirrorValue Error:" + e.Message + "\n" + e.StackTrace);
            }
        }

        /// <summary>
        /// Trunk values live in a separate INI for each file, trunkFolderPath\{fileID}.unique,
        /// under section TRUNKVALUE. Of these helpers, only deleteCRC32File handles exceptions.
        /// </summary>
        private void setCRC32Value(string fileID, string key, string value)
        {
            string fullFilename = trunkFolderPath + "\\" + fileID + ".unique";
            Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(fullFilename);
            ini.IniWriteValue("TRUNKVALUE", key, value);
            ini = null;
        }

        /// <summary>
        /// Returns what the IniFile helper reads for the key; ClearCRC32Value stops at the first ""
        /// this gives back.
        /// </summary>
        private string getCRC32Value(string fileID, string key)
        {
            string value = "";
            string fullFilename = trunkFolderPath + "\\" + fileID + ".unique";
            Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(fullFilename);
            value = ini.IniReadValue("TRUNKVALUE", key);
            ini = null;
            return value;
        }

        /// <summary>
        /// Blanks consecutive numbered entries from key upward and stops at the first that already
        /// reads "". Example: with key 3, entries 3, 4 and 5 set and 6 empty, it blanks 3, 4 and 5;
        /// entries after the gap, such as 8, are left untouched.
        /// </summary>
        private void ClearCRC32Value(string fileID, int key)
        {
            int sKey = key;
            string fullFilename = trunkFolderPath + "\\" + fileID + ".unique";
            Obsaza.Utility.IniFile ini = new Obsaza.Utility.IniFile(fullFilename);
            string tempitem = ini.IniReadValue("TRUNKVALUE", sKey.ToString());
            while (tempitem != "")
            {
                ini.IniWriteValue("TRUNKVALUE", sKey.ToString(), "");
                sKey++;
                tempitem = ini.IniReadValue("TRUNKVALUE", sKey.ToString());
            }
            ini = null;
        }

        /// <summary>
        /// File.Delete does not fail for a missing file, so this log line marks other errors, such
        /// as a missing directory or a file in use.
        /// </summary>
        private void deleteCRC32File(string fileID)
        {
            try
            {
                string fullFilename = trunkFolderPath + "\\" + fileID + ".unique";
                File.Delete(fullFilename);
            }
            catch
            {
                debugLog("ERROR", "DeleteCRC32 Error");
            }
        }

        /// <summary>
        /// Reports only whether the .unique file exists, not whether it holds entries.
        /// </summary>
        private bool checkCRC32File(string fileID)
        {
            string fullFilename = trunkFolderPath + "\\" + fileID + ".unique";
            return File.Exists(fullFilename);
        }

        /// <summary>
        /// Handles a local delete. The presence of a FOLDER_ID entry in the mirror decides whether
        /// the path was a folder or a file, so this works after the path has left the disk. Local
        /// mirror state is cleared before the checks below, so a dropped delete still forgets the
        /// local mapping while the server item stays. It takes no lock and relies on
        /// syncFromServerinProcess to keep out of a running pull.
        /// </summary>
        public void deleteProcess(string path, bool isBackup)
        {
            debugLog("INFO", "deleteProcess start:" + path);
            {
                if (getMirrorValue("FOLDER_ID", path) != "") //it's a folder
                {
                    debugLog("INFO", "delete a folder");
                    string folderID = getMirrorValue("FOLDER_ID", path);
                    if (folderID == "")
                    {
                        return;
                    }
                    // The folder's mirror subtree is removed first; if that fails, the method
                    // stops with the server copy and the FOLDER_ID entry untouched.
                    if (deleteMirror(path) == "1")
                    {
                        setMirrorValue("FOLDER_ID", path, "");
                        setMirrorValue("PRESENTATION", path, "");
                        // && binds tighter than ||, so the second test means real-time backup is
                        // off and this is a backup. Any true clause drops the server delete:
                        // getBackupEnable() is "0", real-time backup is off for a backup, sync is
                        // disabled for a sync, or the schedule check says to drop a backup.
                        if (getBackupEnable() == "0"
                            || !getRealBackEnable() && isBackup
                            || (getDisableSync() == "1" && !isBackup)
                            || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                        {
                            debugLog("INFO", "deleteProcess dropped");
                            return;
                        }
                        if (dropDeleteProcess)
                        {
                            debugLog("INFO", "dropDeleteProcess is true, deleteProcess dropped");
                            return;
                        }
                        if (syncFromServerinProcess)
                        {
                            debugLog("INFO", "syncFromServerinProcess is true, deleteProcess dropped");
                            return;
                        }
                        debugLog("INFO", "modify presentation ok");
                        // deleteFolderFile returns "1" on success. Either outcome is added to
                        // history as "delete:" followed by the path.
                        if (deleteFolderFile("FOLDER", folderID, isBackup) == "1")
                        {
                            debugLog("INFO", "delete cloud folder ok");
                            addHistory("delete:" + path, "OK", isBackup);
                        }
                        else
                        {
                            debugLog("INFO", "delete fail");
                            addHistory("delete:" + path, "Fail", isBackup);
                        }
                    }
                }
                else //it's a file
                {
                    debugLog("INFO", "delete a file");
                    // A file marked "1" in FILE_STAT2 was counted, so one file comes off the total
                    // and processed counts of its rule and of the combined "" totals. This runs
                    // before the FILE_ID check, so it applies even when the file has no server id.
                    if (getMirrorValue("FILE_STAT2", path) == "1")
                    {
                        addRuleStatValue(path, "TotalFiles", -1);
                        addRuleStatValue("", "TotalFiles", -1);
                        addRuleStatValue(path, "ProcessedFiles", -1);
                        addRuleStatValue("", "ProcessedFiles", -1);
                    }
                    string fileID = getMirrorValue("FILE_ID", path);
                    string tempItem = getPresentation(path);
                    if (fileID == "")
                    {
                        return;
                    }
                    // All eight entries for the file are blanked before the checks below, so a
                    // later lookup for this path finds no stored id, time or status.
                    setMirrorValue("FILE_ID", path, "");
                    setMirrorValue("PRESENTATION", path, "");
                    setMirrorValue("FILE_MODIFIEDTIME", path, "");
                    setMirrorValue("FILE_STAT", path, "");
                    setMirrorValue("FILE_STAT2", path, "");
                    setMirrorValue("FILE_DEVICE", path, "");
                    setMirrorValue("FILE_LASTPROCESSINGTIME", path, "");
                    setMirrorValue("FILE_HEADVERSION", path, "");
                    debugLog("INFO", "modify presentation ok");
                    if (getBackupEnable() == "0"
                        || !getRealBackEnable() && isBackup
                        || (getDisableSync() == "1" && !isBackup)
                        || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                    {
                        debugLog("INFO", "deleteProcess dropped");
                        return;
                    }
                    if (dropDeleteProcess)
                    {
                        debugLog("INFO", "dropDeleteProcess is true, deleteProcess dropped");
                        return;
                    }
                    if (syncFromServerinProcess)
                    {
                        debugLog("INFO", "syncFromServerinProcess is true, deleteProcess dropped");
                        return;
                    }
                    if (deleteFolderFile("FILE", fileID, isBackup) == "1")
                    {
                        debugLog("INFO", "delete cloud file ok");
                        addHistory("delete:" + path, "OK", isBackup);
                    }
                    else
                    {
                        debugLog("INFO", "delete fail");
                        addHistory("delete:" + path, "Fail", isBackup);
                    }
                }
            }
        }

        /// <summary>
        /// Carries a local rename to the server. The checks run before anything is touched, so a
        /// dropped rename leaves both the server and the mirror unchanged. The lock matches the
        /// pass that may be rewriting the same state: locker1 with syncFromServer for sync paths,
        /// locker3 with scanBackupFolders for backup paths.
        /// </summary>
        public void renameProcess(string newPath, string oldPath, bool isBackup)
        {
            debugLog("INFO", "renameProcess start:" + oldPath + "->" + newPath);
            if (getBackupEnable() == "0"
               || !getRealBackEnable() && isBackup
               || (getDisableSync() == "1" && !isBackup)
               || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
            {
                debugLog("INFO", "renameProcess dropped");
                return;
            }
            object fileClass;
            if (!isBackup)
            {
                fileClass = locker1;
            }
            else
            {
                fileClass = locker3;
            }
            lock (fileClass)
            {
                // As in deleteProcess, a FOLDER_ID entry for the old path decides between folder
                // and file.
                if (getMirrorValue("FOLDER_ID", oldPath) != "")
                {//rename a folder
                    debugLog("INFO", "rename a folder");
                    string folderID = getMirrorValue("FOLDER_ID", oldPath);
                    if (folderID == "")
                    {
                        return;
                    }
                    // Only the new last name is sent; renameFolderFile returns "0" on success.
                    string resCode = renameFolderFile("FOLDER", Path.GetFileName(newPath), folderID, isBackup);
                    if (resCode == "0")
                    {
                        debugLog("INFO", "rename ok!");
                        // renameMirror copies the old presentation value before the old
                        // PRESENTATION entry is cleared two lines later; the other way round it
                        // would copy "". The id then moves from the old name to the new one in the
                        // parent's INI.
                        renameMirror(oldPath, newPath);
                        setMirrorValue("FOLDER_ID", newPath, folderID);
                        setMirrorValue("FOLDER_ID", oldPath, "");
                        setMirrorValue("PRESENTATION", oldPath, "");
                        changePresentation(newPath, "1", isBackup);
                        // This PATHKEY write goes to an INI inside the renamed folder's own .awo
                        // directory, named with PCFolderID only, apart from the mirror INI files
                        // that renameMirror updates.
                        string mirrorfilename = newPath + "\\.awo\\" + PCFolderID + "_info.eeesync";
                        Obsaza.Utility.IniFile mirrorini = new Obsaza.Utility.IniFile(mirrorfilename);
                        mirrorini.IniWriteValue("PATHKEY", "PATHKEY", newPath + "\\");
                        mirrorini = null;
                        // SHCNE_UPDATEITEM asks the Windows shell to refresh the item at
                        // triggerfullPath so Explorer redraws it.
                        SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, triggerfullPath, new IntPtr(0));
                        debugLog("INFO", "modify presentation ok!");
                        addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);
                    }
                    else if (resCode == "218")
                    {//create parent folder again
                        debugLog("INFO", "rename fail, parent folder id error");
                        // On "218", "0" is written to both the PRESENTATION and the FOLDER_ID
                        // entry of the destination's parent directory, and history records a
                        // failure.
                        setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                        setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                        debugLog("INFO", "modify presentation ok!");
                        addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                    }
                    else
                    {
                        debugLog("INFO", "rename fail");
                        addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                    }
                }
                else
                {//rename a file
                    debugLog("INFO", "rename a file");
                    // With no stored id the server is not called, no mirror entry changes and no
                    // history is written.
                    string fileID = getMirrorValue("FILE_ID", oldPath);
                    if (fileID == "")
                    {
                        return;
                    }
                    string resCode = renameFolderFile("FILE", Path.GetFileName(newPath), fileID, isBackup);
                    if (resCode == "0")
                    {
                        debugLog("INFO", "rename ok!");
                        // Only FILE_ID and FILE_MODIFIEDTIME move to the new name. The other
                        // entries for the file that deleteProcess clears, such as FILE_STAT2, stay
                        // under the old name.
                        setMirrorValue("FILE_ID", newPath, fileID);
                        setMirrorValue("FILE_ID", oldPath, "");
                        string tempModifyTime = getMirrorValue("FILE_MODIFIEDTIME", oldPath);
                        setMirrorValue("FILE_MODIFIEDTIME", newPath, tempModifyTime);
                        setMirrorValue("FILE_MODIFIEDTIME", oldPath, "");
                        setMirrorValue("PRESENTATION", oldPath, "");
                        changePresentation(newPath, "1", isBackup);
                        SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, triggerfullPath, new IntPtr(0));
                        debugLog("INFO", "modify presentation ok!");
                        addHistory("rename:" + oldPath + " -> " + newPath, "OK", isBackup);
                    }
                    else if (resCode == "218")
                    {//create parent folder again
                        debugLog("INFO", "rename fail, parent folder id error");
                        setMirrorValue("PRESENTATION", Path.GetDirectoryName(newPath), "0");
                        setMirrorValue("FOLDER_ID", Path.GetDirectoryName(newPath), "0");
                        debugLog("INFO", "modify presentation ok!");
                        addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                    }
                    else
                    {
                        debugLog("INFO", "rename fail");
                        addHistory("rename:" + oldPath + " -> " + newPath, "Fail", isBackup);
                    }
                }
            }
        }

        /// <summary>
        /// Writes one log line through log4net, reconfiguring it from fnormal when config is not
        /// LOGCONFIG.normal or log_net is null. The switch is case-sensitive: "INFO" logs at Info,
        /// "Error" at Error, and any other type, including "ERROR" and "BACKUPINFO" used by the
        /// callers above, is logged at Info with the type in front, e.g. "ERROR program error,
        /// ...". Every exception is swallowed, so logging never throws to a caller.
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
            catch { }

        }

    }
}
