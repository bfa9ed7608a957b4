Imports System.Globalization
Imports System.Text
Imports System.Net
Imports System.Xml
Imports Microsoft.Win32
Imports System.IO
Imports System.Management

Public Class GaldaNia
    Dim rss_update_url As String = "http://update.cloudsync.example/aws/update/?exe=%value1%&zip=%value2%&locale=%value3%"
    Dim rss_update_log_url As String = "http://update.cloudsync.example/aws/updaterlog/"
    Dim UpdateUUID As String = ""
    Dim DownloadFilePath As String = ""

    Private WithEvents Timer_Update As System.Windows.Forms.Timer

    Dim restr As String = ""
    Dim proxyURI As String = ""
    Dim proxyPORT As String = ""
    Dim proxyUID As String = ""
    Dim proxyPWD As String = ""
    Dim proxyEnable As Boolean = False
    Dim useProxy As String = ""

    Private LanguageSet As String = ""
    Private iLanguageSetForServer As String = ""

    Public Declare Function GetSystemDefaultLangID Lib "kernel32" () As Short
    Public Declare Function IsWow64Process Lib "kernel32.dll" (ByVal hProcess As IntPtr, ByRef Wow64Process As Boolean) As Integer
    Friend Shared HadGetOP6432 As Boolean = False
    Friend Shared OPIs64 As Boolean = False

    Private Sub GaldaNia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Hide()
        Catch ex As Exception

        End Try
        Try
            Me.SendToBack()
        Catch ex As Exception

        End Try
        Try
            Me.SendToBack()
        Catch ex As Exception

        End Try

        If PrevInstance() Then
            Try
                Application.Exit()
            Catch ex As Exception

            End Try
        Else
            Try
                Me.Size = New Size(0, 0)
            Catch ex As Exception

            End Try

            Dim _UC As UpdateClass = New UpdateClass

            If _UC.CheckUpdate Then
                Dim msgStr As String = ""

                msgStr = GetWording("Updater_msg") + vbCrLf + GetWording("Updater_msg_version").Replace("%value%", _UC.UpdateDownloadVersion) + vbCrLf + vbCrLf + GetWording("Updater_Sync_msg")

                Dim fMsgDialog As MsgDialog = New MsgDialog
                fMsgDialog.Show_Msg = msgStr
                fMsgDialog.Show_Title = GetWording("Updater_msg_title")
                fMsgDialog.Show_Button = GetWording("Update_btn_download_now")
                fMsgDialog.Show_Button_Cancel = GetWording("Update_btn_remind_later")
                fMsgDialog.Show_LinkArea = Nothing
                fMsgDialog.Show_LinkAction = "https://www.cloudsync.example/navigate/downloads/menu.jsp?menu=win&fud=1"
                fMsgDialog.TopMost = True
                If fMsgDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                End If
                fMsgDialog = Nothing

            End If

            Application.Exit()
        End If
    End Sub

    Public Function ShowMsgDialog(ByVal TitleText As String, ByVal Msg As String, ByVal MsgLink As LinkArea, ByVal LinkAction As String, ByVal ButtonText As String, ByVal ButtonCancelText As String) As System.Windows.Forms.DialogResult
    End Function

    Private Function GetWording(ByVal KeyName As String) As String
        Dim LocaleType As String = GetLanguageSet.Substring(3, 2).ToUpper()
        Dim WordingText As String = ""
        Try
            Try
                WordingText = Trim(My.Resources.ResourceManager.GetObject(KeyName + "_" + LocaleType) & "")
            Catch ex As Exception
            End Try
            If WordingText = "" Then
                LocaleType = LanguageSetCheck_ForServer.Substring(3, 2)
            End If
            Try
                WordingText = Trim(My.Resources.ResourceManager.GetObject(KeyName + "_" + LocaleType) & "")
            Catch ex As Exception
            End Try
            Me.Text = WordingText
        Catch ex As Exception

        End Try
        Return WordingText
    End Function


    Public Function PrevInstance() As Boolean
        Dim mProcessName As String
        Try
            mProcessName = Process.GetCurrentProcess.ProcessName
            If PublicFunction.FindProcesses(mProcessName).Count > 1 Then
                PrevInstance = True
                Exit Function
            Else
                PrevInstance = False
            End If
        Catch ex As Exception

            PrevInstance = False
        End Try
    End Function

    Public Sub AutoProxy(ByRef request As System.Net.WebClient)

        Dim _ProxyEnable As Integer = 0
        Dim _ProxyServer As String = ""
        Dim Regs As Microsoft.Win32.RegistryKey
        Regs = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\")
        Try
            _ProxyEnable = Regs.GetValue("ProxyEnable")
            _ProxyServer = DirectCast(Regs.GetValue("ProxyServer"), String)
        Catch ex As Exception
            _ProxyEnable = 0
            _ProxyServer = ""
        End Try
        If _ProxyEnable = 1 Then
            System.Net.ServicePointManager.Expect100Continue = False
            Dim arrProxy() As String = _ProxyServer.Split(";")
            For Each aProxy As String In arrProxy
                If aProxy.IndexOf("http=") >= 0 Then
                    _ProxyServer = aProxy.Substring(aProxy.IndexOf("http=") + 5)
                    Exit For
                End If
            Next
            Dim fixedwebproxy As New System.Net.WebProxy(_ProxyServer)
            fixedwebproxy.Credentials = CredentialCache.DefaultNetworkCredentials
            request.Proxy = fixedwebproxy
        Else
            request.Proxy = Nothing
        End If
    End Sub

    Private Sub AutoProxy(ByRef request As System.Net.WebRequest)
        Dim _ProxyEnable As Integer = 0
        Dim _ProxyServer As String = ""
        Dim Regs As Microsoft.Win32.RegistryKey
        Regs = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\")
        Try
            _ProxyEnable = Regs.GetValue("ProxyEnable")
            _ProxyServer = DirectCast(Regs.GetValue("ProxyServer"), String)
        Catch ex As Exception
            _ProxyEnable = 0
            _ProxyServer = ""
        End Try
        If _ProxyEnable = 1 Then
            System.Net.ServicePointManager.Expect100Continue = False
            Dim arrProxy() As String = _ProxyServer.Split(";")
            For Each aProxy As String In arrProxy
                If aProxy.IndexOf("http=") >= 0 Then
                    _ProxyServer = aProxy.Substring(aProxy.IndexOf("http=") + 5)
                    Exit For
                End If
            Next
            Dim fixedwebproxy As New System.Net.WebProxy(_ProxyServer)
            fixedwebproxy.Credentials = CredentialCache.DefaultNetworkCredentials
            request.Proxy = fixedwebproxy
        Else
            request.Proxy = Nothing
        End If
    End Sub

    Public Function SimplyGet(ByVal url As String) As String
        Dim wc As New System.Net.WebClient

        Dim eproxyURL As String = ""
        Dim eproxyPORT As String = ""
        Dim eproxyUID As String = ""
        Dim eproxyPWD As String = ""
        Dim eproxy As WebProxy = Nothing

        If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("UseProxy", "A") = "N" Then
            wc.Proxy = Nothing
            eproxy = Nothing
        ElseIf Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("UseProxy", "A") = "A" Then
            Call AutoProxy(wc)
        Else
            eproxyURL = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyUrl", "")
            eproxyPORT = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyPort", "")
            eproxyUID = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyUID", "")
            eproxyPWD = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyPassword", "")

            eproxy = New System.Net.WebProxy
            If eproxy Is Nothing Then
                wc.Proxy = Nothing
            Else
                If eproxyURL = "" Then
                    wc.Proxy = Nothing
                Else
                    If eproxyPORT = "" Then
                        eproxy = New System.Net.WebProxy(eproxyURL)
                    ElseIf IsNumeric(eproxyPORT) Then
                        eproxy = New System.Net.WebProxy(eproxyURL, CInt(eproxyPORT))
                    Else
                        eproxy = New System.Net.WebProxy(eproxyURL)
                    End If

                    If eproxyUID = "" Then
                    Else
                        eproxy.Credentials = New System.Net.NetworkCredential(eproxyUID, eproxyPWD)
                    End If

                    wc.Proxy = eproxy
                End If
            End If
        End If

        Dim utf8 As New System.Text.UTF8Encoding
        Try
            Dim myStream As System.IO.Stream = wc.OpenRead(url)
            Dim myStr As New StreamReader(myStream, utf8)
            Dim restr As New StringBuilder
            Dim tempstr As String = ""
            tempstr = myStr.ReadLine()
            restr.Append(tempstr)
            Do While Trim(tempstr & "").Length > 0
                tempstr = myStr.ReadLine()
                restr.Append(tempstr)
            Loop
            myStream.Close()
            SimplyGet = restr.ToString
        Catch ex As Exception
            SimplyGet = ""
        End Try
    End Function
    Private Function LogToServer(ByVal state As String) As Boolean
        Dim s As Boolean

        Dim _Version As String = GetLocalMachineBriveriaWebstorageVersion()

        Dim url As String = rss_update_log_url + "?u=" + UpdateUUID + "&v=" + _Version + "&s=" + state
        Dim msg As String = SimplyGet(url)
        If msg = "" Then
            s = False
        Else
            s = True
        End If
        Return s
    End Function

    Private Sub Timer_Update_Tick(sender As Object, e As EventArgs) Handles Timer_Update.Tick
        Try
            Timer_Update.Stop()
            Timer_Update.Interval = 100000000
            Try
                rss_update_url = rss_update_url.Replace("%value1%", GetLocalMachineBriveriaWebstorageVersion())
                rss_update_url = rss_update_url.Replace("%value2%", OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("VersionZ", ""))
                rss_update_url = rss_update_url.Replace("%value3%", LanguageSetCheck_ForServer())
            Catch ex As Exception
            End Try
            Try
                useProxy = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("UseProxy", "N")
                useProxy = useProxy.ToUpper(System.Globalization.CultureInfo.CurrentCulture)
                If useProxy = "N" Then
                    proxyEnable = False
                ElseIf useProxy = "A" Then
                    proxyEnable = True
                Else
                    proxyEnable = True
                    proxyURI = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyUrl", "")
                    proxyPORT = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyPort", "")
                    proxyUID = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyUID", "")
                    proxyPWD = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("ProxyPassword", "")
                    If proxyURI = "" Then
                        proxyEnable = False
                    End If
                End If
            Catch ex As Exception
                proxyEnable = False
            End Try
            Dim wr_get As WebRequest
            Dim r_get As StreamReader
            Dim getProxy As WebProxy
            Try
                wr_get = WebRequest.Create(rss_update_url)
                wr_get.Method = "GET"
                If proxyEnable Then
                    If useProxy = "A" Then
                        Call AutoProxy(wr_get)
                    Else
                        If proxyURI = "" Then
                            wr_get.Proxy = Nothing
                        Else
                            If proxyPORT = "" Then
                                getProxy = New WebProxy(proxyURI)
                            ElseIf IsNumeric(proxyPORT) Then
                                getProxy = New WebProxy(proxyURI, CInt(proxyPORT))
                            Else
                                getProxy = New WebProxy(proxyURI)
                            End If
                            If proxyUID = "" Then
                            Else
                                getProxy.Credentials = New System.Net.NetworkCredential(proxyUID, proxyPWD)
                            End If
                            System.Net.ServicePointManager.Expect100Continue = False
                            wr_get.Proxy = getProxy
                        End If
                    End If
                Else
                    wr_get.Proxy = Nothing
                End If

                r_get = New StreamReader(wr_get.GetResponse.GetResponseStream, System.Text.Encoding.UTF8)
                restr = r_get.ReadToEnd()

            Catch ex As Exception

                Application.Exit()
                Try
                    Return
                Catch ex2 As Exception
                End Try
            End Try

            Dim xmlrss As New XmlDocument
            Try
                xmlrss.LoadXml(restr)
            Catch ex As Exception

                Application.Exit()
                Try
                    Return
                Catch ex2 As Exception
                End Try
            End Try


            Dim item As String = ""
            Dim link As String = ""
            Dim guid As String = ""
            Dim descr As String = ""
            Dim pubdate As String = ""

            Try
                Dim rootNode As XmlNodeList = xmlrss.SelectNodes("rss")
                Dim itemNodes As XmlNodeList = rootNode(0).SelectSingleNode("channel").SelectNodes("item")
                For Each itemNode As XmlNode In itemNodes
                    If itemNode.SelectSingleNode("title").InnerText.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "aws-updater" Then
                        link = itemNode.SelectSingleNode("link").InnerText
                        guid = itemNode.SelectSingleNode("guid").InnerText
                        descr = itemNode.SelectSingleNode("description").InnerText
                    End If
                Next
                xmlrss = Nothing
                Try
                    Dim xml As New XmlDocument
                    xml.LoadXml("<root>" & descr & "</root>")
                    pubdate = "Click [OK] to install BRIVERIA WebStorage now !"
                    item = xml.SelectSingleNode("root").SelectSingleNode("oninstall").Attributes.Item(0).Value
                    xml = Nothing
                Catch ex As Exception
                End Try
            Catch ex As Exception

                Application.Exit()
                Try
                    Return
                Catch ex2 As Exception
                End Try
            End Try

            If Trim(link & "") = "" Or Trim(guid & "") = "" Or Trim(pubdate & "") = "" Then
                Application.Exit()
                Try
                    Return
                Catch ex2 As Exception
                End Try
            End If

            Dim test As New CRijndael
            Dim _USERID As String = ""
            Try
                _USERID = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("USERID", "")
                Dim _str() As String = _USERID.Split(":")
                _USERID = test.StringDecrypt(test.StringDecrypt(_str.GetValue(1), GetPC_ID()), "")
            Catch ex As Exception
            End Try
            test = Nothing

            Try
                Dim wr_download As WebRequest
                Dim usedproxy As WebProxy
                wr_download = WebRequest.Create(link)
                wr_download.Method = "GET"
                If proxyEnable Then
                    If useProxy = "A" Then
                        Call AutoProxy(wr_download)
                    Else
                        If proxyURI = "" Then
                            wr_download.Proxy = Nothing
                        Else
                            If proxyPORT = "" Then
                                usedproxy = New WebProxy(proxyURI)
                            ElseIf IsNumeric(proxyPORT) Then
                                usedproxy = New WebProxy(proxyURI, CInt(proxyPORT))
                            Else
                                usedproxy = New WebProxy(proxyURI)
                            End If
                            If proxyUID = "" Then
                            Else
                                usedproxy.Credentials = New System.Net.NetworkCredential(proxyUID, proxyPWD)
                            End If
                            wr_download.Proxy = usedproxy
                        End If
                    End If
                Else
                    wr_download.Proxy = Nothing
                End If

                DownloadFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                If Not DownloadFilePath.EndsWith("\") Then
                    DownloadFilePath = DownloadFilePath + "\"
                End If

                DownloadFilePath = DownloadFilePath + "BRIVERIA WebStorage\Update"
                Directory.CreateDirectory(DownloadFilePath)
                DownloadFilePath = DownloadFilePath + "\" + "BRIVERIAWebStorage" + guid + ".exe"

                If File.Exists(DownloadFilePath) Then
                    Call File.Delete(DownloadFilePath)
                End If

                Dim myfile As FileStream = File.Create(DownloadFilePath)
                Dim myStream As System.IO.Stream = wr_download.GetResponse.GetResponseStream()

                Dim onetime As Int32 = 1024 '每次读的数据长度
                Dim myData(onetime) As Byte ' 读取时的缓冲 

                Dim readLong As Integer = myStream.Read(myData, 0, onetime)
                Dim alldone As Int32 = 0 ' 已读取的数据长度 
                Dim prog As Long = 0


                Do While readLong > 0

                    myfile.Write(myData, 0, readLong)

                    readLong = myStream.Read(myData, 0, onetime)

                    prog += readLong

                Loop
                myfile.Close()
                myStream.Close()
            Catch ex As Exception
                Call LogToServer("0")
                Application.Exit()
                Try
                    Return
                Catch ex2 As Exception
                End Try
            End Try

            If File.Exists(DownloadFilePath) Then
                Call LogToServer("1")

                Dim AskUpdateDialog As New AskUpdate
                Dim LocaleType As String = GetLanguageSet.Substring(3, 2).ToUpper()
                Dim Msg_Title As String = ""
                Dim Msg_Body As String = ""
                Try
                    Msg_Title = Trim(My.Resources.ResourceManager.GetObject("Updater_msg_title" + "_" + LocaleType) & "")
                    If Msg_Title = "" Then
                        LocaleType = LanguageSetCheck_ForServer.Substring(3, 2)
                    End If
                    Me.Text = Msg_Title
                Catch ex As Exception
                End Try
                AskUpdateDialog.Lang = LocaleType
                If AskUpdateDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Call LogToServer("2")
                Else
                    Call LogToServer("3")
                    Application.Exit()
                    Return
                End If

            Else
                Call LogToServer("0")
                Application.Exit()
                Return
            End If


            Try
                If _USERID.StartsWith("@") Then
                    OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("USERID", "")
                    OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore", True).SetValue("USERPASSWORD", "")
                End If
            Catch ex As Exception
            End Try

            Dim current_process As Process = Nothing
            If File.Exists(DownloadFilePath) Then

                Try
                    Me.Size = New Size(0, 0)
                Catch ex As Exception
                End Try

                Try
                    Dim psi As New ProcessStartInfo(DownloadFilePath)
                    If item.Trim.Length > 0 Then
                        psi.Arguments = " " + item
                    End If
                    psi.CreateNoWindow = True
                    psi.Arguments = " /S"
                    current_process = System.Diagnostics.Process.Start(psi)
                    psi = Nothing
                Catch ex As Exception
                End Try
                Try
                    While Not current_process.HasExited
                        System.Threading.Thread.Sleep(100)
                    End While
                Catch ex As Exception
                End Try
                Try
                    If guid = GetLocalMachineBriveriaWebstorageVersion() Then
                        Call LogToServer("4")
                        Dim psi As New ProcessStartInfo(GetLocalMachineBriveriaWebstoragePath() + "BriveriaWSPanel.exe")
                        psi.UseShellExecute = True
                        psi.Verb = "open"
                        current_process = System.Diagnostics.Process.Start(psi)
                        psi = Nothing
                    Else
                        Call LogToServer("5")
                    End If
                Catch ex As Exception
                End Try
            End If


        Catch ex As Exception
        End Try

        Application.Exit()
    End Sub

    Function GetPC_ID() As String
        Dim result As String = ""
        Try
            Dim str As New System.Management.ManagementObjectSearcher("SELECT PNPDeviceID FROM Win32_DiskDrive")
            For Each strMgt As ManagementObject In str.Get
                result = strMgt("PNPDeviceID")
                If result.Length > 0 Then
                    Exit For
                End If
            Next
            str = Nothing
        Catch ex As Exception
            Try
                Dim str As New System.Management.ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                For Each strMgt As ManagementObject In str.Get
                    result = strMgt("ProcessorId")
                    If result.Length > 0 Then
                        Exit For
                    End If
                Next
                str = Nothing
            Catch ex1 As Exception
            End Try
        End Try

        If result.Length > 16 Then
            result = result.Substring(result.Length - 16, 16)
        ElseIf result.Length < 16 Then
            Do While result.Length < 16
                result = result + (result)
            Loop
            result = result.Substring(0, 16)
        End If
        Return result
    End Function

    Private Sub ZipUpdate()
        Try
            Dim wr_get As WebRequest
            Dim r_get As StreamReader
            Dim getProxy As WebProxy
            wr_get = WebRequest.Create(rss_update_url)
            wr_get.Method = "GET"
            If proxyEnable Then
                If useProxy = "A" Then
                    Call AutoProxy(wr_get)
                Else
                    If proxyURI = "" Then
                        wr_get.Proxy = Nothing
                    Else
                        If proxyPORT = "" Then
                            getProxy = New WebProxy(proxyURI)
                        ElseIf IsNumeric(proxyPORT) Then
                            getProxy = New WebProxy(proxyURI, CInt(proxyPORT))
                        Else
                            getProxy = New WebProxy(proxyURI)
                        End If
                        If proxyUID = "" Then
                        Else
                            getProxy.Credentials = New System.Net.NetworkCredential(proxyUID, proxyPWD)
                        End If
                        wr_get.Proxy = getProxy
                    End If
                End If
            Else
                wr_get.Proxy = Nothing
            End If

            r_get = New StreamReader(wr_get.GetResponse.GetResponseStream, System.Text.Encoding.UTF8)
            restr = r_get.ReadToEnd()

        Catch ex As Exception
            Application.Exit()
        End Try
        Dim xmlrss As New XmlDocument
        Try
            xmlrss.LoadXml(restr)
        Catch ex As Exception
            Application.Exit()
        End Try
        Dim link As String = ""
        Dim guid As String = ""

        Try
            Dim rootNode As XmlNodeList = xmlrss.SelectNodes("rss")
            Dim itemNodes As XmlNodeList = rootNode(0).SelectSingleNode("channel").SelectNodes("item")
            For Each itemNode As XmlNode In itemNodes
                If itemNode.SelectSingleNode("title").InnerText.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "update-unzip" Then
                    link = itemNode.SelectSingleNode("link").InnerText
                    guid = itemNode.SelectSingleNode("guid").InnerText
                End If
            Next
            xmlrss = Nothing
        Catch ex As Exception
            Application.Exit()
        End Try
        If link = "" Or guid = "" Then
            Application.Exit()
        End If
    End Sub

    Public ReadOnly Property UserLanguage() As String
        Get
            Return OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("UserLanguage", "").Replace("_", "-")
        End Get
    End Property

    Public ReadOnly Property GetLanguageSet() As String
        Get
            Dim ul As String = UserLanguage
            If ul = "" Then
                Try
                    LanguageSet = CStr(OpenCurrentUserReg("Software\Microsoft\Internet Explorer\International").GetValue("AcceptLanguage", "")).Split(",").GetValue(0)
                Catch ex As Exception
                End Try
                LanguageSetCheck(LanguageSet)
            Else
                LanguageSet = ul
            End If
            Return LanguageSet
        End Get
    End Property

    Private Sub LanguageSetCheck(ByRef LanguageSet As String)
        Try
            If LanguageSet = "" Then
                Dim langid As Integer = 0
                Try
                    langid = GetSystemDefaultLangID()
                Catch ex0 As Exception
                End Try
                LanguageSet = Hex(langid)
                If LanguageSet.Length = 1 Then
                    LanguageSet = "000" + LanguageSet
                ElseIf LanguageSet.Length = 2 Then
                    LanguageSet = "00" + LanguageSet
                ElseIf LanguageSet.Length = 3 Then
                    LanguageSet = "0" + LanguageSet
                End If
                Try
                    LanguageSet = CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\MIME\Database\Rfc1766").GetValue(LanguageSet, "en-us")).Split(";").GetValue(0)
                Catch ex As Exception
                    Try
                        LanguageSet = CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432NODE\Classes\MIME\Database\Rfc1766").GetValue(LanguageSet, "en-us")).Split(";").GetValue(0)
                    Catch ex2 As Exception
                    End Try
                End Try
            End If
            Try
                Dim LS As String = LanguageSet.Substring(0, 2).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                If LS = "zh" Then
                    If LanguageSet = "zh-tw" Then
                        LanguageSet = "zh-tw"
                    ElseIf LanguageSet = "zh-cn" Then
                        LanguageSet = "zh-cn"
                    ElseIf LanguageSet = "zh-hk" Then
                        LanguageSet = "zh-tw"
                    ElseIf LanguageSet = "zh-sg" Then
                        LanguageSet = "zh-cn"
                    ElseIf LanguageSet = "zh-mo" Then
                        LanguageSet = "zh-tw"
                    End If
                Else
                    If LS = "en" Then
                        LanguageSet = "en-us"
                    ElseIf LS = "fr" Then
                        LanguageSet = "fr-fr"
                    ElseIf LS = "de" Then
                        LanguageSet = "de-de"
                    ElseIf LS = "es" Then
                        LanguageSet = "es-es"
                    ElseIf LS = "ru" Then
                        LanguageSet = "ru-ru"
                    ElseIf LS = "it" Then
                        LanguageSet = "it-it"
                    ElseIf LS = "ko" Then
                        LanguageSet = "ko-kr"
                    ElseIf LS = "ja" Then
                        LanguageSet = "ja-jp"
                    ElseIf LS = "ar" Then
                        LanguageSet = "ar-ae"
                    ElseIf LS = "cs" Then
                        LanguageSet = "cs-cz"
                    ElseIf LS = "da" Then
                        LanguageSet = "da-dk"
                    ElseIf LS = "el" Then
                        LanguageSet = "el-gr"
                    ElseIf LS = "fi" Then
                        LanguageSet = "fi-fi"
                    ElseIf LS = "hu" Then
                        LanguageSet = "hu-hu"
                    ElseIf LS = "nl" Then
                        LanguageSet = "nl-nl"
                    ElseIf LS = "nb" Then
                        LanguageSet = "nb-no"
                    ElseIf LS = "no" Then
                        LanguageSet = "nb-no"
                    ElseIf LS = "pl" Then
                        LanguageSet = "pl-pl"
                    ElseIf LS = "pt" Then
                        If LanguageSet = "pt-br" Then
                            LanguageSet = "pt-br"
                        ElseIf LanguageSet = "pt" Then
                            LanguageSet = "pt-pt"
                        ElseIf LanguageSet = "pt-pt" Then
                            LanguageSet = "pt-pt"
                        End If
                    ElseIf LS = "sk" Then
                        LanguageSet = "sk-sk"
                    ElseIf LS = "sv" Then
                        LanguageSet = "sv-se"
                    ElseIf LS = "th" Then
                        LanguageSet = "th-th"
                    ElseIf LS = "tr" Then
                        LanguageSet = "tr-tr"
                    ElseIf LS = "vi" Then
                        LanguageSet = "vi-vn"
                    Else
                        LanguageSet = LanguageSet + "-" + LanguageSet
                        LanguageSet = LanguageSet.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                        LanguageSet = "en-us"
                    End If
                End If
            Catch ex As Exception
                LanguageSet = "en-us"
            End Try
        Catch ex As Exception
            LanguageSet = "en-us"
        End Try
    End Sub

    Public Function LanguageSetCheck_ForServer() As String

        Try
            Try
                iLanguageSetForServer = CStr(OpenCurrentUserReg("Software\Microsoft\Internet Explorer\International").GetValue("AcceptLanguage", "")).Split(",").GetValue(0)
                If iLanguageSetForServer = "" Then
                    Dim langid As Integer = GetSystemDefaultLangID()
                    iLanguageSetForServer = Hex(langid)
                    If iLanguageSetForServer.Length = 1 Then
                        iLanguageSetForServer = "000" + iLanguageSetForServer
                    ElseIf iLanguageSetForServer.Length = 2 Then
                        iLanguageSetForServer = "00" + iLanguageSetForServer
                    ElseIf iLanguageSetForServer.Length = 3 Then
                        iLanguageSetForServer = "0" + iLanguageSetForServer
                    End If
                    iLanguageSetForServer = CStr(OpenLocalMachineReg("SOFTWARE\Classes\MIME\Database\Rfc1766").GetValue(iLanguageSetForServer, "en-us")).Split(";").GetValue(0)
                End If
            Catch ex0 As Exception
            End Try

            If iLanguageSetForServer.IndexOf("_") <= 0 Then
                iLanguageSetForServer = iLanguageSetForServer.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            End If
            Dim LS As String = iLanguageSetForServer.Substring(0, 2).ToLower(System.Globalization.CultureInfo.InvariantCulture)
            If LS = "zh" Then
                If iLanguageSetForServer = "zh-tw" Then
                    iLanguageSetForServer = "zh_TW"
                ElseIf iLanguageSetForServer = "zh-cn" Then
                    iLanguageSetForServer = "zh_CN"
                ElseIf iLanguageSetForServer = "zh-hk" Then
                    iLanguageSetForServer = "zh_TW"
                ElseIf iLanguageSetForServer = "zh-sg" Then
                    iLanguageSetForServer = "zh_CN"
                ElseIf iLanguageSetForServer = "zh-mo" Then
                    iLanguageSetForServer = "zh_TW"
                End If
            Else
                If LS = "en" Then
                    iLanguageSetForServer = "en_US"
                ElseIf LS = "fr" Then
                    iLanguageSetForServer = "fr_FR"
                ElseIf LS = "de" Then
                    iLanguageSetForServer = "de_DE"
                ElseIf LS = "es" Then
                    iLanguageSetForServer = "es_ES"
                ElseIf LS = "ru" Then
                    iLanguageSetForServer = "ru_RU"
                ElseIf LS = "it" Then
                    iLanguageSetForServer = "it_IT"
                ElseIf LS = "ko" Then
                    iLanguageSetForServer = "ko_KR"
                ElseIf LS = "ja" Then
                    iLanguageSetForServer = "ja_JP"
                ElseIf LS = "ar" Then
                    iLanguageSetForServer = "ar_AE"
                ElseIf LS = "cs" Then
                    iLanguageSetForServer = "cs_CZ"
                ElseIf LS = "da" Then
                    iLanguageSetForServer = "da_DK"
                ElseIf LS = "el" Then
                    iLanguageSetForServer = "el_GR"
                ElseIf LS = "fi" Then
                    iLanguageSetForServer = "fi_FI"
                ElseIf LS = "hu" Then
                    iLanguageSetForServer = "hu_HU"
                ElseIf LS = "nl" Then
                    iLanguageSetForServer = "nl_NL"
                ElseIf LS = "nb" Then
                    iLanguageSetForServer = "nb_NO"
                ElseIf LS = "no" Then
                    iLanguageSetForServer = "nb_NO"
                ElseIf LS = "pl" Then
                    iLanguageSetForServer = "pl_PL"
                ElseIf LS = "pt" Then
                    If iLanguageSetForServer = "pt-br" Then
                        iLanguageSetForServer = "pt_BR"
                    ElseIf iLanguageSetForServer = "pt" Then
                        iLanguageSetForServer = "pt_PT"
                    ElseIf iLanguageSetForServer = "pt-pt" Then
                        iLanguageSetForServer = "pt_PT"
                    End If
                ElseIf LS = "sk" Then
                    iLanguageSetForServer = "sk_SK"
                ElseIf LS = "sv" Then
                    iLanguageSetForServer = "sv_SE"
                ElseIf LS = "th" Then
                    iLanguageSetForServer = "th_TH"
                ElseIf LS = "tr" Then
                    iLanguageSetForServer = "tr_TR"
                ElseIf LS = "vi" Then
                    iLanguageSetForServer = "vi_VN"
                Else
                    iLanguageSetForServer = "en_US"
                End If
            End If
        Catch ex As Exception
            iLanguageSetForServer = "en_US"
        End Try
        LanguageSetCheck_ForServer = iLanguageSetForServer

    End Function

    Public Function GetLocalMachineBriveriaWebstorageVersion() As String
        Dim x64_reg_path As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
        Dim x86_reg_path As String = "SOFTWARE\WOW6432NODE\OBSAZA\OmniStore\YoStore"
        x64_reg_path = x64_reg_path.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        x86_reg_path = x86_reg_path.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim resultver As String = Nothing
        Dim x64_version As String = ""
        Dim x86_version As String = ""

        Try
            x64_version = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x64_reg_path, False).GetValue("Version", "") & "")
        Catch ex2 As Exception
            x64_version = ""
        End Try
        Try
            x86_version = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x86_reg_path, False).GetValue("Version", "") & "")
        Catch ex2 As Exception
            x86_version = ""
        End Try

        If x64_version = "" Then
            If x86_version = "" Then
                Return ""
            Else
                Return x86_version
            End If
        Else
            If x86_version = "" Then
                Return x64_version
            Else
                Try
                    Dim vx64 As Version = New System.Version(x64_version)
                    Dim vx86 As Version = New System.Version(x86_version)
                    If vx64 > vx86 Then
                        resultver = x64_version
                    Else
                        resultver = x86_version
                    End If
                Catch ex As Exception
                End Try
                Return resultver
            End If
        End If
    End Function

    Public Function GetLocalMachineBriveriaWebstoragePath() As String
        Dim x64_reg_path As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
        Dim x86_reg_path As String = "SOFTWARE\WOW6432NODE\OBSAZA\OmniStore\YoStore"
        x64_reg_path = x64_reg_path.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        x86_reg_path = x86_reg_path.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim resultver As String = Nothing
        Dim x64_version As String = ""
        Dim x86_version As String = ""
        Dim x64_path As String = ""
        Dim x86_path As String = ""

        Try
            x64_version = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x64_reg_path, False).GetValue("Version", "") & "")
        Catch ex2 As Exception
            x64_version = ""
        End Try
        Try
            x64_path = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x64_reg_path, False).GetValue("Path", "") & "")
        Catch ex2 As Exception
            x64_path = ""
        End Try
        Try
            x86_version = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x86_reg_path, False).GetValue("Version", "") & "")
        Catch ex2 As Exception
            x86_version = ""
        End Try
        Try
            x86_path = Trim(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(x86_reg_path, False).GetValue("Path", "") & "")
        Catch ex2 As Exception
            x86_path = ""
        End Try

        If x64_version = "" Then
            If x86_version = "" Then
                Return ""
            Else
                Return x86_path
            End If
        Else
            If x86_version = "" Then
                Return x64_path
            Else
                Try
                    Dim vx64 As Version = New System.Version(x64_version)
                    Dim vx86 As Version = New System.Version(x86_version)
                    If vx64 > vx86 Then
                        resultver = x64_path
                    Else
                        resultver = x86_path
                    End If
                Catch ex As Exception
                End Try
                Return resultver
            End If
        End If
    End Function

    Public Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As Microsoft.Win32.RegistryKey
        RegPath = RegPath.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
        Dim _Reg As Microsoft.Win32.RegistryKey = Nothing
        Try
            If System_OSPlatformIsX64() Then
                If System.Environment.OSVersion.Version.Major = 6 And System.Environment.OSVersion.Version.Minor = 0 Then
                    Try
                        _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        _Reg = Nothing
                    End Try
                ElseIf Not RegPath.StartsWith("SOFTWARE") Then
                ElseIf Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                    If RegPath = "SOFTWARE" Then
                    ElseIf RegPath.Length >= 9 Then
                        RegPath = RegPath.Substring(8)
                        RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                    End If
                    Try
                        _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        _Reg = Nothing
                    End Try
                End If
            Else
                _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception
        End Try
        If _Reg Is Nothing Then
            _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)

            If _Reg Is Nothing Then
                If RegPath.StartsWith("SOFTWARE") Then
                    If Not RegPath.StartsWith("SOFTWARE\WOW6432NODE\") Then
                        If RegPath = "SOFTWARE" Then
                        ElseIf RegPath.Length >= 9 Then
                            RegPath = RegPath.Substring(8)
                            RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                        End If
                        Try
                            _Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                        Catch ex As Exception
                            _Reg = Nothing
                        End Try
                    End If
                End If
            End If
        End If
        Return _Reg
    End Function


    Public Function OpenCurrentUserReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As Microsoft.Win32.RegistryKey
        Dim _Reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath, CanWrite)

        Return _Reg

    End Function

    Public ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get
            If HadGetOP6432 Then
                Return OPIs64
            Else
                Dim result As Boolean
                Dim p As Process
                p = Process.GetCurrentProcess
                Dim flag As Boolean = False
                If (IsWow64Process(p.Id, flag) <> 0) Then
                    If flag Then
                        result = True
                    Else
                        result = False
                    End If
                Else
                    result = True
                End If
                HadGetOP6432 = True
                OPIs64 = result
                Return result
            End If
        End Get
    End Property


End Class
