/*
 * Reconciles one local folder level with a server folder listing fetched as XML, then recurses
 * into subfolders, and also provides single-request helpers for renaming an item and looking up an
 * item's attribute text or id. downloadFolder first compares each local file and subfolder with
 * the listing. Each one is kept, renamed to the server's display name, or sent to the Recycle Bin.
 * It then creates or recurses into server subfolders and downloads, skips or reconciles server
 * files. Per-path mirror values such as FILE_ID, FOLDER_ID and FILE_MODIFIEDTIME record what was
 * last linked. The class fields tokenString, etagString, dropSyncFromServer and dropDeleteProcess
 * are shared state, and the browse and propfind replies overwrite etagString so the next request
 * sends the newest scrip.
 */
using System;
using System.Windows.Forms;
using System.Management;
using System.Net.Sockets;
using System.Net.NetworkInformation;
using System.IO;
using System.IO.Compression;
using System.Threading;
using System.Xml;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Win32;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic;
using log4net;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Web;

namespace RalvoRio.Yostore
{
    internal partial class BulkProcess
    {
        #region 當服務啟動時進行全檔比對 donwload folder
        /// <summary>
        /// Walks one server folder, selected by stringID, against the local directory downloadPath
        /// and calls itself for each subfolder, so the recursion depth follows the server tree.
        /// Every exit returns an empty string, so callers get only side effects: files and folders
        /// created, renamed, recycled or downloaded, mirror values written, and deletion or
        /// attribute requests posted. Any exception that escapes the per-item try blocks, such as a
        /// malformed browse reply, ends the whole call through the outer catch.
        /// </summary>
        public string downloadFolder(string downloadPath, string stringID)
        {
            // dropSyncFromServer is checked here and again right before each destructive step, so
            // setting it mid-pass stops the walk before the next delete.
            if (dropSyncFromServer) return ("");
            if (tokenString == "") return ("");
            // When no scrip has been received yet, the literal "system.new" is sent in its place.
            if (etagString == "") etagString = "system.new";

            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList xmlNodeList, pageInfo, fileInfo, folderInfo, fileAttrBlocks;
            string sendContent, result = "";

            // A disable-sync setting of "1" stops the pass before any network call is made.
            if (getDisableSync() == "1") return ("");

            #region "get server info if online"
            // The browse request names the server folder by stringID; the reply lists that
            // folder's direct child files and folders.
            sendContent = "<browse><token>" + tokenString +
                                       "</token><scrip>" + etagString + "</scrip>" +
                                      "<userid>" + userID + "</userid>" +
                                      "<folderid>" + stringID + "</folderid>" +
                                      "<language>" + userLanguage + "</language></browse>";

            result = postData(infoRelayURL + "/folder/browse/", sendContent, false);
            // The reply is checked for a status 0 element as plain text before any XML parsing, so
            // any other status ends the pass with nothing changed.
            if (result.IndexOf("<status>0</status>") == -1) return "";

            try
            {
                // The XmlDocument reference is dropped right after the select; the node list still
                // holds the parsed nodes that the rest of the method reads.
                xmlDoc.LoadXml(result);
                xmlNodeList = xmlDoc.SelectNodes("browse");
                xmlDoc = null;
                // The new scrip is stored before the count check, so later requests use it even
                // when this pass is abandoned.
                etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                pageInfo = xmlNodeList.Item(0).SelectNodes("page");
                int totalcount = Convert.ToInt32(pageInfo.Item(0).SelectNodes("totalcount").Item(0).InnerText);
                fileInfo = xmlNodeList.Item(0).SelectNodes("file");
                folderInfo = xmlNodeList.Item(0).SelectNodes("folder");


                // If the reply's file and folder entries do not add up to totalcount, nothing is
                // compared or deleted. For example, 60 files and 40 folders against a totalcount
                // of 120 ends the pass, because a local item missing only from a partial list
                // would look deleted on the server.
                if ((fileInfo.Count + folderInfo.Count) != totalcount)
                {
                    
                    // not take updated resulf then leave
                    return "";
                    
                }
                #endregion

                string[] filesPath = null;
                string[] foldersPath = null;

                // The local comparison runs only when the directory exists; otherwise the method
                // goes straight to creating folders and downloading files.
                if (System.IO.Directory.Exists(downloadPath))
                {
                    #region "Compare server and local items, handle local deletion or rename"

                    // Only the top level is listed, because subfolders are handled by the
                    // recursive calls further down.
                    filesPath = System.IO.Directory.GetFiles(downloadPath,"*.*");
                    #region "Compare server and local items, handle local deletion or rename (file)"
                    for (int filesIdx = 0; filesIdx < filesPath.Length; filesIdx++)
                    {
                        // Excluded paths are neither renamed, linked nor deleted.
                        if (isInExcludeList(filesPath[filesIdx], false)) continue;
                        bool foundDisplayName = false;
                        bool foundFileID = false;
                        // An empty FILE_ID means this local file has never been linked to a server
                        // entry.
                        string fileID = getMirrorValue("FILE_ID", filesPath[filesIdx]);
                        string fileRenameTo = "";
                        // Both flags can be set by different server entries: one entry can match
                        // the local name while another matches the stored id.
                        for (int fileInfoIdx = 0; fileInfoIdx <= (fileInfo.Count - 1); fileInfoIdx++)
                        {
                            #region "get matched file info on server"
                            // The local name is put through the same SimpleBase64 encoding the
                            // server uses for display, so the match is an exact, case-sensitive
                            // comparison of encoded text rather than a decode of every server
                            // entry.
                            if (fileInfo.Item(fileInfoIdx).SelectNodes("display").Item(0).InnerText == Obsaza.Utility.SimpleBase64.Encode(System.IO.Path.GetFileName(filesPath[filesIdx])))
                            {
                                foundDisplayName = true;
                            }

                            if (fileInfo.Item(fileInfoIdx).SelectNodes("id").Item(0).InnerText == fileID)
                            {
                                // A rename target is recorded only while no earlier entry has
                                // matched the local name. If a later entry matches the name, the
                                // rename step below still does not run.
                                if (foundDisplayName == false)
                                {
                                    fileRenameTo = Obsaza.Utility.SimpleBase64.Decode(fileInfo.Item(fileInfoIdx).SelectNodes("display").Item(0).InnerText);
                                }
                                foundFileID = true;
                            }
                            #endregion

                            // Name matches and the file was never linked: the server entry's id,
                            // sync time, size and machine name are copied into the mirror, linking
                            // the existing local file without any transfer.
                            if ((foundDisplayName == true) && (fileID == ""))
                            {
                                #region "copy server file info into local mirror"
                                string fileIDToReturn;
                                UInt32 fileTimeForSyncCheckToReturn;
                                Int64 fileSize;
                                string fileMachineName;

                                fileIDToReturn = fileInfo.Item(fileInfoIdx).SelectNodes("id").Item(0).InnerText;
                                // These defaults stand when the attribute block, size or
                                // x-timeforsynccheck value is missing or not numeric.
                                fileTimeForSyncCheckToReturn = 0;
                                fileSize = 0;
                                fileMachineName = "";

                                if (fileInfo.Item(fileInfoIdx).SelectNodes("attribute") != null)
                                {
                                    try
                                    {
                                        fileAttrBlocks = fileInfo.Item(fileInfoIdx).SelectNodes("attribute");
                                        fileSize = Convert.ToInt64(fileInfo.Item(fileInfoIdx).SelectNodes("size").Item(0).InnerText);
                                        // If x-timeforsynccheck is missing or not a number, the
                                        // catch below resets the sync time to 0. fileSize keeps
                                        // any value already parsed.
                                        fileTimeForSyncCheckToReturn = Convert.ToUInt32(fileAttrBlocks.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                        try
                                        {
                                            // The machine name is optional; without it
                                            // fileMachineName stays empty.
                                            fileMachineName = fileAttrBlocks.Item(0).SelectNodes("x-machinename").Item(0).InnerText;
                                        } catch { }
                                    }
                                    catch (Exception)
                                    {
                                        fileTimeForSyncCheckToReturn = 0;
                                    }
                                }

                                debugLog("INFO", "copy server info into local mirror");
                                setMirrorValue("FILE_MODIFIEDTIME", filesPath[filesIdx], Convert.ToString(fileTimeForSyncCheckToReturn));
                                setMirrorValue("FILE_ID", filesPath[filesIdx], fileIDToReturn);
                                setMirrorValue("FILE_LASTPROCESSINGTIME", filesPath[filesIdx], Convert.ToString(DateTime.Now));
                                setMirrorValue("FILE_DEVICE", filesPath[filesIdx], fileMachineName);

                                // check if have to make sync presentatio icon

                                FileInfo LocalFI = new System.IO.FileInfo(filesPath[filesIdx]);
                                // The local last-write time is turned into seconds since
                                // unix_start_time and compared with the server sync time and size.
                                // For example, 5000 seconds and 2048 bytes on both sides gives
                                // "1", and any difference gives "0". TotalSeconds keeps fractions,
                                // so the times agree only when the local write time falls on a
                                // whole second.
                                if (((LocalFI.LastWriteTimeUtc - unix_start_time).TotalSeconds == (double)fileTimeForSyncCheckToReturn) && (LocalFI.Length == fileSize))
                                {
                                    changePresentation(filesPath[filesIdx], "1",false);
                                    // Both branches leave the server loop after the first name
                                    // match that links the file.
                                    break;
                                }
                                else
                                {
                                    changePresentation(filesPath[filesIdx], "0",false);
                                }

                                break;
                                #endregion
                            }
                            else if (foundFileID == true)
                            {
                                // Once both the name and the id have been found, the scan stops.
                                // With only the id found it continues, because the name may match
                                // a later entry.
                                if (foundDisplayName == true)
                                {
                                    break;
                                }
                            }
                            
                        }

                        // 1. 本機的檔名不存在於伺服器，但 fileID 存在，則根據伺服器檔名更新本機檔名
                        if ((foundDisplayName == false))
                        {
                            // The local name is absent but the id is known, so the server side was
                            // renamed. The local file is moved to the decoded server name when
                            // that name passes the character check. A failed move, such as one
                            // onto an existing file, is ignored and the file keeps its old name.
                            if ((foundFileID == true) && (ifContainInvalidChar(fileRenameTo) == false))
                            {
                                try
                                {
                                    string fd = System.IO.Path.GetDirectoryName(filesPath[filesIdx]);
                                    System.IO.File.Move(filesPath[filesIdx], fd + "\\" + fileRenameTo);
                                }
                                catch { }
                            }
                        }


                        // 2. 本機的檔名不存在於伺服器，fileId 亦不存在，則表示該檔案可能在伺服器被刪除。若本機檔案修改時間與上次同步時間相同，則刪除本機檔案
                        if ((foundDisplayName == false) && (foundFileID == false))
                        {
                            System.IO.FileInfo fi;
                            UInt64 modifiedUnixTime;
                            UInt64 modifiedUnixTimeForSyncCheck;

                            fi = new System.IO.FileInfo(filesPath[filesIdx]);
                            modifiedUnixTime = 0;
                            // Convert.ToUInt64 rounds the fractional seconds to the nearest whole
                            // number, with halves going to even: 5000.4 becomes 5000, 5000.6
                            // becomes 5001 and 5000.5 becomes 5000.
                            modifiedUnixTime = System.Convert.ToUInt64((fi.LastWriteTimeUtc - unix_start_time).TotalSeconds);
                            fi = null;

                            modifiedUnixTimeForSyncCheck = 0;
                            try
                            {
                                // An empty or non-numeric mirror time throws inside Convert and is
                                // treated as 0. An unlinked file with no recorded time therefore
                                // never equals its real write time and is kept.
                                modifiedUnixTimeForSyncCheck = Convert.ToUInt64(getMirrorValue("FILE_MODIFIEDTIME", filesPath[filesIdx]));
                            }
                            catch
                            {
                                modifiedUnixTimeForSyncCheck = 0;
                            }


                            // A FILE_NOTSYNC value of "DO_NOT_SYNC_THIS_FILE" protects the file
                            // from deletion below.
                            string dotSync = getMirrorValue("FILE_NOTSYNC", filesPath[filesIdx]);

                            // Deletion is considered only when the local file has not changed
                            // since the last sync. With a mirror time of 5000, a local time of
                            // 5000 makes the file a candidate, while a local time of 5012 counts
                            // as a local edit and the file is kept.
                            if (modifiedUnixTime == modifiedUnixTimeForSyncCheck)
                            {
                                #region "server file deleted after last sync check"
                                try
                                {
                                    // check if this file is not for sync, if yes don't delete this file
                                    if (dotSync != "DO_NOT_SYNC_THIS_FILE")
                                    {
                                        //最新判定
                                        if (checkIfFileOrFolderInCloud("0", fileID, false, getMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(filesPath[filesIdx]))) == 2)
                                        {
                                            debugLog("INFO", "server has no this file, and local file not changed, delete local file:" + filesPath[filesIdx]);

                                            // dropDeleteProcess is raised around the delete, and
                                            // dropSyncFromServer is checked once more immediately
                                            // before it.
                                            dropDeleteProcess = true;
                                            if (dropSyncFromServer == true) return "";
                                            // The file goes to the Recycle Bin instead of being
                                            // removed outright; OnlyErrorDialogs lets Windows show
                                            // a dialog if the delete fails.
                                            Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(filesPath[filesIdx], Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                                            // After a 100 ms pause the file's absence is used to
                                            // judge success.
                                            System.Threading.Thread.Sleep(100);
                                            dropDeleteProcess = false;
                                            // On success every mirror value for the path is
                                            // cleared, so a new file later created under the same
                                            // name starts unlinked rather than inheriting the old
                                            // id and times.
                                            if (!System.IO.File.Exists(filesPath[filesIdx]))
                                            {
                                                debugLog("INFO", "delete local file ok:" + filesPath[filesIdx]);
                                                addHistory("delete:" + filesPath[filesIdx], "OK", false);
                                                setMirrorValue("FILE_ID", filesPath[filesIdx], "");
                                                setMirrorValue("PRESENTATION", filesPath[filesIdx], "");
                                                setMirrorValue("FILE_MODIFIEDTIME", filesPath[filesIdx], "");

                                                setMirrorValue("FILE_STAT", filesPath[filesIdx], "");
                                                setMirrorValue("FILE_STAT2", filesPath[filesIdx], "");
                                                setMirrorValue("FILE_DEVICE", filesPath[filesIdx], "");
                                                setMirrorValue("FILE_LASTPROCESSINGTIME", filesPath[filesIdx], "");
                                                setMirrorValue("FILE_HEADVERSION", filesPath[filesIdx], "");

                                            }
                                            else
                                            {
                                                // If the file is still present, its mirror values
                                                // are left unchanged and the file is reconsidered on
                                                // the next pass.
                                                debugLog("ERROR", "delete local file fail:" + filesPath[filesIdx]);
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
                                    // Any exception during the check or delete resets the flag and
                                    // leaves the file in place.
                                    dropDeleteProcess = false;
                                }
                                #endregion
                            }
                        }
                    }
                    #endregion

                    #region "Compare server and local items, handle local deletion or rename (folder)"
                    // Subfolders of this level only; their contents are handled when the recursion
                    // reaches them.
                    foldersPath = System.IO.Directory.GetDirectories(downloadPath, "*");
                    for (int foldersIdx = 0; foldersIdx < foldersPath.Length; foldersIdx++)
                    {
                        if (isInExcludeList(foldersPath[foldersIdx], false)) continue;
                        bool foundDisplayName = false;
                        bool foundFolderID = false;
                        string folderID = getMirrorValue("FOLDER_ID", foldersPath[foldersIdx]);
                        string folderRenameTo = "";
                        for (int folderInfoIdx = 0; folderInfoIdx <= (folderInfo.Count - 1); folderInfoIdx++)
                        {
                            // Unlike the file loop, a name match ends the scan at once. An id
                            // match from an earlier entry can still be set, but with the name
                            // found neither rename nor delete happens.
                            if (folderInfo.Item(folderInfoIdx).SelectNodes("display").Item(0).InnerText == Obsaza.Utility.SimpleBase64.Encode(System.IO.Path.GetFileName(foldersPath[foldersIdx])))
                            {
                                foundDisplayName = true;
                                break;
                            }

                            if (folderInfo.Item(folderInfoIdx).SelectNodes("id").Item(0).InnerText == folderID)
                            {
                                if (foundDisplayName == false)
                                {
                                    folderRenameTo = Obsaza.Utility.SimpleBase64.Decode(folderInfo.Item(folderInfoIdx).SelectNodes("display").Item(0).InnerText);
                                }
                                foundFolderID = true;
                            }

                            if (foundFolderID == true)
                            {
                                if (foundDisplayName == true)
                                {
                                    break;
                                }
                            }

                            
                        }

                        // 1. 本機的資料夾名稱不存在於伺服器，但 folderID 存在，則根據伺服器名稱更新本機資料夾名稱
                        if ((foundDisplayName == false))
                        {
                            // The folder name is gone but its id is still on the server, so the
                            // local folder is moved to the decoded server name. A failed move is
                            // ignored.
                            if ((foundFolderID == true) && (ifContainInvalidChar(folderRenameTo) == false))
                            {
                                try
                                {
                                    string fd = System.IO.Path.GetDirectoryName(foldersPath[foldersIdx]);
                                    System.IO.Directory.Move(foldersPath[foldersIdx], fd + "\\" + folderRenameTo);
                                }
                                catch { }
                            }
                        }

                        if ((foundDisplayName == false) && (foundFolderID == false))
                        {
                            
                            try
                            {
                                // Only folders that were linked before, with a non-empty
                                // FOLDER_ID, are candidates for deletion; an unlinked local folder
                                // is kept. No modification-time test applies to folders.
                                if (getMirrorValue("FOLDER_ID", foldersPath[foldersIdx]) != "")
                                {
                                    //最新判定
                                    if (checkIfFileOrFolderInCloud("1", folderID, false, getMirrorValue("FOLDER_ID", System.IO.Path.GetDirectoryName(foldersPath[foldersIdx]))) == 2)
                                    {
                                        debugLog("INFO", "server has no this folder, delete local folder:" + foldersPath[foldersIdx]);
                                        dropDeleteProcess = true;
                                        if (dropSyncFromServer == true) return "";

                                        // The whole folder, including its contents, goes to the
                                        // Recycle Bin, and the flags follow the same order as in
                                        // the file case.
                                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(foldersPath[foldersIdx], Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                                        System.Threading.Thread.Sleep(100);
                                        dropDeleteProcess = false;

                                        if (!System.IO.Directory.Exists(foldersPath[foldersIdx]))
                                        {
                                            debugLog("INFO", "delete folder:" + foldersPath[foldersIdx] + " OK");

                                            addHistory("delete folder:" + foldersPath[foldersIdx], "OK", false);
                                            // After a confirmed delete, only the folder's own
                                            // FOLDER_ID and PRESENTATION values are cleared.
                                            setMirrorValue("FOLDER_ID", foldersPath[foldersIdx], "");
                                            setMirrorValue("PRESENTATION", foldersPath[foldersIdx], "");
                                        }
                                        else
                                        {
                                            debugLog("ERROR", "delete folder fail:" + foldersPath[foldersIdx] + " OK");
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
                    #endregion

                    #endregion
                }
                // The local listings are no longer needed; the next two phases work from the
                // server entries alone.
                filesPath = null;
                foldersPath = null;

                #region "Make server and local consistent (folder)"
                
                // Subfolder creation and recursion are skipped when downloadPath lies under the
                // local path of the special folder displayed as BIGPACKER. The prefix comparison
                // ignores case. Only the first list entry with that display name is consulted, and
                // files at this level are still processed.
                bool isInSpecialList = false;

                for (int specialIdx = 0; specialIdx < specialFolderListCount; specialIdx++)
                {
                    if (specialFolderDisplayList[specialIdx] == "BIGPACKER")
                    {
                        if (downloadPath.ToLower().StartsWith(specialFolderLocalPathList[specialIdx].ToLower()))
                        {
                            isInSpecialList = true;
                            break;
                        }
                        break;
                    }
                    
                }


                if (isInSpecialList == false)
                {
                    #region "download down folders to local machine"
                    for (int foldersIdx = 0; foldersIdx <= (folderInfo.Count - 1); foldersIdx++)
                    {
                        try
                        {
                            // Both settings are read again for every entry, so turning backup off
                            // or disabling sync stops the pass between folders.
                            if ((getBackupEnable() == "0") || (getDisableSync() == "1"))
                            {
                                return "";
                            }
                            // Names that are "..", or that contain a path separator or another
                            // reserved character, are skipped, so a server name cannot place a
                            // folder outside downloadPath.
                            if (ifContainInvalidChar(Obsaza.Utility.SimpleBase64.Decode(folderInfo.Item(foldersIdx).SelectNodes("display").Item(0).InnerText)) == true)
                            {
                                debugLog("INFO", "Contain invalid char, skip this download:" + Obsaza.Utility.SimpleBase64.Decode(folderInfo.Item(foldersIdx).SelectNodes("display").Item(0).InnerText));
                                continue;
                            }
                            string downloadFolderName = downloadPath + "\\" + Obsaza.Utility.SimpleBase64.Decode(folderInfo.Item(foldersIdx).SelectNodes("display").Item(0).InnerText);
                            // The full path is cut to its first 247 characters. The shortened path
                            // is used both on disk and as the mirror key.
                            if (downloadFolderName.Length > 247)
                            {
                                downloadFolderName = downloadFolderName.Substring(0, 247);
                            }
                            string folderID = folderInfo.Item(foldersIdx).SelectNodes("id").Item(0).InnerText;
                            string folderIDMirror = getMirrorValue("FOLDER_ID", downloadFolderName);
                            // The folder is new only when it is neither on disk nor linked in the
                            // mirror. It is created, linked and marked with presentation "1"
                            // before the recursive call fills it.
                            if ((System.IO.Directory.Exists(downloadFolderName) == false) && (folderIDMirror == ""))
                            {
                                // The server's attribute text for the folder is fetched before
                                // creation. A network error is logged, but the folder is still
                                // created, unhidden, because "NETWORK_ERROR" does not contain
                                // "hidden".
                                string Attributes = getFolderAttr(System.IO.Path.GetFileName(downloadFolderName), stringID);
                                System.IO.Directory.CreateDirectory(downloadFolderName);

                                if (Attributes == "NETWORK_ERROR")
                                {
                                    debugLog("Error", "getFolerAttr() in downloadFolder(): Network error.");
                                }

                                if (Attributes.IndexOf("hidden") != -1)
                                {
                                    DirectoryInfo di;
                                    di = new DirectoryInfo(downloadFolderName);
                                    // Assigning Hidden replaces the folder's attribute set with
                                    // Hidden alone.
                                    di.Attributes = FileAttributes.Hidden;
                                    di = null;

                                }

                                

                                setMirrorValue("FOLDER_ID", downloadFolderName, folderID);
                                setMirrorValue("PRESENTATION", downloadFolderName, "1");
                                // Recursion uses the local path and the server id just linked.
                                downloadFolder(downloadFolderName, folderID);
                            }
                            else
                            {
                                // The folder is linked but missing on disk, so it was deleted
                                // locally. The deletion is sent to the server and the mirror
                                // cleared, unless dropSyncFromServer was raised.
                                if (System.IO.Directory.Exists(downloadFolderName) == false)
                                {
                                    if (dropSyncFromServer == true) return "";
                                    deleteFolderFile("FOLDER", folderID,false);
                                    setMirrorValue("FOLDER_ID", downloadFolderName, "");
                                    setMirrorValue("PRESENTATION", downloadFolderName, "");
                                    continue;
                                }
                                // The folder exists, or is linked and present, so its contents are
                                // reconciled by recursion.
                                downloadFolder(downloadFolderName, folderID);
                            }
                                    
                        }
                        catch (Exception ex)
                        {
                            // A failure on one folder is logged with its decoded name, and the
                            // loop moves on to the next folder.
                            debugLog("ERROR", "DownloadFolder Error, folders, folder:" + downloadPath + "\\" + Obsaza.Utility.SimpleBase64.Decode(folderInfo.Item(foldersIdx).SelectNodes("display").Item(0).InnerText) + " message=" + ex.Message + "stack=" + ex.StackTrace);
                        }
                    }
                    #endregion
                }
                #endregion

                #region "download down files to local machine"
                for (int fileInforIdx = 0; fileInforIdx <= (fileInfo.Count - 1); fileInforIdx++)
                {
                    try
                    {
                        // As with folders, the settings are read again for every file, so a change
                        // stops the pass between files.
                        if ((getBackupEnable() == "0") || (getDisableSync() == "1"))
                        {
                            return "";
                        }
                        // Entries whose decoded display name is empty are skipped before any path
                        // is built.
                        if (Obsaza.Utility.SimpleBase64.Decode(fileInfo.Item(fileInforIdx).SelectNodes("display").Item(0).InnerText) == "") continue;
                        
                        string createdTime =  fileInfo.Item(fileInforIdx).SelectNodes("createdtime").Item(0).InnerText;
                        string downloadFileName = downloadPath + "\\" + Obsaza.Utility.SimpleBase64.Decode(fileInfo.Item(fileInforIdx).SelectNodes("display").Item(0).InnerText);
                        string showDisplay = Obsaza.Utility.SimpleBase64.Decode(fileInfo.Item(fileInforIdx).SelectNodes("display").Item(0).InnerText);

                        // Server entries whose display name contains "(virus infected)" are never
                        // downloaded.
                        if (showDisplay.IndexOf("(virus infected)") != -1)
                        {
                            debugLog("INFO", "Virus infected, skip this download:" + showDisplay);
                            continue;
                        }
                        if (ifContainInvalidChar(showDisplay) == true)
                        {
                            debugLog("INFO", "Contain invalid char, skip this download:" + showDisplay);
                            continue;
                        }

                        // These defaults stand when the entry has no usable attribute block: sync
                        // time 0, size 0, and empty machine name and finfo.
                        string fileID = fileInfo.Item(fileInforIdx).SelectNodes("id").Item(0).InnerText;
                        UInt32 fileTimeForSyncCheck = 0;
                        Int64 fileSize = 0;
                        string fileMachineName = "";
                        string fileTS = "";

                        if (fileInfo.Item(fileInforIdx).SelectNodes("attribute") != null)
                        {
                            try
                            {
                                fileAttrBlocks = fileInfo.Item(fileInforIdx).SelectNodes("attribute");
                                fileSize = Convert.ToInt64(fileInfo.Item(fileInforIdx).SelectNodes("size").Item(0).InnerText);
                                fileTimeForSyncCheck = Convert.ToUInt32(fileAttrBlocks.Item(0).SelectNodes("x-timeforsynccheck").Item(0).InnerText);
                                try
                                {
                                    // The finfo text is optional and is passed through to
                                    // downloadFile unchanged.
                                    fileTS = fileAttrBlocks.Item(0).SelectNodes("finfo").Item(0).InnerText;
                                }
                                catch
                                {
                                    fileTS = "";
                                }
                                try
                                {
                                    fileMachineName = fileAttrBlocks.Item(0).SelectNodes("x-machinename").Item(0).InnerText;
                                }
                                catch { }
                            }
                            catch (Exception)
                            {
                                // A missing or non-numeric sync time resets to 0, which the steps
                                // below treat as "server has no sync time yet".
                                fileTimeForSyncCheck = 0;
                            }
                        }
                        // The local path and its mirror link pick one of four cases: not on disk
                        // and unlinked, missing but linked, on disk and unlinked, or on disk and
                        // linked.
                        string fileIDMirror = getMirrorValue("FILE_ID", downloadFileName);
                        // Not on disk and never linked: this is a new server file, so it is
                        // downloaded with the server's sync time, size, machine name, finfo and
                        // created time.
                        if ((System.IO.File.Exists(downloadFileName) == false) && (fileIDMirror == ""))
                        {
                            debugLog("INFO", "server has a new file, and local has no mirror info, download this file:" + downloadFileName + ", fileid = " + fileID);
                            downloadFile(downloadFileName, fileID, fileTimeForSyncCheck, false, stringID, fileMachineName, fileSize,fileTS,createdTime);

                            // 2013 - 03 - 21 add: after download , update timeforsynccheck to the server
                            if (fileTimeForSyncCheck==0)
                            {
                                // sync is a class-level member, reassigned here to the freshly
                                // downloaded file.
                                sync = new System.IO.FileInfo(downloadFileName);
                                ulong sync_final = 0;
                                try
                                {
                                    // If the file is missing after the download, its placeholder
                                    // write time gives a negative span, Convert throws
                                    // OverflowException, and sync_final stays 0.
                                    sync_final = Convert.ToUInt64((sync.LastWriteTimeUtc - unix_start_time).TotalSeconds);
                                    Convert.ToInt32(sync.Length);
                                }
                                catch
                                {
                                }

                                // The entry's attribute block is read again, and its inner XML is
                                // used as the child list that the new x-timeforsynccheck value is
                                // spliced into.
                                fileAttrBlocks = fileInfo.Item(fileInforIdx).SelectNodes("attribute");
                                string attrNewMachine = "";
                                if (fileAttrBlocks.Item(0) != null)
                                {
                                    attrNewMachine = fileAttrBlocks.Item(0).InnerXml;
                                }

                                // Without an existing tag, the value is appended after the other
                                // children. For example, "<finfo>a</finfo>" becomes
                                // "<attribute><finfo>a</finfo><x-timeforsynccheck>5000</x-timeforsynccheck></attribute>".
                                int tfss = attrNewMachine.IndexOf("<x-timeforsynccheck>");
                                if (tfss == -1)
                                {
                                    // add x-timeforsynccheck
                                    attrNewMachine = "<attribute>" + attrNewMachine;
                                    attrNewMachine += "<x-timeforsynccheck>";
                                    attrNewMachine += sync_final.ToString();
                                    attrNewMachine += "</x-timeforsynccheck>";
                                    attrNewMachine += "</attribute>";

                                    // The attribute block is wrapped in an updateattribute request
                                    // addressed by the file id and carrying the current token and
                                    // scrip.
                                    attrNewMachine = "<updateattribute><token>" + tokenString
                                                            + "</token><scrip>" + etagString
                                                            + "</scrip><userid>" + userID
                                                            + "</userid><fileid>" + fileID + "</fileid>"
                                                            + attrNewMachine +
                                                             "</updateattribute>";

                                    // The reply is not checked, so a failed update is only visible
                                    // on the next pass as a sync time still 0.
                                    postData(infoRelayURL + "/file/updateattribute/", attrNewMachine, false);
                                    debugLog("INFO", "add sync time to server file:" + downloadFileName + ", fileid = " + fileID);
                                }
                                else
                                {
                                    // update x-timeforsynccheck
                                    int tfse = attrNewMachine.IndexOf("</x-timeforsynccheck>");
                                    // oldParm starts at the closing tag, so the old value is
                                    // dropped while everything after it is kept. For example,
                                    // "<finfo>a</finfo><x-timeforsynccheck>0</x-timeforsynccheck>"
                                    // becomes
                                    // "<attribute><finfo>a</finfo><x-timeforsynccheck>5000</x-timeforsynccheck></attribute>".
                                    string oldParm = attrNewMachine.Substring(tfse);
                                    attrNewMachine = attrNewMachine.Substring(0, tfss);
                                    attrNewMachine += "<x-timeforsynccheck>";
                                    attrNewMachine += sync_final.ToString();
                                    attrNewMachine = "<attribute>" + attrNewMachine;
                                    attrNewMachine += oldParm;
                                    attrNewMachine += "</attribute>";

                                    attrNewMachine = "<updateattribute><token>" + tokenString
                                                            + "</token><scrip>" + etagString
                                                            + "</scrip><userid>" + userID
                                                            + "</userid><fileid>" + fileID + "</fileid>"
                                                            + attrNewMachine +
                                                             "</updateattribute>";

                                    postData(infoRelayURL + "/file/updateattribute/", attrNewMachine, false);
                                    debugLog("INFO", "update sync time to server file:" + downloadFileName + ", fileid = " + fileID);
                                }

                            }
                            // A freshly downloaded file goes through no further comparison in this
                            // pass.
                            continue;
                        }

                        UInt64 fileAttrForSyncCheckMirror = 0;
                        try
                        {
                            // An empty mirror time throws inside Convert and leaves 0.
                            fileAttrForSyncCheckMirror = Convert.ToUInt64(getMirrorValue("FILE_MODIFIEDTIME", downloadFileName));
                        }
                        catch
                        {

                        }
                       
                        FileInfo fi;
                        UInt64 fileAttrForSyncCheck = 0;
                        int lenDiff;

                        fi = new System.IO.FileInfo(downloadFileName);
                        lenDiff = 0;
                        fileAttrForSyncCheck = 0;

                        try
                        {
                            fileAttrForSyncCheck = Convert.ToUInt64((fi.LastWriteTimeUtc - unix_start_time).TotalSeconds);
                            // The time is assigned before the length conversion. For a file longer
                            // than Int32.MaxValue bytes the length throws but the time survives,
                            // and lenDiff stays 0.
                            lenDiff = Convert.ToInt32(fi.Length);
                        }
                        catch
                        {
                        }

                        // Linked but missing on disk means the user deleted the file locally. The
                        // deletion is sent to the server and the file's mirror values are cleared,
                        // unless dropSyncFromServer was raised.
                        if ((System.IO.File.Exists(downloadFileName) == false) && (fileIDMirror != ""))
                        {
                            debugLog("INFO", "server has a new file, local has no this file, but local has mirror info, delete server file:" + downloadFileName + ", fileid = " + fileID);

                            if (dropSyncFromServer == true) return "";
                            deleteFolderFile("FILE", fileID,false);
                            setMirrorValue("FILE_ID", downloadFileName, "");
                            setMirrorValue("PRESENTATION", downloadFileName, "");
                            setMirrorValue("FILE_MODIFIEDTIME", downloadFileName, "");
                            setMirrorValue("FILE_STAT", downloadFileName, "");
                            setMirrorValue("FILE_STAT2", downloadFileName, "");
                            setMirrorValue("FILE_DEVICE", downloadFileName, "");
                            setMirrorValue("FILE_LASTPROCESSINGTIME", downloadFileName, "");
                            continue;
                            
                        }
                        else if ((System.IO.File.Exists(downloadFileName) == true) && (fileIDMirror == ""))
                        {
                            // On disk but never linked: nothing is transferred or linked here;
                            // both branches only log and move on.
                            if (fileAttrForSyncCheck < fileTimeForSyncCheck)
                            {
                                debugLog("INFO", "server has file, but server has newer version, server file will be updated:" + downloadFileName + ", fileid = " + fileID);
                            }
                            else
                            {
                                debugLog("INFO", "server has file, but local has newer version, server file will be updated:" + downloadFileName + ", fileid = " + fileID);
                            }
                            continue;
                        }
                        else if ((System.IO.File.Exists(downloadFileName) == true) && (fileIDMirror != ""))
                        {

                            // Linked file whose server entry has no sync time: the file is
                            // downloaded again, and a sync time is then written back to the
                            // server. The value sent is fileAttrForSyncCheck, the local time read
                            // before this download.
                            if (fileTimeForSyncCheck == 0)
                            {
                                // 20130403 load from old BriveriaWS client
                                downloadFile(downloadFileName, fileID, fileTimeForSyncCheck, false, stringID, fileMachineName, fileSize, fileTS, createdTime);
                                fileAttrBlocks = fileInfo.Item(fileInforIdx).SelectNodes("attribute");
                                string attrNewMachine = "";
                                try
                                {
                                    // With no attribute block, Item(0) is null and the catch
                                    // leaves an empty string. The add branch then sends an
                                    // attribute block holding only the new x-timeforsynccheck.
                                    attrNewMachine = fileAttrBlocks.Item(0).InnerXml;
                                }
                                catch
                                {

                                }

                                int tfss = attrNewMachine.IndexOf("<x-timeforsynccheck>");
                                if (tfss == -1)
                                {
                                    // add x-timeforsynccheck
                                    attrNewMachine = "<attribute>" + attrNewMachine;
                                    attrNewMachine += "<x-timeforsynccheck>";
                                    attrNewMachine += fileAttrForSyncCheck.ToString();
                                    attrNewMachine += "</x-timeforsynccheck>";
                                    attrNewMachine += "</attribute>";
                                    attrNewMachine = "<updateattribute><token>" + tokenString
                                                            + "</token><scrip>" + etagString
                                                            + "</scrip><userid>" + userID
                                                            + "</userid><fileid>" + fileID + "</fileid>"
                                                            + attrNewMachine +
                                                             "</updateattribute>";
                                    postData(infoRelayURL + "/file/updateattribute/", attrNewMachine, false);
                                    debugLog("INFO", "add sync time to server file:" + downloadFileName + ", fileid = " + fileID);
                                }
                                else
                                {
                                    // update x-timeforsynccheck
                                    int tfse = attrNewMachine.IndexOf("</x-timeforsynccheck>");
                                    string oldParm = attrNewMachine.Substring(tfse);
                                    attrNewMachine = attrNewMachine.Substring(0, tfss);
                                    attrNewMachine += "<x-timeforsynccheck>";
                                    attrNewMachine += fileAttrForSyncCheck.ToString();
                                    attrNewMachine = "<attribute>" + attrNewMachine;
                                    attrNewMachine += oldParm;
                                    attrNewMachine += "</attribute>";

                                    attrNewMachine = "<updateattribute><token>" + tokenString
                                                            + "</token><scrip>" + etagString
                                                            + "</scrip><userid>" + userID
                                                            + "</userid><fileid>" + fileID + "</fileid>"
                                                            + attrNewMachine +
                                                             "</updateattribute>";

                                    postData(infoRelayURL + "/file/updateattribute/", attrNewMachine, false);
                                    debugLog("INFO", "update sync time to server file:" + downloadFileName + ", fileid = " + fileID);
                                }
                                continue;
                            }

                            // The server is consulted only when the local file is unchanged since
                            // the last sync, meaning the local time equals the mirror time. For
                            // example, with mirror and local both at 5000, a server time of 5300
                            // triggers a download, 4800 clears the mirror time, and 5000 does
                            // nothing. A local time of 5020 skips the block entirely.
                            if (fileAttrForSyncCheck == fileAttrForSyncCheckMirror)
                            {
                                if (fileAttrForSyncCheckMirror != fileTimeForSyncCheck)
                                {
                                    if (fileAttrForSyncCheckMirror < fileTimeForSyncCheck)
                                    {
                                        // server version is newer
                                        debugLog("INFO", "server has a new file, local has the file, server time > local time, download this file:" + downloadFileName + ", fileid = " + fileID);
                                        downloadFile(downloadFileName, fileID, fileTimeForSyncCheck, false, stringID, fileMachineName, fileSize, fileTS, createdTime);
                                    }
                                    else
                                    {
                                        if (fileAttrForSyncCheckMirror > fileTimeForSyncCheck)
                                        {
                                            // An emptied mirror time reads as 0 on the next pass.
                                            // The equality check above then fails for any real
                                            // write time, so the file is left alone from then on.
                                            setMirrorValue("FILE_MODIFIEDTIME", downloadFileName, "");
                                        }
                                    }

                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure on one file is logged with its decoded name, and the loop
                        // continues with the next entry.
                        debugLog("ERROR", "DownloadFolder Error, files, file:" + downloadPath + "\\" + Obsaza.Utility.SimpleBase64.Decode(fileInfo.Item(fileInforIdx).SelectNodes("display").Item(0).InnerText) + " message=" + ex.Message + "stack=" + ex.StackTrace);
                    }
                }

                #endregion

                #region " release "
                // The node lists are dropped once both phases are done.
                fileInfo = null;
                folderInfo = null;

                #endregion

                return "";

            }
            catch
            {
                // Reached when the browse reply cannot be parsed or lacks an expected element;
                // nothing is logged beyond this line.
                debugLog("ERROR", "downloadFolder: Unexpected Error.");
                return "";
            }
        }
        #endregion

        #region "Folder & File related" "Folder & File related" "Folder & File related" "Folder & File related" "Folder & File related"

        /// <summary>
        /// Renames a server item by id. type "FOLDER" posts to the folder endpoint and any other
        /// value to the file endpoint. The new name is sent in SimpleBase64 encoding with
        /// isencrypted and issharing fixed at 0. Returns "" without a token, "0" on success, "218"
        /// for that status, and "999" for every other reply. Unlike the lookups below, the reply's
        /// scrip is not stored.
        /// </summary>
        public string renameFolderFile(string type, string name, string currentID, bool isBackup)
        {
            if (tokenString == "")
            {
                return "";
            }

            if (etagString == "") etagString = "system.new";


            XmlDocument xmlDoc = new XmlDocument();
            string sendContent, result;
            string computerseq;

            // Only backup renames add the computerseq element, and isBackup is also passed through
            // to postData.
            if (isBackup == true)
            {
                computerseq = "<computerseq>" + ComputerSeq + "</computerseq>";
            }
            else
            {
                computerseq = "";
            }


            sendContent = "<rename><token>" + tokenString +
                          "</token><scrip>" + etagString + "</scrip>" +
                          "<userid>" + userID + "</userid>" + 
                          computerseq +
                          "<id>" + currentID + "</id><display>" +
                          Obsaza.Utility.SimpleBase64.Encode(name) + "</display><isencrypted>0</isencrypted><issharing>0</issharing></rename>";

            if (type == "FOLDER")
            {
                result = postData(infoRelayURL + "/folder/rename/", sendContent,isBackup);
            }
            else
            {
                result = postData(infoRelayURL + "/file/rename/", sendContent,isBackup);
            }

            // Status 0 is tested first, so a reply containing both status texts counts as success.
            if (result.IndexOf("<status>0</status>") != -1)
            {
                return "0";
            }
            else if (result.IndexOf("<status>218</status>") != -1)
            {
                return "218";
            }
            else
            {
                return "999";
            }

        }

        /// <summary>
        /// Returns true for exactly "..", or for a name containing any of \ / : * ? " &lt; &gt; |.
        /// For example, "a:b" and "x/y" are rejected, while "." and "..x" pass. Callers use it to
        /// keep server names from producing paths outside the target folder or names Windows
        /// refuses.
        /// </summary>
        private bool ifContainInvalidChar(string path)
        {
            if (path == "..") return true;
            if (path.Contains("\\") == true) return true;
            if (path.Contains("/") == true) return true;
            if (path.Contains(":") == true) return true;
            if (path.Contains("*") == true) return true;
            if (path.Contains("?") == true) return true;
            if (path.Contains("\"") == true) return true;
            if (path.Contains("<") == true) return true;
            if (path.Contains(">") == true) return true;
            if (path.Contains("|") == true) return true;
            return false;
        }
        /// <summary>
        /// Looks up a folder named currentFolderName under parentFolderID and returns the text of
        /// its attribute/finfo element. It returns "NETWORK_ERROR" for status 999 and "" for status
        /// 2, any other non-zero status, or an unparsable reply. Unlike getFileAttr, it does not
        /// check for an empty token first.
        /// </summary>
        public string getFolderAttr(string currentFolderName, string parentFolderID)
        {
            string tmKey;
            string sendContent, result;
            string fileAttr = "";
            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList xmlNodeList;
            string rFinfo;

            sendContent = "<propfind><token>" + tokenString +
                            "</token><scrip>" + etagString + "</scrip>" +
                            "<userid>" + userID + "</userid><parent>" + parentFolderID + "</parent>" +
                            "<find>" + Obsaza.Utility.SimpleBase64.Encode(currentFolderName) + "</find><type>system.folder</type></propfind>";


            result = postData(infoRelayURL + "/find/propfind/", sendContent, true);

            // Status 2 clears the token through setToken. Callers that test tokenString for an
            // empty value, such as downloadFolder, then do nothing until a new token is set.
            if (result.IndexOf("<status>2</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: Invalid username / password.");
                setToken("");
                xmlDoc = null;
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getCurrentFolderID: Network error.");
                xmlDoc = null;
                return "NETWORK_ERROR";
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                debugLog("Error", "getCurrentFolderID: Unexcepted result.");
                xmlDoc = null;
                return "";
            }


            try
            {
                xmlDoc.LoadXml(result);
                xmlNodeList = xmlDoc.SelectNodes("propfind");
                // The reply's scrip replaces etagString before the attribute is read, so the next
                // request sends it even if finfo turns out to be missing.
                etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                string rType;
                rType = xmlNodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                tmKey = Convert.ToString(Convert.ToUInt32((DateTime.UtcNow - unix_start_time).TotalSeconds));
                // A reply without attribute or finfo throws here, and the catch returns "".
                rFinfo = xmlNodeList.Item(0).SelectNodes("attribute").Item(0).SelectNodes("finfo").Item(0).InnerText;
                fileAttr = rFinfo;
            }
            catch
            {
                debugLog("Error", "getFolderAttr: Invalid XML.");
                xmlDoc = null;
                return "";
            }

            
            return fileAttr;
        }
        /// <summary>
        /// Same lookup as getFolderAttr, but for a file under the folder id currentFolderID: it
        /// returns the finfo text, "NETWORK_ERROR", or "". With no token it returns "" without
        /// posting, and status 2 clears tokenString directly.
        /// </summary>
        public string getFileAttr(string currentFolderID, string currentFileName)
        {
            if (tokenString == "")
            {
                return "";
            }

            if (etagString == "") etagString = "system.new";
            string sendContent, result;
            string fileAttr = "";
            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList xmlNodeList;
            string rFinfo;
            sendContent = "<propfind><token>" + tokenString +
                                   "</token><scrip>" + etagString + "</scrip>" +
                                  "<userid>" + userID + "</userid><parent>" + currentFolderID + "</parent>" +
                                       "<find>" + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";


            result = postData(infoRelayURL + "/find/propfind/", sendContent, true);

            // Status 2 is tested before 999 and before the status 0 check, so an authentication
            // failure is never reported as a network error.
            if (result.IndexOf("<status>2</status>") != -1)
            {
                tokenString = "";
                xmlDoc = null;
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                debugLog("Error", "getFileAttr(): Network Error.");
                xmlDoc = null;
                return "NETWORK_ERROR";
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return "";
            }

            try
            {
                xmlDoc.LoadXml(result);
                xmlNodeList = xmlDoc.SelectNodes("propfind");
                // The scrip is stored before finfo is read; a missing finfo leaves the new scrip
                // in place and returns "".
                etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                string rType;
                rType = xmlNodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                rFinfo = xmlNodeList.Item(0).SelectNodes("attribute").Item(0).SelectNodes("finfo").Item(0).InnerText;
                fileAttr = rFinfo;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
                fileAttr = "";

            }

            return fileAttr;
        }
        /// <summary>
        /// Looks up a file by name under currentFolderID and returns the server's id element,
        /// "NETWORK_ERROR" for status 999, or "" for no token, status 2 (which also clears
        /// tokenString), any other non-zero status, or an unparsable reply.
        /// </summary>
        public string getCurrentFileID(string currentFolderID, string currentFileName)
        {
            if (tokenString == "")
            {
                return "";
            }

            if (etagString == "") etagString = "system.new";
            string sendContent, result;
            string fileID = "";
            XmlDocument xmlDoc = new XmlDocument();
            XmlNodeList xmlNodeList;
            string rFinfo;
            sendContent = "<propfind><token>" + tokenString +
                                   "</token><scrip>" + etagString + "</scrip>" +
                                  "<userid>" + userID + "</userid><parent>" + currentFolderID + "</parent>" +
                                       "<find>" + Obsaza.Utility.SimpleBase64.Encode(currentFileName) + "</find><type>system.file</type></propfind>";


            result = postData(infoRelayURL + "/find/propfind/", sendContent, true);

            if (result.IndexOf("<status>2</status>") != -1)
            {
                tokenString = "";
                xmlDoc = null;
                return "";
            }
            else if (result.IndexOf("<status>999</status>") != -1)
            {
                xmlDoc = null;
                return "NETWORK_ERROR";
            }
            else if (result.IndexOf("<status>0</status>") == -1)
            {
                xmlDoc = null;
                return "";
            }

            try
            {
                xmlDoc.LoadXml(result);
                xmlNodeList = xmlDoc.SelectNodes("propfind");
                etagString = xmlNodeList.Item(0).SelectNodes("scrip").Item(0).InnerText;
                string rType;
                rType = xmlNodeList.Item(0).SelectNodes("type").Item(0).InnerText;
                // The result comes from the id element rather than finfo, which is the only
                // difference from getFileAttr.
                rFinfo = xmlNodeList.Item(0).SelectNodes("id").Item(0).InnerText;
                fileID = rFinfo;
            }
            catch
            {
                debugLog("ERROR", "getCurrentFileID: Invalid XML.");
               fileID = "";

            }

            return fileID;
        }
        #endregion





    }
}
