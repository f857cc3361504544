/*
 * Checks, against the real file system, the folder, INI and log helpers: InitAppFolders builds
 * folders under the machine-wide and personal data roots and empties only the temporary one, an
 * INI file created again keeps its values, and the log level decides which calls reach the log
 * file.
 */
using System;
using System.IO;
using System.Linq;
using CalraVia.GUIMasterCommon;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// Tests in one xUnit collection never run in parallel, so tests writing into the shared
    /// application folders do not race.
    /// </summary>
    [Collection("AppFolders")]
    public class GUIMasterCommonTests
    {
        [Fact]
        public void AppFolders_AreCreatedAndTheirTemporaryOnesEmptied()
        {
            AppFolderManager.InitAppFolders();
            string tmp = AppFolderManager.GetFolder(FolderTypes.TemporaryFolder);
            string ini = AppFolderManager.GetFolder(FolderTypes.IniFolder);
            Assert.StartsWith(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), AppFoldersFixture.Brand), tmp);
            Assert.StartsWith(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), AppFoldersFixture.Brand), AppFolderManager.GetFolder(FolderTypes.LogFolder));
            File.WriteAllText(Path.Combine(tmp, "a.txt"), "a");
            File.WriteAllText(Path.Combine(ini, "app.ini"), "a");

            // A second InitAppFolders on folders that already exist must clear the temporary file
            // but keep the INI file.
            AppFolderManager.InitAppFolders();
            Assert.Empty(Directory.GetFiles(tmp));
            Assert.True(File.Exists(Path.Combine(ini, "app.ini")));

            File.WriteAllText(Path.Combine(tmp, "b.txt"), "b");
            AppFolderManager.UninitAppFolders();
            Assert.Empty(Directory.GetFiles(tmp));
            Assert.True(File.Exists(Path.Combine(ini, "app.ini")));

            // Enum.GetValues lists aliases more than once, and Distinct drops them. The count then
            // matches only if every remaining folder type maps to an existing directory and no two
            // types share one.
            var registered = Enum.GetValues(typeof(FolderTypes)).Cast<FolderTypes>().Distinct().Where(f => f != FolderTypes.ModbasXmlFilePath).ToList();
            Assert.Equal(registered.Count, registered.Select(AppFolderManager.GetFolder).Where(Directory.Exists).Distinct().Count());
        }

        [Fact]
        public void IniFile_KeepsLanguageAndLogLevel()
        {
            // A GUID name gives a file no other test uses. The finally block deletes it even when
            // an assertion fails.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ini");
            try
            {
                IniFileManager.CreateIni(path);
                Assert.False(IniFileManager.DoesLanguageExist());
                IniFileManager.SetLanguage("it");
                IniFileManager.SetLogLevel("7");

                // CreateIni on the existing file must read back the values just set, not reset
                // them.
                IniFileManager.CreateIni(path);
                Assert.Equal("it", IniFileManager.GetLanguage());
                Assert.Equal("7", IniFileManager.GetLogLevel());
                Assert.True(IniFileManager.DoesLogLevelExist());
                // Spaces are removed, so the check holds whether the file holds Language=it or
                // Language = it.
                Assert.Contains("Language=it", File.ReadAllText(path).Replace(" ", ""));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void Log_WritesWhatItsLevelLetsThrough()
        {
            // At level 0, neither the formatted message nor the exception reaches the file named
            // after the second argument.
            LogManager.CreateLogFile(0, "GUIMasterCommonTests");
            string file = Path.Combine(AppFolderManager.GetFolder(FolderTypes.LogFolder), "GUIMasterCommonTests.log");
            LogManager.Log("silent {0}", "one");
            LogManager.LogException(new InvalidOperationException("hidden"), "[Test]");

            // At level 1 the exception is written but the message is not, so Log needs a higher
            // level than LogException.
            LogManager.SetLogLevel(1);
            LogManager.Log("message {0} {1}", "two", "three");
            LogManager.LogException(new InvalidOperationException("shown"), "[Test]");

            LogManager.SetLogLevel(9);
            LogManager.Log("message {0}", "four");

            string log = File.ReadAllText(file);
            Assert.DoesNotContain("silent", log);
            Assert.DoesNotContain("hidden", log);
            Assert.DoesNotContain("two three", log);
            Assert.Contains("[Test] System.InvalidOperationException: shown", log);
            Assert.Contains("message four", log);
            Assert.Equal(9, LogManager.GetLogLevel());
        }
    }
}
