/*
 * Uploads one local file to the server for either folder sync or backup, and records the result in
 * the local mirror store. The file first passes a series of gates: a numeric parent folder id, the
 * backup rules and exclusions, the enable and schedule flags, and existence on disk. Its mirror
 * record is then compared with the file on disk, and the server is asked about the file by name
 * and by stored id. That decides whether to rebuild the mirror only, rename the file as a
 * conflict, overwrite the server copy, send only changed 16384-byte blocks, or do a full upload
 * through webUpload with retries. The method shares state across calls: etagString is refreshed
 * from every server reply and sent with the next request, the lastAction fields are handed to
 * webUpload and copied back, and lostFileList and the upload counters are updated. Most exit paths
 * call setLockedFile with an empty path before returning.
 */
#region

using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using System.Web;
using System.Windows.Forms;
using System.Xml;
using Obsaza.Utility;
using log4net;
using Microsoft.VisualBasic.FileIO;
using Microsoft.Win32;

#endregion

namespace RalvoRio.Yostore
{
    internal partial class BulkProcess
    {
        /// <summary>
        /// Returns true when the file was uploaded, already matched the mirror or the server, was
        /// excluded partway through a block upload, or is marked not to sync and is unchanged.
        /// Returns false whenever the upload is dropped or fails. computeStat skips the folder id
        /// check, the enable-flag gates and the not-to-sync handling. isTriggered adds a
        /// write-access probe before uploading. lastFile only affects the block-difference path.
        /// fileFullPath may be reassigned to a conflict name partway through, and every later step
        /// then uses the new path.
        /// </summary>
        public bool uploadFile(string fileFullPath, string parentFolderID, bool isBackup, bool computeStat,
            bool lastFile, bool isTriggered)
        {
            //# --------------------------------------------------------------
            //# Check parentFolderID and drop if not valid
            if (!computeStat)
            {
                // Only a parent id that Convert.ToInt32 can parse gets past this point. For
                // example, "abc", "" or "99999999999" throw and the call returns false. A null
                // string converts to 0 and is accepted.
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

            // Set from the write time of the temporary copy just before upload. It is later stored
            // as FILE_MODIFIEDTIME and compared with the source file to detect edits made while
            // the upload ran.
            DateTime lastModifyTimeDateTimeBeforeUpload;
            // Running total of bytes read from changed blocks on the block-difference path. It is
            // published as ProcessedSize for progress display.
            long scanProcessedSize = 0;
            //# --------------------------------------------------------------

            // all private variables
            int i;
            string postResult = "";
            string tString;
            string displayName;
            long fileSize;
            string transID = "";
            int count;
            FileStream fs = null;
            BinaryReader br = null;
            byte[] chars;
            string base64FileString;
            string fileID = "";
            string tempUploadFilePath;
            bool isExcluded = false;
            // Holds the id that getCurrentFileID returns for this name under the parent folder, ""
            // when the server has none, or the NETWORK_ERROR marker.
            string tempCRC32 = "";
            // Stays "1" unless a server reply supplies a headversion value. It is written to
            // FILE_HEADVERSION on every success path.
            string currentHeadVersion = "1";

            // This rule check runs for sync and backup calls alike, and it runs before any flag or
            // existence check.
            if (!CheckBackupRules(fileFullPath))
            {
                debugLog("Error", "file not in rules" + fileFullPath);
                return false;
            }


            // The exclusion list is consulted only for backup uploads, so sync uploads of an
            // excluded path continue.
            if (isBackup && CheckBackupExcluRule(fileFullPath))
            {
                debugLog("INFO", fileFullPath + " is backup file and is in exclude list, abort uploading.");
                return false;
            }


            // && binds tighter than ||, so the upload is dropped when backup is globally "0", when
            // real backup is off for a backup file, when sync is disabled for a sync file, or when
            // a backup file hits the schedule stop time. The same condition is re-checked before
            // every changed block and after every failed full-upload attempt.
            if (!computeStat && (getBackupEnable() == "0" || !getRealBackEnable() && isBackup ||
                                 getDisableSync() == "1" && !isBackup || checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
            {
                setLockedFile("", isBackup);
                return false;
            }

            // File.Exists is also false for a directory path or an inaccessible path, and both are
            // treated like a missing file.
            if (!System.IO.File.Exists(fileFullPath))
            {
                setLockedFile("", isBackup);
                debugLog("INFO", "file does not exist, abort this upload");
                return false;
            }

            // --------------------------------------------------------------

            var fileInfo = new FileInfo(fileFullPath);
            fileSize = fileInfo.Length;
            // Each call gets its own GUID-named .buffer file under uploadTempPath, so two uploads
            // of files with the same name never share a temporary copy.
            tempUploadFilePath = uploadTempPath + "\\" + Guid.NewGuid().ToString() + ".buffer";
            displayName = System.IO.Path.GetFileName(fileFullPath);

            // The mirror stores modification times as whole seconds since unix_start_time, written
            // as decimal strings. Comparisons are therefore plain string equality.
            string modifiedTime = getMirrorValue("FILE_MODIFIEDTIME", fileFullPath);
            // hold all information if this file is sent by the lack parent folder request.
            bool isLackParentFileID = false;
            string fileIDfromMirror = getMirrorValue("FILE_ID", fileFullPath);
            string notSync = getMirrorValue("FILE_NOTSYNC", fileFullPath);
            string localModifiedTime = "";
            // A file marked DO_NOT_SYNC_THIS_FILE stays skipped only while its write time still
            // equals the recorded one. Once it changes, the marker is cleared, presentation is set
            // to "0", and the file goes through the normal upload logic.
            if (notSync == "DO_NOT_SYNC_THIS_FILE")
            {
                if (!computeStat)
                {
                    debugLog("INFO", "DO_NOT_SYNC_THIS_FILE:" + fileFullPath);
                    // Convert.ToUInt64 rounds the fractional seconds to the nearest whole number.
                    // For example, a write 12.4 s after unix_start_time becomes "12" and is then
                    // compared with the stored string.
                    if (modifiedTime != Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)))
                    {
                        setMirrorValue("FILE_NOTSYNC", fileFullPath, "");
                        setMirrorValue("PRESENTATION", fileFullPath, "0");
                    }
                    else
                    {
                        fileInfo = null;
                        setLockedFile("", isBackup);
                        return true;
                    }
                }
            }

            // If the conversion throws, the error is logged and localModifiedTime stays "". It
            // then cannot equal a stored time, so the unchanged shortcut is not taken.
            try
            {
                localModifiedTime =
                    Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            }
            catch
            {
                debugLog("ERROR", "Invalid integer conversion.");
            }
            // A mirror file id found in lostFileList forces the file through the server checks
            // even if it looks unchanged. The flag also makes the identical-to-server shortcut
            // fail, is passed to webUpload as isLostFile, and removes the id from the list after a
            // successful full upload.
            foreach (var item in lostFileList)
            {
                var t = item;
                if (fileIDfromMirror == t)
                {
                    debugLog("INFO", "L file found:" + fileIDfromMirror);
                    isLackParentFileID = true;
                    break;
                }
            }

            // Unchanged shortcut: when the mirror time equals the disk time and the file is not
            // lost, nothing is sent. The only action is to set presentation to "1" if it is not
            // already.
            if (modifiedTime == localModifiedTime && !isLackParentFileID)
            {
                fileInfo = null;
                if (getPresentation(fileFullPath) != "1")
                {
                    debugLog("INFO", "file is not modified but presentation is not 1, set to 1:" + fileFullPath);
                    changePresentation(fileFullPath, "1", isBackup);
                }
                setLockedFile("", isBackup);
                return true;
            }

            // --------------------------------------------------------------------------------------
            debugLog("DEBUG", "modifiedTime = " + modifiedTime);
            debugLog("DEBUG", "localModifiedTime = " + localModifiedTime);

            try
            {
                // For triggered uploads, opening for write fails while another process holds the
                // file, and it also fails for a read-only file. The failure path waits 5 s and
                // compares write times. If the time moved, the file is still being written and is
                // skipped with presentation "0". If it did not move, the upload continues.
                if (isTriggered)
                {
                    fs = System.IO.File.Open(fileFullPath, FileMode.Open, FileAccess.Write);
                    fs.Close();
                }
            }
            catch (Exception ex)
            {
                lastModifyTimeDateTimeBeforeUpload = System.IO.File.GetLastWriteTime(fileFullPath);
                Thread.Sleep(5000);
                if (lastModifyTimeDateTimeBeforeUpload !=
                    System.IO.File.GetLastWriteTime(fileFullPath))
                {
                    debugLog("INFO", "File is triggered and is opend, skip this change. :" + fileFullPath);
                    changePresentation(fileFullPath, "0", isBackup);
                    setLockedFile("", isBackup);
                    return false;
                }
            }

            // An empty etagString is replaced with "system.new" before the first request of the
            // session.
            if (etagString == "")
                etagString = "system.new";
            // realTrunkSize is in KB. With realTrunkSize 64 and a 200000-byte file, 200000 / 65536
            // is 3 with a remainder, so count is 4. A zero-byte file gets count 1. This count is
            // sent in the allocate request.
            count = (int)(fileSize/(realTrunkSize*1024));
            if (fileSize%(realTrunkSize*1024) != 0)
                count++;
            if (fileSize == 0)
                count = 1;

            XmlDocument xmlRequest;
            XmlDocument xmlResponse;
            XmlNodeList xnList;
            XmlNodeList attributeList;

            displayName = System.IO.Path.GetFileName(fileFullPath);
            // Recomputed after the possible 5 s wait, so the time sent to the server reflects the
            // latest write. fileInfo is released right after.
            localModifiedTime =
                Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            fileInfo = null;
            string serverFileTime = "";
            string serverFileSize = "";

            // "system.new" asks webUpload to create a new server file. Branches below replace it
            // with an existing id when the server copy should be overwritten.
            string uploadFileID = "system.new";
            string computerSeqString;
            // The computer sequence element is embedded in the allocate and block requests only
            // for backup uploads. Sync requests carry an empty string.
            if (isBackup)
                computerSeqString = "<computerseq>" + ComputerSeq + "</computerseq>";
            else
                computerSeqString = "";
            if (getPresentation(fileFullPath) == "0")
                changePresentation(fileFullPath, "0", isBackup);
            try
            {
                xmlRequest = new XmlDocument();
                xmlResponse = new XmlDocument();
                // getCurrentFileID looks the file up by parent folder and display name.
                // NETWORK_ERROR aborts. An empty result means the server has no file of that name.
                tempCRC32 = getCurrentFileID(parentFolderID, displayName);
                if (tempCRC32 == "NETWORK_ERROR")
                {
                    debugLog("ERROR", "network error. fetch fileid from server failed.");
                    setLockedFile("", isBackup);
                    return false;
                }

                // This branch covers a missing mirror id or no server file by that name. Only the
                // case "server has it, mirror has no id" queries the server. If both are empty, or
                // the mirror has an id but the name lookup is empty, control drops to the full
                // upload with uploadFileID "system.new".
                if (fileIDfromMirror == "" || tempCRC32 == "")
                {
                    if (tempCRC32 != "")
                    {
                        tString = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString +
                                  "</scrip><entryid>" + tempCRC32 +
                                  "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                        postResult = postData(infoRelayURL + "/fsentry/getentryinfo/", tString, isBackup);
                        // Success is detected by finding the literal "<status>0</status>" in the
                        // reply text before it is parsed as XML. Any other status here leaves
                        // uploadFileID at "system.new".
                        if (postResult.IndexOf("<status>0</status>") != -1)
                        {
                            xmlRequest.LoadXml(postResult);
                            xnList = xmlRequest.SelectNodes("getentryinfo");

                            // Each successful reply carries a new scrip value, which replaces
                            // etagString and is sent with the following request.
                            etagString = xnList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            currentHeadVersion = xnList.Item(0).SelectNodes("headversion").Item(0).InnerText;

                            // An empty attribute element leaves the server time as "0", which
                            // makes any local time count as newer in the comparisons below.
                            if (xnList.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                            {
                                try
                                {
                                    attributeList = xnList.Item(0).SelectNodes("attribute");
                                    serverFileSize = xnList.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                    serverFileTime =
                                        attributeList.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                }
                                catch (Exception ex)
                                {
                                    // XmlNodeList.Item(0) returns null on an empty list, so a
                                    // missing filesize or x-timeforsynccheck node throws here. The
                                    // file is then treated as having time "0" and no size.
                                    var e = ex;
                                    serverFileTime = "0";
                                    serverFileSize = "";
                                }
                            }
                            else
                                serverFileTime = "0";

                            debugLog("INFO", "get file info from server ok!");

                            // Time and size are compared as strings. For example, local "1700"
                            // with 4096 bytes matches server "1700" and "4096", and the mirror is
                            // rebuilt from the server id without sending any data.
                            if (localModifiedTime == serverFileTime &&
                                Convert.ToString(fileSize) == serverFileSize && !isLackParentFileID)
                            {
                                debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                                fileInfo = new FileInfo(fileFullPath);
                                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath,
                                    Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                                setMirrorValue("FILE_ID", fileFullPath, tempCRC32);
                                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath,
                                    Convert.ToString(DateTime.Now));
                                setMirrorValue("FILE_DEVICE", fileFullPath,
                                    SimpleBase64.Encode(getMachineName()));
                                setMirrorValue("FILE_HEADVERSION", fileFullPath, currentHeadVersion);
                                changePresentation(fileFullPath, "1", isBackup);
                                fileInfo = null;
                                debugLog("INFO", "rebuild local mirror info ok!");
                                setLockedFile("", isBackup);
                                return true;
                            }
                            // For backup, a server copy with no local record is deleted and the
                            // file is then uploaded fresh as "system.new".
                            if (isBackup)
                            {
                                debugLog("INFO",
                                    "this is a backup file, server has the file, but local has no record. delete the file on the server and then upload!");
                                deleteFolderFile("FILE", tempCRC32, isBackup);
                            }
                            else
                            {
                                // For sync, a local time greater than or equal to the server time
                                // overwrites the server file under its id. An older local file is
                                // renamed as a conflict and uploaded as a new file under the new
                                // name.
                                if (Convert.ToUInt64(localModifiedTime) >= Convert.ToUInt64(serverFileTime))
                                    uploadFileID = tempCRC32;
                                else
                                {
                                    debugLog("INFO",
                                        "file info is NOT identical to server info, conflict 2!");
                                    string conflictedFilePath = fileFullPath;
                                    // Example: C:\a\report.docx becomes
                                    // C:\a\report(conflict).docx. If that already exists, the
                                    // second name is built from the first, giving
                                    // report(conflict)(conflict)_ followed by the current tick
                                    // count and .docx.
                                    fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" +
                                                   System.IO.Path.GetFileNameWithoutExtension(fileFullPath) +
                                                   "(conflict)" +
                                                   System.IO.Path.GetExtension(fileFullPath);
                                    if (System.IO.File.Exists(fileFullPath))
                                    {
                                        debugLog("INFO", "conflicted file existed, change name");
                                        fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" +
                                                       System.IO.Path.GetFileNameWithoutExtension(fileFullPath) +
                                                       "(conflict)_" +
                                                       Convert.ToString(DateTime.Now.Ticks) +
                                                       System.IO.Path.GetExtension(fileFullPath);
                                    }

                                    displayName = System.IO.Path.GetFileName(fileFullPath);

                                    try
                                    {
                                        // File.Delete does nothing when the target is absent. If
                                        // the delete or move fails, the error is only logged and
                                        // the method continues with the new path and display name.
                                        System.IO.File.Delete(fileFullPath);

                                        System.IO.File.Move(conflictedFilePath, fileFullPath);
                                    }
                                    catch (Exception ex)
                                    {
                                        var e = ex;
                                        debugLog("ERROR",
                                            "file operation error, message = " + e.Message + ", stack trace = " +
                                            e.StackTrace);
                                    }

                                    debugLog("INFO", "change file name to :" + displayName);
                                }
                            }
                        }
                    }
                }
                else
                {
                    #region 有了 file id

                    // Reached when the mirror has an id and the server also has a file by that
                    // name. The server is queried by the mirror id rather than by the looked-up
                    // id.
                    tString = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDfromMirror + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                    postResult = postData(infoRelayURL + "/fsentry/getentryinfo/", tString, isBackup);
                    // When the query by mirror id fails but a name lookup still finds a file, the
                    // upload overwrites using the mirror id. Otherwise uploadFileID stays
                    // "system.new".
                    if (postResult.IndexOf("<status>0</status>") == -1)
                    {
                        if (getCurrentFileID(parentFolderID, System.IO.Path.GetFileName(fileFullPath)) != "")
                        {
                            uploadFileID = fileIDfromMirror;
                        }
                    }
                    else
                    {
                        xmlRequest.LoadXml(postResult);
                        xnList = xmlRequest.SelectNodes("getentryinfo");
                        etagString = xnList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                        if (xnList.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                        {
                            try
                            {
                                attributeList = xnList.Item(0).SelectNodes("attribute");
                                serverFileSize = xnList.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                serverFileTime = attributeList.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                // Unlike the first branch, headversion is read inside the try
                                // here, so a missing headversion node resets the server time to
                                // "0" and the size to "".
                                currentHeadVersion = xnList.Item(0).SelectNodes("headversion").Item(0).InnerText;
                            }
                            catch (Exception ex)
                            {
                                var e = ex;
                                serverFileTime = "0";
                                serverFileSize = "";
                            }
                        }
                        else
                            serverFileTime = "0";

                        debugLog("INFO", "get file info from server ok!");

                        // Same shortcut as in the first branch, but the mirror is rebuilt with the
                        // id it already held.
                        if (localModifiedTime == serverFileTime &&
                            Convert.ToString(fileSize) == serverFileSize && !isLackParentFileID)
                        {
                            debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                            fileInfo = new FileInfo(fileFullPath);
                            setMirrorValue("FILE_MODIFIEDTIME", fileFullPath,
                                Convert.ToString(Convert.ToUInt64((fileInfo.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                            setMirrorValue("FILE_ID", fileFullPath, fileIDfromMirror);
                            setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath,
                                Convert.ToString(DateTime.Now));
                            setMirrorValue("FILE_DEVICE", fileFullPath,
                                SimpleBase64.Encode(getMachineName()));
                            setMirrorValue("FILE_HEADVERSION", fileFullPath, currentHeadVersion);
                            changePresentation(fileFullPath, "1", isBackup);
                            fileInfo = null;
                            debugLog("INFO", "rebuild local mirror info ok!");
                            setLockedFile("", isBackup);
                            return true;
                        }
                        // Local older than server: a backup file logs and falls through to a full
                        // upload as a new file, while a sync file goes through the same conflict
                        // rename as above.
                        if (Convert.ToUInt64(localModifiedTime) < Convert.ToUInt64(serverFileTime))
                        {
                            if (isBackup)
                            {
                                debugLog("INFO",
                                    "file info is NOT identical to server info, upload this file to server...");
                            }
                            else
                            {
                                debugLog("INFO",
                                    "file info is NOT identical to server info, conflict 1!");
                                debugLog("INFO", "localtime = " + localModifiedTime);
                                debugLog("INFO", "servertime = " + serverFileTime);

                                var conflictedFilePath = fileFullPath;
                                fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" +
                                               System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)" +
                                               System.IO.Path.GetExtension(fileFullPath);
                                if (System.IO.File.Exists(fileFullPath))
                                {
                                    debugLog("INFO", "conflicted file existed, change name");
                                    fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" +
                                                   System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)_" +
                                                   Convert.ToString(DateTime.Now.Ticks) + System.IO.Path.GetExtension(fileFullPath);
                                }

                                displayName = System.IO.Path.GetFileName(fileFullPath);

                                try
                                {
                                    System.IO.File.Delete(fileFullPath);
                                    System.IO.File.Move(conflictedFilePath, fileFullPath);
                                }
                                catch (Exception ex)
                                {
                                    var e = ex;
                                    debugLog("ERROR", "file operation error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                                }
                                debugLog("INFO", "change file name to :" + displayName);
                            }
                        }
                        else if (!isBackup || isLackParentFileID)
                            uploadFileID = fileIDfromMirror;
                        else
                        {
                            // Block-difference backup: the method allocates a transaction, copies
                            // the file, asks findBackupCRC32Difference which 16384-byte blocks
                            // changed, and posts each one as a block with its sequence and CRC. It
                            // then stores the new CRCs and updates the mirror. This path always
                            // returns before the full upload section.
                            debugLog("INFO", "differential backup");
                            xmlRequest = new XmlDocument();
                            var fileAttributes = "";
                            var attributeFileInfo = new FileInfo(fileFullPath);
                            // The attribute flags are lowercased enum text, such as "archive" or
                            // "readonly, archive", and sent in the finfo element.
                            fileAttributes = attributeFileInfo.Attributes.ToString().ToLower();
                            tString = "<upload><token>" + tokenString + "</token><scrip>" + etagString +
                                      "</scrip><folder>" + parentFolderID + "</folder><userid>" + userID +
                                      "</userid><fileid>" + fileIDfromMirror + "</fileid><display>" +
                                      SimpleBase64.Encode(displayName) + "</display><count>" + count + "</count>" +
                                      computerSeqString + "<size>" + fileSize +
                                      "</size><attribute><creationtime>" + localModifiedTime +
                                      "</creationtime><lastaccesstime>" + localModifiedTime +
                                      "</lastaccesstime><lastwritetime>" + localModifiedTime +
                                      "</lastwritetime><finfo>" + fileAttributes + "</finfo><x-timeforsynccheck>" +
                                      localModifiedTime + "</x-timeforsynccheck><x-machinename>" +
                                      SimpleBase64.Encode(getMachineName()) + "</x-machinename></attribute></upload>";
                            attributeFileInfo = null;
                            postResult = postData(fileRelayURL + "/file/allocate/", tString, isBackup);
                            if (postResult.IndexOf("<status>0</status>") == -1)
                            {
                                xnList = xmlRequest.SelectNodes("upload");
                                if (xnList.Count > 0)
                                {
                                    string statusCode = xnList.Item(0).SelectNodes("status").Item(0).InnerText;
                                    updateProblemFileList(fileFullPath, statusCode, isBackup);
                                }
                            }
                            // Status codes are matched as substrings in this order: 224, 226, 218,
                            // then any non-zero reply. On 224 the folder and file presentation are
                            // set to "0", sync and real backup are turned off, the PC224 flag is
                            // written under the current user's registry key, and MSG5 is shown.
                            // False is returned whether or not the registry write succeeds.
                            if (postResult.IndexOf("<status>224</status>") != -1)
                            {
                                debugLog("Error", "Server return 224. Processing error handling...");
                                xmlRequest = null;
                                setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                                setMirrorValue("PRESENTATION", fileFullPath, "0");
                                setLockedFile("", isBackup);
                                setDisableSync("1");
                                setRealBackEnable(false);
                                try
                                {
                                    // CreateSubKey opens the key if it exists or creates it, so
                                    // the flag can be written on first use.
                                    var key0 = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\",
                                        RegistryKeyPermissionCheck.ReadWriteSubTree);
                                    key0.SetValue("PC224", "1");
                                    sendBubbleMessage(MSG5);
                                }
                                catch
                                {
                                    debugLog("Error", "Server return 224.");
                                    return false;
                                }
                                return false;
                            }
                            // On 226 only the PC226 registry flag and MSG4 are set. Sync flags,
                            // presentation and setLockedFile are left as they are.
                            if (postResult.IndexOf("<status>226</status>") != -1)
                            {
                                debugLog("Error", "Server return 226. Processing error handling...");
                                xmlRequest = null;
                                try
                                {
                                    var key0 = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\",
                                        RegistryKeyPermissionCheck.ReadWriteSubTree);
                                    key0.SetValue("PC226", "1");
                                    sendBubbleMessage(MSG4);
                                }
                                catch
                                {
                                    debugLog("Error", "Server return 226.");
                                    return false;
                                }
                                return false;
                            }
                            // On 218 the parent directory's FOLDER_ID and both presentation values
                            // are cleared to "".
                            if (postResult.IndexOf("<status>218</status>") != -1)
                            {
                                xmlRequest = null;
                                debugLog("Error", "Server return 218.");
                                setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), "");
                                debugLog("Error", "clear mirror parent folder id.");
                                setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "");
                                setMirrorValue("PRESENTATION", fileFullPath, "");
                                setLockedFile("", isBackup);
                                return false;
                            }
                            // Any other non-zero status removes the CRC records stored for the
                            // mirror id and sets uploadingFlag to false before returning false.
                            if (postResult.IndexOf("<status>0</status>") == -1)
                            {
                                debugLog("Error", "Server general error:" + postResult);
                                xmlRequest = null;
                                deleteCRC32File(fileIDfromMirror);
                                uploadingFlag = false;
                                setLockedFile("", isBackup);
                                return false;
                            }
                            // The allocate reply supplies the scrip and the transid. The transid
                            // identifies the transaction in every block request that follows.
                            xmlRequest.LoadXml(postResult);
                            xnList = xmlRequest.SelectNodes("upload");
                            etagString = xnList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            transID = xnList.Item(0).SelectNodes("transid").Item(0).InnerText;
                            count = (int)(fileSize/16384);
                            if (fileSize%16384 != 0)
                                count++;
                            if (fileSize == 0)
                                count = 1;

                            try
                            {
                                // Blocks are read from a private copy rather than the source. The
                                // copy's write time is taken as the pre-upload time, and Normal
                                // attributes clear read-only so the copy can be reopened and
                                // deleted.
                                System.IO.File.Copy(fileFullPath, tempUploadFilePath);
                                lastModifyTimeDateTimeBeforeUpload = System.IO.File.GetLastWriteTime(tempUploadFilePath);
                                System.IO.File.SetAttributes(tempUploadFilePath, FileAttributes.Normal);
                            }
                            catch (Exception ex)
                            {
                                debugLog("ERROR",
                                    "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                                // "-10" is the problem-list code this method records when the
                                // temporary copy cannot be made.
                                updateProblemFileList(fileFullPath, "-10", isBackup);
                                xmlRequest = null;
                                setLockedFile("", isBackup);
                                if (System.IO.File.Exists(tempUploadFilePath))
                                    System.IO.File.Delete(tempUploadFilePath);
                                return false;
                            }

                            // Each entry has the form "sequence|crc" with a 1-based sequence. An
                            // empty list sends no blocks, keeps the mirror id as fileID, and still
                            // goes on to update the mirror and write history.
                            List<string> differenceList = findBackupCRC32Difference(tempUploadFilePath, fileIDfromMirror);
                            fileID = fileIDfromMirror;
                            // Presentation is set to "0" as soon as any block differs.
                            if (differenceList.Count > 0)
                                setMirrorValue("PRESENTATION", fileFullPath, "0");

                            try
                            {
                                fs = System.IO.File.Open(tempUploadFilePath, FileMode.Open);
                                br = new BinaryReader(fs);
                            }
                            catch
                            {
                                debugLog("ERROR", "uploadFile: file open error");
                                setLockedFile("", isBackup);
                                if (br != null)
                                    br.Close();
                                if (fs != null)
                                    fs.Close();
                                if (System.IO.File.Exists(tempUploadFilePath))
                                    System.IO.File.Delete(tempUploadFilePath);
                                return false;
                            }

                            // The gates are re-checked before every block, so disabling backup
                            // mid-file stops the upload, closes the streams and deletes the
                            // temporary copy.
                            for (i = 0; i < differenceList.Count; i++)
                            {
                                if (!computeStat && (getBackupEnable() == "0" || !getRealBackEnable() && isBackup ||
                                                     getDisableSync() == "1" && !isBackup ||
                                                     checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup))
                                {
                                    setLockedFile("", isBackup);
                                    br.Close();
                                    fs.Close();
                                    if (System.IO.File.Exists(tempUploadFilePath))
                                        System.IO.File.Delete(tempUploadFilePath);
                                    return false;
                                }

                                // Example: entry "3|<crc>" seeks to (3 - 1) * 16384 = 32768.
                                // ReadBytes then returns up to 16384 bytes, fewer for a final
                                // partial block.
                                var sequence = Convert.ToInt32(differenceList[i].Split('|')[0]);
                                var crc = differenceList[i].Split('|')[1];
                                fs.Position = (long)(sequence - 1)*16384;
                                chars = br.ReadBytes(16384);
                                // Only bytes of changed blocks are counted. For a partial update
                                // ProcessedSize therefore stays below the FileSize value that
                                // getFileSize returns for the whole source file.
                                scanProcessedSize += chars.Length;
                                updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", fileFullPath);
                                updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", scanProcessedSize.ToString());
                                updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(fileFullPath).ToString());
                                if (isBackup)
                                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "1");
                                else
                                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "0");
                                updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "0");
                                if (isBackup)
                                {
                                    updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", fileFullPath);
                                    updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", scanProcessedSize.ToString());
                                    updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize",
                                        getFileSize(fileFullPath).ToString());
                                }
                                else if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                                {
                                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", fileFullPath);
                                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", scanProcessedSize.ToString());
                                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize",
                                        getFileSize(fileFullPath).ToString());
                                }

                                base64FileString = Convert.ToBase64String(chars);
                                // Only the last entry in differenceList is sent with final set to
                                // 1, which closes the transaction.
                                if (i == differenceList.Count - 1)
                                    tString = "<trunk><token>" + tokenString + "</token><scrip>" + etagString +
                                              "</scrip><userid>" + userID + "</userid><transid>" + transID +
                                              "</transid><sequence>" + sequence + "</sequence><crc>" + crc + "</crc>" +
                                              computerSeqString + "<data>" + base64FileString +
                                              "</data><final>1</final></trunk>";
                                else
                                    tString = "<trunk><token>" + tokenString + "</token><scrip>" + etagString +
                                              "</scrip><userid>" + userID + "</userid><transid>" + transID +
                                              "</transid><sequence>" + sequence + "</sequence><crc>" + crc + "</crc>" +
                                              computerSeqString + "<data>" + base64FileString +
                                              "</data><final>0</final></trunk>";

                                // Each block is resent after 1 s when the reply is exactly
                                // "<status>999</status>" or the post throws, with no retry limit.
                                // After each post the registry rules are read again. A path that
                                // starts with a BackupExcluRule name, or starts with no BackupRule
                                // name, ends the loop and is marked excluded, even if a resend was
                                // pending.
                                var trunkPosted = false;
                                while (!trunkPosted)
                                {
                                    try
                                    {
                                        postResult = postData(fileRelayURL + "/file/trunk/", tString, isBackup);
                                        if (postResult == "<status>999</status>")
                                            Thread.Sleep(1000);
                                        else
                                            trunkPosted = true;
                                        var ruleKey = Registry.CurrentUser.CreateSubKey(
                                            "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
                                        var ruleNames = ruleKey.GetValueNames();
                                        for (var ruleIndex = 0; ruleIndex < ruleNames.Length; ruleIndex++)
                                        {
                                            if (fileFullPath.ToLower().StartsWith(ruleNames[ruleIndex].ToLower()))
                                            {
                                                trunkPosted = true;
                                                isExcluded = true;
                                                break;
                                            }
                                        }
                                        if (!isExcluded)
                                        {
                                            var inBackupRule = false;
                                            ruleKey = Registry.CurrentUser.CreateSubKey(
                                                "Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
                                            ruleNames = ruleKey.GetValueNames();
                                            for (var ruleIndex = 0; ruleIndex < ruleNames.Length; ruleIndex++)
                                            {
                                                if (fileFullPath.ToLower().StartsWith(ruleNames[ruleIndex].ToLower()))
                                                {
                                                    inBackupRule = true;
                                                    break;
                                                }
                                            }
                                            if (!inBackupRule)
                                            {
                                                trunkPosted = true;
                                                isExcluded = true;
                                            }
                                        }
                                    }
                                    catch
                                    {
                                        Thread.Sleep(1000);
                                    }
                                }

                                // An excluded file returns true with presentation "" and the
                                // temporary copy deleted. CRC records and mirror values are left
                                // unchanged.
                                if (isExcluded)
                                {
                                    debugLog("INFO", "File/Folder Excluded: " + fileFullPath);
                                    setPresentation(fileFullPath, "");
                                    setLockedFile("", isBackup);
                                    br.Close();
                                    fs.Close();
                                    System.IO.File.Delete(tempUploadFilePath);
                                    return true;
                                }

                                // The reply is parsed before its status is checked. Text that is
                                // not well-formed XML throws here and is handled by the outer
                                // catch, which returns false.
                                xmlRequest.LoadXml(postResult);
                                if (postResult.IndexOf("<status>0</status>") == -1)
                                {
                                    xnList = xmlRequest.SelectNodes("trunk");
                                    if (xnList.Count > 0)
                                    {
                                        string statusCode = xnList.Item(0).SelectNodes("status").Item(0).InnerText;
                                        updateProblemFileList(fileFullPath, statusCode, isBackup);
                                    }
                                }
                                // A failed block ends the upload. Blocks already sent are not
                                // rolled back, and the stored CRCs are not touched because they
                                // are only written after the loop.
                                if (postResult.IndexOf("<status>0</status>") == -1)
                                {
                                    setLockedFile("", isBackup);
                                    br.Close();
                                    fs.Close();
                                    System.IO.File.Delete(tempUploadFilePath);
                                    return false;
                                }
                                // Each successful block reply updates the scrip and the file id,
                                // so the id from the last block is the one stored in the mirror.
                                xnList = xmlRequest.SelectNodes("trunk");
                                etagString = xnList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                                fileID = xnList.Item(0).SelectNodes("fileid").Item(0).InnerText;
                            }
                            br.Close();
                            fs.Close();

                            // The new CRCs are recorded only after every changed block was
                            // accepted, which keeps the stored table consistent with what the
                            // server received.
                            for (i = 0; i < differenceList.Count; i++)
                            {
                                var sequenceString = differenceList[i].Split('|')[0];
                                var crc = differenceList[i].Split('|')[1];
                                setCRC32Value(fileIDfromMirror, sequenceString, crc);
                            }

                            try
                            {
                                System.IO.File.Delete(tempUploadFilePath);
                            }
                            catch (Exception ex)
                            {
                                debugLog("ERROR",
                                    "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                                xmlRequest = null;
                                setLockedFile("", isBackup);
                                return false;
                            }

                            fileInfo = new FileInfo(fileFullPath);
                            // The stored time is the pre-upload time rather than the current one.
                            // For example, if the copy was made at second 1000 and the file was
                            // saved again at 1005, the mirror holds "1000", so the next check sees
                            // a change.
                            setMirrorValue("FILE_MODIFIEDTIME", fileFullPath,
                                Convert.ToString(Convert.ToUInt64((lastModifyTimeDateTimeBeforeUpload.ToUniversalTime() - unix_start_time).TotalSeconds)));
                            setMirrorValue("FILE_ID", fileFullPath, fileID);
                            setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                            setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                            // The parent directory's FOLDER_ID is set to the folder the file was
                            // uploaded into.
                            setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), parentFolderID);
                            setMirrorValue("FILE_HEADVERSION", fileFullPath, currentHeadVersion);
                            // Presentation becomes "1" only when the caller marks this as the last
                            // file.
                            if (lastFile)
                                changePresentation(fileFullPath, "1", isBackup);
                            fileInfo = null;
                            xmlRequest = null;
                            fs = null;
                            setLockedFile("", isBackup);
                            try
                            {
                                // If the source's write time moved while its blocks were sent,
                                // presentation is reset to "0" and true is returned without a
                                // history entry.
                                DateTime lastModifyTimeDateTime = System.IO.File.GetLastWriteTime(fileFullPath);
                                if (lastModifyTimeDateTime.Ticks != lastModifyTimeDateTimeBeforeUpload.Ticks)
                                {
                                    setPresentation(fileFullPath, "0");
                                    debugLog("INFO", "Last modify times do not match. " + lastModifyTimeDateTime + " " +
                                                     lastModifyTimeDateTimeBeforeUpload);
                                    return true;
                                }
                            }
                            catch
                            {
                                // If the write time cannot be read, presentation of the parent
                                // directory is set to "0" instead and the call still returns true.
                                debugLog("ERROR", "Unable to compare last modified time for " + uploadTempPath + " and " +
                                                  fileFullPath + ".");
                                setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                                return true;
                            }

                            // History is recorded only when the source was unchanged during the
                            // upload.
                            addHistory("upload:" + fileFullPath, "OK", isBackup);
                            return true;
                        }
                    }
                    #endregion
                }


                // The full upload is reached for new files, overwrites, conflict renames, backups
                // whose server copy was deleted or found newer, and lost files.
                debugLog("INFO", "prepare to upload a file :" + fileFullPath);
                changePresentation(fileFullPath, "0", isBackup);

                updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", fileFullPath);
                updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(fileFullPath).ToString());
                if (isBackup)
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "1");
                else
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "0");
                // The full upload sends addTotal as "", where the block-difference path sends "0".
                updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "");
                if (isBackup)
                {
                    updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", fileFullPath);
                    updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize",
                        getFileSize(fileFullPath).ToString());
                }
                else if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", fileFullPath);
                    updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize",
                        getFileSize(fileFullPath).ToString());
                }

                var stringFileAccesories = "";
                var fileRecord = new FileInfo(fileFullPath);
                stringFileAccesories = fileRecord.Attributes.ToString().ToLower();


                try
                {
                    // The comment says the write time is recorded before upload. It is read from
                    // the copy, which on Windows keeps the source's last write time.
                    System.IO.File.Copy(fileFullPath, tempUploadFilePath);
                    lastModifyTimeDateTimeBeforeUpload = System.IO.File.GetLastWriteTime(tempUploadFilePath); //記錄上傳前的最後修改時間
                    System.IO.File.SetAttributes(tempUploadFilePath, FileAttributes.Normal);
                }
                catch (Exception ex)
                {
                    debugLog("ERROR",
                        "copy temp file error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                    updateProblemFileList(fileFullPath, "-10", isBackup);
                    xmlRequest = null;
                    setLockedFile("", isBackup);
                    return false;
                }


                // Opening and closing the copy confirms it is accessible before the retry loop
                // starts. A failure returns false without deleting the copy.
                try
                {
                    fs = System.IO.File.Open(tempUploadFilePath, FileMode.Open);
                    fs.Close();
                }
                catch
                {
                    debugLog("ERROR", "uploadFile error: open temp file error");
                    setLockedFile("", isBackup);
                    return false;
                }

                var uploadSuccess = false;
                var uploadTryTimes = 0;
                // Each attempt builds a new webUpload, copies the session, path and folder state
                // into it, calls uploadAFile, and copies the four lastAction values back so the
                // next call sees them. An empty reply counts as a failure, and there is no overall
                // attempt limit.
                while (!uploadSuccess)
                {
                    var o = new webUpload();
                    o.attributeString = "<creationtime>" + localModifiedTime + "</creationtime><lastaccesstime>" +
                                        localModifiedTime + "</lastaccesstime><lastwritetime>" + localModifiedTime +
                                        "</lastwritetime><finfo>" + stringFileAccesories +
                                        "</finfo><x-timeforsynccheck>" + localModifiedTime +
                                        "</x-timeforsynccheck><x-machinename>" +
                                        SimpleBase64.Encode(getMachineName()) + "</x-machinename>";
                    o.userID = userID;
                    o.tokenString = tokenString;
                    o.filePath = tempUploadFilePath;
                    o.originalFilePath = fileFullPath;
                    o.fileName = displayName;
                    o.base64FileName = SimpleBase64.Encode(displayName);
                    o.parentFolderID = parentFolderID;
                    o.progressValue = 0;
                    // "system.new" creates a server file. An id chosen by the branches above
                    // overwrites that server file instead.
                    o.fileID = uploadFileID;
                    o.sid = GetSID(isBackup);
                    o.isBackup = isBackup;
                    o.versionString = versionString;
                    o.stringManufacturer = stringManufacturer;
                    o.stringProductName = stringProductName;
                    o.webRelayURL = webRelayURL;
                    o.infoRelayURL = infoRelayURL;
                    o.lastActionTime = lastActionTime;
                    o.lastActionDelta = lastActionDelta;
                    o.lastActionLength = lastActionLength;
                    o.lastActionCommand = lastActionCommand;
                    o.mainSyncFolderPath = mainSyncFolderPath;
                    o.specialFolderDisplayList = specialFolderDisplayList;
                    o.specialFolderIDList = specialFolderIDList;
                    o.specialFolderListCount = specialFolderListCount;
                    o.specialFolderLocalPathList = specialFolderLocalPathList;
                    o.specialFolderLastChangeSeq = specialFolderLastChangeSeq;
                    o.isLostFile = isLackParentFileID;
                    postResult = o.uploadAFile();
                    lastActionTime = o.lastActionTime;
                    lastActionDelta = o.lastActionDelta;
                    lastActionLength = o.lastActionLength;
                    lastActionCommand = o.lastActionCommand;
                    o = null;
                    if (postResult != "")
                        uploadSuccess = true;
                    else
                    {
                        uploadTryTimes++;
                        // After each failed attempt, closed gates or a missing source return false
                        // at once. This path does not call setLockedFile.
                        if (getBackupEnable() == "0" || !getRealBackEnable() && isBackup || getDisableSync() == "1" && !isBackup ||
                            checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup ||
                            !System.IO.File.Exists(fileFullPath))
                        {
                            return false;
                        }
                        if (!System.IO.File.Exists(fileFullPath))
                        {
                            setLockedFile("", isBackup);
                            debugLog("INFO", "file does not exist, abort this upload");
                            return false;
                        }
                        // Failures 1 to 20 each wait 3 s, about 60 s in total. From the 21st
                        // failure on, each failure adds up to 100 logged waits of 3 s, roughly 300
                        // s. Those waits stop early if a gate closes, and the next pass then
                        // returns false.
                        if (uploadTryTimes <= 20)
                            Thread.Sleep(3000);
                        else
                        {
                            int f;
                            for (f = 0; f < 100; f++)
                            {
                                debugLog("Error", "uploading error, retry:" + f);
                                if (getBackupEnable() == "0" || !getRealBackEnable() && isBackup || getDisableSync() == "1" &&
                                    !isBackup || checkIfNeedDropBackupBecauseofScheduleStopTime() && isBackup ||
                                    !System.IO.File.Exists(fileFullPath))
                                {
                                    break;
                                }
                                Thread.Sleep(3000);
                            }
                        }
                    }
                }
                uploadTryTimes = 0;


                // The successful reply is parsed here. A reply that is not XML ends in the outer
                // catch with false.
                xmlResponse.LoadXml(postResult);
                if (postResult.IndexOf("<status>0</status>") != -1)
                {
                    // On success a lost file's id is removed from lostFileList. The match is on
                    // uploadFileID, and the loop breaks right after Remove, so enumeration never
                    // resumes over the changed list.
                    if (isLackParentFileID)
                    {
                        foreach (var item in lostFileList)
                        {
                            var y = item;
                            if (y == uploadFileID)
                            {
                                lostFileList.Remove(uploadFileID);
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // Failure replies may use either a finishbinaryupload or an initbinaryupload
                    // root. The status from whichever is present goes to the problem list.
                    xnList = xmlResponse.SelectNodes("finishbinaryupload");
                    if (xnList.Count == 0)
                        xnList = xmlResponse.SelectNodes("initbinaryupload");
                    if (xnList.Count > 0)
                    {
                        string statusCode = xnList.Item(0).SelectNodes("status").Item(0).InnerText;
                        updateProblemFileList(fileFullPath, statusCode, isBackup);
                    }
                }
                // The 224, 226 and 218 handling repeats the block-difference path so that both
                // upload routes react to these statuses the same way.
                if (postResult.IndexOf("<status>224</status>") != -1)
                {
                    debugLog("Error", "Server return 224. Processing error handling...");
                    xmlRequest = null;
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                    setMirrorValue("PRESENTATION", fileFullPath, "0");
                    setLockedFile("", isBackup);
                    setDisableSync("1");
                    setRealBackEnable(false);
                    try
                    {
                        var key0 = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\",
                            RegistryKeyPermissionCheck.ReadWriteSubTree);
                        key0.SetValue("PC224", "1");
                        sendBubbleMessage(MSG5);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 224.");
                        return false;
                    }
                    return false;
                }
                if (postResult.IndexOf("<status>226</status>") != -1)
                {
                    debugLog("Error", "Server return 226. Processing error handling...");
                    xmlRequest = null;
                    try
                    {
                        var key0 = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\",
                            RegistryKeyPermissionCheck.ReadWriteSubTree);
                        key0.SetValue("PC226", "1");
                        sendBubbleMessage(MSG4);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 226.");
                        return false;
                    }
                    return false;
                }
                if (postResult.IndexOf("<status>218</status>") != -1)
                {
                    xmlRequest = null;
                    setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", fileFullPath, "");
                    setLockedFile("", isBackup);
                    return false;
                }
                // Any other failure marks a lost file as unrecoverable through
                // setClientUnrecoverableFile, deletes the temporary copy and returns false.
                if (postResult.IndexOf("<status>0</status>") == -1)
                {
                    if (isLackParentFileID)
                    {
                        setClientUnrecoverableFile(uploadFileID, isBackup);
                    }
                    debugLog("ERROR", "webRelayURL Upload response = " + postResult);
                    setLockedFile("", isBackup);
                    System.IO.File.Delete(tempUploadFilePath);
                    return false;
                }

                // The fileid is read from this node further down. A success reply without a
                // finishbinaryupload root throws there and ends in the outer catch.
                xnList = xmlResponse.SelectNodes("finishbinaryupload");

                if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    // Entries have the form name|time|machine name in Base64|full path in Base64.
                    // The counter that is incremented depends on whether the upload was triggered
                    // or found by a scan.
                    updateRecentSyncFileList(displayName + "|" + DateTime.Now + "|" +
                                             SimpleBase64.Encode(getMachineName()) + "|" +
                                             SimpleBase64.Encode(fileFullPath));
                    if (isTriggered)
                        triggerMainSyncUploadFileCount += 1;
                    else
                        scanMainSyncUploadFileCount += 1;
                }
                else
                {
                    // Outside the main sync folder, only the first matching special folder whose
                    // display name is one of the three bookmark kinds is recorded. Other special
                    // folders add nothing.
                    for (var x = 0; x < specialFolderListCount; x++)
                    {
                        if (fileFullPath.ToLower().StartsWith((specialFolderLocalPathList[x].ToLower())))
                        {
                            if (specialFolderDisplayList[x] == "CHROME_BOOKMARK" ||
                                specialFolderDisplayList[x] == "FF3_BOOKMARK" ||
                                specialFolderDisplayList[x] == "IE_FAVORITES")
                            {
                                updateRecentSyncBookmarkList(specialFolderDisplayList[x] + "|" + DateTime.Now + "|" +
                                                             SimpleBase64.Encode(getMachineName()));
                                break;
                            }
                        }
                    }
                }

                fileID = xnList.Item(0).SelectNodes("fileid").Item(0).InnerText;
                debugLog("INFO", "upload file ok!:" + fileFullPath);
                // For backups, the CRC table is generated from the temporary copy before that copy
                // is deleted, so the next run can compare blocks against it.
                if (isBackup)
                {
                    generateBackupCRC32Value(tempUploadFilePath, fileID);
                }

                // If the copy cannot be deleted, false is returned even though the server accepted
                // the file, and the mirror is not updated.
                try
                {
                    System.IO.File.Delete(tempUploadFilePath);
                }
                catch (Exception ex)
                {
                    debugLog("ERROR",
                        "program error, message = " + ex.Message + ", stack trace = " + ex.StackTrace);
                    xmlRequest = null;
                    setLockedFile("", isBackup);
                    return false;
                }


                fileInfo = new FileInfo(fileFullPath);
                // Same bookkeeping as the block-difference path, except that presentation becomes
                // "1" regardless of lastFile.
                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath,
                    Convert.ToString(Convert.ToUInt64((lastModifyTimeDateTimeBeforeUpload.ToUniversalTime() - unix_start_time).TotalSeconds)));
                setMirrorValue("FILE_ID", fileFullPath, fileID);
                setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), parentFolderID);
                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                setMirrorValue("FILE_HEADVERSION", fileFullPath, currentHeadVersion);
                changePresentation(fileFullPath, "1", isBackup);
                fileInfo = null;
                debugLog("INFO", "modify presentation ok");
                xmlRequest = null;
                fs = null;

                setLockedFile("", isBackup);
                try
                {
                    DateTime lastModifyTimeDateTime = System.IO.File.GetLastWriteTime(fileFullPath);
                    // If the source changed during upload, presentation is reset to "0" so a later
                    // pass uploads it again. The call still returns true without writing history.
                    if (lastModifyTimeDateTime.Ticks != lastModifyTimeDateTimeBeforeUpload.Ticks)
                    {
                        setPresentation(fileFullPath, "0");
                        debugLog("INFO", "Last modify times do not match. " + lastModifyTimeDateTime + " " +
                                         lastModifyTimeDateTimeBeforeUpload);
                        return true;
                    }
                }
                catch
                {
                    debugLog("ERROR", "Unable to compare last modified time for " + uploadTempPath + " and " +
                                      fileFullPath + ".");
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");

                    return true;
                }

                setLockedFile("", isBackup);
                addHistory("upload:" + fileFullPath, "OK", isBackup);
                return true;
            }
            catch (Exception ex)
            {
                var e = ex;
                debugLog("ERROR", "program error, message = " + e.Message + ", stack trace = " + e.StackTrace);
                setLockedFile("", isBackup);
                return false;
            }
        }
    }
}
