''' <summary>
''' The storage service as the programs see it: sign-in, registration and the account and folder
''' questions. Every call is an XML element POSTed to servicePortalURL & path; the answer is an
''' element of the same name whose &lt;status&gt; is "0" when it went well. A call that gets no
''' such answer has the status "999".
''' </summary>
Public Class ServerAPI

    Public Enum FItemType
        TypeEmpty = 0
        Folder = 1
    End Enum

    Public Enum SelfActivation_ReturnState
        UseWARService = 0
        UseAutoActivation = 1
        UserRejectAutoActivation = 2
        CertificationInvalid = 3
        AccountExist = 4
        SystemError = 5
    End Enum

    ''' <summary>The auto-account answer; Userid and UserPwd are set with ReturnState 1.</summary>
    Public Class SelfActivation_Return
        Public Enum ReturnStateEnum
            Fail = 0
            OK = 1
            Offside = 2
            NoReserve = 3
            NoLogin = 4
            NoDeadLine = 5
        End Enum

        Public ReturnState As Integer = ReturnStateEnum.Fail
        Public Userid As String = ""
        Public UserPwd As String = ""
    End Class

    Public Structure SumFolderSizeReturn
        Public status As String
        Public size As Long
    End Structure

    ''' <summary>The id of the entry found, "" when there is none.</summary>
    Public Class Propfind_Return
        Public FID As String = ""
    End Class

    Public Class NewRegister_Return
        Public stratus As String = ""
    End Class

    ''' <summary>The machine a new account is registered from.</summary>
    Public Class NewRegister_Provison
        Public IgnoreHardwareData As Boolean
        Public manufacturer As String = ""
        Public productname As String = ""
        Public machineid As String = ""
        Public mac As String = ""
        Public uuid As String = ""
        Public clienttype As String = ""
        Public clientversion As String = ""
    End Class

    Public Class NewRegister_UserInfo
    End Class

    Private ReadOnly PF As PublicFunction
    Private Token As String = ""
    Private _userPInfo As String = ""
    Private _Package_display As String = ""
    Private _Backup_MaxBackupPC As Integer
    Private _RequestTokenServerError As Boolean

    Public NowUserID As String = ""
    Public NowUserPassword As String = ""

    ''' <summary>A new session of its own for each caller.</summary>
    Public Shared Function GetServerAPI(ByVal pf As PublicFunction, Optional ByVal s As String = "") As ServerAPI
        Return New ServerAPI(pf)
    End Function

    Private Sub New(ByVal pf As PublicFunction)
        Me.PF = pf
    End Sub

    Private Function Post(ByVal path As String, ByVal request As XElement) As XElement
        Try
            Using wc As New Net.WebClient
                wc.Encoding = System.Text.Encoding.UTF8
                Dim reply As XElement = XElement.Parse(wc.UploadString(PF.ServicePortalURL & path, request.ToString(SaveOptions.DisableFormatting)))
                If reply.<status>.Value IsNot Nothing Then Return reply
            End Using
        Catch ex As Exception
            PF.debugLog(PublicFunction.debugType.err, "ServerAPI " & path & ": " & ex.Message)
        End Try
        Return <error><status>999</status></error>
    End Function

