// Stand-in for the live updater program that CallaTraClient.AppUpdate and MangoDCS.Update copy
// and start: it writes the arguments it was started with, as one line, to arguments.txt beside
// itself and exits. It updates nothing.
using System;
using System.IO;
using System.Reflection;

class Program
{
    static void Main(string[] args)
    {
        string folder = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
        File.WriteAllText(Path.Combine(folder, "arguments.txt"), string.Join(" ", args) + Environment.NewLine);
    }
}
