using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

// The rules the sync rests on, through the engine's BulkProcess and webUpload in this process,
// signed in to the storage service stand-in as the engine is.
public partial class EngineTests
{
    static readonly Assembly EngineAssembly = typeof(Obsaza.Utility.CRC32).Assembly;

    static string B64(string text)
    {
        return Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
    }

    string Post(string path, string xml)
    {
        using (var client = new WebClient())
            return client.UploadString(URL + path, xml);
    }

    string RequestToken()
    {
        string md5;
        using (MD5 m = MD5.Create())
            md5 = string.Concat(m.ComputeHash(Encoding.UTF8.GetBytes("password1")).Select(b => b.ToString("x2")));
        string reply = Post("/member/requesttoken/", "<requesttoken><userid>" + User + "</userid><password>" + md5 + "</password></requesttoken>");
        return System.Xml.Linq.XElement.Parse(reply).Element("token").Value;
    }

    string SyncFolderId(string token)
    {
        string reply = Post("/find/propfind/", "<propfind><token>" + token + "</token><userid>" + User + "</userid><parent>-5</parent><find>" + B64("MySyncFolder") + "</find><type>system.folder</type></propfind>");
        return System.Xml.Linq.XElement.Parse(reply).Element("id").Value;
    }

    static object New(string type, Dictionary<string, object> fields)
    {
        Type t = EngineAssembly.GetType(type);
        object o = Activator.CreateInstance(t, true);
        foreach (var field in fields) t.GetField(field.Key).SetValue(o, field.Value);
        return o;
    }

    static object Call(object o, string method, params object[] args)
    {
        return o.GetType().GetMethod(method, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args);
    }

    object SyncProcess(string token, string url, string localRoot)
    {
        Directory.CreateDirectory(Path.Combine(Data, "temp"));
        return New("RalvoRio.Yostore.BulkProcess", new Dictionary<string, object> {
            { "userID", User }, { "tokenString", token }, { "etagString", "system.new" }, { "infoRelayURL", url }, { "webRelayURL", url },
            { "fileRelayURL", url }, { "mainSyncFolderPath", localRoot }, { "PCFolderID", "1" },
            { "uploadTempPath", Path.Combine(Data, "temp") }, { "downloadTempPath", Path.Combine(Data, "temp") }, { "lostFileList", new List<string>() } });
    }

    [Fact]
    public void MirrorRecordsEscapeTheirKeysAndLongFolderPathsAreNamedByTheirCrc()
    {
        string token = RequestToken();
        // Over 215 characters, but within the 247 that downloadFolder keeps of a folder's path.
        string deep = Path.Combine(Data, "local", new string('x', 80), new string('y', 80));
        Write(Path.Combine(RemoteSync, new string('x', 80), new string('y', 80), "a=b[1].txt"), "escaped");
        object bp = SyncProcess(token, URL, Path.Combine(Data, "local"));
        Directory.CreateDirectory(Path.Combine(Data, "local"));

        Call(bp, "downloadFolder", Path.Combine(Data, "local"), SyncFolderId(token));

        Assert.Equal("escaped", Read(Path.Combine(deep, "a=b[1].txt")));
        string crc = Convert.ToString(Obsaza.Utility.CRC32.CalcCRC32Byte(Encoding.Unicode.GetBytes(deep.Substring(0, 50).ToLower())));
        string record = Path.Combine(Drive, "aws", crc + "_" + deep.Substring(50), ".awo", User + "_1_info.eeesync");
        var mirror = new Obsaza.Utility.IniFile(record);
        Assert.NotEqual("", mirror.IniReadValue("FILE_ID", "a*?b*<1*>.txt"));
        Assert.Equal(deep + "\\", mirror.IniReadValue("PATHKEY", "PATHKEY"));
    }

    [Fact]
    public void ABrowseWhoseCountDisagreesWithItsEntriesIsIgnored()
    {
        var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        string fake = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var listener = new HttpListener();
        listener.Prefixes.Add(fake + "/");
        listener.Start();
        int totalCount = 2;
        new Thread(() =>
        {
            var c = new obsaZaDLL.CRijndael();
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (HttpListenerException) { return; }
                string body = new StreamReader(context.Request.InputStream).ReadToEnd();
                byte[] reply = context.Request.Url.AbsolutePath.StartsWith("/webrelay/directdownload/") ? Encoding.UTF8.GetBytes("content")
                    : Encoding.UTF8.GetBytes(c.StringEncrypt(c.StringDecrypt(body, "").StartsWith("<browse>")
                        ? "<browse><status>0</status><scrip>s</scrip><page><totalcount>" + totalCount + "</totalcount></page><file><id>9</id><display>" + B64("a.txt")
                            + "</display><size>7</size><createdtime>1</createdtime><attribute><x-timeforsynccheck>1700000000</x-timeforsynccheck></attribute></file></browse>"
                        : "<reply><status>0</status></reply>", ""));
                context.Response.OutputStream.Write(reply, 0, reply.Length);
                context.Response.Close();
            }
        }) { IsBackground = true }.Start();
        try
        {
            string local = Path.Combine(Data, "local");
            Directory.CreateDirectory(local);
            object bp = SyncProcess("0123456789abcdef0123456789abcdef", fake, local);

            Call(bp, "downloadFolder", local, "5");
            Assert.False(File.Exists(Path.Combine(local, "a.txt")));

            totalCount = 1;
            Call(bp, "downloadFolder", local, "5");
            Assert.Equal("content", Read(Path.Combine(local, "a.txt")));
        }
        finally
        {
            listener.Stop();
        }
    }

    [Fact]
    public void AnUploadUnderANameTheServiceHoldsReplacesThatFile()
    {
        string token = RequestToken();
        Write(Path.Combine(RemoteSync, "doc.txt"), "old");
        string id = System.Xml.Linq.XElement.Parse(Post("/find/propfind/", "<propfind><token>" + token + "</token><userid>" + User + "</userid><parent>" + SyncFolderId(token)
            + "</parent><find>" + B64("doc.txt") + "</find><type>system.file</type></propfind>")).Element("id").Value;
        Write(Path.Combine(Data, "temp", "doc.txt"), "new");
        object upload = New("Obsaza.Utility.webUpload", new Dictionary<string, object> {
            { "userID", User }, { "tokenString", token }, { "webRelayURL", URL }, { "infoRelayURL", URL }, { "fileName", "doc.txt" }, { "base64FileName", B64("doc.txt") },
            { "parentFolderID", SyncFolderId(token) }, { "fileID", "" }, { "filePath", Path.Combine(Data, "temp", "doc.txt") }, { "originalFilePath", Path.Combine(Data, "temp", "doc.txt") },
            { "attributeString", "<finfo>normal</finfo><x-timeforsynccheck>1700000000</x-timeforsynccheck>" } });

        string reply = (string)Call(upload, "uploadAFile");

        Assert.Contains("<status>0</status><fileid>" + id + "</fileid>", reply);
        Assert.Equal("new", Read(Path.Combine(RemoteSync, "doc.txt")));
    }
}