#Region "Sign-in and account"
    ''' <summary>"key:value;..." with capacity and freecapacity in MB and expire.</summary>
    Public ReadOnly Property userPInfo() As String
        Get
            Return _userPInfo
        End Get
    End Property

    Public ReadOnly Property Package_display() As String
        Get
            Return _Package_display
        End Get
    End Property

    Public ReadOnly Property Backup_MaxBackupPC() As Integer
        Get
            Return _Backup_MaxBackupPC
        End Get
    End Property

    ''' <summary>True when the last sign-in reached no service, rather than being refused.</summary>
    Public ReadOnly Property RequestTokenServerError() As Boolean
        Get
            Return _RequestTokenServerError
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return Token <> ""
        End Get
    End Property

    ''' <summary>
    ''' Signs in as NowUserID with NowUserPassword and the one-time code otp, if the account asks
    ''' for one. Returns the service's status: "0" signed in, "252" address not verified, "504"
    ''' one-time code needed. A user's own sign-in (interactive) also becomes the stored
    ''' credentials the programs and the engine sign in with on their next start.
    ''' </summary>
    Public Function API_RequestToken_New(ByVal otp As String, ByVal interactive As Boolean) As String
        Token = ""
        Dim reply As XElement = Post("/member/requesttoken/",
            <requesttoken>
                <userid><%= NowUserID %></userid>
                <password><%= PublicFunction.PasswordHash(NowUserPassword) %></password>
                <otp><%= otp %></otp>
                <language><%= PF.LanguageSetCheck_ForServer %></language>
            </requesttoken>)
        Dim status As String = reply.<status>.Value
        _RequestTokenServerError = status = "999"
        If status = "0" Then
            Token = reply.<token>.Value
            Integer.TryParse(reply.<maxbackuppc>.Value, _Backup_MaxBackupPC)
            API_GetInfo()
            If interactive Then
                PF.USERID = PF.EncodeStored(NowUserID)
                PF.userPassword = PF.EncodeStored(NowUserPassword)
            End If
        End If
        Return status
    End Function

    Public Sub API_ReleaseToken()
        If Token <> "" Then Post("/member/releasetoken/", <releasetoken><token><%= Token %></token><userid><%= NowUserID %></userid></releasetoken>)
        Token = ""
    End Sub

    ''' <summary>Refreshes userPInfo and Package_display. A token the service no longer knows ends the session.</summary>
    Public Function API_GetInfo() As Boolean
        Dim reply As XElement = Post("/member/getinfo/", <getinfo><token><%= Token %></token><userid><%= NowUserID %></userid><time>2008/1/1</time></getinfo>)
        Dim status As String = reply.<status>.Value
        If status = "2" Then Token = ""
        If status <> "0" Then Return False
        Dim capacity As Long = Val(reply.<package>.<capacity>.Value)
        _userPInfo = "capacity:" & capacity & ";freecapacity:" & (capacity - Val(reply.<usedcapacity>.Value)) & ";expire:" & reply.<package>.<expire>.Value
        _Package_display = reply.<package>.<display>.Value
        Return True
    End Function

    ''' <summary>Asks the service to send the verification mail for userId again; "0" when it did.</summary>
    Public Function API_ReSendEmail(ByVal userId As String) As String
        Return Post("/member/resendmail/", <resendmail><userid><%= userId %></userid><language><%= PF.LanguageSetCheck_ForServer %></language></resendmail>).<status>.Value
    End Function

    ''' <summary>Whether this machine comes with an account of its own (auto account).</summary>
    Public Function API_SelfActivation() As SelfActivation_Return
        Dim result As New SelfActivation_Return
        Dim reply As XElement = Post("/member/selfactivation/", <selfactivation><provision><%= PF.SelfActivationInfo %></provision></selfactivation>)
        If reply.<status>.Value = "0" Then
            result.ReturnState = Val(reply.<returnstate>.Value)
            result.Userid = reply.<userid>.Value & ""
            result.UserPwd = reply.<password>.Value & ""
        End If
        Return result
    End Function
#End Region

#Region "Registration"
    ''' <summary>
    ''' Registers id with pwd from this machine and tells the user why when the service refuses.
    ''' True when the account was made and its verification mail is on its way.
    ''' </summary>
    Public Function NewRegister(ByVal id As String, ByVal pwd As String, ByVal apName As String) As Boolean
        Dim prov As New NewRegister_Provison
        For Each item As String In PF.SelfActivationInfo.Split(";"c)
            Dim nv As String() = item.Split(":"c)
            If nv.Length < 2 Then Continue For
            Select Case nv(0)
                Case "manufacturer" : prov.manufacturer = nv(1)
                Case "productname" : prov.productname = nv(1)
                Case "machineid" : prov.machineid = nv(1)
                Case "mac" : prov.mac = nv(1)
                Case "uuid" : prov.uuid = nv(1)
            End Select
        Next
        If prov.mac = "" Then prov.mac = "MAC_ADDR_NA"
        prov.clienttype = "0"
        prov.clientversion = PF.ClientVersion

        ' "3" and "256" ask for the registration once more without the machine's data; "255"
        ' means the machine's account exists and takes this login.
        Dim status As String = API_NewRegister(prov, PF.LanguageSetCheck_ForServer, id, pwd, New NewRegister_UserInfo, "1", "", "").stratus
        If status = "3" Or status = "256" Then
            prov.IgnoreHardwareData = True
            status = API_NewRegister(prov, PF.LanguageSetCheck_ForServer, id, pwd, New NewRegister_UserInfo, "1", "", "").stratus
        ElseIf status = "255" Then
            status = API_UpdateLogin(id, pwd, id)
        End If
        If status = "0" Then
            PF.PopNewPopWindows = PF.GetWording("Form_remind_verification", True)
            Return True
        End If

        PF.LoginFlag = False
        Dim msg As String
        Select Case status
            Case "211", "221", "231" : msg = PF.GetWording("dialog_login_fail_empty_msg", True)
            Case "213", "233" : msg = PF.GetWording("Dialogue_not_valid_email_format", True)
            Case "234" : msg = PF.GetWording("dialog_common_ID_repeat", True)
            Case Else : msg = PF.GetWording("Form_register_fail_with_identify", True).Replace("%value%", status)
        End Select
        MsgBox(msg, MsgBoxStyle.OkOnly, apName)
        Return False
    End Function

    Public Function API_NewRegister(ByVal prov As NewRegister_Provison, ByVal language As String, ByVal id As String, ByVal pwd As String,
                                    ByVal userInfo As NewRegister_UserInfo, ByVal a As String, ByVal b As String, ByVal c As String) As NewRegister_Return
        Dim reply As XElement = Post("/member/register/",
            <register>
                <userid><%= id %></userid>
                <password><%= PublicFunction.PasswordHash(pwd) %></password>
                <language><%= language %></language>
                <%= If(prov.IgnoreHardwareData, <provision/>,
                    <provision>
                        <clienttype><%= prov.clienttype %></clienttype>
                        <clientversion><%= prov.clientversion %></clientversion>
                        <manufacturer><%= prov.manufacturer %></manufacturer>
                        <productname><%= prov.productname %></productname>
                        <machineid><%= prov.machineid %></machineid>
                        <uuid><%= prov.uuid %></uuid>
                        <mac><%= prov.mac %></mac>
                    </provision>) %>
            </register>)
        Return New NewRegister_Return With {.stratus = reply.<status>.Value}
    End Function

    ''' <summary>Moves the login of the account id to id2 with password pwd; "0" when done.</summary>
    Public Function API_UpdateLogin(ByVal id As String, ByVal pwd As String, ByVal id2 As String) As String
        Return Post("/member/updatelogin/",
            <updatelogin><userid><%= id %></userid><password><%= PublicFunction.PasswordHash(pwd) %></password><newuserid><%= id2 %></newuserid></updatelogin>).<status>.Value
    End Function
