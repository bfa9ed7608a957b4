// Stand-in storage service, part two: the folders and files of an account, as the engine syncs
// them. Entries are real folders and files under storage/<id>; besides the files of
// StorageService.cs it keeps, in the data folder:
//   accounts/<id>.attr  "<id><TAB><head version><TAB><attribute XML>" for every entry given
//                       attributes (the last line of an id counts); a file's x-timeforsynccheck
//                       is its last write time, which an upload or updateattribute sets
//   transactions/<tx>.txt, .data  an upload in progress and the bytes received so far (a call
//                       whose body is cut short adds none); a backup's
//                       differential upload (file/allocate) starts from the file's bytes and
//                       takes 16 KiB blocks (file/trunk) whose CRC-32 must match, until the final one
// Every folder at the top of the sync root has a change sequence: "0" while it is empty, else a
// hash of its tree.
// A name that Windows cannot hold gets 213. Plan limits on upload: maxfilesize= (MB) in the
// account gives 221 for a larger file, a full capacity 224, a past expire date 226. A file that
// arrives with the wrong size, checksum or block CRC gets 999.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace StorageService
{
    static partial class Program
    {
        static readonly DateTime UnixStart = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        static XElement HandleFiles(string path, XElement r)
        {
            string user = TokenUser(r);
            if (user == null) return path.StartsWith("/member/") ? null : Answer(r, "2");
            string scrip = (string)r.Element("scrip") ?? "system.new";
            switch (path)
            {
                case "/folder/setchangeseq/":
                    if (EntryPath(user, (string)r.Element("folderid")) == null) return Answer(r, "218");
                    return Answer(r, "0", new XElement("scrip", scrip));
                case "/folder/getallchangeseq/":
                    {
                        string interval;
                        if (!LoadAccount(user).TryGetValue("syncinterval", out interval)) interval = "30";
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("syncinterval", interval),
                            new DirectoryInfo(Path.Combine(Storage(user), "sync")).GetDirectories().Select(d => new XElement("syncfolder",
                                new XElement("folderid", EntryId(user, Path.Combine("sync", d.Name))), new XElement("changeseq", ChangeSeq(d.FullName)))));
                    }
                case "/folder/browse/":
                    {
                        string folder = EntryPath(user, (string)r.Element("folderid"));
                        if (folder == null || !Directory.Exists(Path.Combine(Storage(user), folder))) return Answer(r, "218");
                        var dir = new DirectoryInfo(Path.Combine(Storage(user), folder));
                        var folders = dir.GetDirectories().Select(d => new XElement("folder",
                            new XElement("id", EntryId(user, Path.Combine(folder, d.Name))), new XElement("display", Base64(d.Name)))).ToList();
                        var files = dir.GetFiles().Select(f =>
                        {
                            string id = EntryId(user, Path.Combine(folder, f.Name));
                            return new XElement("file", new XElement("id", id), new XElement("display", Base64(f.Name)),
                                new XElement("size", f.Length), new XElement("createdtime", UnixTime(f.LastWriteTimeUtc)), EntryAttribute(user, id, f.FullName));
                        }).ToList();
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("page", new XElement("totalcount", folders.Count + files.Count)), folders, files);
                    }
                case "/folder/create/":
                    {
                        string parent = EntryPath(user, (string)r.Element("parent"));
                        if (parent == null || !Directory.Exists(Path.Combine(Storage(user), parent))) return Answer(r, "218");
                        string name = Name((string)r.Element("display"));
                        if (name == null) return Answer(r, "213");
                        string full = Path.Combine(Storage(user), parent, name);
                        if (Directory.Exists(full) || File.Exists(full)) return Answer(r, "214");
                        Repoint(user, Path.Combine(parent, name), "");
                        Directory.CreateDirectory(full);
                        string id = EntryId(user, Path.Combine(parent, name));
                        SetAttribute(user, id, true, r.Element("attribute"));
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("id", id));
                    }
                case "/folder/remove/":
                case "/file/remove/":
                    {
                        string entry = EntryPath(user, (string)r.Element("id"));
                        string full = entry == null ? null : Path.Combine(Storage(user), entry);
                        if (full != null && path == "/folder/remove/" && Directory.Exists(full)) Directory.Delete(full, true);
                        else if (full != null && path == "/file/remove/" && File.Exists(full)) File.Delete(full);
                        else return Answer(r, "219");
                        Repoint(user, entry, "");
                        return Answer(r, "0", new XElement("scrip", scrip));
                    }
                case "/folder/rename/":
                case "/file/rename/":
                    {
                        string entry = EntryPath(user, (string)r.Element("id"));
                        string full = entry == null ? null : Path.Combine(Storage(user), entry);
                        if (full == null || !(path == "/folder/rename/" ? Directory.Exists(full) : File.Exists(full))) return Answer(r, "219");
                        string name = Name((string)r.Element("display"));
                        if (name == null) return Answer(r, "213");
                        string renamed = Path.Combine(Path.GetDirectoryName(entry), name);
                        string target = Path.Combine(Storage(user), renamed);
                        if (Directory.Exists(target) || File.Exists(target)) return Answer(r, "214");
                        if (path == "/folder/rename/") Directory.Move(full, target);
                        else File.Move(full, target);
                        Repoint(user, entry, renamed);
                        return Answer(r, "0", new XElement("scrip", scrip));
                    }
                case "/file/updateattribute/":
                    {
                        string id = (string)r.Element("fileid");
                        string entry = EntryPath(user, id);
                        if (entry == null || !File.Exists(Path.Combine(Storage(user), entry))) return Answer(r, "219");
                        SetAttribute(user, id, false, r.Element("attribute"));
                        return Answer(r, "0", new XElement("scrip", scrip));
                    }
                case "/file/allocate/":
                    {
                        string folder = EntryPath(user, (string)r.Element("folder"));
                        if (folder == null || !Directory.Exists(Path.Combine(Storage(user), folder))) return Answer(r, "218");
                        string id = (string)r.Element("fileid");
                        string entry = EntryPath(user, id);
                        if (entry == null || !File.Exists(Path.Combine(Storage(user), entry))) return Answer(r, "219");
                        long size = long.Parse((string)r.Element("size"));
                        string refusal = PlanRefusal(user, size);
                        if (refusal != null) return Answer(r, refusal);
                        string tx = Guid.NewGuid().ToString("N");
                        string data = Path.Combine(Data, "transactions", tx + ".data");
                        Directory.CreateDirectory(Path.GetDirectoryName(data));
                        File.Copy(Path.Combine(Storage(user), entry), data);
                        using (var file = new FileStream(data, FileMode.Open)) file.SetLength(size);
                        File.WriteAllLines(Path.Combine(Data, "transactions", tx + ".txt"), new[] { "user=" + user, "target=" + entry, "fileid=" + id,
                            "size=" + size, "at=" + string.Concat(r.Element("attribute").Nodes()) });
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("transid", tx));
                    }
                case "/file/trunk/":
                    {
                        string tx = (string)r.Element("transid") ?? "";
                        Dictionary<string, string> t = Transaction(tx);
                        if (t == null || t["user"] != user) return Answer(r, "219");
                        byte[] block = Convert.FromBase64String((string)r.Element("data"));
                        long position = (long.Parse((string)r.Element("sequence")) - 1) * 16384;
                        if (System.IO.Hashing.Crc32.HashToUInt32(block).ToString() != (string)r.Element("crc") || position < 0 || position + block.Length > long.Parse(t["size"]))
                            return Answer(r, "999");
                        using (var file = new FileStream(Path.Combine(Data, "transactions", tx + ".data"), FileMode.Open))
                        {
                            file.Position = position;
                            file.Write(block, 0, block.Length);
                        }
                        if ((string)r.Element("final") == "1" && !Commit(user, tx, t)) return Answer(r, "218");
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("fileid", t["fileid"]));
                    }
                case "/fsentry/getentryinfo/":
                    {
                        string id = (string)r.Element("entryid");
                        string entry = EntryPath(user, id);
                        string full = entry == null ? null : Path.Combine(Storage(user), entry);
                        if (full == null || !((string)r.Element("isfolder") == "1" ? Directory.Exists(full) : File.Exists(full))) return Answer(r, "219");
                        string parent = Path.GetDirectoryName(entry);
                        string parentId = Roots.Where(root => root.Value == parent).Select(root => root.Key).FirstOrDefault() ?? EntryId(user, parent);
                        return Answer(r, "0", new XElement("scrip", scrip), new XElement("parent", parentId),
                            new XElement("headversion", Math.Max(1, HeadVersion(user, id))),
                            new XElement("filesize", File.Exists(full) ? new FileInfo(full).Length : 0), EntryAttribute(user, id, full));
                    }
            }
            return null;
        }

        // The webrelay calls: uploads in three steps on GET and POST query strings, and downloads.
        static void WebRelay(HttpListenerContext context, Stream input)
        {
            var q = context.Request.QueryString;
            string[] segments = context.Request.Url.AbsolutePath.Trim('/').Split('/');
            string step = segments[1];
            string user = TokenUser(new XElement("webrelay", new XElement("token", step == "directdownload" && segments.Length > 2 ? segments[2] : q["tk"])));
            XElement reply;
            if (user == null) reply = new XElement(step, new XElement("status", "2"));
            else if (step == "directdownload")
            {
                string entry = EntryPath(user, q["fi"]);
                string full = entry == null ? null : Path.Combine(Storage(user), entry);
                if (full == null || !File.Exists(full))
                {
                    context.Response.StatusCode = 404;
                    context.Response.Close();
                    return;
                }
                using (var file = File.OpenRead(full))
                {
                    file.Position = Math.Min(file.Length, long.Parse(q["of"] ?? "0"));
                    context.Response.ContentLength64 = file.Length - file.Position;
                    file.CopyTo(context.Response.OutputStream);
                }
                context.Response.Close();
                return;
            }
            else if (step == "initbinaryupload") reply = InitUpload(user, q);
            else if (step == "resumebinaryupload")
            {
                string data = Path.Combine(Data, "transactions", (q["tx"] ?? "") + ".data");
                if (!File.Exists(data) || q["tx"].IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) reply = new XElement(step, new XElement("status", "219"));
                else
                {
                    using (var file = new FileStream(data, FileMode.Append)) input.CopyTo(file);
                    reply = new XElement(step, new XElement("status", "0"));
                }
            }
            else if (step == "finishbinaryupload") reply = FinishUpload(user, q["tx"] ?? "");
            else reply = null;
            Reply(context, reply == null ? null : reply.ToString(SaveOptions.DisableFormatting));
        }

        static XElement InitUpload(string user, System.Collections.Specialized.NameValueCollection q)
        {
            Func<string, XElement> status = code => new XElement("initbinaryupload", new XElement("status", code));
            string parent = EntryPath(user, q["pa"]);
            if (parent == null || !Directory.Exists(Path.Combine(Storage(user), parent))) return status("218");
            string name = Name(q["na"]);
            if (name == null) return status("213");
            long size = long.Parse(q["fs"]);
            string refusal = PlanRefusal(user, size);
            if (refusal != null) return status(refusal);
            string target = Path.Combine(parent, name);
            string fileId = q["fi"];
            string latest = null;
            if (!string.IsNullOrEmpty(fileId))
            {
                string entry = EntryPath(user, fileId);
                if (entry == null || !File.Exists(Path.Combine(Storage(user), entry))) return status("219");
                target = entry;
                latest = Sha512(Path.Combine(Storage(user), entry));
                if (latest == q["sg"])
                {
                    SetAttribute(user, fileId, false, XElement.Parse("<attribute>" + q["at"] + "</attribute>"));
                    return new XElement("initbinaryupload", new XElement("status", "0"), new XElement("fileid", fileId));
                }
            }
            else if (File.Exists(Path.Combine(Storage(user), target)) || Directory.Exists(Path.Combine(Storage(user), target))) return status("214");
            string folder = Path.Combine(Data, "transactions");
            Directory.CreateDirectory(folder);
            string tx = q["tx"];
            Dictionary<string, string> old = Transaction(tx ?? "");
            if (old == null || old["user"] != user || old["sg"] != q["sg"] || old["target"] != target)
            {
                tx = Guid.NewGuid().ToString("N");
                File.WriteAllBytes(Path.Combine(folder, tx + ".data"), new byte[0]);
            }
            File.WriteAllLines(Path.Combine(folder, tx + ".txt"), new[] { "user=" + user, "target=" + target, "fileid=" + (fileId ?? ""),
                "size=" + size, "sg=" + q["sg"], "at=" + q["at"] });
            return new XElement("initbinaryupload", new XElement("status", "0"), new XElement("transid", tx),
                new XElement("offset", new FileInfo(Path.Combine(folder, tx + ".data")).Length), latest == null ? null : new XElement("latestchecksum", latest));
        }

        static XElement FinishUpload(string user, string tx)
        {
            Dictionary<string, string> t = Transaction(tx);
            string data = Path.Combine(Data, "transactions", tx + ".data");
            if (t == null || t["user"] != user) return new XElement("finishbinaryupload", new XElement("status", "219"));
            if (new FileInfo(data).Length != long.Parse(t["size"]) || Sha512(data) != t["sg"]) return new XElement("finishbinaryupload", new XElement("status", "999"));
            if (!Commit(user, tx, t)) return new XElement("finishbinaryupload", new XElement("status", "218"));
            return new XElement("finishbinaryupload", new XElement("status", "0"), new XElement("fileid", t["fileid"] != "" ? t["fileid"] : EntryId(user, t["target"])));
        }

        // A transaction's values, null for an unknown one.
        static Dictionary<string, string> Transaction(string tx)
        {
            return tx.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 ? null : Values(Path.Combine(Data, "transactions", tx + ".txt"));
        }

        // Puts a finished transaction's bytes in place as new content; false when its folder is gone.
        static bool Commit(string user, string tx, Dictionary<string, string> t)
        {
            string full = Path.Combine(Storage(user), t["target"]);
            if (!Directory.Exists(Path.GetDirectoryName(full))) return false;
            File.Copy(Path.Combine(Data, "transactions", tx + ".data"), full, true);
            File.Delete(Path.Combine(Data, "transactions", tx + ".data"));
            File.Delete(Path.Combine(Data, "transactions", tx + ".txt"));
            SetAttribute(user, t["fileid"] != "" ? t["fileid"] : EntryId(user, t["target"]), true, XElement.Parse("<attribute>" + t["at"] + "</attribute>"));
            return true;
        }

        // The plan's refusal of a file of this size: 221 over maxfilesize, 224 over capacity, 226 expired.
        static string PlanRefusal(string user, long size)
        {
            Dictionary<string, string> account = LoadAccount(user);
            string maxFileSize;
            if (account.TryGetValue("maxfilesize", out maxFileSize) && size > long.Parse(maxFileSize) * 1024 * 1024) return "221";
            if (FolderSize(Storage(user)) + size > long.Parse(account["capacity"]) * 1024 * 1024) return "224";
            if (DateTime.ParseExact(account["expire"], "yyyy/MM/dd", null) < DateTime.Today) return "226";
            return null;
        }

        // "<version><TAB><attribute XML>" of every entry that has attributes.
        static Dictionary<string, string> Attributes(string user)
        {
            var attributes = new Dictionary<string, string>();
            if (File.Exists(AccountFile(user, ".attr")))
                foreach (string[] line in File.ReadAllLines(AccountFile(user, ".attr")).Select(l => l.Split(new[] { '\t' }, 2)))
                    attributes[line[0]] = line[1];
            return attributes;
        }

        // The head version of an entry, 0 while it has no attributes.
        static int HeadVersion(string user, string id)
        {
            string stored;
            return Attributes(user).TryGetValue(id, out stored) ? int.Parse(stored.Split('\t')[0]) : 0;
        }

        // Stores an entry's attributes; new content raises its head version. A file's
        // x-timeforsynccheck becomes its last write time.
        static void SetAttribute(string user, string id, bool newContent, XElement attribute)
        {
            int version = newContent ? HeadVersion(user, id) + 1 : Math.Max(1, HeadVersion(user, id));
            if (attribute == null) attribute = new XElement("attribute");
            string full = Path.Combine(Storage(user), EntryPath(user, id));
            string time = (string)attribute.Element("x-timeforsynccheck");
            if (time != null && File.Exists(full)) File.SetLastWriteTimeUtc(full, UnixStart.AddSeconds(ulong.Parse(time)));
            attribute.Elements("x-timeforsynccheck").Remove();
            File.AppendAllText(AccountFile(user, ".attr"), id + "\t" + version + "\t" + attribute.ToString(SaveOptions.DisableFormatting) + "\n");
        }

        static XElement EntryAttribute(string user, string id, string full)
        {
            string stored;
            XElement attribute = Attributes(user).TryGetValue(id, out stored) ? XElement.Parse(stored.Split(new[] { '\t' }, 2)[1]) : new XElement("attribute");
            if (File.Exists(full)) attribute.Add(new XElement("x-timeforsynccheck", UnixTime(File.GetLastWriteTimeUtc(full))));
            return attribute;
        }

        // Points the ids of an entry and everything under it at its new path ("" once removed).
        static void Repoint(string user, string from, string to)
        {
            File.AppendAllLines(AccountFile(user, ".ids"), Entries(user).Where(e => !Roots.ContainsKey(e.Key) && (e.Value == from || e.Value.StartsWith(from + "/")))
                .Select(e => e.Key + "\t" + (to == "" ? "" : to + e.Value.Substring(from.Length))).ToList());
        }

        static string ChangeSeq(string folder)
        {
            var entries = new DirectoryInfo(folder).EnumerateFileSystemInfos("*", SearchOption.AllDirectories).OrderBy(e => e.FullName, StringComparer.Ordinal)
                .Select(e => e.FullName + "|" + (e is FileInfo ? ((FileInfo)e).Length : -1) + "|" + e.LastWriteTimeUtc.Ticks).ToList();
            if (entries.Count == 0) return "0";
            using (SHA1 sha = SHA1.Create())
                return BitConverter.ToUInt64(sha.ComputeHash(Encoding.UTF8.GetBytes(string.Join("\n", entries))), 0).ToString();
        }

        static Dictionary<string, string> Values(string file)
        {
            if (!File.Exists(file)) return null;
            return File.ReadAllLines(file).Select(l => l.Split(new[] { '=' }, 2)).Where(kv => kv.Length == 2).ToDictionary(kv => kv[0], kv => kv[1]);
        }

        static string Sha512(string file)
        {
            using (SHA512 sha = SHA512.Create())
            using (FileStream stream = File.OpenRead(file))
                return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLower();
        }

        static string UnixTime(DateTime utc)
        {
            return Convert.ToUInt64((utc - UnixStart).TotalSeconds).ToString();
        }

        static string Base64(string name)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(name));
        }

        // A name as the client sends it, Base64 of UTF-8; null for one that Windows cannot hold.
        static string Name(string display)
        {
            string name = Encoding.UTF8.GetString(Convert.FromBase64String(display));
            return name.Trim('.', ' ') == "" || name.IndexOfAny("\\/:*?\"<>|".ToCharArray()) >= 0 ? null : name;
        }
    }
}
