/*
 * Prints a file's MD5, writes one INI value and reads it back, then prints the day count between
 * two dates, all taken from the command-line arguments in the order the usage line gives.
 */
using System;
using CharmCommonMethod;

// Example: CharmCommonMethod.Example.exe FILE INIFILE SECTION KEY VALUE STARTDATE ENDDATE
class Program
{
    static void Main(string[] args)
    {
        Console.WriteLine("MD5 of {0}: {1}", args[0], FileOperation.CalFileHash(args[0]));

        INIOperation.WriteValue(args[1], args[2], args[3], args[4]);
        Console.WriteLine("[{0}] {1} in {2}: {3}", args[2], args[3], args[1], INIOperation.ReadValue(args[1], args[2], args[3]));

        // DateTime.Parse reads the dates with the current culture, so STARTDATE and ENDDATE must
        // be in a format that culture accepts.
        DateTime start = DateTime.Parse(args[5]), end = DateTime.Parse(args[6]);
        Console.WriteLine("Days from {0:d} to {1:d}: {2}", start, end, BasicMethod.DateDiff(BasicMethod.DateInterval.Day, start, end));
    }
}