#End Region

#Region "Folders"
    ''' <summary>The child called name of the folder parentId, of the type asked for (TypeEmpty: any).</summary>
    Public Function API_Propfind(ByVal parentId As String, ByVal name As String, ByVal type As FItemType) As Propfind_Return
        Dim reply As XElement = Post("/find/propfind/",
            <propfind>
                <token><%= Token %></token>
                <scrip>system.new</scrip>
                <userid><%= NowUserID %></userid>
                <parent><%= parentId %></parent>
                <find><%= Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(name)) %></find>
                <type><%= If(type = FItemType.Folder, "system.folder", "") %></type>
            </propfind>)
        Return New Propfind_Return With {.FID = If(reply.<status>.Value = "0", reply.<id>.Value, "")}
    End Function

    ''' <summary>The bytes of every file under the folder folderId ("0": the backup root).</summary>
    Public Function API_SumFolderSize(ByVal folderId As String) As SumFolderSizeReturn
        Dim reply As XElement = Post("/folder/sumfoldersize/", <sumfoldersize><token><%= Token %></token><userid><%= NowUserID %></userid><folderid><%= folderId %></folderid></sumfoldersize>)
        Return New SumFolderSizeReturn With {.status = reply.<status>.Value, .size = Val(reply.<size>.Value)}
    End Function
#End Region
End Class
