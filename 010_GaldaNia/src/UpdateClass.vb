Imports System.Net
Imports System.Xml
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Class UpdateClass
    Private rss_update_url As String = "http://update.example/aws/win/?exe=%value1%&zip=%value2%&locale=%value3%"
    Private restr As String = ""

    Private proxyURI As String = ""
    Private proxyPORT As String = ""
    Private proxyUID As String = ""
    Private proxyPWD As String = ""
    Private proxyEnable As Boolean = False
    Private useProxy As String = ""

    Public UpdateDownloadUrl As String = ""
    Public UpdateDownloadVersion As String = ""

    Private iLanguageSetForServer As String = ""


#Region "Global Variables"

    ''' <summary>
    ''' Get SystemDefaultLangID
    ''' </summary>
    ''' <returns>Int16</returns>
    <DllImport("kernel32", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function GetSystemDefaultLangID() As Int16
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Shared Function IsWow64Process(ByVal hProcess As IntPtr, ByRef Wow64Process As Boolean) As Integer
    End Function

#End Region

#Region "Must Call Function"

    ''' <summary>
    ''' Must Call Function
    ''' </summary>
    Public Function CheckUpdate() As Boolean
        Dim RetValue As Boolean = False
        Try
            rss_update_url = rss_update_url.Replace("%value1%", GetLocalMachineBriveriaWebstorageVersion)
            rss_update_url = rss_update_url.Replace("%value2%", OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("VersionZ", ""))
            rss_update_url = rss_update_url.Replace("%value3%", LanguageSetCheck_ForServer)
        Catch ex As Exception
            RetValue = False
            GoTo END_AREA
        End Try

        Try
            useProxy = OpenCurrentUserReg("SOFTWARE\OBSAZA\OmniStore\YoStore").GetValue("UseProxy", "N")
            useProxy = useProxy.ToUpper(CultureInfo.CurrentCulture)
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

        Try
            Dim request As WebRequest = WebRequest.Create(rss_update_url)
            request.Method = "GET"

            If proxyEnable = True Then
                If useProxy = "A" Then
                    'IE Proxy Auto
                    AutoProxy(request)
                ElseIf proxyURI = "" Then
                    request.Proxy = Nothing
                Else
                    Dim prx As WebProxy
                    If proxyPORT = "" Then
                        prx = New WebProxy(proxyURI)
                    ElseIf IsNumeric(proxyPORT) = True Then
                        prx = New WebProxy(proxyURI, CInt(proxyPORT))
                    Else
                        prx = New WebProxy(proxyURI)
                    End If
                    If proxyUID <> "" Then
                        prx.Credentials = New NetworkCredential(proxyUID, proxyPWD)
                    End If
                    ServicePointManager.Expect100Continue = False
                    request.Proxy = prx

                End If
            Else
                request.Proxy = Nothing
            End If

            Dim objStream As New IO.StreamReader(request.GetResponse.GetResponseStream, System.Text.Encoding.UTF8)
            restr = objStream.ReadToEnd


        Catch ex As Exception
            RetValue = False
            GoTo END_AREA
        End Try

        Dim objXMLdoc As New XmlDocument
        objXMLdoc.XmlResolver = Nothing
        Try
            objXMLdoc.LoadXml(restr)
        Catch ex As Exception
            RetValue = False
            GoTo END_AREA
        End Try
        Dim DescriptionVal As String = ""
        Dim titleText As String = ""
        Dim onInstall As String = ""

        Try
            Dim xnl As XmlNodeList = objXMLdoc.SelectNodes("rss")
            Dim xnlChanel As XmlNodeList = xnl(0).SelectSingleNode("channel").SelectNodes("item")
            For Each xn As XmlNode In xnlChanel

                If xn.SelectSingleNode("title").InnerText.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "aws-updater" Then
                    UpdateDownloadUrl = xn.SelectSingleNode("link").InnerText
                    UpdateDownloadVersion = xn.SelectSingleNode("guid").InnerText
                    DescriptionVal = xn.SelectSingleNode("description").InnerText

                End If

            Next

            objXMLdoc = Nothing

            Try


                Dim xHeader As New XmlDocument
                xHeader.XmlResolver = Nothing
                xHeader.LoadXml("<root>" & DescriptionVal & "</root>")
                titleText = "Click [OK] to install BRIVERIA WebStorage now !"
                onInstall = xHeader.SelectSingleNode("root").SelectSingleNode("oninstall").Attributes(0).Value
                xHeader = Nothing

            Catch ex As Exception

            End Try
        Catch ex As Exception
            RetValue = False
            GoTo END_AREA
        End Try

        'Step 1 -> TitleText
        'Step 2 -> onInstall
        If Trim(UpdateDownloadUrl & "") = "" Or Trim(UpdateDownloadVersion & "") = "" Or Trim(titleText & "") = "" Then
            Return False
        Else
            Return True
        End If

END_AREA:
        Return RetValue
    End Function

#End Region

#Region "Private"

    Private Function LanguageSetCheck_ForServer() As String
        Dim RetValue As String = ""

        Try
            Try
                iLanguageSetForServer = OpenCurrentUserReg("Software\Microsoft\Internet Explorer\International").GetValue("AcceptLanguage", "")

                iLanguageSetForServer = iLanguageSetForServer.Split(",").GetValue(0)

                If iLanguageSetForServer = "" Then
                    Dim iTmp As Integer = GetSystemDefaultLangID()
                    iLanguageSetForServer = Hex(iTmp)

                    If iLanguageSetForServer.Length = 1 Then
                        iLanguageSetForServer = "000" & iLanguageSetForServer
                    ElseIf iLanguageSetForServer.Length = 2 Then
                        iLanguageSetForServer = "00" & iLanguageSetForServer
                    ElseIf iLanguageSetForServer.Length = 3 Then
                        iLanguageSetForServer = "0" & iLanguageSetForServer
                    End If


                    iLanguageSetForServer = OpenLocalMachineReg("SOFTWARE\Classes\MIME\Database\Rfc1766", False).GetValue(iLanguageSetForServer, "en-us")
                    iLanguageSetForServer = iLanguageSetForServer.Split(";").GetValue(0)
                End If
            Catch ex As Exception

            End Try

            If iLanguageSetForServer.IndexOf("_") <= 0 Then iLanguageSetForServer = iLanguageSetForServer.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            Select Case iLanguageSetForServer.Substring(0, 2).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Case "zh"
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
                    Else
                        GoTo SkipDefault
                    End If

                Case "en"
                    iLanguageSetForServer = "en_US"
                Case "fr"
                    iLanguageSetForServer = "fr_FR"
                Case "de"
                    iLanguageSetForServer = "de_DE"
                Case "es"
                    iLanguageSetForServer = "es_ES"
                Case "ru"
                    iLanguageSetForServer = "ru_RU"
                Case "it"
                    iLanguageSetForServer = "it_IT"
                Case "ko"
                    iLanguageSetForServer = "ko_KR"
                Case "ja"
                    iLanguageSetForServer = "ja_JP"
                Case "ar"
                    iLanguageSetForServer = "ar_AE"
                Case "cs"
                    iLanguageSetForServer = "cs_CZ"
                Case "da"
                    iLanguageSetForServer = "da_DK"
                Case "el"
                    iLanguageSetForServer = "el_GR"
                Case "fi"
                    iLanguageSetForServer = "fi_FI"
                Case "hu"
                    iLanguageSetForServer = "hu_HU"
                Case "nl"
                    iLanguageSetForServer = "nl_NL"
                Case "nb"
                    iLanguageSetForServer = "nb_NO"
                Case "no"
                    iLanguageSetForServer = "nb_NO"
                Case "pl"
                    iLanguageSetForServer = "pl_PL"
                Case "pt"
                    If iLanguageSetForServer = "pt-br" Then
                        iLanguageSetForServer = "pt_BR"
                    ElseIf iLanguageSetForServer = "pt" Then
                        iLanguageSetForServer = "pt_PT"
                    ElseIf iLanguageSetForServer = "pt-pt" Then
                        iLanguageSetForServer = "pt_PT"
                    Else
                        GoTo SkipDefault
                    End If
                Case "sk"
                    iLanguageSetForServer = "sk_SK"
                Case "sv"
                    iLanguageSetForServer = "sv_SE"
                Case "th"
                    iLanguageSetForServer = "th_TH"
                Case "tr"
                    iLanguageSetForServer = "tr_TR"
                Case "vi"
                    iLanguageSetForServer = "vi_VN"
                Case Else
                    iLanguageSetForServer = "en_US"

            End Select
SkipDefault:
        Catch ex As Exception
            iLanguageSetForServer = "en_US"
        End Try

        RetValue = iLanguageSetForServer

        Return RetValue
    End Function

    Private Function GetLocalMachineBriveriaWebstorageVersion() As String
        Dim cmpVer1 As String = ""
        Dim cmpVer2 As String = ""
        Dim SoftPath As String = "SOFTWARE\OBSAZA\OmniStore\YoStore"
        Dim WowSoftPath As String = "SOFTWARE\WOW6432NODE\OBSAZA\OmniStore\YoStore"

        SoftPath = SoftPath.ToUpper(CultureInfo.InvariantCulture)
        WowSoftPath = WowSoftPath.ToUpper(CultureInfo.InvariantCulture)
        GetLocalMachineBriveriaWebstorageVersion = Nothing

        Try
            cmpVer1 = Trim(Registry.LocalMachine.OpenSubKey(SoftPath, False).GetValue("Version", "") & "")
        Catch ex As Exception
            cmpVer1 = ""
        End Try

        Try
            cmpVer2 = Trim(Registry.LocalMachine.OpenSubKey(WowSoftPath, False).GetValue("Version", "") & "")
        Catch ex As Exception
            cmpVer2 = ""
        End Try

        If cmpVer1 = "" Then
            If cmpVer2 = "" Then
                Return ""
            Else
                Return cmpVer2
            End If
        Else
            If cmpVer2 = "" Then
                Return cmpVer1
            Else
                Try
                    Dim tver1 As Version = New Version(cmpVer1)
                    Dim tver2 As Version = New Version(cmpVer2)

                    If tver1 > tver2 Then
                        GetLocalMachineBriveriaWebstorageVersion = cmpVer1
                    Else
                        GetLocalMachineBriveriaWebstorageVersion = cmpVer2
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        Return GetLocalMachineBriveriaWebstorageVersion
    End Function


#End Region

#Region "Registy"

    Private Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        RegPath = RegPath.ToUpper(CultureInfo.InvariantCulture)
        Dim tmpRegKey As RegistryKey = Nothing
        Try
            If System_OSPlatformIsX64 Then
                If Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0 Then
                    Try
                        tmpRegKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        tmpRegKey = Nothing
                    End Try

                    GoTo END_AREA

                End If


                If RegPath.StartsWith("SOFTWARE") = False Then GoTo END_AREA

                If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") = False Then
                    If RegPath = "SOFTWARE" Then

                    ElseIf RegPath.Length >= 9 Then
                        RegPath = RegPath.Substring(8)
                        RegPath = "SOFTWARE\WOW6432NODE" & RegPath
                    End If

                    Try
                        tmpRegKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        tmpRegKey = Nothing
                    End Try
                End If

            Else
                tmpRegKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            End If
        Catch ex As Exception

        End Try

END_AREA:
        If tmpRegKey Is Nothing Then
            tmpRegKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            If tmpRegKey Is Nothing Then
                If RegPath.StartsWith("SOFTWARE") = False Then GoTo END_AREA_next

                If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") = False Then
                    If RegPath = "SOFTWARE" Then

                    ElseIf RegPath.Length >= 9 Then
                        RegPath = RegPath.Substring(8)
                        RegPath = "SOFTWARE\WOW6432NODE" & RegPath
                    End If

                    Try
                        tmpRegKey = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                    Catch ex As Exception
                        tmpRegKey = Nothing
                    End Try
                End If
            End If
        End If
END_AREA_next:

        Return tmpRegKey
    End Function


    Private Function OpenCurrentUserReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As RegistryKey
        Return Registry.CurrentUser.OpenSubKey(RegPath, CanWrite)
    End Function

#End Region

#Region "System_OSPlatformIsX64 Property"

    Private HadGetOP6432 As Boolean = False
    Private OPIs64 As Boolean = False
    Private ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get
            If HadGetOP6432 Then Return OPIs64
            Dim CurProcess As Process = Process.GetCurrentProcess()
            Dim OSIsX64 As Boolean
            Dim IsCurOSX64 As Boolean = False

            Dim ret As Long = IsWow64Process(CurProcess.Id, IsCurOSX64)
            If ret <> 0 Then
                If IsCurOSX64 = True Then
                    OSIsX64 = True
                Else
                    OSIsX64 = False
                End If
            Else
                OSIsX64 = True
            End If
            HadGetOP6432 = True
            OPIs64 = OSIsX64
            Return OSIsX64
        End Get
    End Property

#End Region

    Private Sub AutoProxy(ByRef request As WebClient)
        Dim reg_ProxyEnable As Int32 = 0
        Dim reg_ProxyServer As String = ""
        Dim reg_key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\")
        Try
            reg_ProxyEnable = CInt(reg_key.GetValue("ProxyEnable"))
            reg_ProxyServer = DirectCast(reg_key.GetValue("ProxyServer"), String)
        Catch ex As Exception
            reg_ProxyEnable = 0
            reg_ProxyServer = ""
        End Try

        If reg_ProxyEnable = 1 Then
            System.Net.ServicePointManager.Expect100Continue = False
            Dim arrTmp() As String = reg_ProxyServer.Split(";")
            For Each line As String In arrTmp
                If line.IndexOf("http=") >= 0 Then
                    reg_ProxyServer = line.Substring(line.IndexOf("http=") + 5)
                    Exit For
                End If
            Next
            Dim px As New WebProxy(reg_ProxyServer)
            px.Credentials = CredentialCache.DefaultNetworkCredentials
            request.Proxy = px
        Else
            request.Proxy = Nothing
        End If

    End Sub

    Private Sub AutoProxy(ByRef request As WebRequest)
        Dim reg_ProxyEnable As Int32 = 0
        Dim reg_ProxyServer As String = ""
        Dim reg_key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings\")
        Try
            reg_ProxyEnable = CInt(reg_key.GetValue("ProxyEnable"))
            reg_ProxyServer = DirectCast(reg_key.GetValue("ProxyServer"), String)
        Catch ex As Exception
            reg_ProxyEnable = 0
            reg_ProxyServer = ""
        End Try

        If reg_ProxyEnable = 1 Then
            System.Net.ServicePointManager.Expect100Continue = False
            Dim arrTmp() As String = reg_ProxyServer.Split(";")
            For Each line As String In arrTmp
                If line.IndexOf("http=") >= 0 Then
                    reg_ProxyServer = line.Substring(line.IndexOf("http=") + 5)
                    Exit For
                End If
            Next
            Dim px As New WebProxy(reg_ProxyServer)
            px.Credentials = CredentialCache.DefaultNetworkCredentials
            request.Proxy = px
        Else
            request.Proxy = Nothing
        End If

    End Sub

End Class
