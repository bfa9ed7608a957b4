// Stand-in for the storage service the programs sign in to, for this machine only: a small
// HttpListener server on http://127.0.0.1:<port>/ answering the service's XML-over-POST calls.
// Each request body is an XML element named after the operation; the answer is an element of
// the same name whose first child is <status> ("0" = OK). Passwords travel as the MD5 hex of the
// lower-case password, names in <find> as Base64 of UTF-8. A body that is not XML is encrypted
// as the engine's SimpleEncrypt does it on http:// (obsaZaDLL's CRijndael, built-in key); its
// answer goes back encrypted the same way.
//
// State lives in the data folder given on the command line:
//   accounts/<id>.txt   name=value lines: password, verified, code, otp, package, capacity (MB),
//                       expire, maxbackuppc, bonus (1 once the referral bonus is applied). Set otp=
//                       to make sign-in ask for that one-time code.
//   accounts/<id>.lost  ids of files the service has lost, one a line, until the client gives them up
//   accounts/<id>.ids   "<folder or file id><TAB><path under storage/<id>>" for every id handed out;
//                       an entry no longer in the storage folder is gone, and a folder made again
//                       where one was gets a new id
//   tokens/<token>      the user id the token was given to
//   storage/<id>/sync   the MySyncFolder root (id -5), storage/<id>/backup the backup root (-3, 0)
//                       holding a folder for each computer backed up, at most maxbackuppc of them
//   update.xml          the RSS feed the updater reads (GET /aws/win/?exe=<installed version>), as
//                       the update server would publish it; each aws-updater item whose guid is no
//                       newer than exe is left out. Without the file the feed has no item.
// Files.cs keeps the folders and files themselves.
// A registration creates an unverified account and prints the verification mail as a link that
// verifies the account when opened. The auto-account check always refuses (returnstate 2).
//
// Usage: StorageService.exe <data folder> [--port N] [--account id:password]...
// Seeded accounts are verified. On start it points this user's servicePortalURL at itself.
// The engine signs in at that address with https:// in place of http://, so the port takes both:
// a connection that opens with TLS is decrypted with localhost.pfx (a self-signed certificate for
// 127.0.0.1, which the service adds to this user's Mono trust store with cert-sync on start).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Win32;

