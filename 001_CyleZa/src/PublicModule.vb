''' <summary>
''' Public fields, not constants, so any code can reassign these names.
''' </summary>
Module PublicModule
    Public AP_Name As String = "Mobileapp"
    Public RegKey_Name As String = "MobileappSetting"
End Module
