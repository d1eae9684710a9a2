/*
 * Checks the static translation loader against a temporary language folder and a selection file
 * that the constructor writes, and it points the loader's static paths at them. The loader keeps
 * its paths, current language and loaded texts in static fields, so the constructor resets all
 * three before each test. Dispose deletes the folder.
 */
using System;
using System.IO;
using AGK_Translation_Loader;
using Xunit;

namespace AGK_Translation_Loader.Tests
{
    public class I18nTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own GUID-named folder
        /// and its own files.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "i18n-" + Guid.NewGuid().ToString("N"));

        public I18nTests()
        {
            Directory.CreateDirectory(Path.Combine(dir, "Languages"));
            // The selection file names "en", which Load picks up when the language field is empty.
            File.WriteAllText(Path.Combine(dir, "LANGUAGE.txt"), "en\r\n");
            File.WriteAllText(Path.Combine(dir, "Languages", "en.txt"), "@BT_SAIR=Exit\r\n@VERSAO=Version: 1\r\n");
            File.WriteAllText(Path.Combine(dir, "Languages", "pt-BR.txt"), "@BT_SAIR=Sair\r\n");
            I18n.langDir = Path.Combine(dir, "Languages");
            I18n.langFile = Path.Combine(dir, "LANGUAGE.txt");
            // An empty language makes Load consult the selection file; a value left over from an
            // earlier test would skip that file, as the last test relies on.
            I18n.language = "";
        }

        public void Dispose() => Directory.Delete(dir, true);

        [Fact]
        public void LoadedKeyGivesItsText()
        {
            Assert.True(I18n.Load());
            Assert.Equal("en", I18n.language);
            Assert.Equal("Exit", I18n.TXT("@BT_SAIR"));
            Assert.Equal("Version: 1", I18n.TXT("@VERSAO"));

            // Windows separators are read too
            I18n.langDir = dir + "\\Languages";
            I18n.langFile = dir + "\\LANGUAGE.txt";
            // Cleared again so the second Load rereads the selection file through the backslash
            // paths.
            I18n.language = "";
            Assert.True(I18n.Load());
            Assert.Equal("Exit", I18n.TXT("@BT_SAIR"));
        }

        [Fact]
        public void MissingKeyGivesTheKey()
        {
            I18n.Load();
            // An unknown key falls back to the key text itself rather than to null or an empty
            // string.
            Assert.Equal("@NOT_THERE", I18n.TXT("@NOT_THERE"));
        }

        [Fact]
        public void MissingFileGivesKeysAndFalse()
        {
            // The first Load fills the table with the English texts, so the fallbacks below show
            // that a failed Load clears them.
            I18n.Load();
            I18n.language = "";
            I18n.langFile = Path.Combine(dir, "nothing.txt");
            Assert.False(I18n.Load());
            Assert.Equal("@BT_SAIR", I18n.TXT("@BT_SAIR"));

            // "de" has no file in Languages, so loading it fails the same way and lookups still
            // return the key.
            I18n.language = "de";
            Assert.False(I18n.Load());
            Assert.Equal("@BT_SAIR", I18n.TXT("@BT_SAIR"));
        }

        [Fact]
        public void SetLanguageIsLoadedWithoutTheLanguageFile()
        {
            I18n.language = "pt-BR";
            Assert.True(I18n.Load());
            Assert.Equal("Sair", I18n.TXT("@BT_SAIR"));
        }
    }
}
