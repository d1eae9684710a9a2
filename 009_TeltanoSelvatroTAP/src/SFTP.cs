/*
 * Wraps one SSH.NET SftpClient per instance and points the static sftpClient at the newest one, so
 * every caller going through it works on the last session built. Connect must run before listing,
 * transfer, delete or create. Those calls let the client's exceptions pass up, so their true
 * results never stand for a failure.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;

using Renci.SshNet;
using Renci.SshNet.Sftp;

namespace Teltano.Selvatro.TAP
{
    /// <summary>
    /// The display's SFTP session. The last one made is the shared SFTP.sftpClient that the dialog uses.
    /// </summary>
    public class SFTP
    {
        public static SFTP sftpClient;

        public SftpClient sftp;

        public SFTP(string host, int port, string user, string password)
        {
            sftp = new SftpClient(host, port, user, password);
            sftpClient = this;
        }

        public void Connect()
        {
            sftp.Connect();
        }

        public void Disconnect()
        {
            if (sftp.IsConnected)
            {
                sftp.Disconnect();
            }
        }

        public List<SftpFile> ListFiles(string path)
        {
            // The listing can hold the "." and ".." entries, which Delete filters out before
            // recursing.
            return sftp.ListDirectory(path).ToList();
        }

        public bool Download(string localFolder, SftpFile file)
        {
            // File.Create replaces a local file of the same name.
            using (FileStream stream = File.Create(Path.Combine(localFolder, file.Name)))
            {
                sftp.DownloadFile(file.FullName, stream);
            }
            return true;
        }

        public (bool upload, string folderName) Upload(SftpFile folder, string localFile)
        {
            using (FileStream stream = File.OpenRead(localFile))
            {
                // Remote paths join with one '/': folder "/data/" and file "a.txt" give
                // "/data/a.txt". The true argument lets the upload overwrite an existing file.
                sftp.UploadFile(stream, folder.FullName.TrimEnd('/') + "/" + Path.GetFileName(localFile), true);
            }
            return (true, folder.FullName);
        }

        public void Delete(SftpFile file)
        {
            if (file.IsDirectory)
            {
                // Children are deleted first because an SFTP folder must be empty to be removed.
                // Skipping "." and ".." keeps the recursion off the folder itself and its parent.
                foreach (SftpFile child in ListFiles(file.FullName).Where(f => f.Name != "." && f.Name != ".."))
                {
                    Delete(child);
                }
                sftp.DeleteDirectory(file.FullName);
            }
            else
            {
                sftp.DeleteFile(file.FullName);
            }
        }

        public (bool created, string folderName) CreateDir(SftpFile folder, string name)
        {
            string path = folder.FullName.TrimEnd('/') + "/" + name;
            sftp.CreateDirectory(path);
            return (true, path);
        }
    }
}
