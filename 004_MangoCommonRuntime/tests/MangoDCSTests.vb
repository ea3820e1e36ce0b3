Imports System.IO
Imports System.Threading
Imports Xunit

Public Class MangoDCSTests
    <Fact>
    Public Sub KeyDecipherTakesThePreviousKeyCharacter()
        Dim DCS As New MangoDCS(Nothing, "07")
        ' Each cipher character maps to the key character before it, wrapping around, so b, c, d,
        ' a give a, b, c, d; the trailing ? adds nothing.
        Assert.Equal("abcd", DCS.KeyDecipher("bcda?", "abcd"))
    End Sub

    <Fact>
    Public Sub RegisterCheckLoginAndExit()
        Using DataCenter As New StubServer("stubs/datacenter.py {0}")
            Dim DCS As New MangoDCS(DataCenter.Address & "Mango/", "07") With {.Username = "王五", .Password = "pw"}
            Assert.Equal("0", DCS.Register())
            ' The stub keeps its registrations, so registering the same user a second time answers
            ' 1 where the first call answered 0.
            Assert.Equal("1", DCS.Register())
            Assert.StartsWith("1,", DCS.ServerRequest())
            Assert.Equal("1", DCS.ServerLogin())
            Assert.Equal("1", DCS.ServerExit())
            ' GetDetail fills $USERNAME, $PASSWORD and $SOFTCODE into the relative path before it
            ' sends the request.
            Assert.Equal("ErrorCode011|1", DCS.GetDetail("_Global_Files/Global_User_Login.aspx?username=$USERNAME&password=$PASSWORD&code=$SOFTCODE"))
            ' A password with characters that a query reserves reaches the server whole.
            Dim Reserved As New MangoDCS(DataCenter.Address & "Mango/", "07") With {.Username = "赵六", .Password = "a&b #1+"}
            Assert.Equal("0", Reserved.Register())
            Assert.Equal("ErrorCode011|2", Reserved.GetDetail("_Global_Files/Global_User_Login.aspx?username=$USERNAME&password=$PASSWORD"))
            Reserved.Password = "a"
            ' The same user with another password gets a different answer, which shows that the
            ' first request carried the whole reserved-character password.
            Assert.Equal("ErrorCode174", Reserved.GetDetail("_Global_Files/Global_User_Login.aspx?username=$USERNAME&password=$PASSWORD"))
            ' Nothing listens on port 1, so the failed connection comes back as -2.
            Assert.Equal("-2", New MangoDCS("http://127.0.0.1:1/", "07").Register())
        End Using
    End Sub

    <Fact>
    Public Sub DownloadFileFromALocalServer()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "data.txt"), "运行文件")
        Using Files As New StubServer("-m http.server --bind 127.0.0.1 -d """ & Folder & """ {0}")
            ' The server stops when Using ends, before the assertion runs, so DownloadFile must
            ' have finished writing the copy by the time it returns.
            Call New MangoDCS(Files.Address, "07").DownloadFile(Files.Address & "data.txt", Path.Combine(Folder, "copy.txt"))
        End Using
        Assert.Equal("运行文件", File.ReadAllText(Path.Combine(Folder, "copy.txt")))
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub UpdateStartsACopyOfTheUpdater()
        Dim App As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(App)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe"), Path.Combine(App, "Updater.exe"))

        Call New MangoDCS(Nothing, "07").Update(App, "2.0.1", "Demo")

        Dim Arguments As String = Path.Combine(App, "arguments.txt")
        ' The updater runs as its own process, so the test waits about ten seconds at most for the
        ' arguments file to appear.
        For i As Integer = 0 To 100
            If File.Exists(Arguments) Then Exit For
            Thread.Sleep(100)
        Next
        ' The updater receives the constructor's code, then the version and the name, as its
        ' arguments.
        Assert.Equal("07 2.0.1 Demo", File.ReadAllText(Arguments).Trim())
        Directory.Delete(App, True)
    End Sub
End Class
