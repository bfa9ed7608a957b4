using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Win32;
using Xunit;

// The engine as the VB programs start it (PF.RunBackupService): its own process from the program
// folder, against the storage service stand-in, with the settings an installation and a wizard leave.
public partial class EngineTests : IDisposable
{
    const string YoStore = @"SOFTWARE\OBSAZA\OmniStore\YoStore";
    const string User = "seeded@example.com";
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string AppData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRIVERIA WebStorage");
    // The block CRCs of the files backed up, by file id.
    static readonly string Unique = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Briveria WebStorage", "UNIQUE");
    readonly string Data = Path.Combine(Path.GetTempPath(), "storage-service-" + Guid.NewGuid().ToString("N"));
    readonly string URL;
    readonly Process Service;
    Process Engine;

    public EngineTests()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        URL = "http://127.0.0.1:" + port;
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, false);
        foreach (string folder in new[] { Path.GetDirectoryName(LocalSync), Path.Combine(Drive, "aws"), Unique })
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\OBSAZA")) k.DeleteValue("Rb", false);
        Service = Start(Path.Combine(Bin, "StorageService.exe"), "\"" + Data + "\" --port " + port + " --account " + User + ":password1");
        WaitUntil(() => Setting("", "servicePortalURL") == URL);
        // What the installation records: the program folder; and the browser language Windows keeps.
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore)) k.SetValue("PATH", Bin);
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Internet Explorer\International")) k.SetValue("AcceptLanguage", "en-US");
    }

    public void Dispose()
    {
        foreach (Process p in new[] { Engine, Service }.Where(p => p != null))
        {
            if (!p.HasExited) p.Kill();
            p.WaitForExit();
        }
        Directory.Delete(Data, true);
    }

    static Process Start(string exe, string args)
    {
        var info = new ProcessStartInfo("mono", "--debug \"" + exe + "\" " + args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        info.EnvironmentVariables["MONO_IOMAP"] = "all";
        Process p = Process.Start(info);
        p.OutputDataReceived += (s, e) => { };
        p.ErrorDataReceived += (s, e) => { };
        p.BeginOutputReadLine();
        p.BeginErrorReadLine();
        return p;
    }

    void StartEngine(string args = "")
    {
        Engine = Start(Path.Combine(Bin, "BriveriaWSService.exe"), args);
    }

    static void WaitUntil(Func<bool> done, int seconds = 30)
    {
        for (int i = 0; i < seconds * 10; i++)
        {
            if (done()) return;
            Thread.Sleep(100);
        }
        Assert.True(done(), "not done within " + seconds + " s");
    }

    // Each read opens the key anew: Mono reads a key from disk only when no open handle holds it.
    static string Value(string key, string name)
    {
        using (RegistryKey k = Registry.CurrentUser.OpenSubKey(key))
            return k == null ? null : (string)k.GetValue(name);
    }

    static string Setting(string key, string name)
    {
        return Value(YoStore + key, name);
    }

    // A wizard's sign-in, which stores the credentials the engine signs in with.
    static void SignInWithWizard(string id, string password)
    {
        var api = obsaZaDLL.ServerAPI.GetServerAPI(obsaZaDLL.PublicFunction.GetPF("200809170900"));
        api.NowUserID = id;
        api.NowUserPassword = password;
        Assert.Equal("0", api.API_RequestToken_New("", true));
    }

    static void StoreCredentials(string id, string password)
    {
        obsaZaDLL.PublicFunction pf = obsaZaDLL.PublicFunction.GetPF("200809170900");
        var c = new obsaZaDLL.CRijndael();
        pf.USERID = "Encrypt:" + c.StringEncrypt(c.StringEncrypt(id, ""), pf.GetPC_ID());
        pf.userPassword = "Encrypt:" + c.StringEncrypt(c.StringEncrypt(password, ""), pf.GetPC_ID());
    }

    string AccountFile(string extension)
    {
        return Path.Combine(Data, "accounts", User + extension);
    }

    void SetAccount(string name, string value)
    {
        File.WriteAllLines(AccountFile(".txt"), File.ReadAllLines(AccountFile(".txt")).Where(l => !l.StartsWith(name + "=")).Concat(new[] { name + "=" + value }));
    }

    [Fact]
    public void SignsInWithAWizardsCredentialsAndPreparesTheComputersBackup()
    {
        SignInWithWizard(User, "password1");
        File.WriteAllText(AccountFile(".lost"), "7\n");
        StartEngine();

        WaitUntil(() => Setting(@"\" + User + @"\BackupSetting", "PCFolderID") != "-10000" && !File.ReadAllText(AccountFile(".lost")).Contains("7")
            && Value(@"SOFTWARE\OBSAZA", "Rb") == "1");
        Assert.NotEqual("", Setting(@"\" + User + @"\BackupSetting", "Token"));
        Assert.Equal(URL, Setting("", "serviceGatewayURL"));
        Assert.True(Directory.Exists(Path.Combine(Data, "storage", User, "backup", Environment.MachineName)));
        Assert.Contains("bonus=1", File.ReadAllLines(AccountFile(".txt")));
        Assert.False(Engine.HasExited);

        // The next start, with no browser language recorded, signs in again but asks for the bonus
        // no more.
        string token = Setting(@"\" + User + @"\BackupSetting", "Token");
        Engine.Kill();
        Engine.WaitForExit();
        SetAccount("bonus", "");
        Registry.CurrentUser.DeleteSubKeyTree(@"Software\Microsoft\Internet Explorer\International", false);
        StartEngine();
        WaitUntil(() => Setting(@"\" + User + @"\BackupSetting", "Token") != token);
        Assert.Contains("bonus=", File.ReadAllLines(AccountFile(".txt")));
    }

    [Fact]
    public void AnotherComputerOverThePlansLimitLeavesThisOneWithoutBackup()
    {
        Directory.CreateDirectory(Path.Combine(Data, "storage", User, "backup", "other-computer"));
        SignInWithWizard(User, "password1");
        StartEngine();

        // Two writes, one after the other.
        WaitUntil(() => Setting(@"\" + User + @"\BackupSetting", "PCOverLimit") == "1" && Setting(@"\" + User + @"\BackupSetting", "PCFolderID") == "-10000");
        Assert.False(Directory.Exists(Path.Combine(Data, "storage", User, "backup", Environment.MachineName)));
    }

    [Fact]
    public void AWrongStoredPasswordIsClearedAndANeededOneTimeCodeEndsTheEngine()
    {
        StoreCredentials(User, "changed elsewhere");
        StartEngine();
        WaitUntil(() => Setting("", "USERPASSWORD") == "");
        Assert.Equal(User, Setting("", "CurrentUser"));
        Assert.False(Engine.HasExited);
        Engine.Kill();
        Engine.WaitForExit();

        SetAccount("otp", "123456");
        StoreCredentials(User, "password1");
        StartEngine();
        Assert.True(Engine.WaitForExit(30000));
        Assert.Equal("", Setting("", "USERPASSWORD"));
        Assert.Equal("", Setting("", "CurrentUser"));
    }

    [Fact]
    public void EndsWithoutAStoredUserOrWithAnAutomaticAccount()
    {
        StartEngine();
        Assert.True(Engine.WaitForExit(30000));

        StoreCredentials("@@A1B2C3", "password1");
        StartEngine();
        Assert.True(Engine.WaitForExit(30000));
        Assert.Null(Setting(@"\@@A1B2C3\BackupSetting", "Token"));
    }

    [Fact]
    public void DebugStartIdlesWithoutSigningInAndAnArgumentNamesTheSyncFolder()
    {
        SignInWithWizard(User, "password1");
        StartEngine("-debug");
        Thread.Sleep(8000);
        Assert.False(Engine.HasExited);
        Assert.Null(Setting(@"\" + User + @"\BackupSetting", "Token"));
        Engine.Kill();
        Engine.WaitForExit();

        Directory.CreateDirectory(Path.Combine(Data, "storage", User, "sync", "Elsewhere"));
        StartEngine("Elsewhere");
        WaitUntil(() => File.Exists(AccountFile(".ids")) && File.ReadAllText(AccountFile(".ids")).Contains(Path.Combine("sync", "Elsewhere")));
    }

    [Fact]
    public void ALegacyDatabaseMovesItsRulesIntoTheSettingsAndIsDeleted()
    {
        string db = Path.Combine(AppData, "client.db");
        Directory.CreateDirectory(AppData);
        using (var con = new System.Data.SQLite.SQLiteConnection("Data Source=" + db))
        {
            con.Open();
            System.Data.SQLite.SQLiteCommand cmd = con.CreateCommand();
            cmd.CommandText = "create table RuleTable(id integer, path text); insert into RuleTable values(1, '/home/docs');"
                + "create table ExcludeRuleTable(id integer, type text, path text); insert into ExcludeRuleTable values(1, '1', '/home/docs/tmp/');";
            cmd.ExecuteNonQuery();
        }
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore)) k.SetValue("Upgarage", "1");
        SignInWithWizard(User, "password1");
        StartEngine();

        WaitUntil(() => !File.Exists(db) && Setting("", "Upgarage") == ""
            && Setting(@"\" + User + @"\BackupSetting\BackupRule", "/home/docs") == ""
            && Setting(@"\" + User + @"\BackupSetting\BackupExcluRule", "/home/docs/tmp/") == "");
    }
}
