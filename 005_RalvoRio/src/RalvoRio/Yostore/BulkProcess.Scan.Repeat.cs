/*
 * Reacts to single file-change triggers and runs folder scans for a backup and sync client. Files
 * are uploaded through bounded retry loops, and per-rule and overall statistics are recorded,
 * using mirror values as once-per-path markers. triggerProcess reads the instance fields
 * triggerfullPath, triggerBackupStatus and isBackupNowItem, so these must be set before it is
 * called. scanSyncFolders passes the main sync folder and each special folder to scanAFolder,
 * which hands each subfolder to uploadFolder. The retry loops share lasterror and multi_retry, and
 * failures reset lastChangeSeq. Other helpers keep per-chunk CRC32 values for backups, write
 * registry values and read hardware identifiers through WMI.
 */
using Obsaza.Utility;

using Microsoft.Win32;

using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Web;
using System.Windows.Forms;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Writes the message to the NewPop value under the current user's key, then writes the
        /// same text to the Application event log. Every exception is swallowed, so a caller never
        /// learns of a failure. The registry write can succeed while the log write fails, for
        /// example when the event source is not registered.
        /// </summary>
        private void sendBubbleMessage(string message)
        {
            try
            {
                RegistryKey rkDrive = Registry.CurrentUser;
                // CreateSubKey opens the key if it exists and creates it otherwise, so the first
                // call on a fresh profile still works.
                RegistryKey rkSubKey = rkDrive.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\");
                rkSubKey.SetValue("NewPop", message);
                rkSubKey.Close();
                rkSubKey = null;

                EventLog logger = new EventLog();
                logger.Log = "Application";
                logger.Source = "BRIVERIA WebStorage";
                logger.WriteEntry(message);
                logger = null;
            }
            catch { }
        }

        private enum LOGCONFIG { normal, backup, sync }

        /// <summary>
        /// Certificate policy whose CheckValidationResult accepts a certificate only when the
        /// framework reports a problem code of zero, meaning no validation problem was found. The
        /// service point, certificate and request arguments are not read.
        /// </summary>
        internal class TrustAllCertificatePolicy : ICertificatePolicy
        {
            public TrustAllCertificatePolicy()
            {
            }

            public bool CheckValidationResult(ServicePoint sp, X509Certificate cert, WebRequest req, int problem)
            {
                return problem == 0;
            }
        }

        /// <summary>
        /// Handles one change event for triggerfullPath. It picks a lock for the kind of folder and
        /// drops the event if automation is off for that kind. It then resolves the parent folder
        /// ID and either rescans everything or uploads the folder or file. Event status and
        /// last-processing times are updated, and a bubble message may be shown. An exception
        /// anywhere is logged and the status is reset in the catch.
        /// </summary>
        public void triggerProcess()
        {
            debugLog("INFO", "triggerProcess start, triggerFullPath = " + triggerfullPath);

            try
            {

                // Backup triggers use locker3. Other triggers use locker1 unless the path lies
                // under a BIGPACKER, CALENDAR or bookmark special folder. Triggers that hold
                // different lock objects do not block each other, while triggers of the same kind
                // run one at a time.
                object current_lock;
                if (triggerBackupStatus)
                {
                    debugLog("INFO", "backup trigger:" + triggerfullPath);
                    current_lock = locker3;
                }
                else
                {
                    current_lock = locker1;

                    // Stops at the first special folder whose local path is a case-insensitive
                    // prefix of the trigger path. For example, a special folder C:\Cal matches the
                    // trigger C:\Cal\a.ics.
                    for (int f = 0; f < specialFolderListCount; f++)
                    {
                        if (specialFolderDisplayList[f] == "BIGPACKER")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[f].ToLower()))
                            {
                                debugLog("INFO", "bigPacker trigger:" + triggerfullPath);
                                current_lock = lockerBigPacker;
                                break;
                            }
                        }
                        else if (specialFolderDisplayList[f] == "CALENDAR")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[f].ToLower()))
                            {
                                debugLog("INFO", "calendar trigger:" + triggerfullPath);
                                current_lock = lockerCalendar;
                                break;
                            }
                        }
                        else if (specialFolderDisplayList[f] == "IE_FAVORITES" || specialFolderDisplayList[f] == "CHROME_BOOKMARK" || specialFolderDisplayList[f] == "FF3_BOOKMARK")
                        {
                            if (triggerfullPath.ToLower().StartsWith(specialFolderLocalPathList[f].ToLower()))
                            {
                                debugLog("INFO", "bookmark trigger:" + triggerfullPath);
                                current_lock = lockerBookmark;
                                break;
                            }
                        }
                    }

					// Checked after the loop, so a backup-now item takes lockerBackupNow even when
					// a special folder matched.
					if(isBackupNowItem)
					{
						debugLog("INFO", "backupnow trigger:" + triggerfullPath);
                        current_lock = lockerBackupNow;
					}
                }

                // This is a reference comparison. It holds only for a non-backup trigger that
                // matched no special folder and is not a backup-now item.
                if (current_lock == locker1)
                {
                    debugLog("INFO", "mySyncFolder trigger:" + triggerfullPath);
                }

                // Both automation checks run before the lock is taken, so a dropped trigger never
                // waits on other work. The sync check drops only locker1 triggers, so
                // special-folder triggers are still processed when sync automation is disabled.
                if (triggerBackupStatus == true && this.getAutomation("DisableBackupAutomation") == "1")
                {
                    debugLog("INFO", "backup trigger and backupautomation is false, drop.");
                    return;
                }
                if (triggerBackupStatus == false && this.getAutomation("DisableSyncAutomation") == "1" && current_lock == locker1)
                {
                    debugLog("INFO", "mysyncfolder trigger and syncautomation is false, drop.");
                    return;
                }

                lock (current_lock)
                {
                    // Read at the end to decide on the bubble message. Resetting it here keeps a
                    // count from an earlier trigger from being reported again.
                    triggerMainSyncUploadFileCount = 0;
                    this.triggerParentFolderID = getFolderID(Path.GetDirectoryName(triggerfullPath));

                    // An empty parent ID falls back to a full scan instead of a single upload. C#
                    // locks are re-entrant on the same thread, so scanSyncFolders can take locker1
                    // while this method already holds it. This branch skips the event status and
                    // time updates in the else part.
                    if (triggerParentFolderID == "")
                    {
                        debugLog("INFO", "triggerParentFolderID == null " + triggerfullPath);
                        debugLog("INFO", "force backup or sync scan");
                        if(triggerBackupStatus)
                            this.scanBackupFolders();
						else
							this.scanSyncFolders();
                    }
                    else
                    {
                        // Event status stays "1" while the event is being processed. It returns to
                        // "0" at the end, on the early return inside the retry loop, or in the
                        // catch.
                        if (triggerBackupStatus) setStatus("BackupEventStatus", "1"); else setStatus("SyncEventStatus", "1");




                        // An excluded path is not uploaded, but the status reset and time updates
                        // after this block still run.
                        if (!isInExcludeList(triggerfullPath, triggerBackupStatus))
                        {


                            if (Directory.Exists(triggerfullPath))
                            {
                                this.uploadFolder(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true);
                            }
                            else
                            {
                                bool success_flag = true;
                                // Up to ten upload attempts while multi_retry is set. lasterror is
                                // read before each attempt, so a value left by an earlier upload
                                // can end the loop before this file is tried. "224" is cleared on
                                // the way out, "NOT_EXIST" is left set, and "218" also ends the
                                // loop and is cleared, with a PC folder check for backups.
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
                                        if (triggerBackupStatus)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist();
                                                i = 10;
                                            }
                                        }
                                        break;
                                    }
                                    // The size is re-read on each attempt, so a file that is still
                                    // growing is counted at its current size.
                                    long file_size = getFileSize(triggerfullPath);

                                    // FILE_STAT marks a path as already counted, so TotalFiles and
                                    // TotalSize grow only once per path across retries and later
                                    // triggers. Each value is added twice: once to the rule keyed
                                    // by the path and once to the overall entry keyed by "".
                                    // Example: a 5000-byte file that needs three attempts adds 1
                                    // file and 5000 bytes once to each.
                                    if (getMirrorValue("FILE_STAT", triggerfullPath) == "")
                                    {


                                        addRuleStatValue(triggerfullPath, "TotalFiles", 1);
                                        addRuleStatValue(triggerfullPath, "TotalSize", file_size);
                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", file_size);
                                        setMirrorValue("FILE_STAT", triggerfullPath, "1");
                                    }



                                    success_flag = this.uploadFile(triggerfullPath, triggerParentFolderID, triggerBackupStatus, false, true, true);
                                    // After every attempt the loop stops if backup is disabled
                                    // overall, or real backup is off for a backup trigger. It also
                                    // stops if sync is disabled for a sync trigger, or the
                                    // schedule stop time has passed for a backup trigger. The
                                    // return resets the event status but skips the failure history
                                    // and the time updates below.
                                    if (getBackupEnable() == "0" || ((getRealBackEnable() == false && triggerBackupStatus == true)) || (getDisableSync() == "1" && triggerBackupStatus == false) || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && triggerBackupStatus == true))
                                    {
                                        if (triggerBackupStatus) setStatus("BackupEventStatus", "0"); else setStatus("SyncEventStatus", "0");
                                        return;
                                    }
                                    // FILE_STAT2 guards the processed counters the same way
                                    // FILE_STAT guards the totals, so a file is counted as
                                    // processed at most once.
                                    if (success_flag)
                                    {
                                        if (getMirrorValue("FILE_STAT2", triggerfullPath) == "")
                                        {


                                            addRuleStatValue(triggerfullPath, "ProcessedFiles", 1);
                                            addRuleStatValue(triggerfullPath, "ProcessedSize", file_size);

                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", file_size);
                                            setMirrorValue("FILE_STAT2", triggerfullPath, "1");

                                        }
                                        break;
                                    }
                                    else
                                    {
                                        // A file that no longer exists ends the retries.
                                        // success_flag stays false, so the failure handling after
                                        // the loop still runs.
                                        if (!File.Exists(triggerfullPath))
                                        {
                                            break;
                                        }

                                        // File.Open without a share argument asks for exclusive
                                        // sharing, so it throws while any other handle is open. A
                                        // locked file waits 3 seconds and i jumps to 7. Trace: an
                                        // exception at i = 0 sets i to 7, the loop increment makes
                                        // it 8, and only attempts 8 and 9 remain.
                                        try
                                        {
                                            FileStream fileStream = null;
                                            fileStream = File.Open(triggerfullPath, FileMode.Open, FileAccess.Read);
                                            fileStream.Close();

                                        }
                                        catch (Exception file_exception)
                                        {
                                            Thread.Sleep(3000);
                                            if (i < 7) i = 7;
                                        }
                                    }
                                    // Reached only after a failed attempt, because success breaks
                                    // out above it. The logged number is i after any jump to 7.
                                    debugLog("INFO", "trigger upload file error! retry=" + Convert.ToString(i) + " " + triggerfullPath);
                                    Thread.Sleep(100);
                                }
                                // success_flag starts true, so no failure is recorded when no
                                // upload was attempted. That happens when multi_retry is false or
                                // a lasterror check ends the loop before the first upload. On
                                // failure, lastChangeSeq is cleared for sync triggers only, while
                                // the change sequence reset and the history entry happen for both
                                // kinds.
                                if (!success_flag)
                                {
                                    if (!triggerBackupStatus) lastChangeSeq = "";
                                    resetMySyncFolderChangeSeq();
                                    addHistory("upload:" + triggerfullPath, "Fail", triggerBackupStatus);
                                }
                            }

                        }


                        // Runs for folders, files and excluded paths alike once the parent ID was
                        // found.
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



                        // The bubble appears only when files were counted and
                        // HideMySyncFolderPopUP is not "1". Example: a count of 3 replaces %value%
                        // in MSG3 with "3".
                        if (triggerMainSyncUploadFileCount > 0)
                            if (this.getBackupSettingValue("HideMySyncFolderPopUP") != "1")
                                this.sendBubbleMessage(MSG3.Replace("%value%", Convert.ToString(triggerMainSyncUploadFileCount)));


                    } //end trigger process

                } //end lock

            } //end try
            catch (Exception triggerProcessException)
            {
                // Resets status and times the same way as the normal path, so an error does not
                // leave the event status at "1".
                debugLog("Error", "triggerProcess() unexpected error." + triggerProcessException.Message + "\n" + triggerProcessException.Source);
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
        /// Splits the file into 1-based chunks of 16384 bytes and compares the CRC32 of each chunk
        /// with the value stored for fileID and that index. It returns one "index|crc" entry for
        /// each chunk that differs, plus the last chunk when the file has become shorter.
        /// </summary>
        private List<string> findBackupCRC32Difference(string filePath, string fileID)
        {
            List<string> difference = new List<string>();

            try
            {
                debugLog("INFO", "findBackupCRC32Difference :" + filePath);

                FileStream fs;
                BinaryReader br;
                byte[] fileTrunkBuffer;
                string textTrunkBuffer;

                FileInfo fileinfo = new FileInfo(filePath);
                long file_size = fileinfo.Length;
                fileinfo = null;

                // This is a ceiling division. Example: 40000 bytes gives 2 full chunks plus 1 for
                // the 7232-byte remainder, so 3 chunks. A zero-length file still gets one chunk,
                // whose buffer is empty.
                int trunk_count = (int)(file_size / 16384);
                if ((file_size % 16384) != 0)
                    trunk_count++;

                if (file_size == 0)
                    trunk_count = 1;

                debugLog("INFO", "trunk count:" + Convert.ToString(trunk_count));

                // File.Open asks for read access and lets others read, so it throws while another
                // process writes the file. An exception at any point is logged, and the entries
                // found before it are returned.
                fs = System.IO.File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
                br = new BinaryReader(fs);

                for (int i = 1; i <= trunk_count; i++)
                {
                    // The cast to long happens before the multiplication, so offsets above 2 GB do
                    // not overflow int.
                    fs.Position = (long)(i - 1) * 16384;
                    fileTrunkBuffer = br.ReadBytes(16384);
                    textTrunkBuffer = Convert.ToBase64String(fileTrunkBuffer);

                    // The CRC is compared as a decimal string, so stored values must use the same
                    // Convert.ToString formatting, as generateBackupCRC32Value does.
                    string crc32text = Convert.ToString(Obsaza.Utility.CRC32.CalcCRC32Byte(fileTrunkBuffer));

                    // When the last chunk matches but a stored value exists for the next index,
                    // the file has become shorter. That last chunk is reported and ClearCRC32Value
                    // is called with its index. Example: 5 stored chunks and a file that now has
                    // 3, with chunk 3 unchanged, gives the entry "3|crc". If chunk 3 also differs,
                    // it is added by the else branch and ClearCRC32Value is not called.
                    if (getCRC32Value(fileID, Convert.ToString(i)) == crc32text)
                    {
                        if (i == trunk_count && getCRC32Value(fileID, Convert.ToString(i + 1)) != "") //縮短狀況
                        {
                            debugLog("INFO", "Shorten trunk! trunk sequence:" + Convert.ToString(i));
                            difference.Add(Convert.ToString(i) + "|" + crc32text);
                            ClearCRC32Value(fileID, i);
                        }
                    }
                    else
                    {
                        debugLog("INFO", "trunk sequence:" + Convert.ToString(i) + " has difference!, old = " + getCRC32Value(fileID, Convert.ToString(i)) + ", new=" + crc32text);
                        difference.Add(Convert.ToString(i) + "|" + crc32text);
                    }
                }

                br.Close();
                fs.Close();
                debugLog("INFO", "findBackupCRC32Difference ok!");
            }
            catch (Exception syncUploadFileException)
            {
                debugLog("ERROR", "program error, message = " + syncUploadFileException.Message + ", stack trace = " + syncUploadFileException.StackTrace);
            }
            return difference;
        }

        /// <summary>
        /// Computes the CRC32 of each 16384-byte chunk and writes it to the INI file
        /// "&lt;trunkFolderPath&gt;\&lt;fileID&gt;.unique", in section TRUNKVALUE, keyed by the
        /// 1-based chunk index. Any exception is logged, and the values already written stay in the
        /// file.
        /// </summary>
        private void generateBackupCRC32Value(string filePath, string fileID)
        {
            try
            {
                debugLog("INFO", "generateBackupCRC32Value :" + filePath);

                FileStream fs;
                BinaryReader br;
                byte[] fileTrunkBuffer;
                string textTrunkBuffer;
                FileInfo fileinfo = new FileInfo(filePath);

                int file_size = (int)fileinfo.Length;
                fileinfo = null;

                // The full-chunk count is capped at 600 before the remainder adds one, so at most
                // 601 values are written. Example: 20,000,000 bytes gives 1220 full chunks, capped
                // to 600, and the nonzero remainder makes 601. Chunk 601 is then read at offset
                // 9,830,400.
                int trunk_count = file_size / 16384;
                if (trunk_count > 600)
                    trunk_count = 600;

                if ((file_size % 16384) != 0)
                    trunk_count++;

                if (file_size == 0)
                    trunk_count = 1;

                debugLog("INFO", "trunk count:" + Convert.ToString(trunk_count));

                fs = System.IO.File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
                br = new BinaryReader(fs);

                string temp_file_path = this.trunkFolderPath + @"\" + fileID + ".unique";
                IniFile ini_file = new IniFile(temp_file_path);

                for (int i = 1; i <= trunk_count; i++)
                {
                    // With at most 601 chunks the largest offset is 600 * 16384 = 9,830,400, which
                    // fits in int arithmetic.
                    fs.Position = (i - 1) * 16384;
                    fileTrunkBuffer = br.ReadBytes(16384);
                    textTrunkBuffer = Convert.ToBase64String(fileTrunkBuffer);

                    String crc32text = "";
                    crc32text = Convert.ToString(Obsaza.Utility.CRC32.CalcCRC32Byte(fileTrunkBuffer));

                    ini_file.IniWriteValue("TRUNKVALUE", Convert.ToString(i), crc32text);
                }

                ini_file = null;
                br.Close();
                fs.Close();
                debugLog("INFO", "generateBackupCRC32Value ok!");
            }
            catch (Exception syncUploadFileException)
            {
                debugLog("ERROR", "program error, message = " + syncUploadFileException.Message + ", stack trace = " + syncUploadFileException.StackTrace);
            }
        }

        /// <summary>
        /// Processes one path, which may be a file or a directory, in one of two modes. Stat mode
        /// (computeStat true) only counts totals and treats a presentation value of "1" as already
        /// processed. Upload mode uploads each file with the same retry loop as triggerProcess. For
        /// a directory, files are handled first, then each subfolder goes to uploadFolder, and the
        /// folder's presentation is set from the combined result.
        /// </summary>
        public void scanAFolder(string uploadPath, string currentID, bool isBackup, bool computeStat)
        {
            // Nothing is done when there is no folder ID and stats are not wanted, because
            // uploading needs an ID. Stat mode still runs with an empty ID.
            if (currentID == "" && computeStat == false)
            {
            }
            else
            {
                try
                {
                    if (File.Exists(uploadPath))
                    {
                        if (!isInExcludeList(uploadPath, isBackup))
                        {
                            if (computeStat == true)
                            {
                                // The pause of 5 ms per file in stat mode adds up: 10,000 files
                                // take at least 50 seconds.
                                Thread.Sleep(5);

                                FileInfo fileinfo = new FileInfo(uploadPath);
                                int file_size = (int)fileinfo.Length;
                                fileinfo = null;


                                // Unlike upload mode, no FILE_STAT check guards these adds, so
                                // each stat pass adds the file again. FILE_STAT is still set, so a
                                // later upload attempt does not count the file a second time.
                                addRuleStatValue(uploadPath, "TotalFiles", 1);
                                addRuleStatValue(uploadPath, "TotalSize", file_size);
                                addRuleStatValue("", "TotalFiles", 1);
                                addRuleStatValue("", "TotalSize", file_size);
                                setMirrorValue("FILE_STAT", uploadPath, "1");


                                // A presentation value of "" marks a new item. FILE_STAT2 is
                                // cleared so that a later successful upload counts it, and
                                // presentation becomes "0" unless this is a backup with PCFolderID
                                // "-10000". Any other value leaves the file uncounted as
                                // processed.
                                if (getPresentation(uploadPath) == "1")
                                {


                                    addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                    addRuleStatValue(uploadPath, "ProcessedSize", file_size);
                                    addRuleStatValue("", "ProcessedFiles", 1);
                                    addRuleStatValue("", "ProcessedSize", file_size);
                                    setMirrorValue("FILE_STAT2", uploadPath, "1");
                                }
                                else if (getPresentation(uploadPath) == "")
                                {
                                    setMirrorValue("FILE_STAT2", uploadPath, "");
                                    if (!(this.PCFolderID == "-10000" && isBackup))
                                        setPresentation(uploadPath, "0");
                                }

                            }
                            else
                            {
                                bool success_flag = true;
                                // Same exits as the loop in triggerProcess, but with no existence
                                // check and no lock probe. Every failed attempt waits 100 ms, for
                                // at most ten attempts.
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
                                            }
                                        }
                                        break;
                                    }


                                    long file_size = getFileSize(uploadPath);
                                    if (getMirrorValue("FILE_STAT", uploadPath) == "")
                                    {


                                        addRuleStatValue(uploadPath, "TotalFiles", 1);
                                        addRuleStatValue(uploadPath, "TotalSize", file_size);

                                        addRuleStatValue("", "TotalFiles", 1);
                                        addRuleStatValue("", "TotalSize", file_size);


                                        setMirrorValue("FILE_STAT", uploadPath, "1");

                                    }



                                    success_flag = this.uploadFile(uploadPath, currentID, isBackup, false, true, false);
                                    if (getBackupEnable() == "0" || ((getRealBackEnable() == false && isBackup == true)) || (getDisableSync() == "1" && isBackup == false) || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true))
                                    {
                                        // Returns from the whole scan, so the failure history
                                        // below is skipped.
                                        return;
                                    }
                                    if (success_flag)
                                    {
                                        if (getMirrorValue("FILE_STAT2", uploadPath) == "")
                                        {


                                            addRuleStatValue(uploadPath, "ProcessedFiles", 1);
                                            addRuleStatValue(uploadPath, "ProcessedSize", file_size);
                                            addRuleStatValue("", "ProcessedFiles", 1);
                                            addRuleStatValue("", "ProcessedSize", file_size);
                                            setMirrorValue("FILE_STAT2", uploadPath, "1");

                                        }
                                        break;
                                    }
                                    else
                                    {
                                        debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(i) + " " + uploadPath);
                                        Thread.Sleep(100);
                                    }
                                }
                                if (!success_flag)
                                {
                                    if (!isBackup) lastChangeSeq = "";
                                    resetMySyncFolderChangeSeq();
                                    addHistory("upload:" + uploadPath, "Fail", isBackup);
                                }
                            }
                        }

                    }
                    else
                    {
                        // The ID is stored only when none is recorded yet, so the first folder ID
                        // seen for a path is kept.
                        if (getMirrorValue("FOLDER_ID", uploadPath) == "")
                        {
                            setMirrorValue("FOLDER_ID", uploadPath, currentID);
                        }

                        bool success_flag = true;
                        // A path that is neither a file nor a directory is skipped without
                        // logging.
                        if (!Directory.Exists(uploadPath)) return;
                        string[] filepath = Directory.GetFiles(uploadPath, "*.*");
                        string[] folderpath = Directory.GetDirectories(uploadPath, "*");



                        // A new folder gets "0" when it has any files or subfolders and "1" when
                        // it is empty, so an empty folder counts as done at once. This is skipped
                        // for a backup when PCFolderID is "-10000".
                        if (getPresentation(uploadPath) == "")
                        {
                            if (!(this.PCFolderID == "-10000" && isBackup))
                            {
                                if (filepath.Length > 0 || folderpath.Length > 0)
                                {
                                    setPresentation(uploadPath, "0");
                                }
                                else
                                {
                                    setPresentation(uploadPath, "1");
                                }
                            }
                        }



                        for (int i = 0; i < filepath.Length; i++)
                        {
                            if (!isInExcludeList(filepath[i], isBackup))
                            {
                                if (computeStat == true)
                                {
                                    Thread.Sleep(5);

                                    FileInfo fileinfo = new FileInfo(filepath[i]);
                                    int file_size = (int)fileinfo.Length;
                                    fileinfo = null;


                                    addRuleStatValue(filepath[i], "TotalFiles", 1);
                                    addRuleStatValue(filepath[i], "TotalSize", file_size);
                                    addRuleStatValue("", "TotalFiles", 1);
                                    addRuleStatValue("", "TotalSize", file_size);
                                    setMirrorValue("FILE_STAT", filepath[i], "1");



                                    if (getPresentation(filepath[i]) == "1")
                                    {
                                        addRuleStatValue(filepath[i], "ProcessedFiles", 1);
                                        addRuleStatValue(filepath[i], "ProcessedSize", file_size);
                                        addRuleStatValue("", "ProcessedFiles", 1);
                                        addRuleStatValue("", "ProcessedSize", file_size);
                                        setMirrorValue("FILE_STAT2", filepath[i], "1");
                                    }
                                    else if (getPresentation(filepath[i]) == "")
                                    {
                                        setPresentation(filepath[i], "0");
                                        setMirrorValue("FILE_STAT2", filepath[i], "");
                                    }

                                }
                                else
                                {
                                    // A 1 ms pause before each file's upload.
                                    Thread.Sleep(1);

                                    bool file_flag = true;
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
                                                }
                                            }
                                            break;
                                        }
                                        long file_size = getFileSize(filepath[i]);
                                        if (getMirrorValue("FILE_STAT", filepath[i]) == "")
                                        {


                                            addRuleStatValue(filepath[i], "TotalFiles", 1);
                                            addRuleStatValue(filepath[i], "TotalSize", file_size);
                                            addRuleStatValue("", "TotalFiles", 1);
                                            addRuleStatValue("", "TotalSize", file_size);
                                            setMirrorValue("FILE_STAT", filepath[i], "1");

                                        }



                                        // The fifth argument is true only for the last file in the
                                        // listing. Example: with 3 files it is true only at i = 2.
                                        file_flag = this.uploadFile(filepath[i], currentID, isBackup, computeStat, (filepath.Length == (i + 1)), false);
                                        if (getBackupEnable() == "0" || ((getRealBackEnable() == false && isBackup == true)) || (getDisableSync() == "1" && isBackup == false) || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true))
                                        {
                                            return;
                                        }
                                        if (file_flag)
                                        {
                                            if (getMirrorValue("FILE_STAT2", filepath[i]) == "")
                                            {


                                                addRuleStatValue(filepath[i], "ProcessedFiles", 1);
                                                addRuleStatValue(filepath[i], "ProcessedSize", file_size);
                                                addRuleStatValue("", "ProcessedFiles", 1);
                                                addRuleStatValue("", "ProcessedSize", file_size);
                                                setMirrorValue("FILE_STAT2", filepath[i], "1");

                                            }
                                            break;
                                        }
                                        else
                                        {
                                            debugLog("INFO", "Scan a folder upload file error! retry=" + Convert.ToString(j) + " " + filepath[i]);
                                            Thread.Sleep(100);
                                        }

                                    }
                                    // A failed file marks the folder incomplete but does not stop
                                    // the loop, so the remaining files are still tried.
                                    if (!file_flag)
                                    {
                                        if (!isBackup) lastChangeSeq = "";
                                        success_flag = false;
                                        resetMySyncFolderChangeSeq();
                                        addHistory("upload:" + filepath[i], "Fail", isBackup);
                                    }
                                }
                            }
                        } //end for
                        // Subfolders come after all files, and computeStat is passed on. A false
                        // result from uploadFolder marks this folder incomplete.
                        for (int i = 0; i < folderpath.Length; i++)
                        {
                            if (!isInExcludeList(folderpath[i], isBackup))
                            {
                                bool folder_flag = this.uploadFolder(folderpath[i], currentID, isBackup, computeStat, false);
                                if (!folder_flag) success_flag = false;
                            }
                        } //end for


                        // Only upload mode changes the folder's presentation. It becomes "1" only
                        // when every file and subfolder that was not excluded succeeded.
                        if (!computeStat)
                        {
                            if (!(this.PCFolderID == "-10000" && isBackup))
                            {
                                if (success_flag)
                                    setPresentation(uploadPath, "1");
                                else
                                    setPresentation(uploadPath, "0");
                            }
                        }


                    } // end if File.Exist

                } //end try
                catch (Exception scanAFolderException)
                {
                    // Errors such as a denied directory listing are logged here and not rethrown,
                    // so the caller carries on with the next folder.
                    debugLog("ERROR", "Scan a folder error, message = " + scanAFolderException.Message + ", stack trace = " + scanAFolderException.StackTrace);
                }
            }
        }

        /// <summary>
        /// Writes GetStat under the BackupSetting key for the current userID. There is no
        /// try/catch, so registry errors reach the caller.
        /// </summary>
        private void setGetStat(string status)
        {
            RegistryKey rkDrive = Registry.CurrentUser;
            RegistryKey rkSubKey = rkDrive.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            rkSubKey.SetValue("GetStat", status);
            rkSubKey.Close();
            rkSubKey = null;
        }

        /// <summary>
        /// Writes Smsg under the base key, with no error handling.
        /// </summary>
        private void setToolTip(string msg)
        {
            RegistryKey rkDrive = Registry.CurrentUser;
            RegistryKey rkSubKey = rkDrive.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore");
            rkSubKey.SetValue("Smsg", msg);
            rkSubKey.Close();
            rkSubKey = null;
        }

        /// <summary>
        /// Holds locker1 for the whole scan, so sync triggers that use locker1 wait for it.
        /// Special-folder triggers use other locks and are not blocked, even though this scan also
        /// walks the special folders. SyncScanStatus is "1" while the scan runs.
        /// </summary>
        public void scanSyncFolders()
        {
            lock (locker1)
            {
                this.setStatus("SyncScanStatus", "1");
                this.deleteProblemFiles(false);
                string result = "";
                // "DO_NOT_APPLY" skips the main folder. A main folder path that does not exist
                // locally shows MSG6 with the path and is not scanned.
                if (mainSyncFolder != "DO_NOT_APPLY")
                {
                    if (!Directory.Exists(this.mainSyncFolderPath))
                    {
                        this.sendBubbleMessage(MSG6.Replace("%value%", this.mainSyncFolderPath));
                    }
                    else
                    {
                        this.debugLog("SYNCINFO", "Scan a folder start:" + mainSyncFolderPath);

                        // The ID is fetched only when empty. On "NETWORK_ERROR" it stays empty,
                        // and scanAFolder returns at once for an empty ID in upload mode. The
                        // folder is therefore skipped this pass and its ID is requested again on
                        // the next scan.
                        if (this.mainSyncFolderID == "")
                        {
                            this.debugLog("SYNCINFO", "mainSyncFolderID = null");

                            result = this.getCurrentFolderID(this.mainSyncFolder, "-5", false);
                            this.debugLog("SYNCINFO", "get mainSyncFolderID = " + result);

                            if (result != "NETWORK_ERROR")
                            {
                                this.mainSyncFolderID = result;
                                setChangeSeq(this.mainSyncFolderID, this.mainSyncFolder);
                            }
                        }

                        this.scanAFolder(this.mainSyncFolderPath, this.mainSyncFolderID, false, false);

                        this.debugLog("SYNCINFO", "Scan a folder complete:" + mainSyncFolderPath);
                    }
                }


                // Each special folder follows the same lazy ID rule. No existence check is made
                // here, and scanAFolder ignores a path that is neither a file nor a directory.
                for (int i = 0; i < this.specialFolderListCount; i++)
                {
                    this.debugLog("SYNCINFO", "Scan a special folder start:" + specialFolderLocalPathList[i]);
                    if (this.specialFolderIDList[i] == "")
                    {
                        result = this.getCurrentFolderID(this.specialFolderDisplayList[i], "-5", false);
                        if (result != "NETWORK_ERROR")
                        {
                            this.specialFolderIDList[i] = result;
                            setChangeSeq(this.specialFolderIDList[i], this.specialFolderDisplayList[i]);
                        }
                    }
                    this.scanAFolder(this.specialFolderLocalPathList[i], this.specialFolderIDList[i], false, false);
                    this.debugLog("SYNCINFO", "Scan a folder complete:" + specialFolderLocalPathList[i]);
                }

                this.setStatus("SyncScanStatus", "0");
                this.setLastProcessingTime("LastSyncScanTime");
                this.setLastProcessingTime("LastSyncTime");
            }
        }

        /// <summary>
        /// Event IDs with the values of the Windows shell SHCNE_* constants. The combined entries
        /// are ORs of the single bits. For example, SHCNE_DISKEVENTS 0x0002381F is
        /// 0x20000|0x2000|0x1000|0x800|0x10|0x8|0x4|0x2|0x1.
        /// </summary>
        public enum HChangeNotifyEventID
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
            SHCNE_DISKEVENTS = 0x0002381F,
            SHCNE_GLOBALEVENTS = 0x0C0581E0,
            SHCNE_ALLEVENTS = 0x7FFFFFFF,
        }

        /// <summary>
        /// Flags with the values of the Windows shell SHCNF_* constants. The low values say how the
        /// item arguments are typed, and FLUSH or FLUSHNOWAIT can be ORed onto one of them.
        /// </summary>
        public enum HChangeNotifyFlags
        {
            SHCNF_DWORD = 0x0003,
            SHCNF_IDLIST = 0x0000,
            SHCNF_PATHA = 0x0001,
            SHCNF_PATHW = 0x0005,
            SHCNF_PRINTERA = 0x0002,
            SHCNF_PRINTERW = 0x0006,
            SHCNF_FLUSH = 0x1000,
            SHCNF_FLUSHNOWAIT = 0x2000
        }

        /// <summary>
        /// Reads Manufacturer from the WMI class Win32_ComputerSystem. If there are several
        /// instances, the last one wins. Any exception, including a null property value, returns
        /// "unknow".
        /// </summary>
        private string GetManufacturer()
        {
            try
            {
                string strVal = "";
                if (strVal == "")
                {
                    System.Management.ManagementClass wmi = new System.Management.ManagementClass("Win32_ComputerSystem");
                    System.Management.ManagementObjectCollection moc = wmi.GetInstances();
                    foreach (System.Management.ManagementObject wmi1 in moc)
                    {
                        strVal = wmi1.Properties["Manufacturer"].Value.ToString();
                    }
                    moc = null;
                    wmi = null;
                }
                return strVal;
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
        /// Same pattern as GetManufacturer, reading the Model property.
        /// </summary>
        private string GetProductName()
        {
            try
            {
                string strVal = "";
                if (strVal == "")
                {
                    System.Management.ManagementClass wmi = new System.Management.ManagementClass("Win32_ComputerSystem");
                    System.Management.ManagementObjectCollection moc = wmi.GetInstances();
                    foreach (System.Management.ManagementObject wmi1 in moc)
                    {
                        strVal = wmi1.Properties["Model"].Value.ToString();
                    }
                    moc = null;
                    wmi = null;
                }
                return strVal;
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
        /// Returns the MAC address of the first adapter whose Description contains "10/100" or
        /// "Ethernet", with the colons removed, so colon-separated pairs become one run of hex
        /// digits. Returns "" when no adapter matches. A null Description or MACAddress throws, and
        /// the method then returns "unknow".
        /// </summary>
        private string GetMacAddress()
        {
            try
            {
                string strVal = "";
                System.Management.ManagementClass wmi = new System.Management.ManagementClass("Win32_NetworkAdapter");
                System.Management.ManagementObjectCollection moc = wmi.GetInstances();
                string strDesc;
                foreach (System.Management.ManagementObject wmi1 in moc)
                {
                    strDesc = wmi1.Properties["Description"].Value.ToString();
                    if (strDesc.IndexOf("10/100") > 0 || strDesc.IndexOf("Ethernet") > 0)
                    {
                        strVal = wmi1.Properties["MACAddress"].Value.ToString();
                        strVal = strVal.Replace(":", "");
                        break;
                    }
                }
                moc = null;
                wmi = null;
                return strVal;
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
        /// Reads IdentifyingNumber from Win32_ComputerSystemProduct, taking the last instance's
        /// value, or "unknow" on any exception.
        /// </summary>
        private string GetMachineID()
        {
            try
            {
                string strVal = "";
                System.Management.ManagementClass wmi = new System.Management.ManagementClass("Win32_ComputerSystemProduct");
                System.Management.ManagementObjectCollection moc = wmi.GetInstances();
                foreach (System.Management.ManagementObject wmi1 in moc)
                {
                    strVal = wmi1.Properties["IdentifyingNumber"].Value.ToString();
                }
                moc = null;
                wmi = null;
                return strVal;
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
        /// Reads the UUID and reverses the byte order of every dash-separated group except the
        /// last. Example: "00112233-4455-6677-8899-AABBCCDDEEFF" becomes
        /// "33221100-5544-7766-9988-AABBCCDDEEFF". An empty UUID splits into one empty group, so ""
        /// is returned.
        /// </summary>
        private string GetUUID()
        {
            try
            {
                string strVal = "";
                System.Management.ManagementClass wmi = new System.Management.ManagementClass("Win32_ComputerSystemProduct");
                System.Management.ManagementObjectCollection moc = wmi.GetInstances();
                foreach (System.Management.ManagementObject wmi1 in moc)
                {
                    strVal = wmi1.Properties["UUID"].Value.ToString();
                }
                string[] temp = null;
                int i = 0, n = 0;
                temp = strVal.Split('-');
                strVal = "";
                // Each group is read two characters at a time from its end. "00112233" yields
                // "33", "22", "11", "00" in that order.
                for (i = 0; i <= temp.Length - 2; i++)
                {
                    n = 1;
                    while (n <= temp[i].Length / 2)
                    {
                        strVal += temp[i].Substring(temp[i].Length - n * 2, 2);
                        n += 1;
                    }
                    strVal += "-";
                }
                strVal += temp[temp.Length - 1];
                moc = null;
                wmi = null;
                return strVal;
            }
            catch
            {
                return "unknow";
            }
            finally
            {
            }
        }
    }
}
