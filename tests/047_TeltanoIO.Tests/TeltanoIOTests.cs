/*
 * Checks the file-browsing, folder-deletion, file-name cleaning, zip and drive-letter mapping
 * helpers against files created in a per-test temporary folder. Make writes each file with its
 * parent folders and returns its full path, which the assertions compare with what the helpers
 * return. The unzip check writes to a separate folder under the system temp path and removes it in
 * a finally block. The mapping test changes the process working directory and restores it
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Teltano.IO;
using Xunit;

namespace Teltano.IO.Tests
{
    public class TeltanoIOTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "tio-" + Guid.NewGuid().ToString("N"));

        public TeltanoIOTests() => Directory.CreateDirectory(dir);
        /// <summary>
        /// Existence is checked first so Dispose does not throw when the folder is already gone.
        /// </summary>
        public void Dispose() { if (Directory.Exists(dir)) Directory.Delete(dir, true); }

        /// <summary>
        /// rel may hold '/' segments such as "sub/b.shp", so the parent folders are created before
        /// writing.
        /// </summary>
        string Make(string rel, string text = "x")
        {
            string path = Path.Combine(dir, rel);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void BrowseFilesFollowsFilterAndSubfolders()
        {
            string a = Make("a.shp"), b = Make("sub/b.shp"), c = Make("c.dbf"), d = Make("sub/d_Boundary.gjson"), f = Make("e_Flag.gjson");
            // A non-recursive search returns only the root .shp file, skipping sub/b.shp and the
            // .dbf.
            Assert.Equal(new[] { a }, Teltano.IO.IO.BrowseFiles(dir, false, "*.shp"));
            // The expected lists are sorted, so BrowseFiles is expected to return paths in ordinal
            // order.
            Assert.Equal(new[] { a, b }.OrderBy(x => x), Teltano.IO.IO.BrowseFiles(dir, true, "*.shp"));
            // '|' separates several patterns, and a file matching any of them is returned; e_Flag
            // sorts before sub/d_Boundary because 'e' precedes 's'.
            Assert.Equal(new[] { f, d }.OrderBy(x => x), Teltano.IO.IO.BrowseFiles(dir, true, "*Boundary*|*Flag*"));
        }

        [Fact]
        public void DeleteFolderRecursively2RemovesEverything()
        {
            string f = Make("del/x/y.txt");
            // A read-only file inside the tree is expected not to stop the folder from being
            // removed.
            File.SetAttributes(f, FileAttributes.ReadOnly);
            Teltano.IO.IO.DeleteFolderRecursively2(Path.Combine(dir, "del"));
            Assert.False(Directory.Exists(Path.Combine(dir, "del")));
            // A second call on a folder that no longer exists is expected to return without
            // throwing.
            Teltano.IO.IO.DeleteFolderRecursively2(Path.Combine(dir, "del"));
        }

        [Fact]
        public void RemoveInvalidFilenameCharsKeepsTheRest()
        {
            // Worked example: ':', '/', '<', '>', '|', '*', '?', '\\' and '"' are dropped while
            // spaces and dots stay, leaving "Farm A1 field.shp".
            Assert.Equal("Farm A1 field.shp", Teltano.IO.IO.RemoveInvalidFilenameChars("Farm: A/1 <field>|*.shp?\\\""));
            Assert.Equal("Talhao 12", Teltano.IO.IO.RemoveInvalidFilenameChars("Talhao 12"));
            // Control characters such as a tab are removed as well.
            Assert.Equal("ab", Teltano.IO.IO.RemoveInvalidFilenameChars("a\tb"));
        }

        [Fact]
        public void ZipRoundTrip()
        {
            string shp = Make("roads.shp", "1"), dbf = Make("roads.dbf", "2");
            string zip = Path.Combine(dir, "roads.zip");
            ZIP.CreateZipFile(zip, new List<string> { shp, dbf });
            using (ZipArchive a = ZipFile.OpenRead(zip))
                Assert.Equal(new[] { "roads.dbf", "roads.shp" }, a.Entries.Select(e => e.FullName).OrderBy(x => x));

            string sub = "tio-unzip-" + Guid.NewGuid().ToString("N");
            // With true and a subfolder name, the archive unpacks into temp/sub/<zip name without
            // extension>, and that folder is returned.
            string folder = ZIP.Unzip(zip, true, sub);
            try
            {
                Assert.Equal(Path.Combine(Path.GetTempPath(), sub, "roads"), folder);
                Assert.Equal("1", File.ReadAllText(Path.Combine(folder, "roads.shp")));
                Assert.Equal(new[] { Path.Combine(folder, "roads.shp") }, Teltano.IO.IO.BrowseFiles(folder, false, "*.shp"));
            }
            finally { Directory.Delete(Path.Combine(Path.GetTempPath(), sub), true); }

            Make("folder/in/z.txt", "z");
            string zip2 = Path.Combine(dir, "folder.zip");
            // This folder overload with true keeps the folder's own name as the first entry
            // segment; separators are normalised because entry names may use backslashes.
            ZIP.CreateZipFile(zip2, Path.Combine(dir, "folder"), true);
            using (ZipArchive a = ZipFile.OpenRead(zip2))
                Assert.Contains(a.Entries, e => e.FullName.Replace('\\', '/') == "folder/in/z.txt");
        }

        [Fact]
        public void SubstMapsAFreeLetterToAFolder()
        {
            string target = Path.GetDirectoryName(Make("long/parent/data.txt", "mapped"));
            string work = Path.Combine(dir, "work");
            Directory.CreateDirectory(work);
            string cwd = Environment.CurrentDirectory;
            Environment.CurrentDirectory = work;
            try
            {
                char letter = Subst.GetAvailable();
                Subst.MapDrive(letter, target);
                Assert.Equal("mapped", File.ReadAllText(Path.Combine(letter + ":", "data.txt")));
                // While a letter is mapped it is no longer free, so the next free letter differs;
                // after unmapping it is the first free letter again.
                Assert.NotEqual(letter, Subst.GetAvailable());
                Subst.UnmapDrive(letter);
                Assert.Equal(letter, Subst.GetAvailable());

                Subst.MapDrive('Y', target);
                Subst.MapDrive('X', target);
                // UnmapAll is expected to remove both mappings while leaving the files in the
                // target folder untouched.
                Subst.UnmapAll();
                Assert.False(Directory.Exists("Y:") || Directory.Exists("X:"));
                Assert.True(File.Exists(Path.Combine(target, "data.txt")));
            }
            finally { Environment.CurrentDirectory = cwd; }
        }
    }
}
