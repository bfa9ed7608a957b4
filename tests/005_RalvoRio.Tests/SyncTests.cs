using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Xunit;

// The engine's sync of MySyncFolder and the bookmark folders, run from its start as a user's
// machine starts it, against the storage service stand-in.
public partial class EngineTests
{
    static readonly string Drive = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).Substring(0, 1) + ":";
    static readonly string LocalSync = Path.Combine(Drive, "BRIVERIA WebStorage", User, "MySyncFolder");
    string RemoteSync { get { return Path.Combine(Data, "storage", User, "sync", "MySyncFolder"); } }
    static readonly DateTime March = new DateTime(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc);

    static void Write(string path, string text)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, text);
    }

    static string Read(string path)
    {
        try { return File.ReadAllText(path); }
        catch (IOException) { return null; }
    }

    // The engine signed in with a wizard's credentials, syncing every second.
    void StartSignedIn()
    {
        SetAccount("syncinterval", "1");
        SignInWithWizard(User, "password1");
        StartEngine();
    }

    void StartSyncing()
    {
        StartSignedIn();
        WaitUntil(() => Setting(@"\" + User + @"\Stat", "LastSyncFromServerTime") != null, 60);
    }

    string SyncSetting(string key, string name)
    {
        return Setting(@"\" + User + @"\" + key, name);
    }

    // The head version the service keeps for a file: it grows with every upload that sends bytes.
    string HeadVersion(string remotePath)
    {
        string relative = remotePath.Substring(Path.Combine(Data, "storage", User).Length + 1);
        string id = File.ReadAllLines(AccountFile(".ids")).Select(l => l.Split('\t')).Last(l => l[1] == relative)[0];
        return File.ReadAllLines(AccountFile(".attr")).Select(l => l.Split('\t')).Last(l => l[0] == id)[1];
    }

    [Fact]
    public void DownloadsTheServicesFilesAndFoldersWithTheirTimesButNoNameWindowsCannotHold()
    {
        Write(Path.Combine(RemoteSync, "From the service.txt"), "kept on the service");
        File.SetLastWriteTimeUtc(Path.Combine(RemoteSync, "From the service.txt"), March);
        Write(Path.Combine(RemoteSync, "Folder", "nested.txt"), "in a folder");
        Write(Path.Combine(RemoteSync, "bad:name.txt"), "a name Windows cannot hold");
        Write(Path.Combine(RemoteSync, "report(virus infected).txt"), "flagged by the service");
        // A recent-file list longer than five, already full.
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\RecentSyncFiles")) k.SetValue("NumberOfFiles", "6");
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\RecentSyncFiles\Files"))
            for (int i = 0; i < 5; i++) k.SetValue(i.ToString(), "older" + i + ".txt|");
        StartSyncing();

        WaitUntil(() => Read(Path.Combine(LocalSync, "Folder", "nested.txt")) == "in a folder" && Read(Path.Combine(LocalSync, "From the service.txt")) != null);
        Assert.Equal("kept on the service", Read(Path.Combine(LocalSync, "From the service.txt")));
        Assert.Equal(March, File.GetLastWriteTimeUtc(Path.Combine(LocalSync, "From the service.txt")));
        Assert.False(File.Exists(Path.Combine(LocalSync, "bad:name.txt")));
        Assert.False(File.Exists(Path.Combine(LocalSync, "report(virus infected).txt")));
        WaitUntil(() => new[] { "0", "1" }.Any(n => (SyncSetting(@"RecentSyncFiles\Files", n) ?? "").StartsWith("From the service.txt|")));
    }

    [Fact]
    public void UploadsNewAndChangedFilesAndFoldersButNotWhatTheServiceHolds()
    {
        StartSyncing();
        // The first sync of an empty MySyncFolder copies the sample folder, which then goes up.
        WaitUntil(() => File.Exists(Path.Combine(LocalSync, "Documents", "About folders.txt")) && File.Exists(Path.Combine(RemoteSync, "Getting started.txt"))
            && Directory.Exists(Path.Combine(RemoteSync, "Documents")));

        Write(Path.Combine(LocalSync, "notes.txt"), "first");
        Directory.CreateDirectory(Path.Combine(LocalSync, "Photos"));
        WaitUntil(() => Read(Path.Combine(RemoteSync, "notes.txt")) == "first" && Directory.Exists(Path.Combine(RemoteSync, "Photos")));
        // The engine tells changes by whole seconds of the write time.
        Thread.Sleep(1100);
        Write(Path.Combine(LocalSync, "Photos", "trip.jpg"), "picture");
        Write(Path.Combine(LocalSync, "notes.txt"), "second");
        WaitUntil(() => Read(Path.Combine(RemoteSync, "Photos", "trip.jpg")) == "picture" && Read(Path.Combine(RemoteSync, "notes.txt")) == "second");
        Thread.Sleep(2000);
        string version = HeadVersion(Path.Combine(RemoteSync, "notes.txt"));

        // A newer time on the same bytes is sent as the service's own copy, without its bytes.
        File.SetLastWriteTimeUtc(Path.Combine(LocalSync, "notes.txt"), DateTime.UtcNow.AddMinutes(5));
        WaitUntil(() => Math.Abs((File.GetLastWriteTimeUtc(Path.Combine(RemoteSync, "notes.txt")) - DateTime.UtcNow.AddMinutes(5)).TotalSeconds) < 30);
        Assert.Equal(version, HeadVersion(Path.Combine(RemoteSync, "notes.txt")));
    }

    [Fact]
    public void AMySyncFolderHoldingTheUsersFilesGetsNoSampleFiles()
    {
        Write(Path.Combine(LocalSync, "Getting started.txt"), "the user's own");
        StartSyncing();
        WaitUntil(() => Read(Path.Combine(RemoteSync, "Getting started.txt")) == "the user's own");
        Assert.False(Directory.Exists(Path.Combine(LocalSync, "Documents")));
    }

    [Fact]
    public void MirrorsLocalRenamesAndDeletesAndRemovesWhatTheServiceDeleted()
    {
        Write(Path.Combine(RemoteSync, "old name.txt"), "renamed here");
        Write(Path.Combine(RemoteSync, "unwanted.txt"), "deleted here");
        Write(Path.Combine(RemoteSync, "Album", "photo.jpg"), "picture");
        Write(Path.Combine(RemoteSync, "Trash", "junk.txt"), "junk");
        Write(Path.Combine(RemoteSync, "gone elsewhere.txt"), "deleted on the service");
        StartSyncing();
        WaitUntil(() => File.Exists(Path.Combine(LocalSync, "Trash", "junk.txt")) && File.Exists(Path.Combine(LocalSync, "Album", "photo.jpg"))
            && File.Exists(Path.Combine(LocalSync, "gone elsewhere.txt")) && File.Exists(Path.Combine(LocalSync, "old name.txt")) && File.Exists(Path.Combine(LocalSync, "unwanted.txt")));
        // A delete seen while a pass from the service runs is dropped, so the passes pause first.
        SetAccount("syncinterval", "3600");
        WaitUntil(() => SyncSetting("BackupSetting", "SyncScanInterval") == "3600");
        Thread.Sleep(3000);

        // One change at a time: Mono drops a thread's open registry key when another thread
        // closes one of the same path, which can fail a request made at that very moment.
        File.Move(Path.Combine(LocalSync, "old name.txt"), Path.Combine(LocalSync, "new name.txt"));
        WaitUntil(() => Read(Path.Combine(RemoteSync, "new name.txt")) == "renamed here" && !File.Exists(Path.Combine(RemoteSync, "old name.txt")));
        File.Delete(Path.Combine(LocalSync, "unwanted.txt"));
        WaitUntil(() => !File.Exists(Path.Combine(RemoteSync, "unwanted.txt")));
        Directory.Move(Path.Combine(LocalSync, "Album"), Path.Combine(LocalSync, "Holidays"));
        WaitUntil(() => File.Exists(Path.Combine(RemoteSync, "Holidays", "photo.jpg")) && !Directory.Exists(Path.Combine(RemoteSync, "Album")));
        Directory.Delete(Path.Combine(LocalSync, "Trash"), true);
        WaitUntil(() => !Directory.Exists(Path.Combine(RemoteSync, "Trash")));

        // "Sync now" in the programs: the engine reloads its rules and syncs at once.
        File.Delete(Path.Combine(RemoteSync, "gone elsewhere.txt"));
        AskUntil(() => !File.Exists(Path.Combine(LocalSync, "gone elsewhere.txt")), "DBNeedReload", "1");
        Assert.True(File.Exists(Path.Combine(LocalSync, "new name.txt")));
    }

    [Fact]
    public void AFileChangedOnBothSidesGetsItsConflictCopy()
    {
        Write(Path.Combine(RemoteSync, "plan.txt"), "as synced");
        StartSyncing();
        WaitUntil(() => Read(Path.Combine(LocalSync, "plan.txt")) == "as synced");
        Thread.Sleep(2000);

        Write(Path.Combine(RemoteSync, "plan.txt"), "changed on another computer");
        File.SetLastWriteTimeUtc(Path.Combine(RemoteSync, "plan.txt"), DateTime.UtcNow.AddHours(1));
        Write(Path.Combine(LocalSync, "plan.txt"), "changed here");
        WaitUntil(() => Read(Path.Combine(LocalSync, "plan(conflict).txt")) == "changed here" && Read(Path.Combine(RemoteSync, "plan(conflict).txt")) == "changed here");
    }

    [Fact]
    public void UploadsStoppedByTheDeletionOfTheirFilesLeaveTheServiceReachable()
    {
        Write(Path.Combine(RemoteSync, "keep.txt"), "not an empty folder, so no sample");
        StartSyncing();
        WaitUntil(() => File.Exists(Path.Combine(LocalSync, "keep.txt")) && SyncSetting("Stat", "LastSyncScanTime") != null);
        // As many stopped uploads as the engine keeps connections to the service.
        foreach (string name in new[] { "first.bin", "second.bin" })
        {
            string file = Path.Combine(LocalSync, name);
            File.WriteAllBytes(Path.Combine(Data, name), new byte[16 * 1024 * 1024]);
            File.Move(Path.Combine(Data, name), file);
            WaitUntil(() => SyncSetting(@"File\OnProcessingMySyncFolderFile", "FilePath") == file
                && (SyncSetting(@"File\OnProcessingMySyncFolderFile", "ProcessedSize") ?? "0").Trim('0') != "");
            File.Delete(file);
            WaitUntil(() => SyncSetting(@"File\OnProcessingMySyncFolderFile", "FilePath") == "");
        }
        Write(Path.Combine(LocalSync, "after.txt"), "still sent");
        WaitUntil(() => Read(Path.Combine(RemoteSync, "after.txt")) == "still sent");
    }

    [Fact]
    public void WritesTheSyncStatusProblemFilesAndPlanRefusalsForThePrograms()
    {
        Write(Path.Combine(RemoteSync, "keep.txt"), "not an empty folder, so no sample");
        StartSyncing();
        // After the first full scan, which would otherwise send the file itself.
        WaitUntil(() => File.Exists(Path.Combine(LocalSync, "keep.txt")) && SyncSetting("Stat", "LastSyncScanTime") != null);
        // While a file goes up, the programs see which, which way and how far.
        File.WriteAllBytes(Path.Combine(Data, "status.bin"), new byte[16 * 1024 * 1024]);
        File.Move(Path.Combine(Data, "status.bin"), Path.Combine(LocalSync, "status.bin"));
        WaitUntil(() => SyncSetting(@"File\OnProcessingMySyncFolderFile", "Direction") == "UPLOAD" && SyncSetting("Stat", "SyncEventStatus") == "1"
            && SyncSetting(@"File\OnProcessingMySyncFolderFile", "FilePath") == Path.Combine(LocalSync, "status.bin")
            && (SyncSetting(@"File\OnProcessingMySyncFolderFile", "ProcessedSize") ?? "0").Trim('0') != "");
        WaitUntil(() => (SyncSetting(@"RecentSyncFiles\Files", "0") ?? "").StartsWith("status.bin|"), 180);
        Assert.Equal(Path.Combine(LocalSync, "status.bin"),
            Encoding.UTF8.GetString(Convert.FromBase64String(SyncSetting(@"RecentSyncFiles\Files", "0").Split('|')[3])));
        WaitUntil(() => SyncSetting("Stat", "SyncEventStatus") == "0" && SyncSetting(@"File\OnProcessingMySyncFolderFile", "Direction") == "");
        // The five files synced last, newest first, as the programs' Status lists them.
        foreach (string name in new[] { "r1.txt", "r2.txt", "r3.txt", "r4.txt", "r5.txt" })
        {
            Write(Path.Combine(LocalSync, name), name);
            WaitUntil(() => (SyncSetting(@"RecentSyncFiles\Files", "0") ?? "").StartsWith(name + "|"));
        }
        Assert.Equal(new[] { "r5.txt", "r4.txt", "r3.txt", "r2.txt", "r1.txt" }, new[] { "0", "1", "2", "3", "4" }.Select(n => SyncSetting(@"RecentSyncFiles\Files", n).Split('|')[0]));

        SetAccount("maxfilesize", "1");
        File.WriteAllBytes(Path.Combine(LocalSync, "movie.bin"), new byte[1024 * 1024 + 1]);
        Write(Path.Combine(LocalSync, "what?.txt"), "a name the service refuses");
        // Each refused file is tried ten times before the next one is taken.
        WaitUntil(() => (SyncSetting(@"ProblemFiles\Sync", Path.Combine(LocalSync, "movie.bin")) ?? "").EndsWith("|221")
            && (SyncSetting(@"ProblemFiles\Sync", Path.Combine(LocalSync, "what?.txt")) ?? "").EndsWith("|213"), 180);
        Assert.False(File.Exists(Path.Combine(RemoteSync, "movie.bin")));
        // Their tries read the files, which is no change: they then rest, and the engine is idle.
        WaitUntil(() => SyncSetting("Stat", "SyncEventStatus") == "0");
        Func<string> refused = () => SyncSetting(@"ProblemFiles\Sync", Path.Combine(LocalSync, "movie.bin")) + SyncSetting(@"ProblemFiles\Sync", Path.Combine(LocalSync, "what?.txt"));
        string recorded = refused();
        Thread.Sleep(3000);
        Assert.Equal(recorded, refused());

        // A lapsed plan is flagged for the programs; a full one also stops the sync.
        SetAccount("expire", "2000/01/01");
        Write(Path.Combine(LocalSync, "lapsed.txt"), "plan lapsed");
        WaitUntil(() => Setting("", "PC226") == "1" && (SyncSetting(@"ProblemFiles\Sync", Path.Combine(LocalSync, "lapsed.txt")) ?? "").EndsWith("|226"), 90);
        Assert.Null(SyncSetting("BackupSetting", "DisableSync"));
        SetAccount("expire", DateTime.Today.AddYears(1).ToString("yyyy/MM/dd"));
        SetAccount("capacity", "0");
        Write(Path.Combine(LocalSync, "full.txt"), "no room");
        WaitUntil(() => Setting("", "PC224") == "1" && SyncSetting("BackupSetting", "DisableSync") == "1", 90);
        Assert.False(File.Exists(Path.Combine(RemoteSync, "full.txt")));
    }

    [Fact]
    public void SyncsTheBrowsersBookmarksAndRecordsThemForTheBookmarkSyncer()
    {
        string chrome = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google", "Chrome", "User Data", "Default", "Bookmarks");
        string firefox = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mozilla", "Firefox");
        try
        {
            Write(chrome, "{\"roots\":{}}");
            Write(Path.Combine(firefox, "profiles.ini"), "[Profile0]\r\nName=default\r\nPath=Profiles/test.default\r\n");
            Write(Path.Combine(firefox, "Profiles", "test.default", "places.sqlite"), "firefox places");
            using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupSetting\SyncRule\Misc"))
            {
                k.SetValue("CHROME_BOOKMARK", "CHROME_BOOKMARK");
                k.SetValue("FF3_BOOKMARK", "FF3_BOOKMARK");
            }
            Write(Path.Combine(RemoteSync, "keep.txt"), "not an empty folder, so no sample");
            StartSyncing();
            string remote = Path.Combine(Data, "storage", User, "sync");
            WaitUntil(() => Read(Path.Combine(remote, "CHROME_BOOKMARK", "Bookmarks")) == "{\"roots\":{}}" && Read(Path.Combine(remote, "FF3_BOOKMARK", "places.sqlite")) == "firefox places");
            WaitUntil(() => SyncSetting(@"RecentSyncBookmark\Files", "1") != null);
            Assert.Equal(new[] { "CHROME_BOOKMARK", "FF3_BOOKMARK" }, new[] { "0", "1" }.Select(n => SyncSetting(@"RecentSyncBookmark\Files", n).Split('|')[0]).OrderBy(s => s));
            // A bookmark added in Chrome.
            Write(chrome, "{\"roots\":{\"added\":\"here\"}}");
            WaitUntil(() => Read(Path.Combine(remote, "CHROME_BOOKMARK", "Bookmarks")) == "{\"roots\":{\"added\":\"here\"}}");

            Write(Path.Combine(remote, "CHROME_BOOKMARK", "Bookmarks"), "{\"roots\":{\"from\":\"another computer\"}}");
            File.SetLastWriteTimeUtc(Path.Combine(remote, "CHROME_BOOKMARK", "Bookmarks"), DateTime.UtcNow.AddMinutes(10));
            WaitUntil(() => Read(chrome) == "{\"roots\":{\"from\":\"another computer\"}}");
        }
        finally
        {
            Directory.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google"), true);
            Directory.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mozilla"), true);
        }
    }

    [Fact]
    public void DisableSyncStopsTheSyncAndADownloadItCutResumesFromItsOffset()
    {
        // Big enough to be cut halfway: the engine fetches it a KiB at a time.
        byte[] big = new byte[6 * 1024 * 1024];
        new Random(1).NextBytes(big);
        Directory.CreateDirectory(RemoteSync);
        File.WriteAllBytes(Path.Combine(RemoteSync, "big.bin"), big);
        StartSignedIn();
        string temp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Briveria WebStorage", "TempDownload");
        WaitUntil(() => Directory.Exists(temp) && Directory.GetFiles(temp).Any(f => new FileInfo(f).Length > 0), 60);
        SetBackupSetting("DisableSync", "1");
        Thread.Sleep(3000);
        string part = Directory.GetFiles(temp).Single();
        long offset = new FileInfo(part).Length;
        Assert.InRange(offset, 1, big.Length - 1);
        // What was received stays; the resumed download appends the rest to it.
        File.WriteAllBytes(part, new byte[offset]);

        Write(Path.Combine(RemoteSync, "while disabled.txt"), "waits");
        Thread.Sleep(4000);
        Assert.False(File.Exists(Path.Combine(LocalSync, "while disabled.txt")));
        Assert.False(File.Exists(Path.Combine(LocalSync, "big.bin")));

        SetBackupSetting("DisableSync", "0");
        WaitUntil(() => File.Exists(Path.Combine(LocalSync, "while disabled.txt")) && File.Exists(Path.Combine(LocalSync, "big.bin"))
            && new FileInfo(Path.Combine(LocalSync, "big.bin")).Length == big.Length, 90);
        byte[] got = File.ReadAllBytes(Path.Combine(LocalSync, "big.bin"));
        Assert.Equal(big.Length, got.Length);
        Assert.True(got.Take((int)offset).All(b => b == 0));
        Assert.True(got.Skip((int)offset).SequenceEqual(big.Skip((int)offset)));
    }

    [Fact]
    public void DisableSyncAutomationLeavesTheServicesFilesWhereTheyAre()
    {
        Write(Path.Combine(RemoteSync, "stays.txt"), "not fetched");
        SetBackupSetting("DisableSyncAutomation", "1");
        StartSignedIn();
        WaitUntil(() => SyncSetting("BackupSetting", "Token") != null && Directory.Exists(LocalSync));
        Thread.Sleep(6000);
        Assert.False(File.Exists(Path.Combine(LocalSync, "stays.txt")));
        Assert.Null(SyncSetting("Stat", "LastSyncFromServerTime"));
    }
}
