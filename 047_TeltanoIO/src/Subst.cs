/*
 * Finds a free drive letter and maps or releases folders on it. On Windows it runs the subst
 * command, and elsewhere it calls libc symlink and unlink. The platform is checked once, and every
 * method branches on that check. InUse serves both GetAvailable and UnmapAll.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Teltano.IO
{
    /// <summary>
    /// Maps a folder to a free drive letter, as `subst` does on Windows. Elsewhere (Mono, where a path
    /// "Z:\name" is the relative path "Z:/name") the letter is a symbolic link "Z:" in the working folder.
    /// </summary>
    public static class Subst
    {
        static bool windows = Environment.OSVersion.Platform == PlatformID.Win32NT;

        [DllImport("libc", SetLastError = true)]
        static extern int symlink(string target, string link);

        [DllImport("libc", SetLastError = true)]
        static extern int unlink(string path);

        /// <summary>
        /// For letter Z in working folder /home/u this is /home/u/Z:, so mappings follow the
        /// working folder at each call.
        /// </summary>
        static string Link(char letter) => Path.Combine(Environment.CurrentDirectory, letter + ":");

        static bool InUse(char letter)
        {
            // Drive names are upper-cased before comparing, matching the upper-case letters
            // callers pass.
            if (windows) return DriveInfo.GetDrives().Any(d => char.ToUpperInvariant(d.Name[0]) == letter);
            return File.Exists(Link(letter)) || Directory.Exists(Link(letter));
        }

        /// <summary>The last free letter from Z down to D.</summary>
        public static char GetAvailable()
        {
            // If Z and Y are taken, X is returned; C, B and A are never offered.
            for (char letter = 'Z'; letter >= 'D'; letter--)
                if (!InUse(letter)) return letter;
            throw new IOException("No free drive letter");
        }

        public static void MapDrive(char letter, string folder)
        {
            if (windows) Run("subst", letter + ": \"" + folder.TrimEnd('\\') + "\"");
            else if (symlink(Path.GetFullPath(folder), Link(letter)) != 0)
                throw new IOException("Can't map " + letter + ": to " + folder);
        }

        public static void UnmapDrive(char letter)
        {
            if (windows) Run("subst", letter + ": /D");
            else unlink(Link(letter));
        }

        /// <summary>Releases every mapped letter.</summary>
        public static void UnmapAll()
        {
            if (windows)
            {
                // subst with no arguments lists current mappings; each line whose second character
                // is a colon yields its drive letter.
                foreach (string line in Run("subst", "").Split('\n'))
                    if (line.Length > 1 && line[1] == ':') UnmapDrive(line[0]);
            }
            else
            {
                // Only entries carrying the ReparsePoint attribute are unlinked, so a plain file
                // or folder named like Z: is left in place.
                foreach (char letter in Enumerable.Range('A', 26).Select(i => (char)i))
                    if (InUse(letter) && File.GetAttributes(Link(letter)).HasFlag(FileAttributes.ReparsePoint))
                        UnmapDrive(letter);
            }
        }

        static string Run(string file, string args)
        {
            ProcessStartInfo info = new ProcessStartInfo(file, args) { UseShellExecute = false, CreateNoWindow = true, RedirectStandardOutput = true };
            using (Process p = Process.Start(info))
            {
                // Output is read to the end before WaitForExit, so a full output pipe can't block
                // the child while this waits.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output;
            }
        }
    }
}
