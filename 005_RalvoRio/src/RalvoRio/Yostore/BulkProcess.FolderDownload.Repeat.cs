/*
 * Synchronises one local folder tree with a server folder listing, and wraps the rename and lookup
 * requests that go with it; all of them are hand-built XML sent through postData to paths under
 * infoRelayURL. downloadFolder browses one server folder and checks each local file and subfolder
 * against the listing, using the name encoded with SimpleBase64 and the IDs kept in the mirror
 * store through getMirrorValue and setMirrorValue. It then recurses into server subfolders and
 * downloads, deletes or re-stamps files by comparing server, mirror and local modification times,
 * counted in seconds since unix_start_time. Each request carries tokenString and etagString, and
 * each successful parse replaces etagString with the response's scrip value, so later requests,
 * recursive ones included, send the newest value. ifContainInvalidChar checks server names before
 * they become local paths, and getFolderAttr supplies the attribute text used to hide newly
 * created folders.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Security.Cryptography;
using System.Diagnostics;
using System.Threading;
using Microsoft.Win32;
using System.Xml;
using Obsaza.Utility;
using SIMPLEAESLib;



namespace RalvoRio.Yostore
{
    partial class BulkProcess
    {
        /// <summary>
        /// Reconciles downloadPath with the server folder stringID, then recurses depth-first into
        /// its subfolders. Every exit returns an empty string, so callers learn nothing from the
        /// result. The real effects are on the local file system, the mirror store, server-side
        /// deletes and attribute updates, and etagString. It returns before changing anything when
        /// there is no token, sync is disabled, the browse status is not 0, or the listing counts
        /// disagree.
        /// </summary>
        public string downloadFolder(string downloadPath, string stringID)
        {
            // An empty token stops the method before any request is built or any local entry is
            // touched.
            if (tokenString == "")
                return "";

            // An empty etagString is replaced with the literal seed value before it is sent as the
            // scrip element.
            if (etagString == "")
                etagString = "system.new";

            XmlDocument xmlDoc = new XmlDocument();
            // Setting XmlResolver to null keeps LoadXml from resolving external DTDs or entities
            // referenced by the response.
            xmlDoc.XmlResolver = null;
            XmlNodeList rootNode, pageNode, fileNodes, folderNodes, attrNodes;

            string request;
            string origxml = "";

            // This is checked after the seed assignment, so a disabled sync can still change
            // etagString but sends nothing.
            if (getDisableSync() == "1")
                return "";

            // Values are concatenated without escaping, so each must already be valid XML text;
            // folderid carries the server ID of the folder being browsed.
            request = "<browse><token>" + tokenString + "</token>" +
                                         "<scrip>" + etagString + "</scrip>" +
                                         "<userid>" + userID + "</userid>" +
                                         "<folderid>" + stringID + "</folderid>" +
                                         "<language>" + userLanguage + "</language></browse>";

            origxml = postData(infoRelayURL + "/folder/browse/", request, false);            

            // This is a substring test on the raw body, not a parsed check: any other status, or
            // an empty response, returns before the XML is loaded.
            if (origxml.IndexOf("<status>0</status>") == -1)
            {
                return "";
            }

            try
            {
                // From here on, any parse failure or missing element outside the per-item try
                // blocks falls through to the outer catch, which logs and returns an empty string.
                xmlDoc.LoadXml(origxml);

                rootNode = xmlDoc.SelectNodes("browse");
                xmlDoc = null;

                // The scrip from the response replaces etagString at once, so every later request
                // in this call and in the recursive calls sends the new value.
                etagString = rootNode.Item(0).SelectNodes("scrip").Item(0).InnerText;

                pageNode = rootNode.Item(0).SelectNodes("page");

                // totalcount is read from the page element; Convert.ToInt32 throws on non-numeric
                // text, and that exception lands in the outer catch.
                int totalCount = Convert.ToInt32(pageNode.Item(0).SelectNodes("totalcount").Item(0).InnerText);

                fileNodes = rootNode.Item(0).SelectNodes("file");

                folderNodes = rootNode.Item(0).SelectNodes("folder");

                // If the returned file and folder nodes do not add up to totalcount (for example 3
                // files and 2 folders against a totalcount of 8), nothing local is touched and the
                // method returns. Only a listing whose count matches is ever used for renames or
                // deletes.
                if (fileNodes.Count + folderNodes.Count != totalCount)
                    return "";

                // Existing local entries are reconciled only when the local folder already exists;
                // a missing folder goes straight to the server-driven passes.
                if (System.IO.Directory.Exists(downloadPath))
                {
                    // Only the top level of downloadPath is listed; deeper levels are handled by
                    // the recursive calls later on.
                    string[] files = System.IO.Directory.GetFiles(downloadPath, "*.*");

                    for (int i = 0; i < files.Length; i++)
                    {
                        // Entries matched by isInExcludeList are never renamed, stamped or deleted
                        // in this pass.
                        if (isInExcludeList(files[i], false))
                            continue;

                        bool isfound = false;
                        bool isidfound = false;
                        // The mirror store maps a local path to the server ID recorded for it; an
                        // empty value is treated as a file not yet linked to any server entry.
                        String idOfFile = getMirrorValue("FILE_ID", files[i]);

                        String newNamdForLocalfile = "";
                        // Each server file is tested on two keys: isfound is set when its display
                        // value equals this file's encoded name, and isidfound when its id equals
                        // the mirror ID. The scan stops once both are true, or right after
                        // stamping a name match that had no mirror ID.
                        for (int j = 0; j <= fileNodes.Count - 1; j++)
                        {
                            // The local name is encoded, rather than the server name decoded, and
                            // the two strings must be exactly equal.
                            if (fileNodes.Item(j).SelectNodes("display").Item(0).InnerText == SimpleBase64.Encode(Path.GetFileName(files[i])))
                            {
                                isfound = true;
                            }

                            if (fileNodes.Item(j).SelectNodes("id").Item(0).InnerText == idOfFile)
                            {
                                // The server's name is kept only while no name match has been
                                // seen. If the ID matches an entry whose name differs, that name
                                // becomes the rename target.
                                if (!isfound)
                                    newNamdForLocalfile = SimpleBase64.Decode(fileNodes.Item(j).SelectNodes("display").Item(0).InnerText);

                                isidfound = true;
                            }

                            // A name match with no recorded ID links the local file to this server
                            // entry. The server ID, time and device are written to the mirror, and
                            // presentation is set from whether the local and server copies agree.
                            if (isfound && idOfFile == "")
                            {
                                //將亦有檔案的 ID 做寫入至 Mirror DB
                                String fileID = fileNodes.Item(j).SelectNodes("id").Item(0).InnerText;
                                UInt32 _fileModifiedTime = 0;
                                long _fileSize = 0;

                                FileInfo tempFileInfo;
                                String _lastModifiedDevice = "";
                                String _encryptedFolderID = "";

                                // Size and x-timeforsynccheck must both parse; if either is
                                // missing or not numeric, the catch sets the time to 0. finfo and
                                // x-machinename are optional and fall back to empty strings.
                                if (fileNodes.Item(j).SelectNodes("attribute") != null)
                                {
                                    try
                                    {
                                        attrNodes = fileNodes.Item(j).SelectNodes("attribute");

                                        _fileSize = Convert.ToInt64(fileNodes.Item(j).SelectNodes("size").Item(0).InnerText);
                                        _fileModifiedTime = Convert.ToUInt32(attrNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                        try
                                        {
                                            _encryptedFolderID = attrNodes.Item(0).SelectNodes("finfo").Item(0).InnerText;
                                        }
                                        catch
                                        {
                                            _encryptedFolderID = "";
                                        }

                                        try
                                        {
                                            _lastModifiedDevice = attrNodes.Item(0).SelectNodes("x-machinename").Item(0).InnerText;
                                        }
                                        catch
                                        {
                                        }
                                    }
                                    catch (Exception ne)
                                    {
                                        _fileModifiedTime = 0;
                                    }
                                }

                                this.debugLog("INFO", "copy server info into local mirror");
                                // FILE_MODIFIEDTIME holds the server's sync time, which the later
                                // "unchanged locally" checks compare against the local write time.
                                setMirrorValue("FILE_MODIFIEDTIME", files[i], Convert.ToString(_fileModifiedTime));
                                setMirrorValue("FILE_ID", files[i], fileID);
                                // The processing time is stored in DateTime.Now's default string
                                // form, which is local time formatted with the current culture.
                                setMirrorValue("FILE_LASTPROCESSINGTIME", files[i], Convert.ToString(System.DateTime.Now));
                                setMirrorValue("FILE_DEVICE", files[i], _lastModifiedDevice);

                                tempFileInfo = new FileInfo(files[i]);

                                // Presentation is "1" only when the seconds since unix_start_time
                                // equal the server time and the byte sizes match. For example, a
                                // local time of 500 and size 10 against server 500 and 10 gives
                                // "1", while a local size of 11 gives "0".
                                if ((tempFileInfo.LastWriteTimeUtc - this.unix_start_time).TotalSeconds == _fileModifiedTime && tempFileInfo.Length == _fileSize)
                                    changePresentation(files[i], "1", false);
                                else
                                {
                                    changePresentation(files[i], "0", false);
                                }
                                // Breaking here ends the scan for this local file. The rename and
                                // delete branches then see isfound as true and do nothing.
                                break;
                            }

                            // When the name matched but the mirror ID belongs to another entry,
                            // the scan goes on until that ID is seen or the list ends.
                            if (isfound && isidfound)
                                break;
                        }

                        // If the ID was found under another name, the local file is renamed to the
                        // server's name, but only when that name has no path or reserved
                        // characters. A failed move, for example when a file with the target name
                        // already exists, is ignored and the file keeps its name.
                        if (isfound == false && isidfound == true && !ifContainInvalidChar(newNamdForLocalfile))
                        {
                            //將目前已經使用的名稱做改名，以便有空間可以下載server端已經刪除的檔案
                            try
                            {
                                String folderByFiles = Path.GetDirectoryName(files[i]);
                                // The target is built with a backslash separator, so the file
                                // stays in its current directory.
                                File.Move(files[i], folderByFiles + "\\" + newNamdForLocalfile);
                            }
                            catch
                            {
                            }
                        }

                        // Neither name nor ID matched, so the file is a delete candidate, but only
                        // if it is unchanged since the last sync.
                        if (isfound == false && isidfound == false)
                        {
                            //在檢視修改時間後，判斷要不要刪除該檔案(檢視修改時間的目的，是為了不要把使用者剛剛寫入寫入的檔案刪除)
                            FileInfo _originalFileInfo;
                            UInt64 _localFileLastModifiedTime = 0;
                            _originalFileInfo = new FileInfo(files[i]);
                            // Convert.ToUInt64 rounds the double seconds to the nearest whole
                            // number, so the comparison below is in whole seconds.
                            _localFileLastModifiedTime = Convert.ToUInt64((_originalFileInfo.LastWriteTimeUtc - this.unix_start_time).TotalSeconds);
                            _originalFileInfo = null;

                            UInt64 _mirrorFileLastModifiedTime = 0;
                            try
                            {
                                // A missing or non-numeric mirror time becomes 0. A file with no
                                // recorded time then never equals its own write time, unless that
                                // write time is unix_start_time itself, and so it is not deleted
                                // here.
                                _mirrorFileLastModifiedTime = Convert.ToUInt64(getMirrorValue("FILE_MODIFIEDTIME", files[i]));
                            }
                            catch
                            {
                                _mirrorFileLastModifiedTime = 0;
                            }

                            String fileNOTSYNC = getMirrorValue("FILE_NOTSYNC", files[i]);

                            // Equal values mean the file has not been written since the mirror was
                            // last updated, for example both at 900. A local time of 905 keeps the
                            // file.
                            if ((_localFileLastModifiedTime == _mirrorFileLastModifiedTime))
                            {
                                try
                                {
                                    // Files marked DO_NOT_SYNC_THIS_FILE in the mirror are never
                                    // deleted by this pass.
                                    if (fileNOTSYNC != "DO_NOT_SYNC_THIS_FILE")
                                    {
                                        // Type "0" asks about a file, passing the mirror ID and
                                        // the parent folder's mirrored FOLDER_ID. Only a result of
                                        // 2 leads to deletion; any other result, or an exception,
                                        // keeps the file.
                                        if (checkIfFileOrFolderInCloud("0", idOfFile, false,
                                           getMirrorValue("FOLDER_ID", Path.GetDirectoryName(files[i]))) == 2)
                                        {
                                            debugLog("INFO", "server has no this file, and local file not changed, delete local file:" + files[i]);
                                            // dropDeleteProcess is raised only for the delete and
                                            // the 100 ms pause after it. The catch lowers it again
                                            // if the delete throws. The file is sent to the
                                            // Recycle Bin, with only error dialogs shown.
                                            dropDeleteProcess = true;
                                            //否則，表示為S端已經刪除檔案，并且L端檔案沒有被修改時間，表示我們可以將該檔案刪除
                                            Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(files[i],
                                              Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                              Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                                            Thread.Sleep(100);
                                            dropDeleteProcess = false;

                                            // Success is judged by the file being gone afterwards.
                                            // Only then are the history entry added and the mirror
                                            // keys for the path cleared; otherwise an error is
                                            // logged and the mirror entries stay.
                                            if (!File.Exists(files[i]))
                                            {
                                                debugLog("INFO", "delete local file ok:" + files[i]);
                                                addHistory("delete:" + files[i], "OK", false);

                                                //清除 DB mirror
                                                setMirrorValue("FILE_ID", files[i], "");
                                                setMirrorValue("PRESENTATION", files[i], "");
                                                setMirrorValue("FILE_MODIFIEDTIME", files[i], "");
                                                setMirrorValue("FILE_STAT", files[i], "");
                                                setMirrorValue("FILE_STAT2", files[i], "");
                                                setMirrorValue("FILE_DEVICE", files[i], "");
                                                setMirrorValue("FILE_LASTPROCESSINGTIME", files[i], "");
                                                setMirrorValue("FILE_HEADVERSION", files[i], "");
                                            }
                                            else
                                            {
                                                debugLog("ERROR", "delete local file fail:" + files[i]);
                                            }
                                        }
                                        else
                                        {
                                            debugLog("INFO", "server did have the file after folderbrowse");
                                        }
                                    }
                                }
                                catch
                                {
                                    dropDeleteProcess = false;
                                }
                            }
                        }
                    }

                    // Local subfolders go through the same name-and-ID reconciliation as files,
                    // but with no time check and no stamping of unlinked name matches.
                    string[] folders = System.IO.Directory.GetDirectories(downloadPath, "*");

                    for (int i = 0; i < folders.Length; i++)
                    {
                        if (isInExcludeList(folders[i], false))
                            continue;

                        bool isfound = false;
                        bool isidfound = false;
                        String idOfFolder = getMirrorValue("FOLDER_ID", folders[i]);

                        String newNamdForLocalfile = "";
                        for (int j = 0; j <= folderNodes.Count - 1; j++)
                        {
                            // A name match ends the scan at once, so an ID match only counts if it
                            // comes before the name match or if no name matches at all.
                            if (folderNodes.Item(j).SelectNodes("display").Item(0).InnerText == SimpleBase64.Encode(Path.GetFileName(folders[i])))
                            {
                                isfound = true;
                                break;
                            }

                            if (folderNodes.Item(j).SelectNodes("id").Item(0).InnerText == idOfFolder)
                            {
                                if (!isfound)
                                    newNamdForLocalfile = SimpleBase64.Decode(folderNodes.Item(j).SelectNodes("display").Item(0).InnerText);

                                isidfound = true;
                            }

                            if (isfound && isidfound)
                                break;
                        }

                        // If the ID was found under another name, the local folder is renamed to
                        // the server name; any failure, such as the target already existing, is
                        // ignored.
                        if (isfound == false && isidfound == true && !ifContainInvalidChar(newNamdForLocalfile))
                        {
                            //將目前已經使用的名稱做改名，以便有空間可以下載server端已經刪除的檔案
                            try
                            {
                                String folderByFolder = Path.GetDirectoryName(folders[i]);
                                Directory.Move(folders[i], folderByFolder + "\\" + newNamdForLocalfile);
                            }
                            catch
                            {
                            }
                        }

                        if (isfound == false && isidfound == false)
                        {
                            try
                            {
                                // A local folder with no recorded FOLDER_ID is never deleted,
                                // since nothing links it to a server entry.
                                if (getMirrorValue("FOLDER_ID", folders[i]) != "")
                                {
                                    // Type "1" asks about a folder. Only a result of 2 deletes it,
                                    // and the whole tree is sent to the Recycle Bin.
                                    if (checkIfFileOrFolderInCloud("1", idOfFolder, false,
                                        getMirrorValue("FOLDER_ID", Path.GetDirectoryName(folders[i]))) == 2)
                                    {
                                        debugLog("INFO", "server has no this folder, delete local folder:" + folders[i]);
                                        dropDeleteProcess = true;
                                        //否則，表示為S端已經刪除檔案，并且L端檔案沒有被修改時間，表示我們可以將該目錄刪除
                                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(folders[i],
                                            Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                            Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                                        Thread.Sleep(100);
                                        dropDeleteProcess = false;
                                        // Success is judged by the directory being gone; only then
                                        // are the history entry added and its two mirror keys
                                        // cleared.
                                        if (!Directory.Exists(folders[i]))
                                        {
                                            debugLog("INFO", "delete folder:" + folders[i] + " OK");
                                            addHistory("delete folder:" + folders[i], "OK", false);

                                            //清除 DB mirror
                                            setMirrorValue("FOLDER_ID", folders[i], "");
                                            setMirrorValue("PRESENTATION", folders[i], "");
                                        }
                                        else
                                        {
                                            debugLog("ERROR", "delete folder fail:" + folders[i] + " OK");
                                        }
                                    }
                                    else
                                    {
                                        debugLog("INFO", "server did have the folder after folderbrowse");
                                    }
                                }
                            }
                            catch
                            {
                                dropDeleteProcess = false;
                            }
                        }
                    }
                }

                // drived becomes true when downloadPath lies under the local path of the special
                // folder listed as BIGPACKER. In that case server subfolders are neither created
                // nor recursed into from here, while the file pass still runs.
                bool drived = false;

                // Only the first BIGPACKER entry is consulted, because the loop breaks on it
                // whether or not the prefix matches. The prefix test ignores case, so
                // "C:\Data\Sub" matches "c:\data".
                for (int i = 0; i < specialFolderListCount; i++)
                {
                    if (specialFolderDisplayList[i] == "BIGPACKER")
                    {
                        if (downloadPath.ToLower().StartsWith(specialFolderLocalPathList[i].ToLower()))
                        {
                            drived = true;
                        }
                        break;
                    }
                }

                if (drived == false)
                {
                    for (int j1 = 0; j1 <= folderNodes.Count - 1; j1++)
                    {
                        try
                        {
                            // The backup and sync flags are re-read before every folder, so a
                            // change made mid-walk stops it at the next entry. Returning here also
                            // skips the file pass at this level.
                            if (getBackupEnable() == "0" || getDisableSync() == "1")
                            {
                                return "";
                            }

                            String dpath2 = downloadPath + "\\" +
                                SimpleBase64.Decode(folderNodes.Item(j1).SelectNodes("display").Item(0).InnerText);

                            // Server names containing a separator or reserved character, or equal
                            // to "..", are skipped and never created locally.
                            if (ifContainInvalidChar(SimpleBase64.Decode(folderNodes.Item(j1).SelectNodes("display").Item(0).InnerText)))
                            {
                                debugLog("INFO", "Contain invalid char, skip this download:" + SimpleBase64.Decode(folderNodes.Item(j1).SelectNodes("display").Item(0).InnerText));
                                continue;
                            }

                            // Paths longer than 247 characters are cut to 247; a 260-character
                            // path keeps its first 247. Both the created directory and the mirror
                            // key then use the shortened path.
                            if (dpath2.Length > 247)
                                dpath2 = dpath2.Substring(0, 247);

                            String folderid = folderNodes.Item(j1).SelectNodes("id").Item(0).InnerText;

                            // The mirror ID for the local path selects the case. No folder and no
                            // ID means the folder is new on the server; no folder but an ID means
                            // it was deleted locally; an existing folder is recursed into either
                            // way.
                            String fileIDOfMirror = getMirrorValue("FOLDER_ID", dpath2);

                            if (Directory.Exists(dpath2) == false && fileIDOfMirror == "")
                            {
                                //new folder to create (server have new folder)
                                String folderAttr = "";

                                // Attributes are fetched before the folder is created. A
                                // NETWORK_ERROR result is only logged, and the folder is still
                                // created, without the hidden flag.
                                folderAttr = getFolderAttr(Path.GetFileName(dpath2), stringID);
                                Directory.CreateDirectory(dpath2);

                                if (folderAttr == "NETWORK_ERROR")
                                    debugLog("Error", "getFolerAttr() in downloadFolder(): Network error.");

                                if (folderAttr.IndexOf("hidden") != -1)
                                {
                                    System.IO.DirectoryInfo folderInfo = new System.IO.DirectoryInfo(dpath2);
                                    // Assigning Hidden replaces every other attribute flag on the
                                    // new directory.
                                    folderInfo.Attributes = System.IO.FileAttributes.Hidden;
                                    folderInfo = null;
                                }

                                // The folder is linked in the mirror before recursing, so lookups
                                // in the nested call for the parent's FOLDER_ID find this ID.
                                setMirrorValue("FOLDER_ID", dpath2, folderid);
                                setMirrorValue("PRESENTATION", dpath2, "1");

                                // Recursion is depth-first: the whole subtree is synced before the
                                // next sibling, and each level sends its own browse request.
                                downloadFolder(dpath2, folderid);
                            }
                            else
                            {
                                // A folder that has a mirror ID but is gone locally is deleted on
                                // the server rather than downloaded again.
                                if (Directory.Exists(dpath2) == false)
                                {
                                    //local folder was deleted, server still has it, delete server folder.
                                    deleteFolderFile("FOLDER", folderid, false);

                                    setMirrorValue("FOLDER_ID", dpath2, "");
                                    setMirrorValue("PRESENTATION", dpath2, "");

                                    continue;
                                }

                                // An existing local folder, linked or not, is always descended
                                // into.
                                downloadFolder(dpath2, folderid);
                            }

                        }
                        catch (System.Exception e)
                        {
                            // A failure on one folder is logged, and the loop moves on to the next
                            // server folder.
                            this.debugLog("ERROR", "DownloadFolder Error, folders, folder:" +
                                downloadPath + "\\" +
                                SimpleBase64.Decode(folderNodes.Item(j1).SelectNodes("display").Item(0).InnerText) +
                                " message=" + e.Message + "stack=" + e.StackTrace);
                        }
                    }
                }

                // Each server file is downloaded, deleted on the server, or has its sync time
                // rewritten. The choice depends on whether it exists locally, whether the mirror
                // has an ID for it, and how the server, mirror and local times compare.
                for (int j = 0; j <= fileNodes.Count - 1; j++)
                {
                    try
                    {
                        if (getBackupEnable() == "0" || getDisableSync() == "1")
                        {
                            return "";
                        }

                        // A file whose decoded name is empty is skipped, so it never yields a path
                        // of downloadPath plus a bare separator.
                        if (SimpleBase64.Decode(fileNodes.Item(j).SelectNodes("display").Item(0).InnerText) == "")
                        {
                            continue;
                        }

                        // createdtime is required; if the element is missing, the exception goes
                        // to the per-file catch and the file is skipped.
                        String _createdtime = fileNodes.Item(j).SelectNodes("createdtime").Item(0).InnerText;

                        String dpath = downloadPath + "\\" +
                            SimpleBase64.Decode(fileNodes.Item(j).SelectNodes("display").Item(0).InnerText);

                        String plainFileName = SimpleBase64.Decode(fileNodes.Item(j).SelectNodes("display").Item(0).InnerText);
                        // Files whose name contains "(virus infected)" are never downloaded.
                        if (plainFileName.IndexOf("(virus infected)") != -1)
                        {
                            debugLog("INFO", "Virus infected, skip this download:" + plainFileName);
                            continue;
                        }

                        if (ifContainInvalidChar(plainFileName))
                        {
                            debugLog("INFO", "Contain invalid char, skip this download:" + plainFileName);
                            continue;
                        }

                        String fileid = fileNodes.Item(j).SelectNodes("id").Item(0).InnerText;

                        UInt32 _fileModifiedTime = 0;
                        long _fileSize = 0;

                        FileInfo tempFileInfo;
                        String _lastModifiedDevice = "";
                        String _encryptedFolderID = "";

                        // Parsing matches the local-file pass: a missing or bad size or sync time
                        // leaves the time at 0, which sends the file into the stamping branches.
                        if (fileNodes.Item(j).SelectNodes("attribute") != null)
                        {
                            try
                            {
                                attrNodes = fileNodes.Item(j).SelectNodes("attribute");

                                _fileSize = Convert.ToInt64(fileNodes.Item(j).SelectNodes("size").Item(0).InnerText);
                                _fileModifiedTime = Convert.ToUInt32(attrNodes.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                try
                                {
                                    _encryptedFolderID = attrNodes.Item(0).SelectNodes("finfo").Item(0).InnerText;
                                }
                                catch
                                {
                                    _encryptedFolderID = "";
                                }

                                try
                                {
                                    _lastModifiedDevice = attrNodes.Item(0).SelectNodes("x-machinename").Item(0).InnerText;
                                }
                                catch
                                {
                                }
                            }
                            catch (Exception ne)
                            {
                                _fileModifiedTime = 0;
                            }
                        }

                        String fileIDOfMirror = getMirrorValue("FILE_ID", dpath);

                        // No local file and no mirror ID means the server file is new here, so it
                        // is downloaded.
                        if (System.IO.File.Exists(dpath) == false && fileIDOfMirror == "")
                        {
                            //unknown file(server have new file)
                            debugLog("INFO", "server has a new file, and local has no mirror info, download this file:" + dpath + ", fileid = " + fileid);
                            downloadFile(dpath, fileid, _fileModifiedTime, false, stringID, _lastModifiedDevice, _fileSize, _encryptedFolderID, _createdtime);

                            // A server time of 0 means there was no usable x-timeforsynccheck.
                            // After the download, the local write time is sent back to the server
                            // as that value.
                            if (_fileModifiedTime == 0)
                            {
                                tempFileInfo = new FileInfo(dpath);
                                UInt64 localFileLastModifiedTime = 0;
                                int fileSizeServer = 0;
                                try
                                {
                                    // If the download left no file, the write time lies before
                                    // unix_start_time, the conversion throws, and both values stay
                                    // 0.
                                    localFileLastModifiedTime = Convert.ToUInt64((tempFileInfo.LastWriteTimeUtc - this.unix_start_time).TotalSeconds);
                                    fileSizeServer = Convert.ToInt32(tempFileInfo.Length);
                                } catch{

                                }

                                attrNodes = fileNodes.Item(j).SelectNodes("attribute");
                                String xmlData = "";                           

                                if (attrNodes.Item(0).InnerXml != null)
                                    xmlData = attrNodes.Item(0).InnerXml;

                                // With no existing tag, a new element is appended after the
                                // current attribute children. For example, "<a>1</a>" with time
                                // 12345 becomes
                                // "<attribute><a>1</a><x-timeforsynccheck>12345</x-timeforsynccheck></attribute>".
                                int syncFlag = xmlData.IndexOf("<x-timeforsynccheck>");
                                if (syncFlag == -1)
                                {
                                    xmlData = "<attribute>" + xmlData;
                                    xmlData += "<x-timeforsynccheck>";
                                    xmlData += localFileLastModifiedTime.ToString();
                                    xmlData += "</x-timeforsynccheck>";
                                    xmlData += "</attribute>";

                                    // The attribute update sends the current etagString. Its
                                    // response is not parsed, so etagString is not refreshed from
                                    // it.
                                    request = "<updateattribute><token>" + tokenString + "</token>" +
                                             "<scrip>" + etagString + "</scrip>" +
                                             "<userid>" + userID + "</userid>" +
                                             "<fileid>" + fileid + "</fileid>" +
                                             xmlData +
                                             "</updateattribute>";

                                    postData(infoRelayURL + "/file/updateattribute/", request, false);

                                    debugLog("INFO", "add sync time to server file:" + dpath + ", fileid = " + fileid);
                                }
                                else
                                {
                                    // With a tag present, everything from the closing tag onward
                                    // is kept and only the old value is replaced. For example,
                                    // "<a>1</a><x-timeforsynccheck>0</x-timeforsynccheck><b>2</b>"
                                    // with 12345 becomes
                                    // "<attribute><a>1</a><x-timeforsynccheck>12345</x-timeforsynccheck><b>2</b></attribute>".
                                    // Without a closing tag, Substring throws into the per-file
                                    // catch.
                                    int lastCloseIndex = xmlData.IndexOf("</x-timeforsynccheck>");
                                    String lastString1 = xmlData.Substring(lastCloseIndex);
                                    xmlData = xmlData.Substring(0, syncFlag);
                                    xmlData += "<x-timeforsynccheck>";
                                    xmlData += localFileLastModifiedTime.ToString();

                                    xmlData = "<attribute>" + xmlData;
                                    xmlData += lastString1;
                                    xmlData += "</attribute>";

                                    request = "<updateattribute><token>" + tokenString + "</token>" +
                                             "<scrip>" + etagString + "</scrip>" +
                                             "<userid>" + userID + "</userid>" +
                                             "<fileid>" + fileid + "</fileid>" +
                                             xmlData +
                                             "</updateattribute>";

                                    String _response4 = postData(
                                        infoRelayURL + "/file/updateattribute/", request, false);

                                    debugLog("INFO", "update sync time to server file:" + dpath + ", fileid = " + fileid);
                                }
                            }

                        }
                        else
                        {
                            // This branch handles a file that exists locally, or one the mirror
                            // already has an ID for, or both.
                            UInt64 _mirrorFileLastModifiedTime = 0;
                            try
                            {
                                _mirrorFileLastModifiedTime = Convert.ToUInt64(getMirrorValue("FILE_MODIFIEDTIME", dpath));
                            }
                            catch
                            {
                                _mirrorFileLastModifiedTime = 0;
                            }

                            tempFileInfo = new FileInfo(dpath);

                            UInt64 _localFileLastModifiedTime = 0;
                            long _localFileSize = 0;
                            // For a missing local file, the write time lies before
                            // unix_start_time, the conversion throws, and both local values stay
                            // 0.
                            try
                            {
                                _localFileLastModifiedTime = Convert.ToUInt64((tempFileInfo.LastWriteTimeUtc - this.unix_start_time).TotalSeconds);
                                _localFileSize = Convert.ToInt32(tempFileInfo.Length);                                
                            }
                            catch{

                            }

                            // The file is gone locally but linked in the mirror, so the local copy
                            // was deleted. The delete is sent to the server and the mirror keys
                            // for the path are cleared, instead of downloading the file again.
                            if (System.IO.File.Exists(dpath) == false && fileIDOfMirror != "")
                            {
                                debugLog("INFO", "server has a new file, local has no this file, but local has mirror info, delete server file:" + dpath + ", fileid = " + fileid);
                                deleteFolderFile("FILE", fileid, false);

                                setMirrorValue("FILE_ID", dpath, "");
                                setMirrorValue("PRESENTATION", dpath, "");
                                setMirrorValue("FILE_MODIFIEDTIME", dpath, "");
                                setMirrorValue("FILE_STAT", dpath, "");
                                setMirrorValue("FILE_STAT2", dpath, "");
                                setMirrorValue("FILE_DEVICE", dpath, "");
                                setMirrorValue("FILE_LASTPROCESSINGTIME", dpath, "");
                            }
                            else if (System.IO.File.Exists(dpath) && fileIDOfMirror == "")
                            {
                                //local has file, but local has no mirror info
                                if (_localFileLastModifiedTime < _fileModifiedTime)
                                {
                                    // A local file that shares a name with a server file but has
                                    // no mirror ID is only logged, whichever time is larger.
                                    // Nothing is transferred or linked in this pass.
                                    debugLog("INFO", "server has file, but server has newer version, server file will be updated:" + dpath + ", fileid = " + fileid);
                                }
                                else
                                {
                                    debugLog("INFO", "server has file, but local has newer version, server file will be updated:" + dpath + ", fileid = " + fileid);
                                }
                            }
                            else if (System.IO.File.Exists(dpath) && fileIDOfMirror != "")
                            {

                                // The file is linked and present, but the server time is 0. The
                                // file is downloaded again, and the local time read before that
                                // download is written into the server's x-timeforsynccheck, using
                                // the same rebuild as for new files.
                                if (_fileModifiedTime == 0)
                                {
                                    //當server file 沒有時間，則用 updateattribute 加上該時間

                                    String _response = downloadFile(dpath, fileid, _fileModifiedTime, false, stringID, _lastModifiedDevice, _fileSize, _encryptedFolderID, _createdtime);
                                    attrNodes = fileNodes.Item(j).SelectNodes("attribute");
                                    String xmlData = "";

                                    // A missing attribute element makes this access throw; the
                                    // catch leaves xmlData empty, so a fresh attribute block is
                                    // built.
                                    try
                                    {
                                        xmlData = attrNodes.Item(0).InnerXml;
                                    }
                                    catch
                                    {

                                    }

                                    int syncFlag = xmlData.IndexOf("<x-timeforsynccheck>");
                                    if (syncFlag == -1)
                                    {
                                        xmlData = "<attribute>" + xmlData;
                                        xmlData += "<x-timeforsynccheck>";
                                        xmlData += _localFileLastModifiedTime.ToString();
                                        xmlData += "</x-timeforsynccheck>";
                                        xmlData += "</attribute>";

                                        request = "<updateattribute><token>" + tokenString + "</token>" +
                                                 "<scrip>" + etagString + "</scrip>" +
                                                 "<userid>" + userID + "</userid>" +
                                                 "<fileid>" + fileid + "</fileid>" +
                                                 xmlData +
                                                 "</updateattribute>";

                                        postData(
                                            infoRelayURL + "/file/updateattribute/",
                                            request, false);

                                        debugLog("INFO", "add sync time to server file:" + dpath + ", fileid = " + fileid);
                                    }
                                    else
                                    {
                                        int lastCloseIndex = xmlData.IndexOf("</x-timeforsynccheck>");
                                        String lastString1 = xmlData.Substring(lastCloseIndex);
                                        xmlData = xmlData.Substring(0, syncFlag);
                                        xmlData += "<x-timeforsynccheck>";
                                        xmlData += _localFileLastModifiedTime.ToString();

                                        xmlData = "<attribute>" + xmlData;
                                        xmlData += lastString1;
                                        xmlData += "</attribute>";


                                        request = "<updateattribute><token>" + tokenString + "</token>" +
                                                 "<scrip>" + etagString + "</scrip>" +
                                                 "<userid>" + userID + "</userid>" +
                                                 "<fileid>" + fileid + "</fileid>" +
                                                 xmlData +
                                                 "</updateattribute>";

                                        String _response4 = postData(
                                            infoRelayURL + "/file/updateattribute/",
                                            request, false);

                                        debugLog("INFO", "update sync time to server file:" + dpath + ", fileid = " + fileid);
                                    }
                                }
                                else if (_mirrorFileLastModifiedTime == _localFileLastModifiedTime)
                                {
                                    //Local 與 Mirro 檔案時間是相同的，也就是表示該local檔案沒有被修改
                                    if (_localFileLastModifiedTime != _fileModifiedTime)
                                    {
                                        //Server 與 Local 檔案時間是不一樣的，也就是表示 Server 端檔案有被更新過(updated by someone)
                                        if (_fileModifiedTime > _mirrorFileLastModifiedTime)
                                        {
                                            // The mirror equals the local time (the file is
                                            // unchanged locally) but the server time differs. A
                                            // newer server time downloads the file: mirror 100,
                                            // local 100, server 150. An older server time, such as
                                            // 80, instead clears FILE_MODIFIEDTIME. With that
                                            // value cleared, the local time no longer equals the
                                            // mirror, so the delete path leaves the file alone in
                                            // later passes.
                                            debugLog("INFO", "server has a new file, local has the file, server time > local time, download this file:" + dpath + ", fileid = " + fileid);
                                            downloadFile(dpath, fileid, _fileModifiedTime, false, stringID, _lastModifiedDevice, _fileSize, _encryptedFolderID, _createdtime);
                                        }
                                        else if (_mirrorFileLastModifiedTime > _fileModifiedTime)
                                        {
                                            //當 mirror 檔案時間大於 Server 檔案時間的話，則為 操作中或是有過錯誤銷鎖
                                            //故不需要做下載
                                            //將檔案設成要上傳的檔案

                                            setMirrorValue("FILE_MODIFIEDTIME", dpath, "");
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (System.Exception e)
                    {
                        // A failure on one file is logged with its decoded name, and the loop
                        // continues with the next server file.
                        this.debugLog("ERROR", "DownloadFolder Error, files, file:" +
                            downloadPath + "\\" +
                            SimpleBase64.Decode(fileNodes.Item(j).SelectNodes("display").Item(0).InnerText) +
                            " message=" + e.Message + "stack=" + e.StackTrace);
                    }
                }

                // Reaching this point is the normal end of a completed pass at this level.
                fileNodes = null;
                folderNodes = null;
                return "";
            }
            catch
            {
                // Any exception outside the per-item blocks ends here, such as one from a response
                // missing scrip, page or totalcount.
                debugLog("ERROR", "downloadFolder: Unexpected Error.");
                return "";
            }
        }


        /// <summary>
        /// Renames the server entry currentID to name. The folder endpoint is used only when type
        /// is exactly "FOLDER"; any other value uses the file endpoint. Returns "0" for status 0
        /// and "218" for status 218, tested in that order, and "999" for any other response.
        /// </summary>
        public String renameFolderFile(String type, String name, String currentID, bool isBackup)
        {

            if (tokenString == "")
                return "";

            if (etagString == "")
                etagString = "system.new";

            String request = "";
            String response = "";

            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            XmlNodeList rootNode;

            String xmlData = "";
            // Backup renames add the computerseq element and pass isBackup on to postData.
            if (isBackup)
                xmlData = "<computerseq>" + ComputerSeq + "</computerseq>";

            // The new name is encoded with SimpleBase64.Encode like every display value, and the
            // encrypted and sharing flags are always sent as 0.
            request = "<rename>" +
                            "<token>" + tokenString + "</token>" +
                            "<scrip>" + etagString + "</scrip>" +
                            "<userid>" + userID + "</userid>" +
                            xmlData +
                            "<id>" + currentID + "</id>" +
                            "<display>" + SimpleBase64.Encode(name) + "</display>" +
                            "<isencrypted>0</isencrypted>" +
                            "<issharing>0</issharing>" +
                            "</rename>";

            if (type == "FOLDER")
                response = postData(infoRelayURL + "/folder/rename/", request, isBackup);
            else
                response = postData(infoRelayURL + "/file/rename/", request, isBackup);

            // This response is only searched for status text, never parsed, so etagString keeps
            // its old value after a rename.
            if (response.IndexOf("<status>0</status>") != -1)
            {
                return "0";
            }
            else if (response.IndexOf("<status>218</status>") != -1)
            {
                return "218";
            }

            return "999";
        }

        /// <summary>
        /// Returns true when a single name is exactly "..", or contains any of \ / : * ? " &lt;
        /// &gt; |. So "a:b" and "x/y" are rejected, while "." and "..a" pass. It checks one name,
        /// not a full path, since a full path contains backslashes. A null argument passes the
        /// first test and throws at the first Contains call.
        /// </summary>
        private bool ifContainInvalidChar(String path)
        {
            if (path == "..")
                return true;

            if (path.Contains("\\"))
                return true;

            if (path.Contains("/"))
                return true;

            if (path.Contains(":"))
                return true;

            if (path.Contains("*"))
                return true;

            if (path.Contains("?"))
                return true;

            if (path.Contains("\""))
                return true;

            if (path.Contains("<"))
                return true;

            if (path.Contains(">"))
                return true;

            if (path.Contains("|"))
                return true;

            return false;
        }

        /// <summary>
        /// Looks up the folder currentFolderName under parentFolderID with a propfind request and
        /// returns the text of its attribute/finfo element. It returns "NETWORK_ERROR" for status
        /// 999. It returns an empty string for status 2 (after clearing the token through
        /// setToken), for any other status but 0, and for a reply without the expected nodes. It
        /// does not check tokenString before sending.
        /// </summary>
        public String getFolderAttr(String currentFolderName, String parentFolderID)
        {
            String request = "";
            String response = "";

            String result = "";

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            XmlNodeList rootNode;

            request = "<propfind>" +
                                "<token>" + tokenString + "</token>" +
                                "<scrip>" + etagString + "</scrip>" +
                                "<userid>" + userID + "</userid>" +
                                "<parent>" + parentFolderID + "</parent>" +
                                "<find>" + SimpleBase64.Encode(currentFolderName) + "</find>" +
                                "<type>system.folder</type>" +
                                "</propfind>";

            response = postData(infoRelayURL + "/find/propfind/", request, true);

            // Status tests are substring matches made in this order, so a body containing
            // <status>2</status> is handled as status 2 before the network and success checks.
            if (response.IndexOf("<status>2</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                setToken("");
                xmlDoc = null;
                return "";
            }

            if (response.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: Network error.");
                xmlDoc = null;
                return "NETWORK_ERROR";
            }

            if (response.IndexOf("<status>0</status>") == -1)
            {
                debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                xmlDoc = null;
                return "";
            }

            try
            {
                xmlDoc.LoadXml(response);

                rootNode = xmlDoc.SelectNodes("propfind");

                // A successful lookup also advances etagString, which changes the scrip sent by
                // the next request from any method.
                etagString = rootNode.Item(0).SelectNodes("scrip").Item(0).InnerText;

                String theType = rootNode.Item(0).SelectNodes("type").Item(0).InnerText;

                String fileLastAccessTime = Convert.ToString(Convert.ToUInt32((DateTime.UtcNow - unix_start_time).TotalSeconds));

                // The finfo text is returned unchanged; downloadFolder only searches it for the
                // substring "hidden".
                result = rootNode.Item(0).SelectNodes("attribute").Item(0).SelectNodes("finfo").Item(0).InnerText;
            }
            catch
            {
                debugLog("Error", "getFolderAttr: Invalid XML.");
                xmlDoc = null;
                return "";
            }

            return result;

        }

        /// <summary>
        /// Performs the same propfind lookup as getFolderAttr, but for a file named currentFileName
        /// in currentFolderID, and returns its finfo text. On status 2 it clears tokenString
        /// directly, so every method that checks for an empty token returns early until a new token
        /// is set. Status 999 gives "NETWORK_ERROR"; other failures give an empty string.
        /// </summary>
        public String getFileAttr(String currentFolderID, String currentFileName)
        {
            if (tokenString == "")
                return "";

            if (etagString == "")
                etagString = "system.new";

            String request = "";
            String response = "";

            String result = "";

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            XmlNodeList rootNode;

            request = "<propfind>" +
                                "<token>" + tokenString + "</token>" +
                                "<scrip>" + etagString + "</scrip>" +
                                "<userid>" + userID + "</userid>" +
                                "<parent>" + currentFolderID + "</parent>" +
                                "<find>" + SimpleBase64.Encode(currentFileName) + "</find>" +
                                "<type>system.file</type>" +
                                "</propfind>";

            response = postData(infoRelayURL + "/find/propfind/", request, true);

            if (response.IndexOf("<status>2</status>") != -1)
            {
                tokenString = "";
                xmlDoc = null;
                return "";
            }

            if (response.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getFileAttr(): Network Error.");
                xmlDoc = null;
                return "NETWORK_ERROR";
            }

            // Any other non-success status returns an empty string without logging.
            if (response.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return "";
            }

            try
            {
                xmlDoc.LoadXml(response);

                rootNode = xmlDoc.SelectNodes("propfind");

                // etagString is updated before finfo is read, so it changes even when finfo is
                // missing and the catch returns an empty string.
                etagString = rootNode.Item(0).SelectNodes("scrip").Item(0).InnerText;

                String theType = rootNode.Item(0).SelectNodes("type").Item(0).InnerText;

                result = rootNode.Item(0).SelectNodes("attribute").Item(0).SelectNodes("finfo").Item(0).InnerText;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                return "";
            }

            return result;
        }


        /// <summary>
        /// Resolves a file name in a folder to its server ID with the same propfind request,
        /// returning the text of the id element. Status 2 clears tokenString and status 999 gives
        /// "NETWORK_ERROR". A non-success status or a malformed reply gives an empty string, the
        /// same value returned when no token is set.
        /// </summary>
        public String getCurrentFileID(String currentFolderID, String currentFileName)
        {
            if (tokenString == "")
                return "";

            if (etagString == "")
                etagString = "system.new";

            String request = "";
            String response = "";

            String result = "";

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            XmlNodeList rootNode;

            request = "<propfind>" +
                                "<token>" + tokenString + "</token>" +
                                "<scrip>" + etagString + "</scrip>" +
                                "<userid>" + userID + "</userid>" +
                                "<parent>" + currentFolderID + "</parent>" +
                                "<find>" + SimpleBase64.Encode(currentFileName) + "</find>" +
                                "<type>system.file</type>" +
                                "</propfind>";

            response = postData(infoRelayURL + "/find/propfind/", request, true);

            if (response.IndexOf("<status>2</status>") != -1)
            {
                tokenString = "";
                xmlDoc = null;
                return "";
            }

            if (response.IndexOf("<status>999</status>") != -1)
            {
                xmlDoc = null;
                return "NETWORK_ERROR";
            }

            if (response.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return "";
            }

            try
            {
                xmlDoc.LoadXml(response);

                rootNode = xmlDoc.SelectNodes("propfind");

                etagString = rootNode.Item(0).SelectNodes("scrip").Item(0).InnerText;

                String theType = rootNode.Item(0).SelectNodes("type").Item(0).InnerText;

                // The result is the top-level id element of the reply, not a value under attribute
                // as in the two attribute lookups.
                result = rootNode.Item(0).SelectNodes("id").Item(0).InnerText;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                return "";
            }

            return result;


        }

    }
}
