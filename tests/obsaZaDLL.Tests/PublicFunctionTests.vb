Imports Microsoft.Win32
Imports obsaZaDLL

''' <summary>PublicFunction as the programs use it, on the registry store of this user.</summary>
Public Class PublicFunctionTests
    Implements IDisposable

    Private Const YoStore As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
    Private ReadOnly PF As PublicFunction = PublicFunction.GetPF(200809170900, False)

    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(YoStore, False)
    End Sub

    ''' <summary>What a wizard stores after a sign-in (002 BackupWizard).</summary>
    Private Sub StoreCredentials(ByVal uid As String)
        Dim CR As New CRijndael
        PF.USERID = "Encrypt:" & CR.StringEncrypt(CR.StringEncrypt(uid, ""), PF.GetPC_ID())
        PF.userPassword = "Encrypt:" & CR.StringEncrypt(CR.StringEncrypt("password1", ""), PF.GetPC_ID())
    End Sub

    <Fact>
    Public Sub CredentialsStoredByAWizardAreReadBackByALoader()
        Assert.True(PF.USERID_Is_Null)
        Assert.True(PF.userPassword_Is_Null)
        Assert.Equal("", PF.GetUID)
        Assert.Same(PF, PublicFunction.GetPF("200809170900", False))

        StoreCredentials("someone@example.com")

        ' 002 BackupLoader reads the stored value itself.
        Dim UID As String = PF.USERID
        With New CRijndael
            Assert.Equal("someone@example.com", .StringDecrypt(.StringDecrypt(UID.Split(":").GetValue(1), PF.GetPC_ID), ""))
        End With
        Assert.Equal("someone@example.com", PF.GetUID)
        Assert.False(PF.USERID_Is_Null Or PF.userPassword_Is_Null)
        Assert.False(PF.UserIdIsAutoAccount)
        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStore)
            Assert.Equal(UID, rk.GetValue("USERID"))
        End Using

        StoreCredentials("@@A1B2C3")
        Assert.True(PF.UserIdIsAutoAccount)
        PF.USERID = "Encrypt:damaged"
        Assert.Equal("", PF.GetUID)
    End Sub

    <Fact>
    Public Sub FirstRunFlagIsPerProgramAndNeedsNoUser()
        PF.CreateUserRegSetting("BackupSetting")
        Assert.False(PF.CheckFunctionWizardHadRun("BackupSetting", "Backup", ""))

        PF.SetFunctionWizardHadRun("BackupSetting", "Backup", "")

        Assert.True(PF.CheckFunctionWizardHadRun("BackupSetting", "Backup"))
        Assert.False(PF.CheckFunctionWizardHadRun("CalendarSetting", "Calendar", ""))
    End Sub

    <Fact>
    Public Sub UserSettingsGetTheEngineDefaultsOnceAndWaitForAUser()
        PF.Backup_Enable = True
        Assert.False(PF.Backup_Enable)

        StoreCredentials("someone@example.com")
        PF.CreateUserRegSetting("BackupSetting")
        Assert.True(PF.Backup_Enable)
        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStore & "\someone@example.com\BackupSetting")
            Assert.Equal("-10000", rk.GetValue("PCFolderID"))
        End Using

        PF.Backup_Enable = False
        PF.CreateUserRegSetting("BackupSetting")
        Assert.False(PF.Backup_Enable)
    End Sub

    <Fact>
    Public Sub RulesAreAddedListedAndRemoved()
        Assert.Equal(0, PF.Backup_GetRuleListFromRuletable.Count)
        StoreCredentials("someone@example.com")

        PF.Backup_AddRule("/home/someone/Documents")
        PF.Backup_AddRule("/home/someone/Pictures")
        Dim ruletable As SortedList = PF.Backup_GetRuleListFromRuletable()
        Assert.Equal(2, ruletable.Count)
        Assert.Contains("/home/someone/Pictures", ruletable.GetValueList().Cast(Of String))
        ruletable.SetByIndex(0, "")
        Assert.Equal(2, PF.Backup_GetRuleListFromRuletable.Count)

        Assert.True(PF.Backup_IsInRule("/home/someone/Documents/letters", False))
        Assert.False(PF.Backup_IsInRule("/home/someone/Documents2", False))
        Assert.False(PF.Backup_IsInRule("/home/someone", False))
        Assert.True(PF.Backup_IsInRule("/home/someone", True))
        PF.MySyncFolderState_MySyncFolderPath = "/home/someone/MySyncFolder/"
        Assert.True(PF.CheckFolderIsSync("/home/someone/MySyncFolder/photos"))
        Assert.False(PF.CheckFolderIsSync("/home/someone/Documents"))
        Assert.False(PF.CheckFolderIsSync(""))

        PF.Backup_DelRule("/home/someone/Documents")
        ruletable = PF.Backup_GetRuleListFromRuletable()
        Assert.Equal(1, ruletable.Count)
        Assert.Equal("/home/someone/Pictures", ruletable.GetByIndex(0))
        Assert.False(PF.Backup_IsInRule("/home/someone/Documents/letters", False))
    End Sub

    <Fact>
    Public Sub ScheduleAndExcludedTypesRoundTripInTheEngineFormat()
        StoreCredentials("someone@example.com")
        Assert.Equal("1,2,3,4,5,6,7", PF.Schedule_BackupDay)
        Assert.Equal("00:00", PF.Schedule_BackupStartTime)
        Assert.Equal("23:59", PF.Schedule_BackupStopTime)

        PF.DisableBackupAutomation = True
        PF.Schedule_BackupDay = "1,3,7"
        PF.Schedule_BackupStartTime = "08:30"
        PF.Schedule_BackupStopTime = "17:00"
        PF.Backup_ExcludeFileType = String.Join(PF.Backup_ExcludeFileType_SplitChar, {".tmp", ".bak"})

        Assert.True(PF.DisableBackupAutomation)
        Assert.Equal({"1", "3", "7"}, PF.Schedule_BackupDay.Split(","))
        Assert.Equal(8, CInt(PF.Schedule_BackupStartTime.Substring(0, 2)))
        Assert.True(PF.Schedule_BackupStartTime < PF.Schedule_BackupStopTime)
        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey(YoStore & "\someone@example.com\BackupSetting")
            Assert.Equal("1", rk.GetValue("DisableBackupAutomation"))
            Assert.Equal({".tmp", ".bak"}, CStr(rk.GetValue("ExcludeFileType")).Split("|"c))
        End Using
    End Sub

    <Fact>
    Public Sub ProblemFilesWrittenByTheEngineAreReadThroughTheUserKey()
        StoreCredentials("someone@example.com")
        Assert.Null(PF.OpenCurrentUserReg(YoStore & "\" & PF.GetUID & "\ProblemFiles\Backup", False))
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(YoStore & "\someone@example.com\ProblemFiles\Backup")
            rk.SetValue("/home/someone/Documents/locked.doc", Now.ToString() & "|-10")
            rk.SetValue("/home/someone/Documents/big.iso", Now.ToString() & "|221")
        End Using

        Dim reasons As New List(Of String)
        Using rg As RegistryKey = PF.OpenCurrentUserReg(YoStore & "\" & PF.GetUID & "\ProblemFiles\Backup", False)
            Assert.Equal(2, rg.ValueCount)
            For Each value As String In rg.GetValueNames
                reasons.Add(PF.GetNameFromPath(value) & " " & CStr(rg.GetValue(value)).Split("|").GetValue(1))
                Assert.Equal("/home/someone/Documents", PF.GetParentPathFromPath(value))
            Next
        End Using
        reasons.Sort()
        Assert.Equal({"big.iso 221", "locked.doc -10"}, reasons)
        Assert.Equal("", PF.GetParentPathFromPath("file.txt"))
        Assert.Equal("C:\Briveria WebStorage\u", PF.GetParentPathFromPath("C:\Briveria WebStorage\u\MySyncFolder\"))
        Assert.Equal("", PF.GetNameFromPath(""))
    End Sub

    <Fact>
    Public Sub StatusComesFromTheEngineValues()
        StoreCredentials("someone@example.com")
        PF.CountBackupAndSync()
        Assert.Equal(0, PF.Info_BackupPercent)
        Assert.Equal(PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.Complete, PF.Sync_SyncScanStatus)

        Dim u As String = YoStore & "\someone@example.com"
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(u & "\Stat")
            rk.SetValue("TotalFiles", "10")
            rk.SetValue("ProcessedFiles", "4")
            rk.SetValue("TotalSize", "2048")
            rk.SetValue("ProcessedSize", "512")
            rk.SetValue("SyncScanStatus", "1")
        End Using
        Using rk As RegistryKey = Registry.CurrentUser.CreateSubKey(u & "\File\OnProcessingMySyncFolderFile")
            rk.SetValue("Direction", "DOWNLOAD")
        End Using

        Assert.Equal(0, PF.Backup_ProcessedFiles)
        PF.CountBackupAndSync()
        Assert.Equal(6, PF.Info_BackupWaitFiles)
        Assert.Equal(1536, PF.Info_BackupWaitSize)
        Assert.Equal(25, PF.Info_BackupPercent)
        Assert.Equal(PublicFunction.OnSyncScanStatus.ENUM_Sync_Statue.OnSyncScan_As_OnLog, PF.Sync_SyncScanStatus)
        Assert.Equal("download", PF.MySyncFolderState_OnProcessingMySyncFolderFile_isUpload)
        Assert.Equal("0 KB", PF.SizeStrFromLength(0))
        Assert.Equal("1.5 MB", PF.SizeStrFromLength(1572864))
    End Sub

    <Fact>
    Public Sub WordingComesFromTheProgramFolder()
        Assert.Equal("Monday", PF.GetWording("Schedule_Day1", True))
        Assert.Contains("%value1%", PF.GetWording("FilesAndSize", True))
        Assert.StartsWith("https://", PF.GetWording("URL_Upgrade", True))
        Assert.Equal("", PF.GetWording("No_such_key", True))
        Assert.Equal("", PF.GetWording("", True))
        Assert.True(IO.File.Exists(PF.WorkFolder & "LANGUAGE" & IO.Path.DirectorySeparatorChar & "en-us.resx"))
    End Sub

End Class
