using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Win32;
using Obsaza.Utility;
using Xunit;

// The rules the backup rests on, through the engine's BulkProcess in this process.
public partial class EngineTests
{
    object BackupProcess()
    {
        return New("RalvoRio.Yostore.BulkProcess", new Dictionary<string, object> { { "userID", User }, { "mainSyncFolderPath", LocalSync } });
    }

    [Fact]
    public void OnlyScheduledBackupStopsAtItsStopTimeAndAWindowPastMidnightBelongsToItsFirstDay()
    {
        object process = BackupProcess();
        object upload = New("Obsaza.Utility.webUpload", new Dictionary<string, object> { { "userID", User } });
        string yesterday = DayNumber(DateTime.Now.AddDays(-1));
        Func<string, string, string, string, bool> drops = (scheduled, days, start, stop) =>
        {
            SetBackupSetting("DisableBackupAutomation", scheduled);
            SetBackupSetting("BackupDay", days);
            SetBackupSetting("BackupStartTime", start);
            SetBackupSetting("BackupStopTime", stop);
            bool dropped = (bool)Call(process, "checkIfNeedDropBackupBecauseofScheduleStopTime");
            // The check that ends an upload already under way answers the same.
            Assert.Equal(dropped, (bool)Call(upload, "checkIfNeedDropBackupBecauseofScheduleStopTime"));
            return dropped;
        };
        Assert.False(drops("0", "1,2,3,4,5,6,7", "00:00", "00:01"));
        Assert.True(drops("1", "1,2,3,4,5,6,7", "00:00", "00:01"));
        Assert.False(drops("1", "1,2,3,4,5,6,7", "00:00", "23:59"));
        // From 23:59 to 00:00 the next day: past its stop, it is over only if it began yesterday.
        Assert.True(drops("1", yesterday, "23:59", "00:00"));
        Assert.False(drops("1", Today, "23:59", "00:00"));
        // From 00:01 to 00:00 the next day: before midnight, its stop time is still ahead.
        Assert.False(drops("1", "1,2,3,4,5,6,7", "00:01", "00:00"));
    }

    [Fact]
    public void BackupLeavesOutExcludedTypesUnderItsRulesExcludedFoldersAndTheSyncFolder()
    {
        object process = BackupProcess();
        Write(Path.Combine(Local, "Docs", "draft.TMP"), "a type left out under a rule");
        Write(Path.Combine(Local, "Elsewhere", "draft.tmp"), "the same type outside every rule");
        Write(Path.Combine(Local, "Docs", "Private", "diary.txt"), "an excluded folder");
        Write(Path.Combine(LocalSync, "synced.txt"), "synced, not backed up");
        // The engine's own lists, as Form1 loads them from the Backup program's settings.
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupRule")) k.SetValue(Path.Combine(Local, "Docs"), "0");
        using (RegistryKey k = Registry.CurrentUser.CreateSubKey(YoStore + @"\" + User + @"\BackupExcluRule")) k.SetValue(Path.Combine(Local, "Docs", "Private") + @"\", "1");
        SetBackupSetting("ExcludeFileType", ".bak|.tmp");
        process.GetType().GetField("backupExcludeFolderLocalPathList").SetValue(process, new[] { Path.Combine(Local, "Docs", "Private") });
        process.GetType().GetField("backupExcludeFolderListCount").SetValue(process, 1);
        Func<string, bool, bool> excluded = (path, backup) => (bool)Call(process, "isInExcludeList", Path.Combine(Local, path), backup);

        Assert.True(excluded(Path.Combine("Docs", "draft.TMP"), true));
        Assert.False(excluded(Path.Combine("Elsewhere", "draft.tmp"), true));
        Assert.True(excluded(Path.Combine("Docs", "Private", "diary.txt"), true));
        Assert.False(excluded(Path.Combine("Docs", "Private", "diary.txt"), false));
        Assert.True((bool)Call(process, "isInExcludeList", Path.Combine(LocalSync, "synced.txt"), true));
        // An excluded folder itself is matched by its exact name only.
        Assert.True((bool)Call(process, "CheckBackupExcluRule", Path.Combine(Local, "Docs", "Private") + @"\"));
        Assert.False((bool)Call(process, "CheckBackupExcluRule", Path.Combine(Local, "Docs", "Private", "diary.txt")));
    }

    [Fact]
    public void ChangedBlocksAreFoundByTheirCrcAndAShortenedFileSendsItsLastBlockAgain()
    {
        object process = BackupProcess();
        Directory.CreateDirectory(Unique);
        byte[] bytes = new byte[40000];
        new Random(3).NextBytes(bytes);
        string file = Path.Combine(Data, "blocks.bin");
        File.WriteAllBytes(file, bytes);
        Call(process, "generateBackupCRC32Value", file, "7");
        Func<List<string>> changed = () => (List<string>)Call(process, "findBackupCRC32Difference", file, "7");
        Func<int, int, string> block = (sequence, length) => sequence + "|" + CRC32.CalcCRC32Byte(bytes.Skip((sequence - 1) * 16384).Take(length).ToArray());
        Assert.Empty(changed());

        bytes[20000] ^= 0xFF;
        File.WriteAllBytes(file, bytes);
        Assert.Equal(new[] { block(2, 16384) }, changed());

        bytes[20000] ^= 0xFF;
        File.WriteAllBytes(file, bytes.Take(16384).ToArray());
        Assert.Equal(new[] { block(1, 16384) }, changed());
    }
}
