using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Teltano.Selvatro.TAP.Tests
{
    /// <summary>
    /// A real SFTP server for the tests: Debian's OpenSSH sshd on 127.0.0.1 and a free port, with its own
    /// config and host key in a temp folder and a throw-away user (password login) whose home is Home.
    /// Needs root (it adds and removes the user) and the openssh-server package.
    /// </summary>
    public sealed class SftpServer : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "tap-sftp-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        public readonly string User = "taptest" + new Random().Next(10000, 99999);
        public readonly string Password = Guid.NewGuid().ToString("N");
        public string Home => Path.Combine(Folder, "home");
        public int Port { get; }
        Process sshd;

        public SftpServer()
        {
            Directory.CreateDirectory(Home);
            Run("useradd", $"-M -d {Home} -s /bin/sh {User}");
            Run("chpasswd", "", $"{User}:{Password}\n");
            Run("chown", $"{User} {Home}");
            Run("ssh-keygen", $"-q -t ed25519 -N \"\" -f {Folder}/host_key");
            Directory.CreateDirectory("/run/sshd"); // sshd's privilege separation folder

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            File.WriteAllText(Path.Combine(Folder, "sshd_config"),
                $"ListenAddress 127.0.0.1:{Port}\nHostKey {Folder}/host_key\nPidFile {Folder}/sshd.pid\n" +
                $"AllowUsers {User}\nPasswordAuthentication yes\nKbdInteractiveAuthentication no\nPubkeyAuthentication no\n" +
                "UsePAM no\nStrictModes no\nSubsystem sftp internal-sftp\nForceCommand internal-sftp\n");
            sshd = Process.Start(new ProcessStartInfo("/usr/sbin/sshd", $"-D -E {Folder}/sshd.log -f {Folder}/sshd_config") { UseShellExecute = false });

            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", Port)) return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new Exception("sshd did not start: " + File.ReadAllText(Path.Combine(Folder, "sshd.log")));
        }

        /// <summary>Gives what the test laid out in Home to the user, as if the user had put it there.</summary>
        public void Own() => Run("chown", $"-R {User} {Home}");

        static void Run(string file, string args, string input = null)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardInput = input != null });
            if (input != null) { p.StandardInput.Write(input); p.StandardInput.Close(); }
            p.WaitForExit();
            if (p.ExitCode != 0) throw new Exception($"{file} {args} exited with {p.ExitCode}");
        }

        public void Dispose()
        {
            try { sshd?.Kill(); sshd?.WaitForExit(); } catch { }
            try { Run("userdel", User); } catch { }
            try { Directory.Delete(Folder, true); } catch { }
        }
    }
}
