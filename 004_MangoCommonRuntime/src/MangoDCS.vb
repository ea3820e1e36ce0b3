Imports System.Net

Public Class MangoDCS
    ''' <summary>
    ''' One WebClient serves GetDetail and DownloadFile; the constructor clears its Proxy, so every
    ''' request goes out directly.
    ''' </summary>
    Private wc As New System.Net.WebClient
    Private SoftCode As String = Nothing
    ''' <summary>
    ''' These values fill the $ placeholders in GetDetail and must be set before the requests that
    ''' use them, e.g. OpKey for $KEY in ServerLogin and ServerExit.
    ''' </summary>
    Public Property HostAddress As String = Nothing
    Public Property Username As String = Nothing
    Public Property Password As String = Nothing
    Public Property UserID As String = Nothing
    Public Property OpKey As String = Nothing
    Public Property GuildName As String = Nothing
    Public Property GuildNum As String = Nothing
    Public Property UserInfo As String = Nothing

    Public Sub New(ByVal HostAddress As String, ByVal SoftCode As String)
        Me.HostAddress = HostAddress
        Me.SoftCode = SoftCode
        wc.Proxy = Nothing
    End Sub

    ''' <summary>
    ''' 检验软件注册、可用性
    ''' </summary>
    ''' <returns>status,Message,TimeOut,Key,Language,RtnCode</returns>
    Public Function ServerRequest() As String
        Return GetDetail("_Global_Files/Global_User_Index.asp?username=$USERNAME&password=$PASSWORD&code=" + SoftCode)
    End Function

    ''' <summary>
    ''' 检验在线状态，若正确，则加入在线列表
    ''' </summary>
    ''' <returns>状态码</returns>
    ''' <remarks>状态码0表示登陆成功,1表示失败</remarks>
    Public Function ServerLogin() As String
        Return GetDetail("_Global_Files/Global_User_Login.asp?username=$USERNAME&password=$PASSWORD&code=" + SoftCode + "&key=$KEY")
    End Function

    ''' <summary>
    ''' 退出在线
    ''' </summary>
    ''' <returns>状态码</returns>
    ''' <remarks>状态码0表示退出成功,1表示失败</remarks>
    Public Function ServerExit() As String
        Return GetDetail("_Global_Files/Global_User_Exit.asp?username=$USERNAME&password=$PASSWORD&code=" + SoftCode + "&key=$KEY")
    End Function

    ''' <summary>
    ''' 注册用户
    ''' </summary>
    ''' <returns>状态码0为成功</returns>
    Public Function Register() As String
        ' Unlike the other three requests, registration sends neither SoftCode nor the key.
        Return GetDetail("_Global_Files/Global_User_Register.asp?username=$USERNAME&password=$PASSWORD")
    End Function

    ''' <summary>
    ''' 获取关键信息，用于参数中传回用户信息或文件地址
    ''' </summary>
    ''' <param name="LoadAddress">带标签的转换参数</param>
    ''' <returns>明文文本</returns>
    Public Function GetDetail(ByVal LoadAddress As String) As String
        ' "-2" is returned whenever the download throws, which keeps network failures apart from
        ' the server's own codes such as 0 and 1.
        Dim messageString As String = "-2"
        LoadAddress = Replace(LoadAddress, "$GUILDNAME", GuildName)
        LoadAddress = Replace(LoadAddress, "$GUILDNUM", GuildNum)
        ' Only the username is percent-encoded per default-encoding byte, and only the password
        ' goes through UrlEncode; all other values are inserted as they are.
        LoadAddress = Replace(LoadAddress, "$USERNAME", BasicFunction.StringToUnicode(Username))
        LoadAddress = Replace(LoadAddress, "$PASSWORD", WebUtility.UrlEncode(Password))
        LoadAddress = Replace(LoadAddress, "$ID", UserID)
        LoadAddress = Replace(LoadAddress, "$SOFTCODE", SoftCode)
        LoadAddress = Replace(LoadAddress, "$KEY", OpKey)
        Try
            ' HostAddress is prefixed without a separator, so it must end with / for these
            ' relative paths to resolve.
            messageString = wc.DownloadString(HostAddress + LoadAddress)
        Catch ex As Exception
        End Try
        Return messageString
    End Function

    ''' <summary>
    ''' 下载更新程序
    ''' </summary>
    ''' <param name="AppPath">运行目录</param>
    ''' <param name="SoftVerInfo">软件版本号</param>
    ''' <param name="SoftName">软件名称</param>
    Public Sub Update(ByVal AppPath As String, ByVal SoftVerInfo As String, ByVal SoftName As String)
        ' File.Copy without overwrite throws if the target exists, hence the delete; the process
        ' started is the copy, not Updater.exe itself.
        If IO.File.Exists(AppPath + "\Updater_DL.exe") Then
            IO.File.Delete(AppPath + "\Updater_DL.exe")
        End If
        IO.File.Copy(AppPath + "\Updater.exe", AppPath + "\Updater_DL.exe")
        ' Shell returns without waiting. The path and SoftName are quoted, but SoftCode and
        ' SoftVerInfo are not, so a space in either splits that argument.
        Shell("""" + AppPath + "\Updater_DL.exe"" " + SoftCode + " " + SoftVerInfo + " """ + SoftName + """", AppWinStyle.NormalFocus)
    End Sub

    ''' <summary>
    ''' 下载文件
    ''' </summary>
    ''' <param name="NetPath">远程地址</param>
    ''' <param name="LocalPath">本地地址</param>
    Public Sub DownloadFile(ByVal NetPath As String, ByVal LocalPath As String)
        ' Unlike GetDetail, any error here reaches the caller.
        wc.DownloadFile(NetPath, LocalPath)
    End Sub

    ''' <summary>
    ''' 将密码解码到明文
    ''' </summary>
    ''' <param name="Password">密文密码</param>
    ''' <param name="KEY">密匙</param>
    ''' <returns>明文密匙</returns>
    Public Function KeyDecipher(ByVal Password As String, ByVal KEY As String) As String
        ' Each password character is looked up in KEY and replaced by the character just before
        ' its first occurrence, wrapping from position 0 to the last; characters not in KEY are
        ' dropped. E.g. KEY "abc" with "bca" gives "abc".
        Dim i, j As Integer
        Dim DecryPassword As String = ""
        ' Len(Nothing) is 0, so a Nothing or empty password gives an empty array and the result is
        ' "".
        Dim PasswordChars(Len(Password) - 1) As String
        Dim KeyChars(Len(KEY) - 1) As String

        For i = 0 To Len(Password) - 1
            PasswordChars(i) = Mid(Password, i + 1, 1)
        Next i
        For i = 0 To Len(KEY) - 1
            KeyChars(i) = Mid(KEY, i + 1, 1)
        Next i
        For j = 0 To PasswordChars.Length - 1
            For i = 0 To KeyChars.Length - 1
                If PasswordChars(j) = KeyChars(i) Then
                    If i = 0 Then
                        DecryPassword = DecryPassword + KeyChars(KeyChars.Length - 1)
                    Else
                        DecryPassword = DecryPassword + KeyChars(i - 1)
                    End If
                    Exit For
                End If
            Next i
        Next j
        Return DecryPassword
    End Function
End Class
