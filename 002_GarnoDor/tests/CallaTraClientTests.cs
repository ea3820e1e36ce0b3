using System;
using System.IO;
using System.Threading;
using GarnoDor;
using Xunit;
using Result = GarnoDor.CallaTraClient.ResponseResult;

/// <summary>
/// Tests CallaTraClient against a Python data-center process on a loopback port. xUnit makes a new
/// instance for each test, so each test starts its own server and Dispose stops it.
/// </summary>
public class CallaTraClientTests : IDisposable
{
    readonly StubServer dataCenter = new StubServer("stubs/datacenter.py {0}");

    public void Dispose() { dataCenter.Dispose(); }

    CallaTraClient Client(string username, string password)
    {
        // Every client uses the same server path and the code "12"; AppUpdate later passes that
        // code on to the updater.
        return new CallaTraClient(dataCenter.Address + "GarnoDor/", "12") { Username = username, Password = password };
    }

    [Fact]
    public void RegisterLoginAndExit()
    {
        var client = Client("张三", "secret");
        Assert.Equal(Result.SuccessfulRegister, client.ClientRegister());
        // Registering the same name a second time is refused.
        Assert.Equal(Result.UsernameNotAvailable, client.ClientRegister());
        Assert.Equal(Result.SuccessfulRegister, Client("张四", "secret").ClientRegister());
        // A password with characters that a query reserves reaches the server whole.
        Assert.Equal(Result.SuccessfulRegister, Client("张五", "a&b #1+").ClientRegister());
        Assert.Equal(Result.AccountNotAvailable, Client("张五", "a").ClientLogin());
        Assert.Equal(Result.SuccessfulLogin, Client("张五", "a&b #1+").ClientLogin());

        Assert.Equal(Result.AccountNotAvailable, Client("张三", "wrong").ClientLogin());
        Assert.Equal(Result.SuccessfulLogin, client.ClientLogin());
        Assert.Equal("1", client.UserID);
        // A second login on a client that is already logged in gives AccountHasLoggedIn and sets
        // OverheadInfo.
        Assert.Equal(Result.AccountHasLoggedIn, client.ClientLogin());
        Assert.Equal("The account is already logged in.", client.OverheadInfo);

        client.ClientExit();
        // After ClientExit, login works again and OverheadInfo is cleared to null.
        Assert.Equal(Result.SuccessfulLogin, client.ClientLogin());
        Assert.Null(client.OverheadInfo);
    }

    [Fact]
    public void GetResponseFillsPlaceholdersAndReportsErrors()
    {
        var client = Client("li", "pw");
        // $USERNAME, $PASSWORD and $SOFTCODE in the path are replaced with the client's values,
        // and the raw response text is returned.
        Assert.Equal("ErrorCode555", client.GetResponse("_Global_Files/Global_User_Register.aspx?username=$USERNAME&password=$PASSWORD"));
        Assert.Equal("ErrorCode011|1", client.GetResponse("_Global_Files/Global_User_Login.aspx?username=$USERNAME&password=$PASSWORD&code=$SOFTCODE"));

        // A failed request gives null unless ShowServerErrorDetail is set; then it gives the
        // server's error text.
        Assert.Null(client.GetResponse("Nothing.aspx"));
        client.ShowServerErrorDetail = true;
        Assert.Equal("Not Found: /GarnoDor/Nothing.aspx", client.GetResponse("Nothing.aspx"));

        // Nothing listens on port 1, so the connection failure comes back as UnexpectedError
        // instead of an exception.
        Assert.Equal(Result.UnexpectedError, new CallaTraClient("http://127.0.0.1:1/", null).ClientLogin());
    }

    [Fact]
    public void AppUpdateStartsACopyOfTheLiveUpdater()
    {
        // The space in the folder name checks how the path is passed to the updater.
        string app = Path.Combine(Path.GetTempPath(), "App " + Guid.NewGuid());
        Directory.CreateDirectory(app);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe"), Path.Combine(app, "CallaTraLiveUpdate.exe"));
        // An old CallaTraLiveUpdate_DL.exe is already present, so AppUpdate must cope with an
        // existing copy.
        File.WriteAllText(Path.Combine(app, "CallaTraLiveUpdate_DL.exe"), "stale");

        Client("li", "pw").AppUpdate(app, "1.2.3", "Demo");

        string arguments = Path.Combine(app, "arguments.txt");
        // The updater runs as a separate process, so its output is polled for up to about 10
        // seconds.
        for (int i = 0; i < 100 && !File.Exists(arguments); i++)
            Thread.Sleep(100);
        // The updater receives the name, the version, the folder with spaces written as %20, and
        // the client's code.
        Assert.Equal("Demo 1.2.3 " + app.Replace(" ", "%20") + " 12", File.ReadAllText(arguments).Trim());
        Directory.Delete(app, true);
    }
}
