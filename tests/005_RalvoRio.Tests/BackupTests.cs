using System;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using Xunit;

// The engine's backup into the computer's folder, run from its start as a user's machine starts
// it, with the rules the Backup program stores, against the storage service stand-in.
public partial class EngineTests
{
    string Local { get { return Path.Combine(Data, "local"); } }

    // Where the service keeps a backed-up path: under the computer's folder, one folder a name.
    string Remote(string localPath)
    {
        return Path.Combine(Data, "storage", User, "backup", Environment.MachineName) + localPath;
    }

    // A day as the schedule numbers it: 1 Monday to 7 Sunday.
    static string DayNumber(DateTime date)
    {
        return date.DayOfWeek == DayOfWeek.Sunday ? "7" : ((int)date.DayOfWeek).ToString();
    }

    static string Today
    {
        get { return DayNumber(DateTime.Now); }
    }

    static void SetBackupSetting(string name, string value)
    {
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupSetting")) k.SetValue(name, value);
    }

    // What the Backup program's Apply stores: the rules (folders and files) and backup switched on.
    static void BackUp(params string[] paths)
    {
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupSetting\BackupRule"))
            foreach (string path in paths) k.SetValue(path, "");
        SetBackupSetting("BackupEnable", "1");
    }

    // Asks the engine as the programs do, with BackupSetting values, again every 5 s until done:
    // Mono's registry can lose a value another process writes to a key the engine holds open.
    static void AskUntil(Func<bool> done, params string[] namesAndValues)
    {
        var asked = DateTime.MinValue;
        WaitUntil(() =>
        {
            if (DateTime.Now - asked > TimeSpan.FromSeconds(5))
            {
                for (int i = 0; i < namesAndValues.Length; i += 2) SetBackupSetting(namesAndValues[i], namesAndValues[i + 1]);
                asked = DateTime.Now;
            }
            return done();
        }, 60);
    }

    string LastBackupScan()
    {
        return SyncSetting("Stat", "LastBackupScanTime");
    }

    [Fact]
    public void BacksUpFoldersAndFilesWithoutWhatIsExcludedThenOnlyTheChangedBlocks()
    {
        string docs = Path.Combine(Local, "Docs");
        string single = Path.Combine(Local, "single.bin");
        Write(Path.Combine(docs, "a.txt"), "kept");
        Write(Path.Combine(docs, "Sub", "b.txt"), "nested");
        Write(Path.Combine(docs, "draft.tmp"), "an excluded type");
        Write(Path.Combine(docs, "Private", "c.txt"), "in an excluded folder");
        byte[] bytes = new byte[50000];
        new Random(2).NextBytes(bytes);
        File.WriteAllBytes(single, bytes);
        BackUp(docs, single);
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupSetting\BackupExcluRule")) k.SetValue(Path.Combine(docs, "Private"), "");
        SetBackupSetting("ExcludeFileType", ".tmp|.bak");
        StartSignedIn();

        WaitUntil(() => LastBackupScan() != null && File.Exists(Remote(single)), 60);
        Assert.Equal("kept", Read(Remote(Path.Combine(docs, "a.txt"))));
        Assert.Equal("nested", Read(Remote(Path.Combine(docs, "Sub", "b.txt"))));
        Assert.Equal(bytes, File.ReadAllBytes(Remote(single)));
        Assert.False(File.Exists(Remote(Path.Combine(docs, "draft.tmp"))));
        Assert.False(Directory.Exists(Remote(Path.Combine(docs, "Private"))));

        // Only changed 16 KiB blocks go up: the service's own (different) third block stays.
        string version = HeadVersion(Remote(single));
        byte[] held = File.ReadAllBytes(Remote(single));
        held[40000] ^= 0xFF;
        DateTime time = File.GetLastWriteTimeUtc(Remote(single));
        File.WriteAllBytes(Remote(single), held);
        File.SetLastWriteTimeUtc(Remote(single), time);
        Thread.Sleep(1100);
        bytes[100] ^= 0xFF;
        File.WriteAllBytes(single, bytes);
        // The service copies the new content over the file, so a read can meet it still short.
        WaitUntil(() => File.ReadAllBytes(Remote(single)) is var b && b.Length > 100 && b[100] == bytes[100]);
        Assert.Equal(held[40000], File.ReadAllBytes(Remote(single))[40000]);
        Assert.Equal((int.Parse(version) + 1).ToString(), HeadVersion(Remote(single)));

        // Asked for a backup, it runs again at once, and sends nothing the service holds.
        string scan = LastBackupScan();
        string unchanged = HeadVersion(Remote(Path.Combine(docs, "a.txt")));
        AskUntil(() => LastBackupScan() != scan, "NeedBackup", "1");
        Assert.Equal(unchanged, HeadVersion(Remote(Path.Combine(docs, "a.txt"))));

        // A newer time on the same blocks sends none and keeps the file's ID, so the next change
        // still sends only its block.
        File.SetLastWriteTimeUtc(single, DateTime.UtcNow.AddMinutes(5));
        scan = LastBackupScan();
        AskUntil(() => LastBackupScan() != scan, "NeedBackup", "1");
        bytes[200] ^= 0xFF;
        File.WriteAllBytes(single, bytes);
        WaitUntil(() => File.ReadAllBytes(Remote(single)) is var b && b.Length > 200 && b[200] == bytes[200]);
        Assert.Equal(held[40000], File.ReadAllBytes(Remote(single))[40000]);
    }

