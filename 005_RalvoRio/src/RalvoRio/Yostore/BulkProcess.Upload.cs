/*
 * Uploads one local file to the remote store for sync or backup, after first deciding whether an
 * upload is needed at all. uploadFile checks the rules and enable switches. It then compares the
 * file's write time with the mirror store and, when needed, with the entry returned by
 * getentryinfo. Depending on the result it rebuilds the mirror without uploading, renames the file
 * as a conflict copy, sends only the changed 16384-byte trunks of an existing backup, or hands a
 * temp copy to webUpload. Shared fields such as etagString, lostFileList and the lastAction values
 * are read and updated, and each successful path records the id, time and presentation in the
 * mirror.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.Threading;
using System.Xml;
using System.IO;
using System.Diagnostics;
using System.Management;
using System.Runtime.InteropServices;
using RalvoRio.Yostore;
using Microsoft.Win32;
using log4net;
using Obsaza.Utility;
using DriveInfo = System.IO.DriveInfo;
using File = System.IO.File;

namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Returns true when the file needs no work, was excluded mid-upload, or was uploaded, and
        /// false when it was skipped, rejected or failed. computeStat true skips the folder id
        /// check, the enable-switch checks and the not-sync shortcut. isTriggered true adds a
        /// write-open lock test and picks which main-sync counter is raised. lastFile only governs
        /// whether the differential path sets presentation 1. Any exception not caught locally
        /// lands in the outer catch, which logs, calls setLockedFile and returns false.
        /// </summary>
        public bool uploadFile(string fileFullPath, string parentFolderID, bool isBackup, bool computeStat, bool lastFile, bool isTriggered)
        {
            // Convert.ToInt32 is used only as a check: a non-numeric or out-of-range
            // parentFolderID throws, and the call is refused before the file is touched. For
            // example "1234" passes while "abc" or "99999999999" fails. A null string converts to
            // 0 and passes.
            if (computeStat == false)
            {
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

            // Counts the bytes read so far on the differential path and is published as
            // ProcessedSize after each trunk.
            long processedFileLen = 0;
            // CheckBackupRules is applied on every call, sync or backup, and a path it rejects
            // returns false. Exclusion rules are consulted only when isBackup is true.
            if(CheckBackupRules(fileFullPath) == false)
            {
                debugLog("Error", "file not in rules" + fileFullPath);
                return false;
            }
            if (isBackup && CheckBackupExcluRule(fileFullPath))
            {
                debugLog("INFO", fileFullPath + " is backup file and is in exclude list, abort uploading.");
                return false;
            }

            if (computeStat == false)
            {
                // Because && binds tighter than ||, this reads as four separate stops: backup set
                // to "0" globally, a backup call while real-time backup is off, a sync call while
                // sync is disabled, or a backup call past the schedule stop time. The same
                // condition is re-evaluated before each differential trunk and between upload
                // retries, so a switch flipped mid-transfer ends the work.
                if (getBackupEnable() == "0" || getRealBackEnable() == false && isBackup == true || getDisableSync() == "1" && isBackup == false || (checkIfNeedDropBackupBecauseofScheduleStopTime() ==true && isBackup == true))
                {
                    setLockedFile("", isBackup);
                    return false;
                }
            }
            string responseString = "";
            string fileName = "";
            string folderID = "";
            FileStream stream = null;
            BinaryReader binaryReader = null;
            byte[] data;
            string transID = "";
            string trunkString = "";
            long count;
            string creationTime;
            string lastAccessTime;
            string lastWriteTime;
            DateTime tempFileWriteTime;
            string fileID = "";
            string attrib = "";
            string tempFileName = "";

            if (!System.IO.File.Exists(fileFullPath))
            {
                setLockedFile("", isBackup);
                debugLog("INFO", "file does not exist, abort this upload");
                return false;
            }
            System.IO.FileInfo fileObj = new System.IO.FileInfo(fileFullPath);
            count = fileObj.Length;
            // The buffer file gets a fresh GUID name under uploadTempPath, so each call has its
            // own copy and File.Copy, which refuses an existing target, can create it. Both upload
            // paths read from this copy rather than from the source.
            tempFileName = uploadTempPath + "\\" + Guid.NewGuid().ToString() + ".buffer";
            fileName = System.IO.Path.GetFileName(fileFullPath);
            // Three mirror entries are keyed by the full path: the last uploaded write time in
            // seconds, the server file id and a not-sync marker. Further down, an empty FILE_ID is
            // treated as no record.
            string modifiedTime = getMirrorValue("FILE_MODIFIEDTIME", fileFullPath);
            string fileIDInMirror = getMirrorValue("FILE_ID", fileFullPath);
            string notSync = getMirrorValue("FILE_NOTSYNC", fileFullPath);
            string localModifiedTime = "";
            // A file marked DO_NOT_SYNC_THIS_FILE stays skipped, returning true, as long as its
            // write time equals the mirrored one. Once the file has been written again, the marker
            // and presentation are reset and the normal comparison below decides.
            if (notSync == "DO_NOT_SYNC_THIS_FILE" && computeStat == false)
            {
                debugLog("INFO", "DO_NOT_SYNC_THIS_FILE:" + fileFullPath);
                if(modifiedTime!=Convert.ToString(Convert.ToUInt64((fileObj.LastWriteTimeUtc - unix_start_time).TotalSeconds)))
                {
                    setMirrorValue("FILE_NOTSYNC", fileFullPath, "");
                    setMirrorValue("PRESENTATION", fileFullPath, "0");
                }
                else
                {
                    fileObj = null;
                    setLockedFile("", isBackup);
                    return true;
                }
            }
            try
            {
                // The write time becomes whole seconds since unix_start_time, and Convert.ToUInt64
                // rounds the double to the nearest integer, so 1700000000.6 becomes "1700000001".
                // A write time earlier than unix_start_time gives a negative value, which throws
                // OverflowException; it is only logged, and localModifiedTime stays "".
                localModifiedTime = Convert.ToString(Convert.ToUInt64((fileObj.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            }
            catch
            {
                debugLog("ERROR", "Invalid integer conversion.");
            }
			
            bool isLostFile = false;
            // A file whose mirror id appears in lostFileList is uploaded even when its times
            // match, because isLostFile disables both "unchanged" shortcuts. The id is taken off
            // the list only after a successful whole-file upload.
            foreach (string lostFileID in lostFileList)
            {
                if (fileIDInMirror == lostFileID)
                {
                    debugLog("INFO", "L file found:" + fileIDInMirror);
                    isLostFile = true;
                    break;
                }
            }


            // A matching mirror time means the last upload already holds this version. The file is
            // marked presentation 1 if it is not already, and true is returned without contacting
            // the server.
            if (modifiedTime == localModifiedTime && isLostFile == false)
            {
                fileObj = null;
                if (getPresentation(fileFullPath) != "1")
                {
                    debugLog("INFO", "file is not modified but presentation is not 1, set to 1:" + fileFullPath);
                    changePresentation(fileFullPath, "1", isBackup);
                }
                setLockedFile("", isBackup);
                return true;
            }

            debugLog("DEBUG", "modifiedTime = " + modifiedTime);
            debugLog("DEBUG", "localModifiedTime = " + localModifiedTime);

            try
            {
                // Opening a triggered file for write only probes for another writer; the stream is
                // closed at once. If the open throws, the write time is sampled, the thread waits
                // five seconds and samples again. A changed time means the file is still being
                // written, so it is marked 0 and skipped with false. An unchanged time lets the
                // upload go ahead despite the failed open.
                if (isTriggered == true)
                {
                    stream = System.IO.File.Open(fileFullPath, FileMode.Open, FileAccess.Write);
                    stream.Close();
                }
            }
            catch(Exception ex1)
            {
                DateTime ft1=System.IO.File.GetLastWriteTime(fileFullPath);
                System.Threading.Thread.Sleep(5000);
                if(ft1 != System.IO.File.GetLastWriteTime(fileFullPath))
                {
                    debugLog("INFO", "File is triggered and is opend, skip this change. :" + fileFullPath);
                    changePresentation(fileFullPath, "0", isBackup);
                    setLockedFile("", isBackup);
                    return false;
                }
            }

            // etagString is shared state sent as scrip in every request and replaced by the scrip
            // of each successful response. When nothing has been received yet, the literal
            // "system.new" is sent.
            if (etagString == "")
            {
                etagString = "system.new";
            }

            // This is ceiling division of the size by realTrunkSize kilobytes. With realTrunkSize
            // 64 and count 200000, 200000 / 65536 is 3 with a remainder, giving 4 trunks. An empty
            // file still counts as one trunk.
            int trunkFileCount = (int)(count / (realTrunkSize * 1024));
            if (count % (realTrunkSize * 1024) != 0)
            {
                trunkFileCount++;
            }
            if (count == 0)
            {
                trunkFileCount = 1;
            }

            // All three attribute times, and x-timeforsynccheck in the requests, carry the last
            // write time in seconds; the file's real creation and access times are never read.
            creationTime = Convert.ToString(Convert.ToUInt64((fileObj.LastWriteTimeUtc - unix_start_time).TotalSeconds));
            lastAccessTime = creationTime;
            lastWriteTime = creationTime;

            fileObj = null;

            string ModifiedTimeFromServer = "";
            string FileSizeFromServer = "";
            string HeadVersionFromServer = "1";
            // infoFileID decides whether the whole-file upload overwrites an existing server entry
            // or creates a new one. It stays "system.new" unless a branch below picks an entry to
            // overwrite. HeadVersionFromServer defaults to "1" and is written to the mirror on
            // every successful path.
            string infoFileID = "system.new";

            string strDeviceSeq;
            // Only backup requests carry the computerseq element, which is inserted into the
            // allocate and trunk bodies.
            if (isBackup)
            {
                strDeviceSeq = "<computerseq>" + ComputerSeq + "</computerseq>";
            }
            else
            {
                strDeviceSeq = "";
            }
            if (getPresentation(fileFullPath) == "0")
            {
                changePresentation(fileFullPath, "0", isBackup);
            }

            try
            {
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.XmlResolver = null;

                // getCurrentFileID looks up an entry with this file name under parentFolderID. The
                // code treats "NETWORK_ERROR" as a failed lookup and "" as no such entry. folderID
                // holds the id found for that file name.
                folderID = getCurrentFileID(parentFolderID, System.IO.Path.GetFileName(fileFullPath));

                if (folderID == "NETWORK_ERROR")
                {
                    debugLog("ERROR", "network error. fetch fileid from server failed.");
                    setLockedFile("", isBackup);
                    return false;
                }

                // Two cases follow. When the mirror has no id but the server has a file of that
                // name, the server entry is fetched by folderID. When both ids exist, the entry
                // named by the mirror id is fetched instead. If the server has no entry of that
                // name, no lookup runs and the file goes straight to a new upload.
                if (fileIDInMirror == "" || folderID == "")
                {
                    if (folderID != "")
                    {
                        string postBody = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + folderID + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                        responseString = postData(infoRelayURL + "/fsentry/getentryinfo/", postBody, isBackup);
                        // Success is detected by finding the substring <status>0</status> anywhere
                        // in the response, not by parsing. On any other response this branch does
                        // nothing, and the file is uploaded as new.
                        if (responseString.IndexOf("<status>0</status>") != -1)
                        {
                            xmldoc.LoadXml(responseString);
                            XmlNodeList someNodes = xmldoc.SelectNodes("getentryinfo");
                            etagString = someNodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                            HeadVersionFromServer = someNodes.Item(0).SelectNodes("headversion").Item(0).InnerText;
                            // An empty attribute element, or a missing filesize or
                            // x-timeforsynccheck node, leaves the server time at "0", which no
                            // local time is below, so the local file wins the comparison below. An
                            // empty FileSizeFromServer never equals the size string, so the
                            // "identical" shortcut cannot fire.
                            if (someNodes.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                            {
                                try
                                {
                                    XmlNodeList attribNodes = someNodes.Item(0).SelectNodes("attribute");
                                    FileSizeFromServer = someNodes.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                    ModifiedTimeFromServer = attribNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                }
                                catch (Exception ex)
                                {
                                    ModifiedTimeFromServer = "0";
                                    FileSizeFromServer = "";
                                }
                            }
                            else
                            {
                                ModifiedTimeFromServer = "0";
                            }

                            debugLog("INFO", "get file info from server ok!");
                            // Same time, same size and not lost means the server already holds
                            // this content. Only the mirror is rebuilt from the server's id and
                            // version, and true is returned without uploading.
                            if (localModifiedTime == ModifiedTimeFromServer && Convert.ToString(count) == FileSizeFromServer && isLostFile == false)
                            {
                                debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                                fileObj = new System.IO.FileInfo(fileFullPath);
                                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((fileObj.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                                setMirrorValue("FILE_ID", fileFullPath, folderID);
                                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                                setMirrorValue("FILE_HEADVERSION", fileFullPath, HeadVersionFromServer);
                                changePresentation(fileFullPath, "1", isBackup);
                                fileObj = null;
                                debugLog("INFO", "rebuild local mirror info ok!");
                                setLockedFile("", isBackup);
                                return true;
                            }
                            else
                            {
                                // Here the server has the name but the mirror has no record. A
                                // backup deletes the server copy and uploads anew. A sync call
                                // overwrites the server entry when the local time is not older;
                                // otherwise it renames the local file as a conflict copy, which
                                // then uploads as a new entry.
                                if (isBackup)
                                {
                                    debugLog("INFO", "this is a backup file, server has the file, but local has no record. delete the file on the server and then upload!");
                                    deleteFolderFile("FILE", folderID, isBackup);
                                }
                                else
                                {
                                    // Convert.ToUInt64 throws on an empty localModifiedTime; that
                                    // exception lands in the outer catch and the call returns
                                    // false.
                                    if (System.Convert.ToUInt64(localModifiedTime) >= Convert.ToUInt64(ModifiedTimeFromServer))
                                    {
                                        infoFileID = folderID;
                                    }
                                    else
                                    {
                                        debugLog("INFO", "file info is NOT identical to server info, conflict 2!");
										
                                        string originalFileFullPath = fileFullPath;
                                        // The conflict name inserts "(conflict)" before the
                                        // extension, so C:\A\report.txt becomes
                                        // C:\A\report(conflict).txt. If that exists, the second
                                        // name is built from the first, giving
                                        // C:\A\report(conflict)(conflict)_<ticks>.txt, and
                                        // DateTime.Now.Ticks keeps it distinct.
                                        fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)" + System.IO.Path.GetExtension(fileFullPath);
                                        if (System.IO.File.Exists(fileFullPath))
                                        {
                                            debugLog("INFO", "conflicted file existed, change name");
                                            fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)_" + Convert.ToString(DateTime.Now.Ticks) + System.IO.Path.GetExtension(fileFullPath);
                                        }
                                        fileName = System.IO.Path.GetFileName(fileFullPath);
                                        try
                                        {
                                            // File.Delete does not throw when the target is
                                            // missing, so it only clears a leftover at the chosen
                                            // name. A failed move is only logged, and fileFullPath
                                            // and fileName point at the new name from here on.
                                            System.IO.File.Delete(fileFullPath);
                                            System.IO.File.Move(originalFileFullPath, fileFullPath);
                                        }
                                        catch (Exception miex1)
                                        {
                                            debugLog("ERROR", "file operation error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                                        }
										
                                        debugLog("INFO", "change file name to :" + fileName);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    string postBody = "<getentryinfo><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><entryid>" + fileIDInMirror + "</entryid><isfolder>0</isfolder><userid>" + userID + "</userid></getentryinfo>";
                    responseString = postData(infoRelayURL + "/fsentry/getentryinfo/", postBody, isBackup);
                    // When the server rejects the mirror's id, that id is kept for overwriting
                    // only if the name lookup returns anything other than an empty string.
                    // Otherwise infoFileID stays "system.new" and a new entry is created.
                    if (responseString.IndexOf("<status>0</status>") == -1)
                    {
                        if (getCurrentFileID(parentFolderID, System.IO.Path.GetFileName(fileFullPath)) != "")
                        {
                            infoFileID = fileIDInMirror;
                        }
                    }
                    else
                    {
                        xmldoc.LoadXml(responseString);
                        XmlNodeList someNodes = xmldoc.SelectNodes("getentryinfo");
                        etagString = someNodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                        // This is the same fallback as in the first branch, except that the head
                        // version is read inside the try, so a missing node leaves it at its
                        // default "1".
                        if (someNodes.Item(0).SelectNodes("attribute").Item(0).InnerText != "")
                        {
                            try
                            {
                                XmlNodeList attribNodes = someNodes.Item(0).SelectNodes("attribute");
                                FileSizeFromServer = someNodes.Item(0).SelectNodes("filesize").Item(0).InnerText;
                                ModifiedTimeFromServer = attribNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText;
                                HeadVersionFromServer = someNodes.Item(0).SelectNodes("headversion").Item(0).InnerText;

                            }
                            catch (Exception ex)
                            {
                                ModifiedTimeFromServer = "0";
                                FileSizeFromServer = "";
                            }
                        }
                        else
                        {
                            ModifiedTimeFromServer = "0";
                        }

                        debugLog("INFO", "get file info from server ok!");
                        // This is the same shortcut as above, except the mirror keeps its own id
                        // rather than the one looked up by name.
                        if (localModifiedTime == ModifiedTimeFromServer && Convert.ToString(count) == FileSizeFromServer && isLostFile == false)
                        {
                            debugLog("INFO", "file info is identical to server info, rebuild local mirror info...");
                            fileObj = new System.IO.FileInfo(fileFullPath);
                            setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((fileObj.LastWriteTimeUtc - unix_start_time).TotalSeconds)));
                            setMirrorValue("FILE_ID", fileFullPath, fileIDInMirror);
                            setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                            setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                            setMirrorValue("FILE_HEADVERSION", fileFullPath, HeadVersionFromServer);
                            changePresentation(fileFullPath, "1", isBackup);
                            fileObj = null;
                            debugLog("INFO", "rebuild local mirror info ok!");
                            setLockedFile("", isBackup);
                            return true;
                        }


                        // When the local file is not older than the server entry, a sync call
                        // overwrites that entry, and a lost backup file is re-uploaded whole onto
                        // the same id. Any other backup goes through the differential path, which
                        // returns from inside this block on every outcome.
                        if (System.Convert.ToUInt64(localModifiedTime) >= Convert.ToUInt64(ModifiedTimeFromServer))
                        {
                            if (isBackup == false)
                            {
                                infoFileID = fileIDInMirror;
                            }
                            else if (isBackup == true)
                            {
                                if (isLostFile == true)
                                {
                                    infoFileID = fileIDInMirror;
                                }
                                else
                                {
                                    // Differential backup first asks file/allocate for a
                                    // transaction, then uploads only the trunks reported as
                                    // changed, and finally stores their new checksums. The
                                    // allocate body carries trunkFileCount computed from
                                    // realTrunkSize, while the trunks below are read at a fixed
                                    // 16384 bytes.
                                    debugLog("INFO", "differential backup");
                                    xmldoc = new XmlDocument();
                                    xmldoc.XmlResolver = null;
                                    string backupAttrib = "";
                                    FileInfo attribFile = new FileInfo(fileFullPath);
                                    backupAttrib = attribFile.Attributes.ToString().ToLower();
                                    // display and x-machinename are SimpleBase64-encoded. finfo is
                                    // the lowercased FileAttributes text, such as "archive" or
                                    // "readonly, archive".
                                    postBody = "<upload><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><folder>" + parentFolderID + "</folder><userid>" + userID + "</userid><fileid>" + fileIDInMirror + "</fileid><display>" + SimpleBase64.Encode(fileName) + "</display><count>" + trunkFileCount + "</count>" + strDeviceSeq + "<size>" + count + "</size><attribute><creationtime>" + creationTime + "</creationtime><lastaccesstime>" + creationTime + "</lastaccesstime><lastwritetime>" + creationTime + "</lastwritetime><finfo>" + backupAttrib + "</finfo><x-timeforsynccheck>" + creationTime + "</x-timeforsynccheck><x-machinename>" + SimpleBase64.Encode(getMachineName()) + "</x-machinename></attribute></upload>";
                                    attribFile = null;
                                    responseString = postData(fileRelayURL + "/file/allocate/", postBody, isBackup);
                                    if (responseString.IndexOf("<status>0</status>") == -1)
                                    {
                                        XmlNodeList allocateNodes = xmldoc.SelectNodes("upload");
                                        if (allocateNodes.Count > 0)
                                        {
                                            string errorCode = allocateNodes.Item(0).SelectNodes("status").Item(0).InnerText;
                                            updateProblemFileList(fileFullPath, errorCode, isBackup);
                                        }
                                    }
                                    // Status handling goes by substring in a fixed order: 221,
                                    // 224, 226 and 218 each have their own exit, and any other
                                    // non-zero response falls to the general branch below. Status
                                    // 221 simply returns false.
                                    if (responseString.IndexOf("<status>221</status>") != -1)
                                    {
                                        debugLog("Error", "Server return 221. Processing error handling...");
                                        xmldoc = null;
                                        return false;
                                    }
                                    if (responseString.IndexOf("<status>224</status>") != -1)
                                    {
                                        // Status 224 marks the file and its folder presentation 0,
                                        // disables sync, turns off real-time backup, writes PC224
                                        // = "1" under the current user's registry key and shows
                                        // MSG5. Both of its exits return false; a registry or
                                        // message failure is only logged.
                                        debugLog("Error", "Server return 224. Processing error handling...");
                                        xmldoc = null;
                                        setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                                        setMirrorValue("PRESENTATION", fileFullPath, "0");
                                        setLockedFile("", isBackup);
                                        setDisableSync("1");
                                        setRealBackEnable(false);
                                        try
                                        {
                                            RegistryKey rk = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree);
                                            rk.SetValue("PC224", "1");
                                            sendBubbleMessage(MSG5);
                                        }
                                        catch
                                        {
                                            debugLog("Error", "Server return 224.");
                                            return false;
                                        }
                                        return false;
                                    }
                                    // Status 226 leaves the sync and backup switches alone; it
                                    // only sets PC226 and shows MSG4 before returning false.
                                    if (responseString.IndexOf("<status>226</status>") != -1)
                                    {
                                        debugLog("Error", "Server return 226. Processing error handling...");
                                        xmldoc = null;
                                        try
                                        {
                                            RegistryKey rk = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree);
                                            rk.SetValue("PC226", "1");
                                            sendBubbleMessage(MSG4);
                                        }
                                        catch
                                        {
                                            debugLog("Error", "Server return 226.");
                                            return false;
                                        }
                                        return false;
                                    }
                                    // Status 218 clears the parent folder's mirror id and the
                                    // presentation of both the folder and the file before
                                    // returning false.
                                    if (responseString.IndexOf("<status>218</status>") != -1)
                                    {
                                        xmldoc = null;
                                        debugLog("Error", "Server return 218.");
                                        setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), "");
                                        debugLog("Error", "clear mirror parent folder id.");
                                        setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "");
                                        setMirrorValue("PRESENTATION", fileFullPath, "");
                                        setLockedFile("", isBackup);
                                        return false;
                                    }
                                    // Any other non-zero status drops the stored checksums for
                                    // this file id through deleteCRC32File and clears
                                    // uploadingFlag before returning false.
                                    if (responseString.IndexOf("<status>0</status>") == -1)
                                    {
                                        debugLog("Error", "Server general error:" + responseString);
                                        xmldoc = null;
                                        deleteCRC32File(fileIDInMirror);
                                        uploadingFlag = false;
                                        setLockedFile("", isBackup);
                                        return false;
                                    }
                                    xmldoc.LoadXml(responseString);
                                    someNodes = xmldoc.SelectNodes("upload");
                                    etagString = someNodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                                    transID = someNodes.Item(0).SelectNodes("transid").Item(0).InnerText;
                                    // The count is recomputed with the fixed 16384-byte trunk:
                                    // count 40000 gives 2 full trunks with 7232 bytes left over,
                                    // so 3.
                                    trunkFileCount = (int)(count / 16384);
                                    if (count % 16384 != 0)
                                    {
                                        trunkFileCount++;
                                    }
                                    if (count == 0)
                                    {
                                        trunkFileCount = 1;
                                    }
                                    try
                                    {
                                        // The source is copied to the GUID-named buffer and the
                                        // copy's write time is recorded; File.Copy keeps the
                                        // source's last write time. Attributes are reset to Normal
                                        // so that a read-only source does not block opening or
                                        // deleting the copy.
                                        System.IO.File.Copy(fileFullPath, tempFileName);
                                        tempFileWriteTime = System.IO.File.GetLastWriteTime(tempFileName);
                                        System.IO.File.SetAttributes(tempFileName, FileAttributes.Normal);
                                    }
                                    catch (Exception miex1)
                                    {
                                        debugLog("ERROR", "program error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                                        updateProblemFileList(fileFullPath, "-10", isBackup);
                                        xmldoc = null;
                                        setLockedFile("", isBackup);
                                        if (System.IO.File.Exists(tempFileName))
                                        {
                                            System.IO.File.Delete(tempFileName);
                                        }
                                        return false;
                                    }
                                    // findBackupCRC32Difference returns entries of the form
                                    // sequence|crc, which the loop treats as the trunks to send.
                                    // If the list is empty, no trunk is posted, and the method
                                    // goes on to refresh the mirror and return true.
                                    List<string> changedTrunks = findBackupCRC32Difference(tempFileName, fileIDInMirror);
                                    fileID = fileIDInMirror;
                                    if (changedTrunks.Count > 0)
                                    {
                                        setMirrorValue("PRESENTATION", fileFullPath, "0");
                                    }
                                    try
                                    {
                                        stream = System.IO.File.Open(tempFileName, FileMode.Open);
                                        binaryReader = new BinaryReader(stream);
                                    }
                                    catch
                                    {
                                        debugLog("ERROR", "uploadFile: file open error");
                                        setLockedFile("", isBackup);
                                        if (binaryReader != null)
                                        {
                                            binaryReader.Close();
                                        }
                                        if (stream != null)
                                        {
                                            stream.Close();
                                        }
                                        if (System.IO.File.Exists(tempFileName))
                                        {
                                            System.IO.File.Delete(tempFileName);
                                        }
                                        return false;
                                    }
                                    // excluded becomes true when the registry rules, reread after
                                    // each post, no longer cover the file.
                                    bool excluded = false;
                                    for (int trunkIndex = 0; trunkIndex < changedTrunks.Count; trunkIndex++)
                                    {
                                        if (computeStat == false)
                                        {
                                            if (getBackupEnable() == "0" || getRealBackEnable() == false && isBackup == true || getDisableSync() == "1" && isBackup == false || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true))
                                            {
                                                setLockedFile("", isBackup);
                                                binaryReader.Close();
                                                stream.Close();
                                                if (System.IO.File.Exists(tempFileName))
                                                {
                                                    System.IO.File.Delete(tempFileName);
                                                }
                                                return false;
                                            }
                                        }
                                        // Sequence is 1-based, so its bytes start at (sequence -
                                        // 1) * 16384; sequence 3, for example, starts at byte
                                        // 32768. ReadBytes returns fewer bytes for the last trunk
                                        // of the file, and processedFileLen adds the real length
                                        // read.
                                        int sequence = Convert.ToInt32(changedTrunks[trunkIndex].Split('|')[0]);
                                        string crc = changedTrunks[trunkIndex].Split('|')[1];
                                        stream.Position = (long)(sequence - 1) * 16384;
                                        data = binaryReader.ReadBytes(16384);
                                        processedFileLen += data.Length;
                                        // Progress values are published per trunk under
                                        // OnProcessingUploadFile, plus OnProcessingBackupFile for
                                        // backups or OnProcessingMySyncFolderFile for paths under
                                        // mainSyncFolderPath. The prefix test is made
                                        // case-insensitive through ToLower.
                                        updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", fileFullPath);
                                        updateOnProcessingFileValue("OnProcessingUploadFile", "ProcessedSize", processedFileLen.ToString());
                                        updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(fileFullPath).ToString());
                                        if (isBackup)
                                        {
                                            updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "1");
                                        }
                                        else
                                        {
                                            updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "0");
                                        }
                                        updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "0");
                                        if (isBackup)
                                        {
                                            updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", fileFullPath);
                                            updateOnProcessingFileValue("OnProcessingBackupFile", "ProcessedSize", processedFileLen.ToString());
                                            updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(fileFullPath).ToString());
                                        }
                                        else if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                                        {
                                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", fileFullPath);
                                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "ProcessedSize", processedFileLen.ToString());
                                            updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(fileFullPath).ToString());
                                        }
                                        trunkString = Convert.ToBase64String(data);
                                        // Only the last changed trunk carries final 1. Every trunk
                                        // is sent under the same transid with its own sequence,
                                        // crc and base64 data.
                                        if (trunkIndex == changedTrunks.Count - 1)
                                        {
                                            postBody = "<trunk><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><transid>" + transID + "</transid><sequence>" + sequence + "</sequence><crc>" + crc + "</crc>" + strDeviceSeq + "<data>" + trunkString + "</data><final>1</final></trunk>";
                                        }
                                        else
                                        {
                                            postBody = "<trunk><token>" + tokenString + "</token><scrip>" + etagString + "</scrip><userid>" + userID + "</userid><transid>" + transID + "</transid><sequence>" + sequence + "</sequence><crc>" + crc + "</crc>" + strDeviceSeq + "<data>" + trunkString + "</data><final>0</final></trunk>";
                                        }
                                        bool posted = false;
                                        // A post is repeated after one second while the response
                                        // is exactly <status>999</status>, or while postData or
                                        // the registry reads throw; there is no retry limit. After
                                        // each post that returns, the exclusion and backup rules
                                        // are reread from the registry, so a rule change made
                                        // during a long upload takes effect at the next trunk.
                                        while (posted == false)
                                        {
                                            try
                                            {
                                                responseString = postData(fileRelayURL + "/file/trunk/", postBody, isBackup);
                                                if (responseString == "<status>999</status>")
                                                {
                                                    System.Threading.Thread.Sleep(1000);
                                                }
                                                else
                                                {
                                                    posted = true;
                                                }
                                                // Registry value names under BackupExcluRule and
                                                // BackupRule are treated as path prefixes and
                                                // compared case-insensitively. A path under any
                                                // exclusion prefix, or under no backup rule prefix,
                                                // stops the upload. With no BackupRule values at
                                                // all, inBackupRule stays false and the file counts
                                                // as excluded.
                                                RegistryKey ruleKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupExcluRule");
                                                string[] ruleNames = ruleKey.GetValueNames();
                                                for (int ruleIndex = 0; ruleIndex < ruleNames.Length; ruleIndex++)
                                                {
                                                    if (fileFullPath.ToLower().StartsWith(ruleNames[ruleIndex].ToLower()))
                                                    {
                                                        posted = true;
                                                        excluded = true;
                                                        break;
                                                    }
                                                }
                                                if (excluded == false)
                                                {
                                                    bool inBackupRule = false;
                                                    ruleKey = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore\\" + userID + "\\BackupRule");
                                                    ruleNames = ruleKey.GetValueNames();
                                                    for (int ruleIndex = 0; ruleIndex < ruleNames.Length; ruleIndex++)
                                                    {
                                                        if (fileFullPath.ToLower().StartsWith(ruleNames[ruleIndex].ToLower()))
                                                        {
                                                            inBackupRule = true;
                                                            break;
                                                        }
                                                    }
                                                    if (inBackupRule == false)
                                                    {
                                                        posted = true;
                                                        excluded = true;
                                                    }
                                                }
                                            }
                                            catch
                                            {
                                                System.Threading.Thread.Sleep(1000);
                                            }
                                        }
                                        // An excluded file has its presentation cleared and its
                                        // buffer deleted, and true is returned, so exclusion
                                        // counts as handled rather than failed.
                                        if (excluded)
                                        {
                                            debugLog("INFO", "File/Folder Excluded: " + fileFullPath);
                                            setPresentation(fileFullPath, "");
                                            setLockedFile("", isBackup);
                                            binaryReader.Close();
                                            stream.Close();
                                            System.IO.File.Delete(tempFileName);
                                            return true;
                                        }
                                        // A non-zero trunk response records its status code in the
                                        // problem list and abandons the transaction with false,
                                        // leaving the stored checksums as they were.
                                        xmldoc.LoadXml(responseString);
                                        if (responseString.IndexOf("<status>0</status>") == -1)
                                        {
                                            XmlNodeList trunkProblemNodes = xmldoc.SelectNodes("trunk");
                                            if (trunkProblemNodes.Count > 0)
                                            {
                                                string errorCode = trunkProblemNodes.Item(0).SelectNodes("status").Item(0).InnerText;
                                                updateProblemFileList(fileFullPath, errorCode, isBackup);
                                            }
                                        }
                                        if (responseString.IndexOf("<status>0</status>") == -1)
                                        {
                                            setLockedFile("", isBackup);
                                            binaryReader.Close();
                                            stream.Close();
                                            System.IO.File.Delete(tempFileName);
                                            return false;
                                        }
                                        // Each accepted trunk refreshes etagString and fileID, so
                                        // the id from the last trunk is the one written to the
                                        // mirror.
                                        someNodes = xmldoc.SelectNodes("trunk");
                                        etagString = someNodes.Item(0).SelectNodes("scrip").Item(0).InnerText;
                                        fileID = someNodes.Item(0).SelectNodes("fileid").Item(0).InnerText;
                                    }
                                    binaryReader.Close();
                                    stream.Close();
                                    // New checksums are stored only after every changed trunk has
                                    // been accepted, each under the old mirror id and its
                                    // sequence.
                                    for (int trunkIndex = 0; trunkIndex < changedTrunks.Count; trunkIndex++)
                                    {
                                        string trunkSequence = changedTrunks[trunkIndex].Split('|')[0];
                                        string trunkCrc = changedTrunks[trunkIndex].Split('|')[1];
                                        setCRC32Value(fileIDInMirror, trunkSequence, trunkCrc);
                                    }
                                    try
                                    {
                                        System.IO.File.Delete(tempFileName);
                                    }
                                    catch (Exception miex1)
                                    {
                                        debugLog("ERROR", "program error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                                        xmldoc = null;
                                        setLockedFile("", isBackup);
                                        return false;
                                    }
                                    fileObj = new FileInfo(fileFullPath);
                                    // GetLastWriteTime returns local time, hence ToUniversalTime
                                    // before subtracting unix_start_time, which matches the UTC
                                    // seconds compared at the top. The directory's FOLDER_ID is
                                    // set to parentFolderID here as well.
                                    setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((tempFileWriteTime.ToUniversalTime() - unix_start_time).TotalSeconds)));
                                    setMirrorValue("FILE_ID", fileFullPath, fileID);
                                    setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                                    setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                                    setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), parentFolderID);
                                    setMirrorValue("FILE_HEADVERSION", fileFullPath, HeadVersionFromServer);
                                    // On this path presentation 1 is set only for the lastFile
                                    // call; the whole-file path sets it unconditionally.
                                    if (lastFile == true)
                                    {
                                        changePresentation(fileFullPath, "1", isBackup);
                                    }
                                    fileObj = null;
                                    xmldoc = null;
                                    stream = null;
                                    setLockedFile("", isBackup);
                                    try
                                    {
                                        // If the source was written after the snapshot, its
                                        // presentation goes back to 0 while the call still returns
                                        // true. Because the mirror holds the snapshot's time, the
                                        // next call sees a difference and uploads again. If the
                                        // time cannot be read, the parent folder is marked 0
                                        // instead, and addHistory is skipped in both cases.
                                        DateTime ft1 = System.IO.File.GetLastWriteTime(fileFullPath);
                                        if (ft1.Ticks != tempFileWriteTime.Ticks)
                                        {
                                            setPresentation(fileFullPath, "0");
                                            debugLog("INFO", "Last modify times do not match. " + ft1.ToString() + " " + tempFileWriteTime.ToString());
                                            return true;
                                        }
                                    }
                                    catch
                                    {
                                        debugLog("ERROR", "Unable to compare last modified time for " + uploadTempPath + " and " + fileFullPath + ".");
                                        setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                                        return true;
                                    }
                                    addHistory("upload:" + fileFullPath, "OK", isBackup);
                                    return true;
                                }
                            }

                        }
                        else
                        {
                            // Here the server entry is newer than the local file. For sync, the
                            // local file is renamed to a conflict name and uploaded as a new
                            // entry, since infoFileID stays "system.new", and the server's version
                            // is not overwritten. A backup is simply uploaded, also as a new
                            // entry.
                            if (isBackup == false)
                            {
                                debugLog("INFO", "file info is NOT identical to server info, conflict 1!");
                                debugLog("INFO", "localtime = " + localModifiedTime);
                                debugLog("INFO", "servertime = " + ModifiedTimeFromServer);
                                string originalFileFullPath = fileFullPath;
                                fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)" + System.IO.Path.GetExtension(fileFullPath);
                                if (System.IO.File.Exists(fileFullPath))
                                {
                                    debugLog("INFO", "conflicted file existed, change name");
                                    fileFullPath = System.IO.Path.GetDirectoryName(fileFullPath) + "\\" + System.IO.Path.GetFileNameWithoutExtension(fileFullPath) + "(conflict)_" + Convert.ToString(DateTime.Now.Ticks) + System.IO.Path.GetExtension(fileFullPath);
                                }
                                fileName = System.IO.Path.GetFileName(fileFullPath);
                                try
                                {
                                    System.IO.File.Delete(fileFullPath);
                                    System.IO.File.Move(originalFileFullPath, fileFullPath);
                                }
                                catch (Exception miex1)
                                {
                                    debugLog("ERROR", "file operation error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                                }
                                debugLog("INFO", "change file name to :" + fileName);
                            }
                            else
                            {
                                debugLog("INFO", "file info is NOT identical to server info, upload this file to server...");
                            }
                        }


                    }
                }
                // Every path that did not return above meets here for the whole-file upload: new
                // files, overwrites of infoFileID, conflict copies and lost files.
                debugLog("INFO", "prepare to upload a file :" + fileFullPath);
                changePresentation(fileFullPath, "0", isBackup);
                updateOnProcessingFileValue("OnProcessingUploadFile", "FilePath", fileFullPath);
                updateOnProcessingFileValue("OnProcessingUploadFile", "FileSize", getFileSize(fileFullPath).ToString());
                // Progress is published once before the upload. ProcessedSize is not set here, and
                // addTotal is "" rather than the "0" used per trunk.
                if (isBackup)
                {
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "1");
                }
                else
                {
                    updateOnProcessingFileValue("OnProcessingUploadFile", "isBackup", "0");
                }
                updateOnProcessingFileValue("OnProcessingUploadFile", "addTotal", "");

                if (isBackup)
                {
                    updateOnProcessingFileValue("OnProcessingBackupFile", "FilePath", fileFullPath);
                    updateOnProcessingFileValue("OnProcessingBackupFile", "FileSize", getFileSize(fileFullPath).ToString());
                }
                else
                {
                    if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                    {
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "Direction", "UPLOAD");
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FilePath", fileFullPath);
                        updateOnProcessingFileValue("OnProcessingMySyncFolderFile", "FileSize", getFileSize(fileFullPath).ToString());
                    }
                }

                attrib = "";

                FileInfo file = new FileInfo(fileFullPath);

                // The finfo text sent with the upload is the lowercased FileAttributes name list,
                // such as "hidden, archive".
                attrib = file.Attributes.ToString().ToLower();
                try
                {
                    // maxfilesize is in megabytes, so "100" allows up to 104857600 bytes. A larger
                    // file is listed with code 221 and refused without contacting the server. An
                    // unparsable maxfilesize is only logged, and the size check is skipped.
                    if (getFileSize(fileFullPath) > (Int64.Parse(maxfilesize) * 1024L * 1024L))
                    {
                        debugLog("INFO", "local file size check status 221.");
                        updateProblemFileList(fileFullPath, "221", isBackup);
                        return false;
                    }
                }
                catch(Exception miex1)
                {
                    debugLog("ERROR", "local handle 221 status error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                }

                try
                {
                    // This takes the same snapshot as the differential path; a copy failure
                    // records code -10 in the problem list.
                    System.IO.File.Copy(fileFullPath, tempFileName);
                    tempFileWriteTime = System.IO.File.GetLastWriteTime(tempFileName);
                    System.IO.File.SetAttributes(tempFileName, FileAttributes.Normal);
                }
                catch (Exception miex1)
                {
                    debugLog("ERROR", "copy temp file error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                    updateProblemFileList(fileFullPath, "-10", isBackup);
                    xmldoc = null;
                    setLockedFile("", isBackup);
                    return false;
                }
                // Opening and closing the buffer only checks that it can be opened before the
                // upload starts.
                try
                {
                    stream = System.IO.File.Open(tempFileName, FileMode.Open);
                    stream.Close();
                }
                catch
                {
                    debugLog("ERROR", "uploadFile error: open temp file error");
                    setLockedFile("", isBackup);
                    return false;
                }
                bool suceed = false;
                int retry = 0;

                // Each attempt builds a new webUpload holding a copy of the connection and folder
                // state. uploadAFile returns the server response, and "" is treated as no
                // response. The lastAction values are copied in and back out so that the shared
                // fields carry each attempt's results.
                while (suceed == false)
                {
                    webUpload wu = new webUpload();
                    wu.attributeString = "<creationtime>" + creationTime + "</creationtime><lastaccesstime>" + lastAccessTime + "</lastaccesstime><lastwritetime>" + lastWriteTime + "</lastwritetime><finfo>" + attrib + "</finfo><x-timeforsynccheck>" + creationTime + "</x-timeforsynccheck><x-machinename>" + SimpleBase64.Encode(getMachineName()) + "</x-machinename>";
                    wu.userID = userID;
                    wu.tokenString = tokenString;
                    wu.filePath = tempFileName;
                    wu.originalFilePath = fileFullPath;
                    wu.fileName = fileName;
                    wu.base64FileName = SimpleBase64.Encode(fileName);
                    wu.parentFolderID = parentFolderID;
                    wu.progressValue = 0;
                    wu.fileID = infoFileID;
                    wu.sid = GetSID(isBackup);
                    wu.isBackup = isBackup;
                    wu.versionString = versionString;
                    wu.stringManufacturer = stringManufacturer;
                    wu.stringProductName = stringProductName;
                    wu.webRelayURL = webRelayURL;
                    wu.infoRelayURL = infoRelayURL;
                    wu.lastActionTime = lastActionTime;
                    wu.lastActionDelta = lastActionDelta;
                    wu.lastActionLength = lastActionLength;
                    wu.lastActionCommand = lastActionCommand;
                    wu.mainSyncFolderPath = mainSyncFolderPath;
                    wu.specialFolderDisplayList = specialFolderDisplayList;
                    wu.specialFolderIDList = specialFolderIDList;
                    wu.specialFolderListCount = specialFolderListCount;
                    wu.specialFolderLocalPathList = specialFolderLocalPathList;
                    wu.specialFolderLastChangeSeq = specialFolderLastChangeSeq;
                    wu.isLostFile = isLostFile;
                    debugLog("INFO", "webupload uploadAFile");
                    responseString = wu.uploadAFile();
                    lastActionTime = wu.lastActionTime;
                    lastActionDelta = wu.lastActionDelta;
                    lastActionLength = wu.lastActionLength;
                    lastActionCommand = wu.lastActionCommand;
                    wu = null;
                    if (responseString != "")
                    {
                        suceed = true;
                    }
                    else
                    {
                        // After a failure, the enable switches and the file's existence are
                        // checked. The first 20 retries wait 3 seconds each; later ones wait up to
                        // 100 times 3 seconds, breaking early on the same stop conditions, and
                        // then try again. The loop ends only with a response or a return.
                        retry++;
                        if (getBackupEnable() == "0" || getRealBackEnable() == false && isBackup == true || getDisableSync() == "1" && isBackup == false || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true) || (!System.IO.File.Exists(fileFullPath)))
                        {
                            return false;
                        }
                        if (!System.IO.File.Exists(fileFullPath))
                        {
                            setLockedFile("", isBackup);
                            debugLog("INFO", "file does not exist, abort this upload");
                            return false;
                        }
                        if (retry <= 20)
                        {
                            System.Threading.Thread.Sleep(3000);
                        }
                        else
                        {
                            for (int i = 0; i < 100; i++)
                            {
                                debugLog("Error", "uploading error, retry:" + i.ToString());
                                if (getBackupEnable() == "0" || getRealBackEnable() == false && isBackup == true || getDisableSync() == "1" && isBackup == false || (checkIfNeedDropBackupBecauseofScheduleStopTime() == true && isBackup == true) || (!System.IO.File.Exists(fileFullPath)))
                                {
                                    break;
                                }
                                System.Threading.Thread.Sleep(3000);
                            }
                        }
                    }
                }
                retry = 0;
                // The response is parsed before its status is examined, so a body that is not XML
                // throws into the outer catch.
                xmldoc.LoadXml(responseString);
                if (responseString.IndexOf("<status>0</status>") != -1)
                {
                    // A lost file that uploaded successfully is taken off lostFileList. The break
                    // right after Remove keeps the foreach from advancing over the changed list,
                    // which would throw InvalidOperationException.
                    if (isLostFile == true)
                    {
                        foreach (string lostFileID in lostFileList)
                        {
                            if (lostFileID == infoFileID)
                            {
                                lostFileList.Remove(infoFileID);
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // The error code is read from a finishbinaryupload root or, when that is
                    // absent, from an initbinaryupload root.
                    XmlNodeList problemNodes = xmldoc.SelectNodes("finishbinaryupload");
                    if (problemNodes.Count == 0)
                        problemNodes = xmldoc.SelectNodes("initbinaryupload");

                    if (problemNodes.Count > 0)
                    {
                        string errorCode = problemNodes.Item(0).SelectNodes("status").Item(0).InnerText;
                        updateProblemFileList(fileFullPath, errorCode, isBackup);
                    }
                }
                // The same status codes as in the allocate step are handled in the same order, and
                // each exit also deletes the buffer file.
                if (responseString.IndexOf("<status>221</status>") != -1)
                {
                    debugLog("Error", "Server return 221. Processing error handling...");
                    xmldoc = null;
                    System.IO.File.Delete(tempFileName);
                    return false;
                }
                if (responseString.IndexOf("<status>224</status>") != -1)
                {
                    debugLog("Error", "Server return 224. Processing error handling...");
                    xmldoc = null;
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                    setMirrorValue("PRESENTATION", fileFullPath, "0");
                    setLockedFile("", isBackup);
                    setDisableSync("1");
                    setRealBackEnable(false);
                    System.IO.File.Delete(tempFileName);
                    try
                    {
                        RegistryKey rk = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree);
                        rk.SetValue("PC224", "1");
                        sendBubbleMessage(MSG5);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 224.");
                        return false;
                    }
                    return false;
                }
                if (responseString.IndexOf("<status>226</status>") != -1)
                {
                    debugLog("Error", "Server return 226. Processing error handling...");
                    xmldoc = null;
                    System.IO.File.Delete(tempFileName);
                    try
                    {
                        RegistryKey rk = Registry.CurrentUser.CreateSubKey("Software\\OBSAZA\\OmniStore\\YoStore", RegistryKeyPermissionCheck.ReadWriteSubTree);
                        rk.SetValue("PC226", "1");
                        sendBubbleMessage(MSG4);
                    }
                    catch
                    {
                        debugLog("Error", "Server return 226.");
                        return false;
                    }
                    return false;
                }
                if (responseString.IndexOf("<status>218</status>") != -1)
                {
                    xmldoc = null;
                    setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "");
                    setMirrorValue("PRESENTATION", fileFullPath, "");
                    setLockedFile("", isBackup);
                    System.IO.File.Delete(tempFileName);
                    return false;
                }
                // A lost file that still fails is reported through setClientUnrecoverableFile with
                // its server id.
                if (responseString.IndexOf("<status>0</status>") == -1)
                {
                    if (isLostFile == true)
                    {
                        setClientUnrecoverableFile(infoFileID, isBackup);
                    }
                    debugLog("ERROR", "webRelayURL Upload response = " + responseString);
                    setLockedFile("", isBackup);
                    System.IO.File.Delete(tempFileName);
                    return false;
                }

                XmlNodeList someNodes2 = xmldoc.SelectNodes("finishbinaryupload");
                // Sync uploads under mainSyncFolderPath add a recent entry "name|time|base64
                // machine|base64 path" and raise either the triggered or the scanned counter.
                // Elsewhere, the first special folder whose local path prefixes the file and whose
                // display is one of the three bookmark kinds adds a bookmark entry.
                if (fileFullPath.ToLower().StartsWith(mainSyncFolderPath.ToLower()))
                {
                    updateRecentSyncFileList(fileName + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()) + "|" + SimpleBase64.Encode(fileFullPath));
                    if (isTriggered)
                    {
                        triggerMainSyncUploadFileCount++;
                    }
                    else
                    {
                        scanMainSyncUploadFileCount++;
                    }
                }
                else
                {
                    for (int i = 0; i < specialFolderListCount; i++)
                    {
                        if (fileFullPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            if (specialFolderDisplayList[i] == "CHROME_BOOKMARK" || specialFolderDisplayList[i] == "FF3_BOOKMARK" || specialFolderDisplayList[i] == "IE_FAVORITES")
                            {
                                updateRecentSyncBookmarkList(specialFolderDisplayList[i] + "|" + DateTime.Now + "|" + SimpleBase64.Encode(getMachineName()));
                                break;
                            }
                        }
                    }
                }
                // The new server id comes from the finishbinaryupload response and replaces the
                // mirror id, whether the entry was created or overwritten.
                fileID = someNodes2.Item(0).SelectNodes("fileid").Item(0).InnerText;
                debugLog("INFO", "upload file ok!:" + fileFullPath);
                if (isBackup == true)
                {
                    // Backups compute per-trunk checksums of the buffer under the new id, so this
                    // call has to run before the buffer is deleted.
                    generateBackupCRC32Value(tempFileName, fileID);
                }

                try
                {
                    System.IO.File.Delete(tempFileName);
                }
                catch (Exception miex1)
                {
                    debugLog("ERROR", "program error, message = " + miex1.Message + ", stack trace = " + miex1.StackTrace);
                    xmldoc = null;
                    setLockedFile("", isBackup);
                    return false;
                }

                fileObj = new FileInfo(fileFullPath);
                // The mirror time is read from the copy's time, the version sent, so a write after
                // the snapshot is still detected.
                setMirrorValue("FILE_MODIFIEDTIME", fileFullPath, Convert.ToString(Convert.ToUInt64((tempFileWriteTime.ToUniversalTime() - unix_start_time).TotalSeconds)));
                // FOLDER_ID records parentFolderID for the file's directory. Presentation is set
                // to 1 before the write-time check below, which can set it back to 0.
                setMirrorValue("FILE_ID", fileFullPath, fileID);
                setMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(fileFullPath), parentFolderID);
                setMirrorValue("FILE_LASTPROCESSINGTIME", fileFullPath, Convert.ToString(DateTime.Now));
                setMirrorValue("FILE_DEVICE", fileFullPath, SimpleBase64.Encode(getMachineName()));
                setMirrorValue("FILE_HEADVERSION", fileFullPath, HeadVersionFromServer);
                changePresentation(fileFullPath, "1", isBackup);

                fileObj = null;
                debugLog("INFO", "modify presentation ok");
                xmldoc = null;
                stream = null;
                setLockedFile("", isBackup);
                // This is the same post-upload check as on the differential path: a write after
                // the snapshot leaves presentation 0 and still returns true, and addHistory is
                // reached only when the times match.
                try
                {
                    DateTime ft1 = System.IO.File.GetLastWriteTime(fileFullPath);
                    if (ft1.Ticks != tempFileWriteTime.Ticks)
                    {
                        setPresentation(fileFullPath, "0");
                        debugLog("INFO", "Last modify times do not match. " + ft1.ToString() + " " + tempFileWriteTime.ToString());
                        return true;
                    }
                }
                catch
                {
                    debugLog("ERROR", "Unable to compare last modified time for " + uploadTempPath + " and " + fileFullPath + ".");
                    setMirrorValue("PRESENTATION", System.IO.Path.GetDirectoryName(fileFullPath), "0");
                    return true;
                }
                setLockedFile("", isBackup);
                addHistory("upload:" + fileFullPath, "OK", isBackup);
                return true;
            }
            catch (Exception hmn)
            {
                debugLog("ERROR", "program error, message = " + hmn.Message + ", stack trace = " + hmn.StackTrace);
                setLockedFile("", isBackup);
                return (false);
            }
        }
    }
}
