/*
 * Mirrors local folder trees to a remote service and keeps the per-path bookkeeping that the rest
 * of BulkProcess reads. uploadFolder creates or reuses the remote folder through XML posts and
 * uploads each file through uploadFile with retries. It then recurses into the subfolders, passing
 * the folder's id as their parent; with computeStat set it only walks the tree and adds to the
 * rule statistics. Every request sends tokenString and etagString, and each accepted reply
 * replaces etagString with its scrip value, so requests chain on this shared state; a status 2
 * reply clears tokenString, and later calls then give up at once. Mirror values (FOLDER_ID,
 * PRESENTATION, FILE_STAT, FILE_STAT2) record progress per path, and changePresentation carries a
 * folder's state up toward its sync or backup root. The other helpers read and write per-user
 * registry keys for backup rules, exclude rules, recent-entry lists, problem files and change
 * sequences, or post change-sequence requests.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using System.Threading;
using System.Management;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Diagnostics;
using log4net;
using log4net.Config;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        // 上傳檔案或folder
        public bool uploadFolder(string folderFullPath, string parentFolderID, bool isBackup, bool computeStat, bool isTriggered)
        {
            // Returns false when the folder could not be mirrored, so the caller's retry loop
            // tries again. Returns true when the walk finished, or when it stopped because backup
            // or sync was switched off, so a stop is not retried. Any exception reaches the outer
            // catch, which logs it and marks the folder's presentation as 0.
            try
            {
                // A parent id equal to this fixed marker string is rejected before any request is
                // sent.
                if (parentFolderID == "system.notfund")
                {
                    this.debugLog("ERROR", "uploadFolder(): invalid parentFolderID");
                    return false;
                }

                // Outside statistics mode the parent id must parse as an Int32. In statistics mode
                // folderID is never filled in, so subfolders receive an empty parent id, and this
                // check is skipped for them.
                if (computeStat == false)
                {
                    try
                    {
                        Convert.ToInt32(parentFolderID);
                    }
                    catch
                    {
                        this.debugLog("ERROR!", "parentFolderID error: " + parentFolderID);
                        return false;
                    }
                }

                // 檢查狀態
                if (computeStat == false)
                {
                    // This four-way stop test is repeated after every uploaded file: backup
                    // disabled globally, real backup off during a backup, sync disabled during a
                    // sync, or the schedule's stop time reached during a backup. Here it makes the
                    // call return false before any work is done.
                    if (getBackupEnable() == "0" || (getRealBackEnable() == false && isBackup) || (getDisableSync() == "1" && !isBackup) || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                    {
                        return false;
                    }
                }

                string[] inputStream;
                string[] inputStream2;
                string[] spl;
                string folder_id = "";
                string folderID = "";
                string remote_folder_id = "";
                string xml;
                string response;
                string display;
                XmlDocument findXmlDoc;
                XmlNodeList nodes;
                string temp;
                string creationtime, lastaccesstime, lastwritetime, fileinfo;
                DirectoryInfo dinfo;
                string type;
                FileStream fs;

                // Only this branch talks to the service; statistics mode below just looks up the
                // stored folder id so it can count folders.
                if (computeStat == false)
                {
                    // token不存在，無法進行upload
                    if (tokenString == "") return false;

                    //refresh scrip
                    if (etagString == "") etagString = "system.new";

                    // 切出 folder path中的 folder name
                    spl = folderFullPath.Split(new[] { '\\' });

                    // The display name is the last backslash-separated segment, e.g.
                    // C:\Data\Photos gives Photos, and it is sent encoded with the SimpleBase64
                    // helper.
                    display = spl[spl.Length - 1].ToString();

                    // 只要 service中已經建立 mirror過的 folder都可以直接拿來用，
                    // 不需要再重建 folder (不管是備份還是同步都一樣，因為task本身
                    // 就不太一樣，所以可以避免 sync & backup同時產生兩個一樣的
                    // folder uploadFolderFromSyncService會有發生)
                    folder_id = getMirrorValue("FOLDER_ID", folderFullPath);

                    // 如果 folder_id不存在，表示該 folder是新的，需要重新在 remote side
                    // 建立 folder，並且取回 unique folder id
                    if (folder_id == "" && folder_id != "system.folder")
                    {
                        response = "";

                        findXmlDoc = new XmlDocument();
                        // Marks the folder as not yet mirrored before the create request is
                        // attempted; changePresentation may carry this 0 up to the folder's sync
                        // or backup root.
                        changePresentation(folderFullPath, "0", isBackup);

                        if (isBackup == true)
                        {
                            // Backup folders are tagged with ComputerSeq in the request; sync
                            // folders send no such element.
                            temp = "<computerseq>" + ComputerSeq + "</computerseq>";
                        }
                        else
                        {
                            temp = "";
                        }

                        // All three timestamps are the current UTC time in whole seconds since
                        // unix_start_time, not the folder's own times. Convert.ToUInt64 rounds, so
                        // 90.7 s elapsed is sent as 91.
                        creationtime = System.Convert.ToString(System.Convert.ToUInt64((DateTime.UtcNow - unix_start_time).TotalSeconds));
                        lastaccesstime = creationtime;
                        lastwritetime = creationtime;
                        fileinfo = "";
                        try
                        {
                            // The folder's attributes are sent as lowercase flag names, e.g.
                            // Hidden, Directory becomes hidden, directory. If the attributes can't
                            // be read the field is sent empty.
                            dinfo = new DirectoryInfo(folderFullPath);
                            fileinfo = dinfo.Attributes.ToString().ToLower();
                            dinfo = null;
                        }
                        catch
                        {
                        }

                        // A status 999 reply waits 5 s and resends, for up to 50 attempts, which
                        // is at most about 250 s of waiting. Any other reply, or the last 999,
                        // falls through to the checks below.
                        for (int trytime = 0; trytime < 50; trytime++)
                        {
                            // 開始建立 folder。
                            xml = "<create><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><parent>" + parentFolderID + "</parent>" + temp + "<display>" + Obsaza.Utility.SimpleBase64.Encode(display) + "</display><isencrypted>0</isencrypted><attribute><creationtime>" + creationtime + "</creationtime><lastaccesstime>" + lastaccesstime + "</lastaccesstime><lastwritetime>" + lastwritetime + "</lastwritetime><finfo>" + fileinfo + "</finfo></attribute><issharing>0</issharing></create>";

                            response = this.postData(infoRelayURL + "/folder/create/", xml, isBackup);
                            if (response.IndexOf("<status>999</status>") != -1)
                            {
                                Thread.Sleep(5000);
                            }
                            else
                            {
                                break;
                            }
                        }

                        // Status 2 clears tokenString, so this call and every later call that
                        // checks the token returns false until tokenString is filled again.
                        if (response.IndexOf("<status>2</status>") != -1)
                        {
                            this.tokenString = "";
                            inputStream = null;
                            inputStream2 = null;
                            spl = null;
                            findXmlDoc = null;

                            return false;
                        }

                        // Status 218 clears the stored folder id and presentation of the parent
                        // path and the presentation of this folder, so a later pass finds no
                        // stored id for the parent; it also resets uploadingFlag.
                        if (response.IndexOf("<status>218</status>") != -1)
                        {
                            findXmlDoc = null;
                            this.setMirrorValue("FOLDER_ID", Path.GetDirectoryName(folderFullPath), "");
                            this.setMirrorValue("PRESENTATION", Path.GetDirectoryName(folderFullPath), "");
                            this.setMirrorValue("PRESENTATION", folderFullPath, "");
                            uploadingFlag = false;

                            return false;
                        }

                        // 214 : 資料夾名稱已經存在，因此先取得已存在的 folder_id 來使用
                        if (response.IndexOf("<status>214</status>") != -1)
                        {
                            // find propfind
                            xml = "<propfind><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><parent>" + parentFolderID + "</parent><find>" + Obsaza.Utility.SimpleBase64.Encode(display) + "</find><type>system.folder</type></propfind>";

                            // Status 214 leads to a propfind for an entry with the same encoded
                            // display name under the same parent, and that entry's id is then
                            // reused.
                            response = this.postData(infoRelayURL + "/find/propfind/", xml, isBackup);

                            if (response.IndexOf("<status>2</status>") != -1)
                            {
                                this.tokenString = "";
                                inputStream = null;
                                inputStream2 = null;
                                spl = null;
                                findXmlDoc = null;

                                return false;
                            }

                            // Unlike the create step, a 999 reply to the lookup is not retried,
                            // and it also clears tokenString.
                            if (response.IndexOf("<status>999</status>") != -1)
                            {
                                this.tokenString = "";
                                inputStream = null;
                                inputStream2 = null;
                                spl = null;
                                findXmlDoc = null;

                                return false;
                            }

                            // LoadXml throws on a malformed reply, and a missing scrip, type or id
                            // node throws too; the outer catch turns either into a false return.
                            findXmlDoc.LoadXml(response);

                            // find atomic element
                            nodes = findXmlDoc.SelectNodes("propfind");
                            // The reply's scrip replaces etagString and is sent with the next
                            // request.
                            etagString = nodes.Item(0).SelectNodes("scrip").Item(0).InnerText;

                            type = nodes.Item(0).SelectNodes("type").Item(0).InnerText;
                            // If the matching entry is not a folder, the token is cleared and the
                            // call fails.
                            if (type == "system.folder")
                            {
                                folderID = nodes.Item(0).SelectNodes("id").Item(0).InnerText;
                                this.debugLog("INFO", "reused folder, folderID = " + folderID);
                            }
                            else
                            {
                                this.tokenString = "";
                                inputStream = null;
                                inputStream2 = null;
                                spl = null;
                                findXmlDoc = null;

                                return false;
                            }
                        }
                        else
                        {
                            // 為避免有任何情況出現沒有回傳 folder 的 key，先判斷 return 是否為 "0"
                            if (response.IndexOf("<status>0</status>") == -1)
                            {
                                // Any status other than 0 fails here without clearing tokenString,
                                // so the parent's retry loop can try again with the same token.
                                inputStream = null;
                                inputStream2 = null;
                                spl = null;
                                findXmlDoc = null;
                                return false;
                            }

                            findXmlDoc.LoadXml(response);
                            nodes = findXmlDoc.SelectNodes("create");
                            etagString = nodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            folderID = nodes.Item(0).SelectNodes("id").Item(0).InnerText;

                            this.debugLog("INFO", "created a new folder, folderID = " + folderID);
                        }
                        // Storing the id lets later passes, both sync and backup, skip creation.
                        // The new folder is counted once under its own path and once under the
                        // empty key.
                        this.setMirrorValue("FOLDER_ID", folderFullPath, folderID);
                        this.addRuleStatValue(folderFullPath, "TotalFolders", 1);
                        this.addRuleStatValue("", "TotalFolders", 1);
                        findXmlDoc = null;
                    }
                    else
                    {
                        // An id stored by an earlier pass is reused as the parent for this
                        // folder's files and subfolders.
                        folderID = folder_id;
                    }
                }
                else
                {
                    // Statistics mode counts only folders that already have a stored remote id,
                    // and it sends nothing to the service.
                    remote_folder_id = getMirrorValue("FOLDER_ID", folderFullPath);
                    if (remote_folder_id != "")
                    {
                        this.addRuleStatValue(folderFullPath, "TotalFolders", 1);
                        this.addRuleStatValue("", "TotalFolders", 1);
                    }
                }

                // Starts true and turns false when any file or subfolder still fails after its
                // retries; it decides the folder's final presentation.
                bool isUploaded = true;

                // If the folder no longer exists, nothing below runs and the call still returns
                // true.
                if (Directory.Exists(folderFullPath) == true)
                {
                    //2007/3/30
                    inputStream = Directory.GetFiles(folderFullPath, "*.*");
                    inputStream2 = Directory.GetDirectories(folderFullPath, "*");

                    // A folder seen for the first time is marked 0 if it has any entries and 1 if
                    // it is empty, so an empty folder counts as done at once. Excluded entries
                    // still count as entries in this test.
                    if (getPresentation(folderFullPath) == "")
                    {
                        if (inputStream.Length > 0 || inputStream2.Length > 0)
                            this.setPresentation(folderFullPath, "0");
                        else
                            this.setPresentation(folderFullPath, "1");
                        refreshExplore(folderFullPath);
                    }

                    //upload files
                    for (int i = 0; i < inputStream.Length; i++)
                    {
                        // Excluded files are skipped entirely, so they neither count toward the
                        // totals nor affect the folder's final presentation.
                        if (isInExcludeList(inputStream[i], isBackup) == true)
                        {
                            continue;
                        }
                        else
                        {
                            // Statistics mode adds every non-excluded file to the totals on each
                            // call. It counts a file as processed only when its presentation is
                            // already 1; a file with no presentation yet gets 0 and has its
                            // processed flag cleared.
                            if (computeStat)
                            {
                                // 應該要針對 sleep之前做 scan，而不是之後
                                // 但是因為想不到辦法不跑兩次 while，所以先做這樣
                                Thread.Sleep(5);

                                long fileSize = getFileSize(inputStream[i]);

                                this.addRuleStatValue(inputStream[i], "TotalFiles", 1);
                                this.addRuleStatValue(inputStream[i], "TotalSize", fileSize);
                                this.addRuleStatValue("", "TotalFiles", 1);
                                this.addRuleStatValue("", "TotalSize", fileSize);
                                this.setMirrorValue("FILE_STAT", inputStream[i], "1");

                                if (getPresentation(inputStream[i]) == "1")
                                {
                                    this.addRuleStatValue(inputStream[i], "ProcessedFiles", 1);
                                    this.addRuleStatValue(inputStream[i], "ProcessedSize", fileSize);
                                    this.addRuleStatValue("", "ProcessedFiles", 1);
                                    this.addRuleStatValue("", "ProcessedSize", fileSize);
                                    this.setMirrorValue("FILE_STAT2", inputStream[i], "1");
                                }
                                else if (getPresentation(inputStream[i]) == "")
                                {
                                    this.setPresentation(inputStream[i], "0");
                                    this.setMirrorValue("FILE_STAT2", inputStream[i], "");
                                }
                            }
                            else
                            {
                                //2008/1/15 Sleep 15 ms
                                Thread.Sleep(15);
                                // Up to 10 attempts per file, only while multi_retry is true.
                                // lasterror is set outside this loop and read at the top of each
                                // attempt, so a value left by the previous uploadFile can end the
                                // retries early.
                                bool ret_value = true;
                                for (int exactlyi = 0; exactlyi < 10 && multi_retry == true; exactlyi++)
                                {
                                    
                                    //先檢查是否還存在
                                    if (lasterror == "224")
                                    {
                                        // 224 stops retrying this file and clears lasterror.
                                        // NOT_EXIST stops too but leaves lasterror set, so it also
                                        // ends the retries of every later file and subfolder in
                                        // this walk until something clears it.
                                        exactlyi = 10;
                                        this.lasterror = "";
                                        break;
                                    }
                                    if (lasterror == "NOT_EXIST")
                                    {
                                        exactlyi = 10;
                                        break;
                                    }

                                    if (lasterror == "218")//218-檔案已經存在的While無窮迴圈問題
                                    {
                                        // 218 is cleared and ends the retries. During a backup,
                                        // CheckPCFolder is consulted and PCFolderNotExist is
                                        // called when it returns false.
                                        this.lasterror = "";
                                        exactlyi = 9;
                                        if (isBackup)
                                        {
                                            if (!CheckPCFolder())
                                            {
                                                PCFolderNotExist();
                                                exactlyi = 10;
                                            }
                                        }
                                        break;
                                    }
                                    
                                    long fileSize = getFileSize(inputStream[i]);

                                    //2007/5/15 上午 09:43:59 修正當即時同步正在進行時狀態被值到零的問題
                                    if (getMirrorValue("FILE_STAT", inputStream[i]) == "")
                                    {
                                        // FILE_STAT lets a file count toward the totals only once,
                                        // however many attempts or passes touch it. FILE_STAT2
                                        // does the same for the processed counts below.
                                        this.addRuleStatValue(inputStream[i], "TotalFiles", 1);
                                        this.addRuleStatValue(inputStream[i], "TotalSize", fileSize);
                                        this.addRuleStatValue("", "TotalFiles", 1);
                                        this.addRuleStatValue("", "TotalSize", fileSize);
                                        this.setMirrorValue("FILE_STAT", inputStream[i], "1");
                                    }
                                    // The fifth argument is true only for the last entry of the
                                    // folder's file list, e.g. i = 4 when there are five files.
                                    ret_value = this.uploadFile(inputStream[i], folderID, isBackup, computeStat, (i + 1 == inputStream.Length), isTriggered);

                                    // 當上傳檔案時，已經關閉同步備份，則立即中斷
                                    if (getBackupEnable() == "0" || (getRealBackEnable() == false && isBackup) || (getDisableSync() == "1" && !isBackup) || (checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                                    {
                                        // Returning true here abandons the rest of the folder
                                        // without marking it failed, so neither this call's caller
                                        // nor the parent's retry loop tries again.
                                        return true;
                                    }

                                    if (ret_value == true)
                                    {
                                        // Success adds to the processed counts once per file,
                                        // guarded by FILE_STAT2, and ends the retries.
                                        if (getMirrorValue("FILE_STAT2", inputStream[i]) == "")
                                        {
                                            this.addRuleStatValue(inputStream[i], "ProcessedFiles", 1);
                                            this.addRuleStatValue(inputStream[i], "ProcessedSize", fileSize);
                                            this.addRuleStatValue("", "ProcessedFiles", 1);
                                            this.addRuleStatValue("", "ProcessedSize", fileSize);
                                            this.setMirrorValue("FILE_STAT2", inputStream[i], "1");
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        // A file deleted in the meantime ends the retries;
                                        // ret_value stays false, so the file is still recorded as
                                        // a failure below.
                                        if (File.Exists(inputStream[i]) == false)
                                        {
                                            break;
                                        }
                                        try
                                        {
                                            // For triggered sync uploads, a failed upload probes
                                            // whether another process holds the file by opening it
                                            // with FileShare.None. If that throws, the loop waits
                                            // 3 s and jumps to attempt 7, and the loop's increment
                                            // leaves two more attempts, 8 and 9.
                                            if (isTriggered == true)// USE for SYNC
                                            {
                                                // 後來發現當檔案已全部開啟鎖死時，檔案鎖不會立即結束，所以無法判斷何時可以繼續做Scan和Upload!
                                                //要做真正的測試。
                                                fs = null;
                                                fs = new FileStream(inputStream[i], FileMode.Open, FileAccess.Read, FileShare.None);
                                                fs.Close();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            Thread.Sleep(3000);
                                            if (exactlyi < 7)
                                                exactlyi = 7;
                                        }
                                    }

                                    // Reached only after a failed attempt; a successful upload or
                                    // a vanished file has already left the loop.
                                    this.debugLog("INFO", "upload file error! retry=" + Convert.ToString(exactlyi) + " " + inputStream[i]);
                                    Thread.Sleep(100);
                                }

                                // A file that still fails after its attempts marks the folder as
                                // not fully uploaded, and during sync lastChangeSeq is cleared as
                                // well. In both modes the stored MySyncFolder change sequence is
                                // emptied and a Fail history entry is written.
                                if (ret_value == false)
                                {
                                    if (isBackup == false)
                                        this.lastChangeSeq = "";
                                    isUploaded = false;

                                    // 若 upload 不成功，清除 MySyncFolder 的 ChangeSeq，make sync service can get right current file list and change seq!
                                    this.resetMySyncFolderChangeSeq();

                                    this.addHistory("upload:" + inputStream[i], "Fail", isBackup);
                                }
                            }
                        }
                    }

                    //hand folder
                    for (int i = 0; i < inputStream2.Length; i++)
                    {
                        // Excluded subfolders are skipped the same way and are never created
                        // remotely.
                        if (isInExcludeList(inputStream2[i], isBackup) == true)
                        {
                            continue;
                        }
                        else
                        {
                            // Each subfolder is uploaded by recursion with this folder's id as its
                            // parent, for up to 10 attempts 5 s apart, so a failing subtree can
                            // add 50 s of waiting on top of its own retries. The same lasterror
                            // checks as in the file loop can end the attempts early.
                            bool ret_value = true;
                            for (int exactlyi = 0; exactlyi < 10 && multi_retry == true; )
                            {
                                //先檢查是否還存在
                                if (lasterror == "224")
                                {
                                    exactlyi = 10;
                                    this.lasterror = "";
                                    break;
                                }
                                if (lasterror == "NOT_EXIST")
                                {
                                    exactlyi = 10;
                                    break;
                                }

                                if (lasterror == "218")//218-檔案已經存在的While無窮迴圈問題
                                {
                                    // Clears 218 and ends the retries; during a backup
                                    // PCFolderNotExist is called when CheckPCFolder returns false.
                                    this.lasterror = "";
                                    exactlyi = 9;
                                    if (isBackup)
                                    {
                                        if (!CheckPCFolder())
                                            PCFolderNotExist();
                                        exactlyi = 10;
                                    }
                                    break;
                                }
                                
                                ret_value = this.uploadFolder(inputStream2[i], folderID, isBackup, computeStat, isTriggered);

                                if (ret_value == true)
                                {
                                    break;
                                }
                                else
                                {
                                    this.debugLog("INFO", "upload folder error! retry=" + Convert.ToString(exactlyi));
                                    Thread.Sleep(5000);
                                }
                                exactlyi++;
                            }
                            if (ret_value == false)
                                isUploaded = false;
                        }
                    }

                    // The folder is marked 1 when all its files and subfolders are done and 0
                    // otherwise. The return value stays true either way, so the parent's retry
                    // loop does not repeat a partly failed folder.
                    if (computeStat == false)
                    {
                        if (isUploaded == true)
                            this.setMirrorValue("PRESENTATION", folderFullPath, "1");
                        else
                            this.setMirrorValue("PRESENTATION", folderFullPath, "0");
                        refreshExplore(folderFullPath);
                    }
                }

                inputStream = null;
                inputStream2 = null;
                spl = null;

                return true;
            }
            catch (Exception e)
            {
                this.debugLog("ERROR", "upload folder error:" + folderFullPath + "==" + e.Message);
                // The folder is marked 0 through changePresentation, which may carry the 0 up to
                // its parents inside a sync or backup root.
                this.changePresentation(folderFullPath, "0", isBackup);
                return false;
            }
        }
        private void resetMySyncFolderChangeSeq()
        {
            // Empties the stored MySyncFolder value under the user's ChangeSeq key. setChangeSeq
            // skips its request only while the stored value is non-empty, so its next call for
            // MySyncFolder posts again.
            RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
            setting.SetValue("MySyncFolder", "");
            setting.Close();
            setting = null;
        }

        //-----------------get Backup Rule-----------------
        private string[] readBackupRule()
        {
            // The value names under the user's BackupRule key are the rule paths. CreateSubKey
            // makes the key if it is missing, so a new user gets an empty list.
            RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");

            return setting.GetValueNames();
        }

        private bool CheckBackupRules(string uploadPath)
        {
            // A path matches a rule that is an existing file when the two are equal ignoring case.
            // It matches a rule that is an existing folder when it lies below that folder: rule
            // C:\Docs matches C:\docs\a.txt but, because of the added backslash, not
            // C:\Docs2\a.txt. Rules no longer on disk match nothing.
            string[] backupRule = readBackupRule();

            for (int i = 0; i < backupRule.Length; i++)
            {
                if (File.Exists(backupRule[i]))
                {
                    if (uploadPath.ToLower() == backupRule[i].ToLower())
                    {
                        return true;
                    }
                }
                if (Directory.Exists(backupRule[i]))
                {
                    if (uploadPath.ToLower().StartsWith(backupRule[i].ToLower() + "\\"))
                    {
                        return true;
                    }
                }
            }

            return false;
        }
        //-----------------==================-----------------

        private string[] readBackupExcluRule()
        {
            // Same listing as readBackupRule, taken from the user's BackupExcluRule key.
            RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");

            return setting.GetValueNames();
        }

        private string CheckBackupRule(string path)
        {
            // Returns the data of the first BackupRule value, in GetValueNames order, whose name
            // is a case-insensitive prefix of the path, e.g. a rule C:\Docs holding 0 gives 0 for
            // C:\Docs\a.txt. No match, or any registry error, gives an empty string.
            // isInExcludeList applies the file-type filter only when this returns 0.
            string BackupPath = "";
            try
            {
                RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
                string[] path2 = setting.GetValueNames();
                for (int i = 0; i < path2.Length; i++)
                {
                    if (path.ToLower().StartsWith(path2[i].ToLower()))
                    {
                        BackupPath = (string)setting.GetValue(path2[i]);
                        break;
                    }
                }
                setting.Close();
            }
            catch
            {
            }
            return BackupPath;
        }

        private void updateRecentSyncFileList(string input)
        {
            try
            {
                // The newest path is written as value "0", and older values move up one slot in
                // GetValueNames order, keeping at most maximun - 1 of them. A missing NumberOfFiles
                // converts to 0 and falls back to 5; a non-numeric one throws, and the whole
                // update is skipped.
                int maximun = 5; //Save 5 file paths unless NumberOfFiles gives another count
                string[] files = new string[maximun];
                files[0] = input;

                RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncFiles");
                maximun = Convert.ToInt32((string)setting.GetValue("NumberOfFiles"));
                if (maximun <= 0)
                    maximun = 5; //Use default value 5 while read zero or negtive value from registry
                // Array.Resize keeps files[0], so the new path survives whatever count the
                // registry gives.
                Array.Resize(ref files, maximun);
                setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncFiles\\Files");
                string[] filepath = setting.GetValueNames();
                for (int i = 0; i < filepath.Length; i++)
                {
                    if (!(i < maximun - 1))
                    {
                        break;
                    }
                    // Older value i moves to slot i + 1. With values 0, 1 and 2 stored and a count
                    // of 3, the result is the new path, old 0, old 1, and old 2 drops out.
                    files[i + 1] = (string)setting.GetValue(filepath[i]);
                }

                for (int i = 0; i < files.Length; i++)
                {
                    setting.SetValue(Convert.ToString(i), files[i]);
                }
                setting.Close();
                setting = null;
            }
            catch 
            {
            }
        }

        private void updateProblemFileList(string fullPath, string status, bool isBackup)
        {
            try
            {
                // Backup and sync problems go to separate subkeys. Each path has one value per
                // mode, so reporting the same file again overwrites its entry. The data is the
                // local time in the current culture's default format, a bar, then the status;
                // registry errors are ignored.
                RegistryKey setting;
                if (isBackup)
                    setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Backup");
                else
                    setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ProblemFiles\\Sync");
                setting.SetValue(fullPath, System.DateTime.Now + "|" + status);
                setting.Close();
                setting = null;
            }
            catch 
            {
            }
        }

        private void updateRecentSyncBookmarkList(string input)
        {
            try
            {
                // Same rotation as updateRecentSyncFileList, applied to the RecentSyncBookmark
                // key: the new entry becomes value 0 and older ones move up, with the count read
                // from that key's own NumberOfFiles value.
                int maximun = 5; //Save 5 file paths unless NumberOfFiles gives another count
                string[] files = new string[maximun];
                files[0] = input;

                RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncBookmark");
                maximun = Convert.ToInt32((string)setting.GetValue("NumberOfFiles"));
                if (maximun <= 0)
                    maximun = 5; //Use default value 5 while read zero or negtive value from registry
                Array.Resize(ref files, maximun);
                setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\RecentSyncBookmark\\Files");
                string[] filepath = setting.GetValueNames();
                for (int i = 0; i < filepath.Length; i++)
                {
                    if (!(i < maximun - 1))
                    {
                        break;
                    }
                    files[i + 1] = (string)setting.GetValue(filepath[i]);
                }

                for (int i = 0; i < files.Length; i++)
                {
                    setting.SetValue(Convert.ToString(i), files[i]);
                }
                setting.Close();
                setting = null;
            }
            catch
            {
            }
        }

        //-----------------get Backup Rule-----------------
        private string GetBackupExcluRule(string path)
        {
            // Same first-prefix lookup as CheckBackupRule, applied to the BackupExcluRule key; no
            // match or a registry error gives an empty string.
            string BackupExcluPath = "";
            try
            {
                RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
                string[] path2 = setting.GetValueNames();
                for (int i = 0; i < path2.Length; i++)
                {
                    if (path.ToLower().StartsWith(path2[i].ToLower()))
                    {
                        BackupExcluPath = (string)setting.GetValue(path2[i]);
                        break;
                    }
                }
                setting.Close();
                setting = null;
            }
            catch
            {
            }
            return BackupExcluPath;
        }

        private bool CheckBackupExcluRule(string uploadPath)
        {
            // Unlike the lookups above, this needs an exact, case-sensitive match with a rule
            // name, so a path below an excluded folder does not match.
            string[] backupExcluRule = readBackupExcluRule();

            for (int i = 0; i < backupExcluRule.Length; i++)
            {
                if (uploadPath == backupExcluRule[i]) return true;
            }

            return false;
        }
        //-----------------==================-----------------

        //-----------------------------get Exclude File Type----------------------------------------
        private string[] readExcludeFileType()
        {
            // ExcludeFileType holds entries separated by |, e.g. .tmp|.bak gives .tmp and .bak. A
            // missing value yields one empty entry, which isInExcludeList skips.
            string autostop;
            RegistryKey setting = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            autostop = (string)setting.GetValue("ExcludeFileType");
            if (autostop == null) autostop = "";
            setting.Close();
            setting = null;
            return autostop.Split('|');
        }

        private bool isOfficeTempFile(string path)
        {

            // Only a hidden entry ending in .tmp or .doc, compared after lowercasing, counts here.
            // If its attributes can't be read, for instance because it no longer exists, the entry
            // is treated as excluded.
            path = path.ToLower();
            bool bResult = false;

            try
            {
                if ((File.GetAttributes(path) & FileAttributes.Hidden) == FileAttributes.Hidden)
                {
                    if (Path.GetExtension(path) == ".tmp") return true; //for Office file temp file.
                    if (Path.GetExtension(path) == ".doc") return true; //for Office file temp file.
                }


                return bResult;
            }
            catch
            {
                return true;
            }

        }

        //檢查該檔案是否是要被排除在備份清單中
        private bool isInExcludeList(string path, bool isBackup)
        {
            try
            {
                // All comparisons below use the lowercased path, and each rule list entry is
                // lowercased as it is checked.
                path = path.ToLower();

                if (File.Exists(path))
                {
                    //檢查檔案
                    //如果是 system file，回傳 true
                    try
                    {
                        // A system file is excluded. If its attributes can't be read, the file is
                        // kept and no further rule is tried.
                        if ((File.GetAttributes(path) & FileAttributes.System) == FileAttributes.System) return true;
                    }
                    catch
                    {
                        this.debugLog("ERROR", "isInExcludeList: Unexpected Error.");
                        return false;
                    }

                    // Files whose names end in this fixed suffix are always skipped.
                    if (path.EndsWith("info.eeesync")) return true;

                    // The type filter is a suffix test applied only when the file's BackupRule
                    // value is 0, e.g. entry .tmp excludes report.tmp.
                    if (CheckBackupRule(path) == "0")//檔案是否檢查過濾清單。
                    {
                        string[] filter = readExcludeFileType();
                        for (int i = 0; i < filter.Length; i++)
                        {
                            if (filter[i] == "")
                            {
                                continue;
                            }
                            else if (path.EndsWith(filter[i].ToLower()) == true)
                            {
                                return true;
                            }
                        }
                    }
                }
                else
                {
                    // Folder
                    DirectoryInfo f = new DirectoryInfo(path);
                    //檢查System Folder
                    if ((f.Attributes & FileAttributes.System) == FileAttributes.System) return true;
                }

                // Backup mode excludes anything under the main sync folder, under any special
                // folder, or under any folder on the backup exclude list. These are prefix tests,
                // so the folder itself matches too.
                if (isBackup)
                {
                    //目前 backupFolderLocalPathList 一定不在 MainSyncFolderPath 中(駐msf線程要確保)，針對 MainSyncFolder 的設定
                    //只要確認搜尋到 MainSyncFolderPath 時，再搜尋 backupFolder，若有吻合的備份資料 Foloder 表示包含，應儘快結束 File/Folder 搜尋。
                    if (path.StartsWith(this.mainSyncFolderPath.ToLower()))
                    {
                        return true;
                    }

                    //SYNC&Backup 特與備份資料夾檢查
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        if (path.StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            return true;
                        }
                    }

                    for (int i = 0; i < backupExcludeFolderListCount; i++)
                    {
                        if (path.StartsWith(backupExcludeFolderLocalPathList[i].ToLower()))
                        {
                            return true;
                        }
                    }
                }

                //Office file temp file
                if (isOfficeTempFile(path)) return true;

                return false;
            }
            catch (Exception e)
            {
                // Any other exception counts as not excluded.
                this.debugLog("isInExcludeList Error:", e.Message);
                return false;
            }
        }

        public string setChangeSeq(string currentFolderID, string currentFolderName)
        {
            try
            {
                // When the ChangeSeq key already holds a non-empty value for this folder name, no
                // request is made; a missing or empty value, or a registry error, lets the request
                // go ahead. The method returns an empty string on every path.
                RegistryKey localChangeSeqReg = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\ChangeSeq");
                string changeSeq = (string)localChangeSeqReg.GetValue(currentFolderName);
                if (changeSeq != null)
                {
                    if (changeSeq != "")
                        return "";
                }
            }
            catch
            {
            }

            if (this.tokenString == "") return "";

            //refresh scrip
            if (etagString == "") etagString = "system.new";

            XmlDocument xmlDoc = new XmlDocument();

            //get remote folder list and folder_list_count
            string xml = "<setchangeseq><token>" + this.tokenString + "</token><scrip>" + etagString + "</scrip><folderid>" + currentFolderID + "</folderid></setchangeseq>";

            String str = this.postData(infoRelayURL + "/folder/setchangeseq/", xml, true);

            // find scrip node
            if (str.IndexOf("<status>2</status>") != -1)
            {
                // Status 2 clears tokenString; any other status except 0 just returns.
                xmlDoc = null;
                this.tokenString = "";
                return "";
            }
            else if (str.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return "";
            }
            else
            {
                try
                {
                    // A 0 reply only refreshes etagString; a parse error is ignored and etagString
                    // keeps its old value.
                    xmlDoc.LoadXml(str);
                    etagString = xmlDoc.SelectNodes("setchangeseq").Item(0).SelectNodes("scrip").Item(0).InnerText;
                }
                catch
                {
                }
                return "";
            }
        }

        public Hashtable getAllChangeSeq()
        {
            // Returns a table mapping folder id to change sequence. It returns null when there is
            // no token, on status 2 (which also clears tokenString), on 999, on any other status
            // except 0, or when parsing fails.
            Hashtable folderList = new Hashtable();

            if (this.tokenString == "")
                return null;

            //refresh scrip
            if (etagString == "") etagString = "system.new";

            XmlDocument xmlDoc = new XmlDocument();

            //get remote folder list and folder_list_count
            String xml =
                "<getallchangeseq><token>" +
                this.tokenString +
                "</token><scrip>" +
                etagString +
                "</scrip></getallchangeseq>";

            String str = this.postData(infoRelayURL + "/folder/getallchangeseq/", xml, true);

            // find scrip node
            if (str.IndexOf("<status>2</status>") != -1)
            {
                xmlDoc = null;
                this.tokenString = "";

                return null;
            }

            if (str.IndexOf("<status>999</status>") != -1)
            {
                this.debugLog("Error", "getAllChangeSeq(): Unexcepted Network Error.");
                xmlDoc = null;

                return null;
            }

            if (str.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return null;
            }

            try
            {
                xmlDoc.LoadXml(str);
                XmlNodeList node_list = xmlDoc.SelectNodes("getallchangeseq");
                etagString = node_list.Item(0).SelectNodes("scrip").Item(0).InnerText;
                XmlNodeList schedules = node_list.Item(0).SelectNodes("syncfolder");
                string syncInterval = node_list.Item(0).SelectNodes("syncinterval").Item(0).InnerText;
                // The sync interval is saved as SyncScanInterval under BackupSetting before the
                // folders are read, so it is kept even if a later node is missing.
                this.setBackupSettingValue("SyncScanInterval", syncInterval);
                
                //data source
                for (int i = 0; i < schedules.Count; i++)
                {
                    // Hashtable.Add throws on a repeated folder id, and the catch then turns the
                    // whole result into null.
                    folderList.Add(
                        schedules.Item(i).SelectNodes("folderid").Item(0).InnerText,
                        schedules.Item(i).SelectNodes("changeseq").Item(0).InnerText
                    );
                }

                return folderList;
            }
            catch
            {
                this.debugLog("ERROR", "getAllChangeSeq: Unexcepted Error.");
                return null;
            }
        }

        private void setBackupSettingValue(string name, string value)
        {
            RegistryKey key = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupSetting");
            key.SetValue(name, value);
            key.Close();
            key = null;
        }

        //這個 error message訊息記錄在 history log，每次有新的 event產生時都會做一個
        //log的動作，好讓使用者明白後台正在進行什麼事情...
        private void addHistory(string log, string status, bool isBackup)
        {
            // log4net is reconfigured from the backup or sync configuration only when the kind of
            // entry changes, which config tracks. Three backup entries in a row configure once,
            // and a following sync entry configures again. Each entry is written at Info level as
            // the text, a space, then the status.
            if (isBackup == true)
            {
                if (this.config != LOGCONFIG.backup)
                {
                    log4net.Config.XmlConfigurator.Configure(this.backup);
                    this.config = LOGCONFIG.backup;
                }
                log_net.Info(log + " " + status);
            }
            else
            {
                if (this.config != LOGCONFIG.sync)
                {
                    log4net.Config.XmlConfigurator.Configure(this.sync);
                    this.config = LOGCONFIG.sync;
                }
                log_net.Info(log + " " + status);
            }
        }

        private string getPresentation(string fileFullPath)
        {
            string presentation = "";

            // Returns the stored PRESENTATION value, or an empty string when there is none;
            // uploadFolder stores 1 after a complete upload and 0 otherwise.
            presentation = this.getMirrorValue("PRESENTATION", fileFullPath);

            return presentation;
        }

        private string getFolderID(string folderFullPath)
        {
            string presentation = "";

            // Returns the remote folder id stored under FOLDER_ID, or an empty string when there
            // is none.
            presentation = this.getMirrorValue("FOLDER_ID", folderFullPath);

            return presentation;
        }

        private void setPresentation(string fileFullPath, string presentation)
        {
            this.setMirrorValue("PRESENTATION", fileFullPath, presentation);
        }

        public void presetPresentation(string path, bool isBackup)
        {
            try
            {
                // Marks the path 0, gives 0 to files that have no presentation yet, and recurses
                // into each non-excluded subfolder, which is marked 0 even if it already had a
                // value. An exception stops only the subtree whose call raised it, since each
                // recursive call has its own catch.
                setMirrorValue("PRESENTATION", path, "0");
                if (Directory.Exists(path))
                {
                    string[] localFilesList = Directory.GetFiles(path, "*.*");
                    string[] localFoldersList = Directory.GetDirectories(path, "*");

                    for (int i = 0; i < localFilesList.Length; i++)
                    {
                        if (getMirrorValue("PRESENTATION", localFilesList[i]) == "")
                            setMirrorValue("PRESENTATION", localFilesList[i], "0");
                    }
                    for (int i = 0; i < localFoldersList.Length; i++)
                    {
                        if (isInExcludeList(localFoldersList[i], isBackup) == false)
                            this.presetPresentation(localFoldersList[i], isBackup);
                    }
                }
            }
            catch (Exception e)
            {
                this.debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);

                return;
            }
        }

        private void changePresentation(string fileFullPath, string presentation, bool isBackup)
        {
            try
            {
                bool SyncRootTest = false;
                bool equal = true;
                // Setting 1 on an existing folder takes effect only if every non-excluded child
                // already has 1. Otherwise the folder gets 0 and equal stays false, which also
                // stops the change from climbing. Any other request, including 0 or a file path,
                // is stored as given.
                if (presentation == "1" && Directory.Exists(fileFullPath))
                {
                    string[] localFilesList = Directory.GetFiles(fileFullPath, "*.*");
                    string[] localFoldersList = Directory.GetDirectories(fileFullPath, "*");

                    //有可能都是 excluded file or sub folder..
                    for (int i = 0; i < localFilesList.Length; i++)
                    {
                        //排除檔名與檢查路徑相同的檔案
                        if (!isInExcludeList(localFilesList[i], isBackup) && localFilesList[i].ToLower() != fileFullPath.ToLower())
                        {
                            if (getPresentation(localFilesList[i]) != "1")
                            {
                                equal = false;
                                break;
                            }
                        }
                    }
                    for (int i = 0; i < localFoldersList.Length; i++)
                    {
                        //排除檔名與檢查路徑相同的檔案
                        if (!isInExcludeList(localFoldersList[i], isBackup) && localFoldersList[i].ToLower() != fileFullPath.ToLower())
                        {
                            if (getPresentation(localFoldersList[i]) != "1")
                            {
                                equal = false;
                                break;
                            }
                        }
                    }
                    if (equal)
                    {
                        setPresentation(fileFullPath, presentation);
                        refreshExplore(fileFullPath);
                    }
                    else
                    {
                        if (presentation == "1")
                            setPresentation(fileFullPath, "0");
                        else
                            setPresentation(fileFullPath, "1");
                        refreshExplore(fileFullPath);
                    }
                }
                else
                {
                    setPresentation(fileFullPath, presentation);
                    refreshExplore(fileFullPath);
                }

                #region check recurrence
                /*目前 backupFolderLocalPathList 一定不在 mainSyncFolderPath (駐msf線程要確保)，所以兩個檢察不會回圈。
                 * 未來如有改變，可透過 lock/wait 確認。
                 */
                if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(this.mainSyncFolderPath.ToLower()))
                    SyncRootTest = true;
                for (int i = 0; i < this.specialFolderListCount; i++)
                {
                    if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                    {
                        SyncRootTest = true;
                        break;
                    }
                }
                for (int i = 0; i < this.backupFolderListCount; i++)
                {
                    if (Path.GetDirectoryName(fileFullPath).ToLower().StartsWith(backupFolderLocalPathList[i].ToLower()))
                    {
                        SyncRootTest = true;
                        break;
                    }
                }
                #endregion
                // The same value is then applied to the parent while the parent lies under the
                // main sync folder, a special folder or a backup folder. For root C:\Sync and file
                // C:\Sync\a\b.txt, the call climbs to C:\Sync\a, then to C:\Sync, and stops
                // because C:\ is outside the root. A 0 climbs all the way to the root, while a 1
                // climbs only while each ancestor is complete.
                if (SyncRootTest && equal)
                {
                    changePresentation(Path.GetDirectoryName(fileFullPath), presentation, isBackup);
                }
            }
            catch (Exception e)
            {
                this.debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);

                return;
            }
        }

        public static void refreshExplore(string path)
        {
            // Sends the Windows shell an item-updated notification for the path, passed as a
            // wide-character string, so open views re-read that item.
            SHChangeNotify(HChangeNotifyEventID.SHCNE_UPDATEITEM, HChangeNotifyFlags.SHCNF_PATHW, path, new IntPtr(0));
        }

        public string getMySyncFolderChangeSeq()
        {
            try
            {
                // getAllChangeSeq runs first in every case, so it also refreshes SyncScanInterval.
                // If it returns null, the lookup below throws and the method returns -1.
                Hashtable changeSeqList = this.getAllChangeSeq();
                if (this.mainSyncFolder != "DO_NOT_APPLY")
                {
                    if (mainSyncFolderID == "")
                    {
                        // An unknown main sync folder id is looked up and cached. A NETWORK_ERROR
                        // result leaves the id empty, so the next call tries again.
                        string found_folder_id = this.getCurrentFolderID(mainSyncFolder, "-5", false);

                        if (found_folder_id != "NETWORK_ERROR")
                        {
                            mainSyncFolderID = found_folder_id;
                        }
                    }
                    // The Hashtable indexer gives null for an id the server did not list, so
                    // callers may receive null as well as a sequence or -1.
                    return (string)changeSeqList[mainSyncFolderID];
                }
                // -1 is returned when the main sync folder is set to DO_NOT_APPLY, or when
                // anything above throws.
                return "-1";
            }
            catch
            {
                return "-1";
            }
        }
    }
}