    [Fact]
    public void ScheduledBackupWaitsForItsDayAndStartTimeAndSendsNothingAfterItsStopTime()
    {
        string file = Path.Combine(Local, "plan.txt");
        Write(file, "scheduled");
        BackUp(file);
        SetBackupSetting("DisableBackupAutomation", "1");
        SetBackupSetting("BackupDay", Today);
        SetBackupSetting("BackupStartTime", "23:59");
        StartSignedIn();
        WaitUntil(() => !new[] { null, "", "-10000" }.Contains(SyncSetting("BackupSetting", "PCFolderID")) && SyncSetting("Stat", "LastSyncScanTime") != null, 60);
        Thread.Sleep(3000);
        Assert.Null(LastBackupScan());

        // Another day: not even asking runs it.
        string otherDay = Today == "1" ? "2" : "1";
        AskUntil(() => SyncSetting("BackupSetting", "NeedBackup") == "1", "BackupDay", otherDay, "BackupStartTime", "00:00", "DBNeedReload", "1");
        Thread.Sleep(3000);
        Assert.Null(LastBackupScan());

        // Its day, past its start time but also past its stop time: it runs and sends nothing.
        AskUntil(() => LastBackupScan() != null, "BackupDay", Today, "BackupStopTime", "00:01", "DBNeedReload", "1");
        Assert.False(File.Exists(Remote(file)));

        AskUntil(() => File.Exists(Remote(file)), "BackupStopTime", "23:59", "NeedBackup", "1");
    }

