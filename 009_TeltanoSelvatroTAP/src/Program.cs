using System;

namespace Teltano.Selvatro.TAP
{
    /// <summary>
    /// Where the display's SFTP server is: the settings TAPHost and TAPPort (environment variables of
    /// the program that opens the dialog); SFTP's port 22 when no port is set.
    /// </summary>
    public static class Program
    {
        public static string TAPHost = Environment.GetEnvironmentVariable("TAPHost") ?? "";

        public static int TAPPort = int.TryParse(Environment.GetEnvironmentVariable("TAPPort"), out int port) ? port : 22;
    }
}