namespace StorageService
{
    static partial class Program
    {
        static string Data;
        static string BaseURL;

        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.Error.WriteLine("usage: StorageService.exe <data folder> [--port N] [--account id:password]...");
                return 2;
            }
            Data = Path.GetFullPath(args[0]);
            int port = 8080;
            for (int i = 1; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                else if (args[i] == "--account")
                {
                    string[] idPwd = args[i + 1].Split(new[] { ':' }, 2);
                    if (LoadAccount(idPwd[0]) == null) CreateAccount(idPwd[0], Hash(idPwd[1]), true);
                }
            }
            BaseURL = "http://127.0.0.1:" + port;
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int innerPort = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            var listener = new HttpListener();
            // Any host: the updater asks for its feed through a proxy, that is this port, with the
            // update server's name in the request.
            listener.Prefixes.Add("http://*:" + innerPort + "/");
            listener.Start();
            var front = new TcpListener(IPAddress.Loopback, port);
            front.Start();
            var certificate = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "localhost.pfx"), "");
            Directory.CreateDirectory(Data);
            File.WriteAllText(Path.Combine(Data, "localhost.pem"), "-----BEGIN CERTIFICATE-----\n"
                + Convert.ToBase64String(certificate.Export(X509ContentType.Cert), Base64FormattingOptions.InsertLineBreaks) + "\n-----END CERTIFICATE-----\n");
            System.Diagnostics.Process.Start("cert-sync", "--quiet --user \"" + Path.Combine(Data, "localhost.pem") + "\"").WaitForExit();
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client = front.AcceptTcpClient();
                    new Thread(() => Relay(client, innerPort, certificate)).Start();
                }
            }) { IsBackground = true }.Start();
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\OBSAZA\OmniStore\YoStore"))
                key.SetValue("servicePortalURL", BaseURL);
            Console.WriteLine("Storage service stand-in listening on " + BaseURL + "/, data in " + Data);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                // Each call on its own thread: a client that stops sending a body in the middle
                // holds up only its own call.
                new Thread(() => Serve(context)) { IsBackground = true }.Start();
            }
        }

        // Hands a connection to the HttpListener, decrypting it first when it opens with TLS.
        static void Relay(TcpClient client, int innerPort, X509Certificate2 certificate)
        {
            try
            {
                using (client)
                using (var inner = new TcpClient("127.0.0.1", innerPort))
                {
                    Stream stream = client.GetStream();
                    byte[] first = new byte[1];
                    if (client.Client.Receive(first, SocketFlags.Peek) == 1 && first[0] == 0x16)
                    {
                        var tls = new SslStream(stream);
                        tls.AuthenticateAsServer(certificate);
                        stream = tls;
                    }
                    Task.WaitAny(stream.CopyToAsync(inner.GetStream()), inner.GetStream().CopyToAsync(stream));
                }
            }
            catch (Exception)
            {
            }
        }

        static readonly object Gate = new object();

        static void Serve(HttpListenerContext context)
        {
            // The whole body is read first; a body cut short is dropped. Then the calls touch the
            // data folder one at a time.
            var body = new MemoryStream();
            try
            {
                context.Request.InputStream.CopyTo(body);
            }
            catch (Exception)
            {
            }
            if (context.Request.ContentLength64 > 0 && body.Length != context.Request.ContentLength64) return;
            body.Position = 0;
            lock (Gate) Serve(context, body);
        }

        static void Serve(HttpListenerContext context, Stream input)
        {
            string path = context.Request.Url.AbsolutePath;
            string reply;
            try
            {
                if (path.StartsWith("/webrelay/"))
                {
                    WebRelay(context, input);
                    return;
                }
                if (path == "/member/verify/")
                    reply = Verify(context.Request.QueryString["id"], context.Request.QueryString["code"]);
                else if (path == "/aws/win/")
                    reply = UpdateFeed(context.Request.QueryString["exe"]);
                else
                {
                    string body = new StreamReader(input, Encoding.UTF8).ReadToEnd();
                    bool encrypted = body != "" && !body.TrimStart().StartsWith("<");
                    if (encrypted) body = new obsaZaDLL.CRijndael().StringDecrypt(body, "");
                    XElement answer = body == "" ? null : Handle(path, XElement.Parse(body));
                    reply = answer == null ? null : answer.ToString(SaveOptions.DisableFormatting);
                    if (encrypted && reply != null) reply = new obsaZaDLL.CRijndael().StringEncrypt(reply, "");
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(path + ": " + ex.Message);
                reply = null;
            }
            try
            {
                Reply(context, reply);
            }
            catch (Exception)
            {
            }
        }

        static string UpdateFeed(string exe)
        {
            string file = Path.Combine(Data, "update.xml");
            XElement feed = File.Exists(file) ? XElement.Load(file) : new XElement("rss", new XElement("channel"));
            Version installed;
            if (Version.TryParse(exe ?? "", out installed))
                feed.Descendants("item").Where(item =>
                {
                    Version offered;
                    return ((string)item.Element("title") ?? "").ToLowerInvariant() == "aws-updater"
                        && Version.TryParse((string)item.Element("guid") ?? "", out offered) && offered <= installed;
                }).Remove();
            return feed.ToString();
        }

        static void Reply(HttpListenerContext context, string reply)
        {
            if (reply == null) context.Response.StatusCode = 404;
            else
            {
                byte[] bytes = Encoding.UTF8.GetBytes(reply);
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }
            context.Response.Close();
        }

        static XElement Answer(XElement request, string status, params object[] content)
        {
            return new XElement(request.Name, new XElement("status", status), content);
        }

        static XElement Handle(string path, XElement r)
        {
            string id = ((string)r.Element("userid") ?? "").Trim().ToLowerInvariant();
            switch (path)
            {
                case "/member/requesttoken/":
                    {
                        Dictionary<string, string> account = LoadAccount(id);
                        if (account == null || account["password"] != (string)r.Element("password")) return Answer(r, "2");
                        if (account["verified"] != "1") return Answer(r, "252");
                        if (account["otp"] != "" && account["otp"] != (string)r.Element("otp")) return Answer(r, "504");
                        string token = Guid.NewGuid().ToString("N");
                        Directory.CreateDirectory(Path.Combine(Data, "tokens"));
                        File.WriteAllText(Path.Combine(Data, "tokens", token), id);
                        return Answer(r, "0", new XElement("token", token),
                            new XElement("servicegateway", BaseURL), new XElement("inforelay", BaseURL),
                            new XElement("filerelay", BaseURL), new XElement("webrelay", BaseURL),
                            new XElement("scrip", "system.new"), new XElement("maxbackuppc", account["maxbackuppc"]));
                    }
                case "/member/releasetoken/":
                    if (TokenUser(r) != null) File.Delete(Path.Combine(Data, "tokens", (string)r.Element("token")));
                    return Answer(r, "0");
                case "/member/register/":
                    if (id == "" || (string)r.Element("password") == "") return Answer(r, "211");
                    if (!Regex.IsMatch(id, @"^[^@\s]+@[^@\s]+\.[^@\s]+$")) return Answer(r, "213");
                    if (LoadAccount(id) != null) return Answer(r, "234");
                    CreateAccount(id, (string)r.Element("password"), false);
                    return Answer(r, "0");
                case "/member/resendmail/":
                    {
                        Dictionary<string, string> account = LoadAccount(id);
                        if (account == null || account["verified"] == "1") return Answer(r, "2");
                        SendVerificationMail(id, account["code"]);
                        return Answer(r, "0");
                    }
                case "/member/applyrefereebonus/":
                    {
                        Dictionary<string, string> account = LoadAccount(id);
                        string bonus;
                        if (account == null || account["password"] != (string)r.Element("password")) return Answer(r, "2");
                        if (account.TryGetValue("bonus", out bonus) && bonus == "1") return Answer(r, "250");
                        account["bonus"] = "1";
                        SaveAccount(id, account);
                        return Answer(r, "0");
                    }
                case "/folder/initbackup/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        string name = Encoding.UTF8.GetString(Convert.FromBase64String((string)r.Element("display")));
                        string folder = Path.Combine(Storage(user), "backup", name);
                        if (!Directory.Exists(folder) && Directory.GetDirectories(Path.Combine(Storage(user), "backup")).Length >= int.Parse(LoadAccount(user)["maxbackuppc"]))
                            return Answer(r, "241");
                        if (!Directory.Exists(folder)) Repoint(user, Path.Combine("backup", name), "");
                        Directory.CreateDirectory(folder);
                        return Answer(r, "0", new XElement("scrip", "system.new"), new XElement("id", EntryId(user, Path.Combine("backup", name))));
                    }
                case "/file/getlostfiles/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        return Answer(r, "0", LostFiles(user).Select(f => new XElement("file", new XElement("id", f))));
                    }
                case "/file/setclientunrecoverablefiles/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        File.WriteAllLines(AccountFile(user, ".lost"), LostFiles(user).Where(f => f != (string)r.Element("fileid")));
                        return Answer(r, "0");
                    }
                case "/member/selfactivation/":
                    return Answer(r, "0", new XElement("returnstate", "2"));
                case "/member/getinfo/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        Dictionary<string, string> account = LoadAccount(user);
                        return Answer(r, "0", new XElement("usedcapacity", FolderSize(Storage(user)) / (1024 * 1024)),
                            new XElement("package", new XElement("display", account["package"]),
                                new XElement("capacity", account["capacity"]), new XElement("expire", account["expire"])));
                    }
                case "/find/propfind/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        string parent = EntryPath(user, (string)r.Element("parent"));
                        string name = Encoding.UTF8.GetString(Convert.FromBase64String((string)r.Element("find")));
                        string full = parent == null ? null : Path.Combine(Storage(user), parent, name);
                        string type = (string)r.Element("type") ?? "";
                        string found = full == null ? null : Directory.Exists(full) ? "system.folder" : File.Exists(full) ? "system.file" : null;
                        if (name.IndexOfAny(new[] { '/', '\\' }) >= 0 || found == null || type != "" && type != found)
                            return Answer(r, "0", new XElement("scrip", "system.new"), new XElement("type", "system.notfund"), new XElement("id", ""));
                        string entryId = EntryId(user, Path.Combine(parent, name));
                        return Answer(r, "0", new XElement("scrip", "system.new"), new XElement("type", found), new XElement("id", entryId),
                            EntryAttribute(user, entryId, full));
                    }
                case "/folder/sumfoldersize/":
                    {
                        string user = TokenUser(r);
                        if (user == null) return Answer(r, "2");
                        string folder = EntryPath(user, (string)r.Element("folderid"));
                        if (folder == null || !Directory.Exists(Path.Combine(Storage(user), folder))) return Answer(r, "218");
                        return Answer(r, "0", new XElement("size", FolderSize(Path.Combine(Storage(user), folder))));
                    }
            }
            return HandleFiles(path, r);
        }

        static string Verify(string id, string code)
        {
            Dictionary<string, string> account = LoadAccount((id ?? "").ToLowerInvariant());
            if (account == null || account["code"] != code) return "This verification link is not valid.";
            account["verified"] = "1";
            SaveAccount(id.ToLowerInvariant(), account);
            return "The address " + id + " is verified. You can sign in now.";
        }

        static void SendVerificationMail(string id, string code)
        {
            Console.WriteLine("Mail to " + id + ": open " + BaseURL + "/member/verify/?id=" + Uri.EscapeDataString(id)
                + "&code=" + code + " to verify the address.");
        }

        static string Hash(string password)
        {
            using (MD5 md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(password.ToLowerInvariant())).Select(b => b.ToString("x2")));
        }

        static string AccountFile(string id, string extension)
        {
            return Path.Combine(Data, "accounts", id + extension);
        }

        static string Storage(string id)
        {
            return Path.Combine(Data, "storage", id);
        }

        static string[] LostFiles(string user)
        {
            return File.Exists(AccountFile(user, ".lost")) ? File.ReadAllLines(AccountFile(user, ".lost")) : new string[0];
        }

        static long FolderSize(string folder)
        {
            return new DirectoryInfo(folder).EnumerateFiles("*", SearchOption.AllDirectories).Sum(f => f.Length);
        }

        static Dictionary<string, string> LoadAccount(string id)
        {
            if (id == "" || id.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) return null;
            return Values(AccountFile(id, ".txt"));
        }

        static void SaveAccount(string id, Dictionary<string, string> account)
        {
            Directory.CreateDirectory(Path.Combine(Data, "accounts"));
            File.WriteAllLines(AccountFile(id, ".txt"), account.Select(kv => kv.Key + "=" + kv.Value));
        }

        static void CreateAccount(string id, string passwordHash, bool verified)
        {
            id = id.ToLowerInvariant();
            var account = new Dictionary<string, string>
            {
                { "password", passwordHash }, { "verified", verified ? "1" : "0" }, { "code", Guid.NewGuid().ToString("N") },
                { "otp", "" }, { "package", "Free" }, { "capacity", "5120" },
                { "expire", DateTime.Today.AddYears(1).ToString("yyyy/MM/dd") }, { "maxbackuppc", "1" }
            };
            SaveAccount(id, account);
            Directory.CreateDirectory(Path.Combine(Storage(id), "sync", "MySyncFolder"));
            Directory.CreateDirectory(Path.Combine(Storage(id), "backup"));
            if (!verified) SendVerificationMail(id, account["code"]);
        }

        // The user the request's token was given to, null for an unknown token or another user.
        static string TokenUser(XElement r)
        {
            string token = (string)r.Element("token") ?? "";
            string file = Path.Combine(Data, "tokens", token);
            if (!Regex.IsMatch(token, "^[0-9a-f]{32}$") || !File.Exists(file)) return null;
            string user = File.ReadAllText(file);
            return user == ((string)r.Element("userid") ?? user).ToLowerInvariant() ? user : null;
        }

        static readonly Dictionary<string, string> Roots = new Dictionary<string, string> { { "-5", "sync" }, { "-3", "backup" }, { "0", "backup" } };

        static Dictionary<string, string> Entries(string user)
        {
            var entries = new Dictionary<string, string>(Roots);
            if (File.Exists(AccountFile(user, ".ids")))
                foreach (string[] line in File.ReadAllLines(AccountFile(user, ".ids")).Select(l => l.Split('\t')))
                    entries[line[0]] = line[1];
            return entries;
        }

        // The path of an entry, null for one removed or no longer in the storage folder.
        static string EntryPath(string user, string id)
        {
            string path;
            if (!Entries(user).TryGetValue(id ?? "", out path) || path == "") return null;
            string full = Path.Combine(Storage(user), path);
            return File.Exists(full) || Directory.Exists(full) ? path : null;
        }

        static string EntryId(string user, string path)
        {
            Dictionary<string, string> entries = Entries(user);
            string id = entries.Where(e => e.Value == path && !Roots.ContainsKey(e.Key)).Select(e => e.Key).FirstOrDefault();
            if (id != null) return id;
            id = (entries.Count - Roots.Count + 1).ToString();
            File.AppendAllText(AccountFile(user, ".ids"), id + "\t" + path + "\n");
            return id;
        }
    }
}