    [Fact]
    public void BackupNowSendsItsItemsAtOnceAndEmptiesTheList()
    {
        string file = Path.Combine(Local, "report.txt");
        Write(file, "first");
        BackUp(Local);
        // Scheduled for today: it runs at the start, and no change is sent between runs.
        SetBackupSetting("DisableBackupAutomation", "1");
        SetBackupSetting("BackupDay", Today);
        StartSignedIn();
        WaitUntil(() => Read(Remote(file)) == "first", 60);
        Thread.Sleep(1100);
        Write(file, "second");
        Thread.Sleep(3000);
        Assert.Equal("first", Read(Remote(file)));

        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupNow")) k.SetValue(file, "");
        AskUntil(() => Read(Remote(file)) == "second", "HasBackupNowItem", "1");
        WaitUntil(() => Setting(@"\" + User + @"\BackupNow", file) == null);
    }

    [Fact]
    public void WritesTheBackupStatusProblemFilesAndTheNoBackupReminderForThePrograms()
    {
        string docs = Path.Combine(Local, "Docs");
        Write(Path.Combine(docs, "a.txt"), "small");
        byte[] big = new byte[16 * 1024 * 1024];
        File.WriteAllBytes(Path.Combine(docs, "big.bin"), big);
        BackUp(docs);
        SetBackupSetting("ShowBackupPopUP_NoBackupInterval", "2");
        StartSignedIn();

        // While a file goes up, the programs see which and how far, and that a scan runs.
        WaitUntil(() => SyncSetting(@"File\OnProcessingBackupFile", "FilePath") == Path.Combine(docs, "big.bin")
            && (SyncSetting(@"File\OnProcessingBackupFile", "ProcessedSize") ?? "0").Trim('0') != "" && SyncSetting("Stat", "BackupScanStatus") == "1", 60);
        WaitUntil(() => LastBackupScan() != null && SyncSetting("Stat", "BackupScanStatus") == "0", 180);
        string rule = @"Stat\" + docs.Replace(@"\", "_");
        Assert.Equal("2", SyncSetting(rule, "TotalFiles"));
        Assert.Equal("2", SyncSetting(rule, "ProcessedFiles"));
        Assert.Equal((big.Length + 5).ToString(), SyncSetting(rule, "TotalSize"));
        Assert.Equal("", SyncSetting(@"File\OnProcessingBackupFile", "FilePath"));

        // A file the plan refuses is listed with its reason; with a file left, the reminder comes.
        SetAccount("maxfilesize", "1");
        File.WriteAllBytes(Path.Combine(docs, "too big.bin"), new byte[1024 * 1024 + 1]);
        WaitUntil(() => (SyncSetting(@"ProblemFiles\Backup", Path.Combine(docs, "too big.bin")) ?? "").EndsWith("|221"), 90);
        Assert.False(File.Exists(Remote(Path.Combine(docs, "too big.bin"))));
        WaitUntil(() => Setting("", "NewPop") == "No backup has run for 0 day(s).");
    }

    [Fact]
    public void ALapsedOrFullPlanStopsBackupAndALostComputerFolderIsMadeAgain()
    {
        string file = Path.Combine(Local, "Notes", "a.txt");
        Write(file, "backed up");
        BackUp(Local);
        StartSignedIn();
        WaitUntil(() => Read(Remote(file)) == "backed up", 60);

        // The computer's folder is gone from the service: the engine notices on its next run, and
        // the next reload makes the folder again and backs up into it.
        string folderId = SyncSetting("BackupSetting", "PCFolderID");
        Directory.Delete(Path.Combine(Data, "storage", User, "backup", Environment.MachineName), true);
        AskUntil(() => SyncSetting("BackupSetting", "PCFolderID") == "-10000", "NeedBackup", "1");
        AskUntil(() => Read(Remote(file)) == "backed up", "DBNeedReload", "1");
        Assert.NotEqual(folderId, SyncSetting("BackupSetting", "PCFolderID"));

        SetAccount("expire", "2000/01/01");
        Write(Path.Combine(Local, "lapsed.txt"), "plan lapsed");
        WaitUntil(() => Setting("", "PC226") == "1" && (SyncSetting(@"ProblemFiles\Backup", Path.Combine(Local, "lapsed.txt")) ?? "").EndsWith("|226"), 90);
        Assert.Equal("1", SyncSetting("BackupSetting", "BackupEnable"));

        SetAccount("expire", DateTime.Today.AddYears(1).ToString("yyyy/MM/dd"));
        SetAccount("capacity", "0");
        Write(Path.Combine(Local, "full.txt"), "no room");
        WaitUntil(() => Setting("", "PC224") == "1" && SyncSetting("BackupSetting", "BackupEnable") == "0" && SyncSetting("BackupSetting", "DisableSync") == "1", 90);
        Assert.False(File.Exists(Remote(Path.Combine(Local, "full.txt"))));
    }

    [Fact]
    public void MirrorsRenamesAndDeletesIntoTheComputersFolder()
    {
        Write(Path.Combine(Local, "old name.txt"), "renamed");
        Write(Path.Combine(Local, "unwanted.txt"), "deleted");
        Write(Path.Combine(Local, "Album", "photo.jpg"), "picture");
        BackUp(Local);
        StartSignedIn();
        WaitUntil(() => File.Exists(Remote(Path.Combine(Local, "Album", "photo.jpg"))) && File.Exists(Remote(Path.Combine(Local, "unwanted.txt")))
            && File.Exists(Remote(Path.Combine(Local, "old name.txt"))) && LastBackupScan() != null, 60);

        File.Move(Path.Combine(Local, "old name.txt"), Path.Combine(Local, "new name.txt"));
        WaitUntil(() => Read(Remote(Path.Combine(Local, "new name.txt"))) == "renamed" && !File.Exists(Remote(Path.Combine(Local, "old name.txt"))));
        File.Delete(Path.Combine(Local, "unwanted.txt"));
        WaitUntil(() => !File.Exists(Remote(Path.Combine(Local, "unwanted.txt"))));
        Directory.Move(Path.Combine(Local, "Album"), Path.Combine(Local, "Holidays"));
        WaitUntil(() => File.Exists(Remote(Path.Combine(Local, "Holidays", "photo.jpg"))) && !Directory.Exists(Remote(Path.Combine(Local, "Album"))));
    }
}
