using System;
using GarnoDor;

// Example: GarnoDor.Example.exe HOSTADDRESS USERNAME PASSWORD
class Program
{
    /// <summary>
    /// Registers and logs in one account on the server given as the first argument, prints each
    /// result and the user ID, then logs out.
    /// </summary>
    static void Main(string[] args)
    {
        var client = new CallaTraClient(args[0], null);
        client.Username = args[1];
        client.Password = args[2];

        Console.WriteLine("Register: {0}", client.ClientRegister());
        Console.WriteLine("Login: {0}, UserID: {1}", client.ClientLogin(), client.UserID);
        client.ClientExit();
        Console.WriteLine("Logged out");
    }
}
