' Partial WinForms form class carrying the control fields for a backup settings window, with four
' tab pages for status, backed-up items, advanced settings and a schedule. Its list, tab, check
' box and progress bar controls come from the IntegralUI library; the rest are standard Windows
' Forms controls. The constructor builds the controls through InitializeComponent, which is
' defined elsewhere in the partial class and must run before any control field is used. Two
' timers, two public helper objects and a few state fields are also declared here. Dispose
' releases the component container and then the base form.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class BackupSetting
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The four TabPage fields below are the pages this tab control is expected to hold; their
    ''' order on screen is set wherever the control tree is built, not by this declaration order.
    ''' </summary>
    Friend WithEvents TabControl_Backup As LidorSystems.IntegralUI.Containers.TabControl
    Friend WithEvents TabPage_Status As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents TabPage_BackedUpItems As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents TabPage_AdvSetting As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents TabPage_Schedule As LidorSystems.IntegralUI.Containers.TabPage
    Friend WithEvents Label_Form_Info As System.Windows.Forms.Label
    Friend WithEvents Button_AddFile As System.Windows.Forms.Button
    Friend WithEvents Button_AddFolder As System.Windows.Forms.Button
    Friend WithEvents Label_RulesTitle As System.Windows.Forms.Label
    Friend WithEvents Button_Apply1 As System.Windows.Forms.Button
    Friend WithEvents Label_FileType As System.Windows.Forms.Label
    Friend WithEvents Button_Apply2 As System.Windows.Forms.Button
    Friend WithEvents ListBox_FileType As LidorSystems.IntegralUI.Lists.ListBox
    Friend WithEvents Button_Add As System.Windows.Forms.Button
    Friend WithEvents TextBox_FileType As System.Windows.Forms.TextBox
    Friend WithEvents Label_EnterFileType As System.Windows.Forms.Label
    Friend WithEvents ListBox_SelectDays As LidorSystems.IntegralUI.Lists.ListBox
    ''' <summary>
    ''' The continuous and scheduled radio buttons are alternatives, so checking one clears the
    ''' other only if both share the same parent container.
    ''' </summary>
    Friend WithEvents RadioButton_ScheduleBackup As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton_ContinousBackup As System.Windows.Forms.RadioButton
    Friend WithEvents Label_Shcedule_To As System.Windows.Forms.Label
    Friend WithEvents Label_Shcedule_From As System.Windows.Forms.Label
    Friend WithEvents ComboBox_From As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox_To As System.Windows.Forms.ComboBox
    Friend WithEvents Button_Apply3 As System.Windows.Forms.Button
    Friend WithEvents Label_NB_PV As System.Windows.Forms.Label
    Friend WithEvents Label_NB_BackedUp As System.Windows.Forms.Label
    Friend WithEvents ProgressBar_AllBackup As LidorSystems.IntegralUI.Controls.ProgressBar
    Friend WithEvents ProgressBar_NowBackup As LidorSystems.IntegralUI.Controls.ProgressBar
    Friend WithEvents Label_AB_BackedUp As System.Windows.Forms.Label
    Friend WithEvents Label_AB_PV As System.Windows.Forms.Label
    Friend WithEvents Label_AB_BackedUpV As System.Windows.Forms.Label
    Friend WithEvents Label_AB_PendingV As System.Windows.Forms.Label
    Friend WithEvents Label_AB_Pending As System.Windows.Forms.Label
    Friend WithEvents Label_Backup_NowState As System.Windows.Forms.Label
    ''' <summary>
    ''' Both dialogs are declared WithEvents, so any handler code that reacts to their events must
    ''' use Handles clauses naming these fields.
    ''' </summary>
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label_NowBackupFile As System.Windows.Forms.Label
    Friend WithEvents ListView_Rules As LidorSystems.IntegralUI.Lists.ListView
    Friend WithEvents PictureBox_PauseBackup As System.Windows.Forms.PictureBox
    Friend WithEvents Button_BuyNow As System.Windows.Forms.Button
    Friend WithEvents Label_TabBackedUpItems_Title As System.Windows.Forms.Label
    Friend WithEvents Label_TabState_Title As System.Windows.Forms.Label
    Friend WithEvents Label_TabAdvSetting_Title As System.Windows.Forms.Label
    Friend WithEvents Label_TabSchedule_Title As System.Windows.Forms.Label
    Friend WithEvents TrackBar_ShowPop_NotBackup As System.Windows.Forms.TrackBar
    Friend WithEvents CheckBox_ShowPop_NotBackup As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_ShowOverlayIcon As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_ShowPop_BackupFinish As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents CheckBox_ShowPop_Schedule As LidorSystems.IntegralUI.Controls.CheckBox
    Friend WithEvents Label_NowBackupFileSize As System.Windows.Forms.Label
    Friend WithEvents LinkLabel_GoToBackupData As System.Windows.Forms.LinkLabel
    Friend WithEvents PictureBox_Title As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_bottom As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label_W As System.Windows.Forms.LinkLabel

    ''' <summary>
    ''' Both fields are Public and left Nothing here, so code outside the form must assign them
    ''' before the form uses them.
    ''' </summary>
    Public PF As obsaZaDLL.PublicFunction
    Public SAPI As obsaZaDLL.ServerAPI
    ''' <summary>
    ''' The two timers are declared WithEvents but not created in this class; their Tick handlers
    ''' fire only after something assigns and starts each timer.
    ''' </summary>
    Private WithEvents ReloadSataeTimer As Timer
    Private WithEvents AccountInfoTimer As Timer
    ''' <summary>
    ''' Starts True, so whatever logic reads it sees the first case as not yet handled.
    ''' </summary>
    Private RunOnecMsgbox_Pcoverlimit As Boolean = True

#Region "Form moveable"

    Dim m_o As Point

#End Region

    Dim MySyncFolderID As String = ""

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components stays Nothing when the designer added no container-owned components, so this
        ' check avoids a null reference.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs on every path, so the base form's own handles are released whether disposing is
        ' True or False.
        MyBase.Dispose(disposing)
    End Sub

End Class
