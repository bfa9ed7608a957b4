''' <summary>
''' Public fields, not constants, so any code can reassign these names.
''' </summary>
Module PublicModule
    Public AP_Name As String = "BookmarkSyncer"
End Module
