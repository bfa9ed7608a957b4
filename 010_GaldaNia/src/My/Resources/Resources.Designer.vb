Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GaldaNia.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property btn_blue1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_blue1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property btn_green1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_green1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property bubble_bg02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bubble_bg02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property icon60() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("icon60", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_CN() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_DE() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_ES() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_FR() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_IT() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_JP() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_KR() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_PT() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_RU() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_TW() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_download_now_US() As String
            Get
                Return ResourceManager.GetString("Update_btn_download_now_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_CN() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_DE() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_ES() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_FR() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_IT() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_JP() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_KR() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_PT() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_RU() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_TW() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_remind_later_US() As String
            Get
                Return ResourceManager.GetString("Update_btn_remind_later_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_CN() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_DE() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_ES() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_FR() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_IT() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_JP() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_KR() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_PT() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_RU() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_TW() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Update_btn_update_now_US() As String
            Get
                Return ResourceManager.GetString("Update_btn_update_now_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_CN() As String
            Get
                Return ResourceManager.GetString("Updater_msg_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_DE() As String
            Get
                Return ResourceManager.GetString("Updater_msg_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_ES() As String
            Get
                Return ResourceManager.GetString("Updater_msg_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_FR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_IT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_JP() As String
            Get
                Return ResourceManager.GetString("Updater_msg_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_KR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_PT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_RU() As String
            Get
                Return ResourceManager.GetString("Updater_msg_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_CN() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_DE() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_ES() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_FR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_IT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_JP() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_KR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_PT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_RU() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_TW() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_title_US() As String
            Get
                Return ResourceManager.GetString("Updater_msg_title_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_TW() As String
            Get
                Return ResourceManager.GetString("Updater_msg_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_US() As String
            Get
                Return ResourceManager.GetString("Updater_msg_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_CN() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_DE() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_ES() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_FR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_IT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_JP() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_KR() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_PT() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_RU() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_TW() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg_version_US() As String
            Get
                Return ResourceManager.GetString("Updater_msg_version_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_CN() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_DE() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_ES() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_FR() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_IT() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_JP() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_KR() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_PT() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_RU() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_TW() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_msg1_US() As String
            Get
                Return ResourceManager.GetString("Updater_msg1_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_CN() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_DE() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_ES() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_FR() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_IT() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_JP() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_KR() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_PT() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_RU() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_TW() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_notice_msg_US() As String
            Get
                Return ResourceManager.GetString("Updater_notice_msg_US", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_CN() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_CN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_DE() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_DE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_ES() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_ES", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_FR() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_FR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_IT() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_IT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_JP() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_JP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_KR() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_KR", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_PT() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_PT", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_RU() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_RU", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_TW() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_TW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updater_Sync_msg_US() As String
            Get
                Return ResourceManager.GetString("Updater_Sync_msg_US", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
