/*
 * Handles the upload side of folder sync and backup on the local machine. triggerProcess works on
 * one changed path whose details sit in fields set beforehand: triggerfullPath,
 * triggerBackupStatus and isBackupNowItem. It picks a lock by the kind of folder and then uploads
 * that item, or falls back to a full scan when the parent folder has no known ID. scanSyncFolders
 * and scanAFolder walk folders and either count statistics or upload each file; the per-file retry
 * loops share the lasterror and multi_retry fields with uploadFile. The remaining helpers store 16
 * KiB chunk CRC32 values, read and write per-user registry flags, and read hardware details
 * through WMI.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Net;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using SIMPLEAESLib;
using Microsoft.Win32;
using Obsaza.Utility;
using System.Threading;
using System.Diagnostics;
using System.Data;
using RalvoRio.Yostore;
using Microsoft.VisualBasic.Devices;
using Microsoft.VisualBasic.Logging;

using System.Management;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Gives the int values 0, 1 and 2 to the normal, backup and sync choices.
        /// </summary>
        private enum LOGCONFIG : int{normal=0,backup=1,sync=2};

        /// <summary>
        /// Event bits that match the Windows shell SHChangeNotify event IDs; single events are
        /// powers of two, so they can be OR-ed together.
        /// </summary>
        public enum HChangeNotifyEventID : int
        {
            SHCNE_RENAMEITEM = 0x00000001,
            SHCNE_CREATE = 0x00000002,
            SHCNE_DELETE = 0x00000004,
            SHCNE_MKDIR = 0x00000008,
            SHCNE_RMDIR = 0x00000010,
            SHCNE_MEDIAINSERTED = 0x00000020,
            SHCNE_MEDIAREMOVED = 0x00000040,
            SHCNE_DRIVEREMOVED = 0x00000080,
            SHCNE_DRIVEADD = 0x00000100,
            SHCNE_NETSHARE = 0x00000200,
            SHCNE_NETUNSHARE = 0x00000400,
            SHCNE_ATTRIBUTES = 0x00000800,
            SHCNE_UPDATEDIR = 0x00001000,
            SHCNE_UPDATEITEM = 0x00002000,
            SHCNE_SERVERDISCONNECT = 0x00004000,
            SHCNE_UPDATEIMAGE = 0x00008000,
            SHCNE_DRIVEADDGUI = 0x00010000,
            SHCNE_RENAMEFOLDER = 0x00020000,
            SHCNE_FREESPACE = 0x00040000,
            SHCNE_EXTENDED_EVENT = 0x04000000,
            SHCNE_ASSOCCHANGED = 0x08000000,
            /// <summary>
            /// Combination of RENAMEFOLDER, UPDATEITEM, UPDATEDIR, ATTRIBUTES and the five low
            /// bits: 0x20000 + 0x2000 + 0x1000 + 0x800 + 0x1F = 0x2381F.
            /// </summary>
            SHCNE_DISKEVENTS = 0x0002381F,
            /// <summary>
            /// Combination of ASSOCCHANGED, EXTENDED_EVENT, FREESPACE, DRIVEADDGUI, UPDATEIMAGE,
            /// DRIVEADD, DRIVEREMOVED, MEDIAREMOVED and MEDIAINSERTED: 0x0C000000 + 0x58000 + 0x1E0
            /// = 0x0C0581E0.
            /// </summary>
            SHCNE_GLOBALEVENTS = 0x0C0581E0,
            /// <summary>
            /// Sets every bit except the sign bit of the int.
            /// </summary>
            SHCNE_ALLEVENTS = 0x7FFFFFFF
        }

        /// <summary>
        /// Flags that match the shell's SHChangeNotify item-type values; the low values name a
        /// single item type, and the two flush values are separate high bits that are OR-ed with a
        /// type.
        /// </summary>
        public enum HChangeNotifyFlags : int
        {
            SHCNF_DWORD = 0x0003,
            /// <summary>
            /// Zero, so it is the item type in effect when no other type value is OR-ed in.
            /// </summary>
            SHCNF_IDLIST = 0x0000,
            SHCNF_PATHA = 0x0001,
            SHCNF_PATHW = 0x0005,
            SHCNF_PRINTERA = 0x0002,
            SHCNF_PRINTERW = 0x0006,
            /// <summary>
            /// Sits above all the type values, so it can be combined with any of them without
            /// changing the type.
            /// </summary>
            SHCNF_FLUSH = 0x1000,
            SHCNF_FLUSHNOWAIT = 0x2000
        }

        /// <summary>
        /// Reads the DisableSync string from this user's BackupSetting key; CreateSubKey opens the
        /// key or creates it on first use. A missing value comes back as null through the cast. A
        /// non-string value, or any other failure, ends in the empty catch, so "" is returned.
        /// Callers only test for "1", so both cases count as sync enabled.
        /// </summary>
        private string getDisableSync()
        {
            string DisableSyncValue = "";
            try
            {
                // userID is part of the path, so each user keeps separate settings.
                RegistryKey Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                DisableSyncValue = (string)Key.GetValue("DisableSync");
                Key.Close();
                Key = null;
            }
            catch { }
            return DisableSyncValue;
        }

        /// <summary>
        /// Writes DisableSync as a string under the same per-user key. The upload loops in this
        /// class read it back through getDisableSync after every file, so a "1" written here stops
        /// a running sync scan after the current upload. Errors are swallowed.
        /// </summary>
        private void setDisableSync(string value)
        {
            try
            {
                RegistryKey Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                Key.SetValue("DisableSync", value);
                Key.Close();
                Key = null;
            }
            catch { }
        }
        /// <summary>
        /// Puts the message into the NewPop value under the shared product key, not the per-user
        /// one, and also writes it to the Application event log. Both steps share one try block: if
        /// the registry write throws, the event log entry is skipped. Any failure is silently
        /// ignored.
        /// </summary>
        private void sendBubbleMessage(string message)
        {
            try
            {
                RegistryKey Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
                Key.SetValue("NewPop", message);
                Key.Close();
                Key = null;
                // A failure in this event log write is swallowed by the catch below, but by then
                // the NewPop value is already written.
                System.Diagnostics.EventLog eventLog1 = new EventLog();
                eventLog1.Log = "Application";
                eventLog1.Source = "BRIVERIA WebStorage";
                eventLog1.WriteEntry(message);
                eventLog1 = null;
                
            }
            catch { }
        }

        /// <summary>
        /// Processes one change event. The caller must first set triggerfullPath,
        /// triggerBackupStatus and isBackupNowItem, because they are read here instead of being
        /// passed in. The flow is: choose a lock, drop the event if automation is off, then under
        /// the lock look up the parent folder ID. After that it either runs a full scan, or uploads
        /// the folder or file and updates statuses, timestamps and the pop-up.
        /// </summary>
        public void triggerProcess()
        {
            debugLog("INFO", "triggerProcess start, triggerFullPath = " + triggerfullPath);
            try
            {
                // Lock choice: backup events use locker3. Sync events default to locker1, switch
                // to a special-folder lock when the path starts with that folder's local path
                // (compared in lower case), and switch to lockerBackupNow when isBackupNowItem is
                // set. For example, "C:\Cal\a.ics" under a CALENDAR entry of "c:\cal" gets
                // lockerCalendar.
                Object lockerType = locker1;
                if (triggerBackupStatus)
                {
                    debugLog("INFO", "backup trigger:" + triggerfullPath);
                    lockerType = locker3;
                }
                else
                {
                    lockerType = locker1;
                    // The loop stops at the first special folder whose path matches, so list order
                    // decides between overlapping paths.
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        if (specialFolderDisplayList[i] == "BIGPACKER")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                debugLog("INFO", "bigPacker trigger:" + triggerfullPath);
                                lockerType = lockerBigPacker;
                                break;
                            }
                        }
                        else if (specialFolderDisplayList[i] == "CALENDAR")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                debugLog("INFO", "calendar trigger:" + triggerfullPath);
                                lockerType = lockerCalendar;
                                break;
                            }
                        }
                        else if (specialFolderDisplayList[i] == "IE_FAVORITES" || specialFolderDisplayList[i] == "CHROME_BOOKMARK" || specialFolderDisplayList[i] == "FF3_BOOKMARK")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                            {
                                debugLog("INFO", "bookmark trigger:" + triggerfullPath);
                                lockerType = lockerBookmark;
                                break;
                            }
                        }
                    }
                    // Checked after the loop, so a backup-now item overrides any special-folder
                    // lock found above.
                    if (isBackupNowItem)
                    {
                        debugLog("INFO", "backupnow trigger:" + triggerfullPath);
                        lockerType = lockerBackupNow;
                    }
                }
                // Still locker1 here means no special folder matched and it is not a backup-now
                // item, so the path belongs to the main sync folder.
                if (lockerType == locker1)
                {
                    debugLog("INFO", "mySyncFolder trigger:" + triggerfullPath);
                }

                // DisableSyncAutomation only drops events that hold locker1. Special-folder and
                // backup-now events still run when sync automation is off; backup events are
                // dropped by DisableBackupAutomation alone.
                if (triggerBackupStatus && getAutomation("DisableBackupAutomation") == "1")
                {
                    debugLog("INFO", "backup trigger and backupautomation is false, drop.");
                    return;
                }
                if (!triggerBackupStatus && getAutomation("DisableSyncAutomation") == "1" && lockerType == locker1)
                {
                    debugLog("INFO", "mysyncfolder trigger and syncautomation is false, drop.");
                    return;
                }

                // C# locks are re-entrant on the same thread. That is why scanSyncFolders, which
                // takes locker1 again, can be called from inside this block when locker1 was
                // chosen, without deadlocking.
                lock (lockerType)
                {
                    // Cleared so that the count checked for the pop-up at the end starts from zero
                    // for this event.
                    triggerMainSyncUploadFileCount = 0;
                    // An empty result means the parent directory has no known remote folder ID,
                    // which leads to the full-scan branch below.
                    triggerParentFolderID = getFolderID(System.IO.Path.GetDirectoryName(triggerfullPath));

                    // Fallback: rescans every backup or sync folder instead of the one item. This
                    // branch sets no event status and no last-time values, and shows no pop-up.
                    if (triggerParentFolderID == "")
                    {
                        debugLog("INFO", "triggerParentFolderID == null " + triggerfullPath);
                        debugLog("INFO", "force backup or sync scan");
                        if (triggerBackupStatus)
                        {
                            scanBackupFolders();
                        }
                        else
                        {
                            scanSyncFolders();
                        }
                    }
                    else
                    {
                        // The event status stays "1" while the item is processed. It goes back to
                        // "0" at the end, in the early return inside the retry loop, and in the
                        // catch block.
                        if (triggerBackupStatus)
                        {
                            setStatus("BackupEventStatus", "1");
                        }
                        else
                        {
                            setStatus("SyncEventStatus", "1");
                        }

                        // An excluded path is not uploaded, but it still gets the status reset and
                        // timestamp updates below.
                        if (!isInExcludeList(triggerfullPath, triggerBackupStatus))
                        {
                            // A directory goes to uploadFolder in one call. Anything else is
                            // treated as a file and goes through the retry loop, including a path
                            // that no longer exists.
                            if (System.IO.Directory.Exists(triggerfullPath))
                            {
                                uploadFolder(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true);
                            }
                            else
                            {
                                // Starts true so that when multi_retry is false the loop runs zero
                                // times and no failure is recorded below.
                                bool flag = true;

                                // The checks at the top of each pass react to the error the
                                // previous uploadFile left in lasterror. "224" is cleared and ends
                                // the retries; "NOT_EXIST" ends them but stays set. "218" is
                                // cleared too; for a sync trigger it ends them at once, for a
                                // backup it ends them after checking the PC folder, and
                                // PCFolderNotExist is called if that folder is gone.
                                for (int i = 0; i < 10 && multi_retry; i++)
                                {
                                    if (lasterror == "224")
                                    {
                                        i = 10;
                                        lasterror = "";
                                        break;
                                    }
                                    if (lasterror == "NOT_EXIST")
                                    {
                                        i = 10; //仍fail，日誌會有記錄，之後檔案狀態修正時，會再度被捉出來。
                                        break;
                                    }
                                    if (lasterror == "218")
                                    {
                                        lasterror = "";
                                        i = 9;
                                        if (triggerBackupStatus)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist();
                                                i = 10;
                                                break;
                                            }
                                            break;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }

                                    // FILE_STAT works as a once-per-path marker. The total
                                    // counters, both under this path's rule and under the "" key
                                    // for the overall figure, grow only the first time a path is
                                    // seen, not on each retry or later event.
                                    long fileSize = getFileSize(triggerfullPath);
                                    if (getMirrorValue("FILE_STAT", triggerfullPath) == "")
                                    {
                                        addRuleStatValue(triggerfullPath, "TotalFiles", 1);
                                        addRuleStatValue(triggerfullPath, "TotalSize", fileSize);
                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", fileSize);
                                        setMirrorValue("FILE_STAT", triggerfullPath, "1");
                                    }
                                    // The last argument is true here, while every call in
                                    // scanAFolder passes false.
                                    flag = uploadFile(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true, true);
                                    // Backup disabled, real-time backup off, sync disabled, or the
                                    // schedule's stop time reached: leave at once, with the status
                                    // set above put back to "0", but without the last-time updates
                                    // and the pop-up below.
                                    if (getBackupEnable() == "0" ||
                                        ((!getRealBackEnable()) && triggerBackupStatus) ||
                                        ((getDisableSync() == "1") && (!triggerBackupStatus)) ||
                                        (checkIfNeedDropBackupBecauseofScheduleStopTime() && triggerBackupStatus))
                                    {
                                        // This is the only exit that resets the status without
                                        // updating LastBackupEventTime/LastSyncEventTime and the
                                        // related last-time values.
                                        if (triggerBackupStatus) { setStatus("BackupEventStatus", "0"); } else { setStatus("SyncEventStatus", "0"); }
                                        return;
                                    }
                                    // FILE_STAT2 guards the processed counters the same way
                                    // FILE_STAT guards the totals, so a file uploaded again later
                                    // is not counted twice.
                                    if (flag)
                                    {
                                        if (getMirrorValue("FILE_STAT2", triggerfullPath) == "")
                                        {
                                            addRuleStatValue(triggerfullPath, "ProcessedFiles", 1);
                                            addRuleStatValue(triggerfullPath, "ProcessedSize", fileSize);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", fileSize);
                                            setMirrorValue("FILE_STAT2", triggerfullPath, "1");
                                        }
                                        break;
                                    }
                                    else //這時候有兩種可能：1、檔案上傳失敗；２、檔案已被刪除了。
                                    {
                                        // Breaking out with flag still false means a deleted file
                                        // is also recorded as a failed upload in the history
                                        // below.
                                        if (!System.IO.File.Exists(triggerfullPath))//檔案是否還存在？
                                        {
                                            break; //檔案不存在，那就中斷更新迴圈
                                        }
                                        //檔案存在，須更新時，有兩種可能：1、檔案被別人用住了，這種情況只要等就好；２、檔案上傳失敗，這種情況要抓出來補救；
                                        try
                                        {
                                            // Opening the file for read tests whether it is
                                            // locked. If the open succeeds, the upload failed for
                                            // another reason and the loop retries after the normal
                                            // 100 ms pause.
                                            System.IO.FileStream fileStream = null;
                                            fileStream = System.IO.File.Open(triggerfullPath, FileMode.Open, System.IO.FileAccess.Read);
                                            fileStream.Close();
                                        }
                                        catch (Exception)
                                        {
                                            Thread.Sleep(3000);//等檔案被釋出，先等三秒
                                            // Trace: a lock found at i = 0 sets i to 7, the loop's
                                            // i++ makes it 8, and only the passes i = 8 and i = 9
                                            // remain. A locked file therefore gets at most two
                                            // more tries, each after a 3 second wait. If i is
                                            // already 7 or more, it is left unchanged.
                                            if (i < 7)//檔案被別人佔住了，這種環境再多試幾次，也就前面那幾次;
                                            {
                                                i = 7;//now = 7,then,i++ -> 8
                                            }
                                        }
                                    }
                                    // Logged on every pass that did not succeed and did not leave
                                    // the loop, with the pass number as the retry count.
                                    debugLog("INFO", "trigger upload file error! retry=" + Convert.ToString(i) + " " + triggerfullPath);

                                    Thread.Sleep(100);
                                }

                                // After a final failure: a sync event clears lastChangeSeq, the
                                // sync folder's change sequence is reset in both modes, and a
                                // "Fail" history entry is written for the path.
                                if (!flag)
                                {
                                    if (!triggerBackupStatus)
                                    {
                                        lastChangeSeq = "";
                                    }
                                    resetMySyncFolderChangeSeq();
                                    addHistory("upload:" + triggerfullPath, "Fail", triggerBackupStatus);
                                }
                            }
                        }

                        // Normal end of event handling: the status goes back to "0", and both the
                        // event-specific and the general last-time values are stamped.
                        if (triggerBackupStatus)
                        {
                            setStatus("BackupEventStatus", "0");
                            setLastProcessingTime("LastBackupEventTime");
                            setLastProcessingTime("LastBackupTime");
                        }
                        else
                        {
                            setStatus("SyncEventStatus", "0");
                            setLastProcessingTime("LastSyncEventTime");
                            setLastProcessingTime("LastSyncTime");
                        }
                        
                        
                        // The pop-up shows only when this event uploaded at least one file to the
                        // main sync folder path and HideMySyncFolderPopUP is not "1". The count
                        // replaces %value% in the MSG3 template.
                        if (triggerMainSyncUploadFileCount > 0 && getBackupSettingValue("HideMySyncFolderPopUP") != "1")
                        {
                            sendBubbleMessage(MSG3.Replace("%value%", Convert.ToString(triggerMainSyncUploadFileCount)));
                        }
                    }
                }
            }
            catch (Exception triggerError)
            {
                // The lock has already been released when this runs. It repeats the normal-end
                // status reset and timestamps so the status is not left at "1", but it sends no
                // pop-up.
                debugLog("Error", "triggerProcess() unexpected error." + triggerError.Message + "\n" + triggerError.Source);
                if (triggerBackupStatus)
                {
                    setStatus("BackupEventStatus", "0");
                    setLastProcessingTime("LastBackupEventTime");
                    setLastProcessingTime("LastBackupTime");
                }
                else
                {
                    setStatus("SyncEventStatus", "0");
                    setLastProcessingTime("LastSyncEventTime");
                    setLastProcessingTime("LastSyncTime");
                }
            }
        }

        
        /// <summary>
        /// Splits the file into 16 KiB chunks, takes the CRC32 of each and compares it, as a
        /// decimal string, with the value stored for that 1-based chunk index under fileID. Each
        /// chunk that differs or has no stored value is returned as "index|crc". An exception ends
        /// the scan and returns the entries collected so far, logging the error.
        /// </summary>
        private List<string> findBackupCRC32Difference(string filePath, string fileID)
        {

            List<string> result = new System.Collections.Generic.List<string>();
            try
            {
                debugLog("INFO", "findBackupCRC32Difference :" + filePath);
                System.IO.FileStream fileStream;
                System.IO.BinaryReader reader;
                byte[] binFile;
                int count = 0;
                long fileLen = 0;
                int corrent16KUseLen = 0;
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(filePath);
                fileLen = fileInfo.Length;
                fileInfo = null;
                // Example: a 40,000-byte file gives 40000 / 16384 = 2, and the remainder of 7,232
                // adds a third chunk. The chunks start at offsets 0, 16384 and 32768, and the last
                // read returns only 7,232 bytes.
                count = (int)(fileLen / 16384);
                corrent16KUseLen = 16384;
                if (fileLen % 16384 != 0) { count = count + 1; }

                // An empty file is treated as one chunk of zero bytes, so it still gets a CRC to
                // compare.
                if (fileLen == 0) { count = 1; }
                debugLog("INFO", "trunk count:" + Convert.ToString(count));

                fileStream = System.IO.File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
                reader = new BinaryReader(fileStream);

                for (int i = 1; i <= count; i++)
                {
                    // The cast to long before multiplying keeps the offset from overflowing int on
                    // large files.
                    fileStream.Position = (long)(i - 1) * 16384;
                    binFile = reader.ReadBytes(corrent16KUseLen);
                    string crcBase64String = System.Convert.ToBase64String(binFile);
                    string s = Convert.ToString(CRC32.CalcCRC32Byte(binFile));
                    // A chunk that matches needs no entry, except for the last chunk when a stored
                    // value exists for the next index.
                    if (getCRC32Value(fileID, Convert.ToString(i)) == s)
                    {
                        if (i == count)
                        {
                            // A stored value at count + 1 means the file now has fewer chunks than
                            // when the values were stored. The matching last chunk is reported
                            // anyway, and ClearCRC32Value is called with this index.
                            if (getCRC32Value(fileID, Convert.ToString(i + 1)) != "")//處理trunk 數減少的情況。
                            {
                                debugLog("INFO", "Shorten trunk! trunk sequence:" + Convert.ToString(i));
                                result.Add(Convert.ToString(i) + "|" + s);
                                ClearCRC32Value(fileID, i);
                            }
                        }
                    }
                    else
                    {

                        // A missing stored value reads as "", which never equals a CRC string, so
                        // new chunks are always reported here.
                        debugLog("INFO", "trunk sequence:" + Convert.ToString(i) + " has difference!, old = " + getCRC32Value(fileID, Convert.ToString(i)) + ", new=" + s);
                        result.Add(Convert.ToString(i) + "|" + s);
                    }
                }
                reader.Close();
                fileStream.Close();
                debugLog("INFO", "findBackupCRC32Difference ok!");
            }
            catch (Exception ge)
            {
                debugLog("ERROR", "program error, message = " + ge.Message + ", stack trace = " + ge.StackTrace);
            }
            return result;
        }
        /// <summary>
        /// Writes the CRC32 of each 16 KiB chunk, as a decimal string, into the INI file
        /// "&lt;trunkFolderPath&gt;\&lt;fileID&gt;.unique". Each value goes under section
        /// TRUNKVALUE with keys "1", "2" and so on. findBackupCRC32Difference compares later chunk
        /// CRCs against these stored values. Errors are logged and swallowed.
        /// </summary>
        private void generateBackupCRC32Value(string filePath, string fileID)
        {
            try
            {
                debugLog("INFO", "generateBackupCRC32Value :" + filePath);
                System.IO.FileStream fileStream;
                System.IO.BinaryReader reader;
                byte[] binFile;
                int count = 0;
                long fileLen = 0;
                int corrent16KUseLen = 0;
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(filePath);
                fileLen = fileInfo.Length;
                fileInfo = null;
                count = (int)(fileLen / 16384);

                // The cap applies before the remainder chunk is added, so at most 601 chunks are
                // written. Example: 20,000,000 bytes gives 1220 full chunks, capped to 600, and
                // the remainder of 11,520 adds one, for 601. findBackupCRC32Difference applies no
                // such cap.
                if (count > 600) { count = 600; }
                corrent16KUseLen = 16384;
                if (fileLen % 16384 != 0) { count = count + 1; }
                // Same rule as in findBackupCRC32Difference: an empty file stores one CRC, taken
                // over zero bytes.
                if (fileLen == 0) { count = 1; }
                debugLog("INFO", "trunk count:" + Convert.ToString(count));
                fileStream = System.IO.File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
                reader = new BinaryReader(fileStream);
                string indexPath = trunkFolderPath + "\\" + fileID + ".unique";
                IniFile ma = new IniFile(indexPath);
                for (int i = 1; i <= count; i++)
                {
                    // This offset is computed in int. The 601-chunk cap keeps it under about 9.9
                    // million, so it stays in range.
                    fileStream.Position = (i - 1) * 16384;
                    binFile = reader.ReadBytes(corrent16KUseLen);
                    string crcBase64String = System.Convert.ToBase64String(binFile);
                    string s = "";
                    s = Convert.ToString(CRC32.CalcCRC32Byte(binFile));
                    // Keys that already exist are overwritten. Keys above the current count from
                    // an earlier, longer file are not removed here.
                    ma.IniWriteValue("TRUNKVALUE", Convert.ToString(i), s);
                }

                ma = null;
                reader.Close();
                fileStream.Close();
                debugLog("INFO", "generateBackupCRC32Value ok!");
            }
            catch (Exception ge)
            {
                debugLog("ERROR", "program error, message = " + ge.Message + ", stack trace = " + ge.StackTrace);
            }

        }

        /// <summary>
        /// Handles one path in two modes. With computeStat it only adds size and file counts to the
        /// rule statistics and sets presentation markers. Without it, it uploads each file with
        /// retries and marks the folder's presentation "1" or "0" by whether everything succeeded.
        /// A file path is handled on its own; a folder is listed one level deep, and each subfolder
        /// is passed to uploadFolder.
        /// </summary>
        public void scanAFolder(string uploadPath, string currentID, bool isBackup, bool computeStat)
        {
              // An empty folder ID, which happens for example after a failed ID lookup in
              // scanSyncFolders, gives no target for uploads, so upload mode does nothing.
              // Statistics mode still runs.
              if (currentID == "" && !computeStat)
              {
                  return;
              }
              try
              {
                if (System.IO.File.Exists(uploadPath)) //單一檔案的處理
                {
                    if (!isInExcludeList(uploadPath, isBackup))
                    {
                        // Statistics mode counts totals every time it runs, with no FILE_STAT
                        // check, and sets the FILE_STAT marker for later upload passes. Processed
                        // counters are added only when the file's presentation is already "1".
                        if (computeStat)
                        {
                            // 5 ms per counted file, so counting 1,000 files adds about 5 seconds.
                            System.Threading.Thread.Sleep(5);
                            System.IO.FileInfo info = new System.IO.FileInfo(uploadPath);
                            long tfileSize = info.Length;
                            info = null;
                            addRuleStatValue(uploadPath, "TotalFiles", 1);
                            addRuleStatValue(uploadPath, "TotalSize", tfileSize);
                            addRuleStatValue("", "TotalFiles", 1);
                            addRuleStatValue("", "TotalSize", tfileSize);
                            setMirrorValue("FILE_STAT", uploadPath, "1");
                            if (getPresentation(uploadPath) == "1")
                            {
                                addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                addRuleStatValue(uploadPath, "ProcessedSize", tfileSize);
                                addRuleStatValue("", "ProcessedFiles", 1);
                                addRuleStatValue("", "ProcessedSize", tfileSize);
                                setMirrorValue("FILE_STAT2", uploadPath, "1");
                            }
                            else if (getPresentation(uploadPath) == "")
                            {
                                setMirrorValue("FILE_STAT2", uploadPath, "");
                                // Presentation is written for every sync scan, but for a backup
                                // scan only when PCFolderID is not "-10000". The same condition
                                // guards the other presentation writes for this scan's own path.
                                if (PCFolderID != "-10000" || !isBackup)
                                {
                                    setPresentation(uploadPath, "0");
                                }
                            }
                        }
                        else
                        {
                            // Same retry rules as in triggerProcess, without the locked-file wait:
                            // up to 10 uploads 100 ms apart, cut short by lasterror "224",
                            // "NOT_EXIST" or "218", or by the first success.
                            bool flag = true;
                            for (int i = 0; i < 10 && multi_retry; i++)
                            {
                                if (lasterror == "224")
                                {
                                    i = 10;
                                    lasterror = "";
                                    break;
                                }
                                if (lasterror == "NOT_EXIST")
                                {
                                    i = 10;
                                    break;
                                }
                                if (lasterror == "218")
                                {
                                    lasterror = "";
                                    i = 9;
                                    if (isBackup)
                                    {
                                        if (!CheckPCFolder())
                                        {
                                            PCFolderNotExist();
                                            i = 10;
                                            break;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                                long fileSize = getFileSize(uploadPath);
                                if (getMirrorValue("FILE_STAT", uploadPath) == "")
                                {
                                    addRuleStatValue(uploadPath, "TotalFiles", 1);
                                    addRuleStatValue(uploadPath, "TotalSize", fileSize);
                                    addRuleStatValue("", "TotalFiles", 1);
                                    addRuleStatValue("", "TotalSize", fileSize);
                                    setMirrorValue("FILE_STAT", uploadPath, "1");
                                }
                                flag = uploadFile(uploadPath, currentID, isBackup, false, true, false);
                                // Returning here ends the whole scan of this path. No failure
                                // history is written and no presentation is updated for the file.
                                if (getBackupEnable() == "0" ||
                                    ((!getRealBackEnable()) && isBackup) ||
                                    ((getDisableSync() == "1") && (!isBackup)) ||
                                    (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                                {
                                    return;
                                }
                                if (flag)
                                {
                                    if (getMirrorValue("FILE_STAT2", uploadPath) == "")
                                    {
                                        addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                        addRuleStatValue(uploadPath, "ProcessedSize", fileSize);
                                        addRuleStatValue("", "ProcessedFiles", 1);
                                        addRuleStatValue("", "ProcessedSize", fileSize);
                                        setMirrorValue("FILE_STAT2", uploadPath, "1");
                                    }
                                    break;
                                }
                                debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(i) + " " + uploadPath);
                                System.Threading.Thread.Sleep(100);
                            }

                            // On final failure: a sync scan clears lastChangeSeq, the change
                            // sequence is reset, and the failure goes to the history.
                            if (!flag)
                            {
                                if (!isBackup)
                                {
                                    lastChangeSeq = "";
                                }
                                //上傳失敗時，要將同步資料夾的 seqID 重置，以避免遺漏同步。
                                resetMySyncFolderChangeSeq();
                                addHistory("upload:" + uploadPath, "Fail", isBackup);
                            }
                        }
                    }
                    // A single file needs no folder handling, so the method ends here in both
                    // modes.
                    return;
                }
                else
                {
                    // Only the first ID recorded for a path is kept; a later call with a different
                    // currentID does not replace it.
                    if (getMirrorValue("FOLDER_ID", uploadPath) == "")
                    {
                        setMirrorValue("FOLDER_ID", uploadPath, currentID);
                    }
                    // Becomes false when any file upload or any subfolder's uploadFolder fails. It
                    // decides the folder's presentation at the end.
                    bool noError = true;
                    if (System.IO.Directory.Exists(uploadPath))
                    {
                        // Lists only the direct files and subfolders. A path that is neither a
                        // file nor a directory gets no more than the FOLDER_ID record above.
                        string[] files = System.IO.Directory.GetFiles(uploadPath, "*.*");
                        string[] folders = System.IO.Directory.GetDirectories(uploadPath, "*");
                        // First sight of a folder: presentation starts as "0" when it has content
                        // and "1" when it is empty, because an empty folder has nothing left to
                        // upload.
                        if (getPresentation(uploadPath) == "")
                        {
                            if (PCFolderID != "-10000" || !isBackup)
                            {
                                if (files.Length > 0 || folders.Length > 0)
                                {
                                    setPresentation(uploadPath, "0");
                                }
                                else
                                {
                                    setPresentation(uploadPath, "1");
                                }
                            }
                        }
                        for (int i = 0; i < files.Length; i++)
                        {
                            if (!isInExcludeList(files[i], isBackup))
                            {
                                // Unlike the single-file branch, a file with no presentation is
                                // set to "0" here without the PCFolderID check.
                                if (computeStat)
                                {
                                    System.Threading.Thread.Sleep(5);
                                    System.IO.FileInfo info = new System.IO.FileInfo(files[i]);
                                    long tfileSize = info.Length;
                                    info = null;
                                    addRuleStatValue(files[i], "TotalFiles", 1);
                                    addRuleStatValue(files[i], "TotalSize", tfileSize);
                                    addRuleStatValue("", "TotalFiles", 1);
                                    addRuleStatValue("", "TotalSize", tfileSize);
                                    setMirrorValue("FILE_STAT", files[i], "1");
                                    if (getPresentation(files[i]) == "1")
                                    {
                                        addRuleStatValue(files[i], "ProcessedFiles", 1);
                                        addRuleStatValue(files[i], "ProcessedSize", tfileSize);
                                        addRuleStatValue("", "ProcessedFiles", 1);
                                        addRuleStatValue("", "ProcessedSize", tfileSize);
                                        setMirrorValue("FILE_STAT2", files[i], "1");
                                    }
                                    else if (getPresentation(files[i]) == "")
                                    {
                                        setPresentation(files[i], "0");
                                        setMirrorValue("FILE_STAT2", files[i], "");
                                    }

                                }
                                else
                                {
                                    System.Threading.Thread.Sleep(1);
                                    bool flag = true;

                                    for (int j = 0; j < 10 && multi_retry; j++)
                                    {
                                        if (lasterror == "224")
                                        {
                                            j = 10;
                                            lasterror = "";
                                            break;
                                        }
                                        if (lasterror == "NOT_EXIST")
                                        {
                                            j = 10;
                                            break;
                                        }
                                        if (lasterror == "218")
                                        {
                                            lasterror = "";
                                            j = 9;
                                            if (isBackup)
                                            {
                                                if (!CheckPCFolder())
                                                {
                                                    PCFolderNotExist();
                                                    j = 10;
                                                    break;
                                                }
                                                break;
                                            }
                                            else
                                            {
                                                break;
                                            }
                                        }

                                        long fileSize = getFileSize(files[i]);
                                        if (getMirrorValue("FILE_STAT", files[i]) == "")
                                        {
                                            addRuleStatValue(files[i], "TotalFiles", 1);
                                            addRuleStatValue(files[i], "TotalSize", fileSize);
                                            addRuleStatValue("", "TotalFiles", 1);
                                            addRuleStatValue("", "TotalSize", fileSize);
                                            setMirrorValue("FILE_STAT", files[i], "1");
                                        }
                                        // The fifth argument is true only for the last file in the
                                        // listing. With 3 files, only the call for files[2] passes
                                        // true.
                                        flag = uploadFile(files[i], currentID, isBackup, computeStat, (files.Length == (i + 1)), false);
                                        // An early stop returns before the subfolders and before
                                        // the folder's presentation is set, so the presentation
                                        // keeps its earlier value.
                                        if (getBackupEnable() == "0" ||
                                            ((!getRealBackEnable()) && isBackup) ||
                                            ((getDisableSync() == "1") && (!isBackup)) ||
                                            (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                                        {
                                            return;
                                        }
                                        if (flag)
                                        {
                                            if (getMirrorValue("FILE_STAT2", files[i]) == "")
                                            {
                                                addRuleStatValue(files[i], "ProcessedFiles", 1);
                                                addRuleStatValue(files[i], "ProcessedSize", fileSize);
                                                addRuleStatValue("", "ProcessedFiles", 1);
                                                addRuleStatValue("", "ProcessedSize", fileSize);
                                                setMirrorValue("FILE_STAT2", files[i], "1");
                                            }
                                            break;
                                        }
                                        debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(j) + " " + files[i]);
                                        System.Threading.Thread.Sleep(100);

                                    }


                                    // One failed file is enough to make the folder's presentation
                                    // "0" at the end, even if every other file succeeds.
                                    if (!flag)
                                    {
                                        if (!isBackup)
                                        {
                                            lastChangeSeq = "";
                                        }

                                        noError = false;
                                        //上傳失敗時，要將同步資料夾的 seqID 重置，以避免遺漏同步。
                                        resetMySyncFolderChangeSeq();
                                        addHistory("upload:" + files[i], "Fail", isBackup);
                                    }
                                }
                            }
                        }

                        // Subfolders go through uploadFolder with the same mode and this folder's
                        // currentID. A false return from it counts as a failure for this folder.
                        for (int i = 0; i < folders.Length; i++)
                        {
                            if (!isInExcludeList(folders[i], isBackup))
                            {
                                bool flag = uploadFolder(folders[i], currentID, isBackup, computeStat, false);
                                if (!flag)
                                {
                                    noError = false;
                                }
                            }
                        }
                        // Only upload mode changes the folder's final presentation. Statistics
                        // mode leaves the value set when the folder was first seen.
                        if (!computeStat)
                        {
                            if (PCFolderID != "-10000" || !isBackup)
                            {
                                if (noError)
                                {
                                    setPresentation(uploadPath, "1");
                                }
                                else
                                {
                                    setPresentation(uploadPath, "0");
                                }
                            }
                        }
                    }
                }

              }
              catch (Exception de)
              {
                  // Covers errors such as access being denied while listing a folder. The rest of
                  // this path is skipped, but the caller's scan continues.
                  debugLog("ERROR", "Scan a folder error, message = " + de.Message + ", stack trace = " + de.StackTrace);
              }
        }

         /// <summary>
         /// Writes GetStat under this user's BackupSetting key. There is no try block, so a
         /// registry error reaches the caller.
         /// </summary>
         private void setGetStat(string status)
         {
                RegistryKey Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore\" + userID + @"\BackupSetting");
                Key.SetValue("GetStat", status);
                Key.Close();
                Key = null;
        }
         /// <summary>
         /// Writes the message into the Smsg value of the shared product key, not the per-user one.
         /// Registry errors reach the caller.
         /// </summary>
         private void setToolTip(string msg)
         {
             RegistryKey Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\OBSAZA\OmniStore\YoStore");
             Key.SetValue("Smsg", msg);
             Key.Close();
             Key = null;
         }
        /// <summary>
        /// Full sync pass under locker1: it marks SyncScanStatus "1" and runs
        /// deleteProblemFiles(false). It then scans the main sync folder unless it is
        /// "DO_NOT_APPLY", then every special folder, and finally sets the status back to "0" and
        /// stamps the scan and sync times. All scans here run in upload mode, not statistics mode.
        /// </summary>
        public void scanSyncFolders()
        {
            lock (locker1)
            {
                setStatus("SyncScanStatus", "1");
                deleteProblemFiles(false);
                if (mainSyncFolder != "DO_NOT_APPLY")
                {
                    // A missing local folder produces a pop-up with MSG6 and its path, and the
                    // main-folder scan is skipped.
                    if (!System.IO.Directory.Exists(mainSyncFolderPath))
                    {
                        sendBubbleMessage(MSG6.Replace("%value%", mainSyncFolderPath));
                    }
                    else
                    {
                        debugLog("SYNCINFO", "Scan a folder start:" + mainSyncFolderPath);
                        // The remote ID is fetched only while it is empty. A "NETWORK_ERROR"
                        // result leaves it empty, so the next scan asks again. scanAFolder then
                        // returns at once for that folder, because it does nothing in upload mode
                        // without an ID.
                        if (mainSyncFolderID == "")//第一次建立時，取得id。
                        {
                            debugLog("SYNCINFO", "mainSyncFolderID = null");
                            string mainID = getCurrentFolderID(mainSyncFolder, "-5", false);
                            debugLog("SYNCINFO", "get mainSyncFolderID = " + mainID);
                            if (mainID != "NETWORK_ERROR")
                            {
                                mainSyncFolderID = mainID;
                                // Change tracking is set up right after the ID is first obtained,
                                // and only when the lookup succeeded.
                                setChangeSeq(mainSyncFolderID, mainSyncFolder);
                            }
                        }


                        scanAFolder(mainSyncFolderPath, mainSyncFolderID, false, false);
                        debugLog("SYNCINFO", "Scan a folder complete:" + mainSyncFolderPath);
                    }
                }
                for (int i = 0; i < specialFolderListCount; i++)
                {
                    debugLog("SYNCINFO", "Scan a special folder start:" + specialFolderLocalPathList[i]);
                    // Each special folder follows the same rule as the main folder. A folder whose
                    // ID lookup failed is skipped by scanAFolder's empty-ID check, and the next
                    // scan retries the lookup.
                    if (specialFolderIDList[i] == "")
                    {
                        string specialID = getCurrentFolderID(specialFolderDisplayList[i], "-5", false);
                        if (specialID != "NETWORK_ERROR")
                        {
                            specialFolderIDList[i] = specialID;
                            setChangeSeq(specialFolderIDList[i], specialFolderDisplayList[i]);
                        }
                    }
                    scanAFolder(specialFolderLocalPathList[i], specialFolderIDList[i], false, false);
                    debugLog("SYNCINFO", "Scan a folder complete:" + specialFolderLocalPathList[i]);
                }

                setStatus("SyncScanStatus", "0");
                setLastProcessingTime("LastSyncScanTime");
                setLastProcessingTime("LastSyncTime");
            }
        }

        #region Get HWInfo
        /// <summary>
        /// Reads Manufacturer from WMI Win32_ComputerSystem. With several instances the last one
        /// wins. Any exception, including a null property value, returns "unknow".
        /// </summary>
        private string GetManufacturer()
        {
            try
            {

                string str = "";
                if (str == "")
                {
                    ManagementClass mc = new ManagementClass("Win32_ComputerSystem");
                    ManagementObjectCollection moc = mc.GetInstances();
                    foreach (ManagementObject mo in moc)
                    {
                        str = mo.Properties["Manufacturer"].Value.ToString();
                    }
                    moc = null;
                    mc = null;
                }

                return str;
            }
            catch
            {
                return "unknow";
            }
        }
        /// <summary>
        /// Same pattern as GetManufacturer, reading the Model property.
        /// </summary>
        private string GetProductName()
        {
            try
            {
                string str = "";
                if (str == "")
                {
                    ManagementClass mc = new ManagementClass("Win32_ComputerSystem");
                    ManagementObjectCollection moc = mc.GetInstances();
                    foreach (ManagementObject mo in moc)
                    {
                        str = mo.Properties["Model"].Value.ToString();
                    }
                    moc = null;
                    mc = null;
                }
                return str;
            }
            catch
            {
                return "unknow";
            }
        }
        /// <summary>
        /// Returns the MAC address of the first adapter whose Description contains "10/100" or
        /// "Ethernet" at an index above zero, with colons removed to leave bare hex digits. It
        /// returns "" when no adapter matches. A null Description or MACAddress on a checked
        /// adapter throws, which returns "unknow".
        /// </summary>
        private string GetMacAddress()
        {
            try
            {
                string str = "";
                ManagementClass mc = new ManagementClass("Win32_NetworkAdapter");
                ManagementObjectCollection moc = mc.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    string sDescription = mo.Properties["Description"].Value.ToString();
                    if (sDescription.IndexOf("10/100") > 0 || sDescription.IndexOf("Ethernet") > 0)
                    {
                        str = mo.Properties["MACAddress"].Value.ToString();
                        str = str.Replace(":", "");
                        break;
                    }
                }
                moc = null;
                mc = null;

                return str;
            }
            catch
            {
                return "unknow";
            }
        }
        /// <summary>
        /// Reads IdentifyingNumber from WMI Win32_ComputerSystemProduct. The last instance wins,
        /// and any exception returns "unknow".
        /// </summary>
        private string GetMachineID()
        {
            try
            {

                string str = "";
                ManagementClass mc = new ManagementClass("Win32_ComputerSystemProduct");
                ManagementObjectCollection moc = mc.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    str = mo.Properties["IdentifyingNumber"].Value.ToString();
                }
                moc = null;
                mc = null;
                return str;
            }
            catch
            {
                return "unknow";
            }
        }
        /// <summary>
        /// Reads the WMI UUID and reverses the order of the two-character pairs in each
        /// dash-separated group except the last. Example: "12345678-ABCD-EF01-2345-6789ABCDEF01"
        /// becomes "78563412-CDAB-01EF-4523-6789ABCDEF01".
        /// </summary>
        private string GetUUID()
        {
            try
            {
                string str = "";
                ManagementClass mc = new ManagementClass("Win32_ComputerSystemProduct");
                ManagementObjectCollection moc = mc.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    str = mo.Properties["UUID"].Value.ToString();
                }


                string[] strAry = null;
                int i = 0;
                int j = 0;
                strAry = str.Split('-');
                str = "";
                // Covers every group but the last. Each pass takes pairs from the end of the group
                // and moves toward its start, then adds a dash.
                for (i = 0; i <= strAry.Length - 2; i++)
                {
                    for (j = 1; j <= strAry[i].Length / 2; j++)
                    {
                        str = str + strAry[i].Substring(strAry[i].Length - j * 2, 2);
                    }
                    str = str + "-";
                }
                // The last group is appended unchanged. A UUID with no dash is returned as it was
                // read.
                str = str + strAry[strAry.Length - 1];
                moc = null;
                mc = null;

                return str;
            }
            catch
            {
                return "unknow";
            }
        }
        #endregion
        /// <summary>
        /// Implements the .NET Framework ICertificatePolicy interface. It only has an effect if
        /// code elsewhere assigns it to ServicePointManager.CertificatePolicy.
        /// </summary>
        internal class TrustAllCertificatePolicy : System.Net.ICertificatePolicy
        {
            public TrustAllCertificatePolicy()
            { }

            /// <summary>
            /// Returns true only when the reported problem code is 0. Any nonzero code rejects the
            /// certificate.
            /// </summary>
            public bool CheckValidationResult(ServicePoint sp, X509Certificate cert, WebRequest req, int problem)
            { return problem == 0; }

        }
    }
}
