Module PublicModule

    ''' <summary>
    ''' Public fields, so any code can reassign these names.
    ''' </summary>
    Public AP_Name As String = "Backup"


    Public RegKey_Name As String = "BackupSetting"

    ''' <summary>
    ''' The program folder.
    ''' </summary>
    Public AP_Dir As String = Application.StartupPath

End Module
