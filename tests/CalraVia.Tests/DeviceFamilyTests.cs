using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using calravia.common.BTLocalizer;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using FolderDevice;
using Xunit;
using AppAttributes = CalraVia.GUIDirector.AppAttributes;
using SupportedLanguage = BTLocalizerGUI.LocalizerWCF.SupportedLanguage;

namespace CalraVia.Tests
{
    /// <summary>
    /// The device commands of the main program for each device family, through ProtocolHelper and
    /// the project as the director joins them, on the shipped settings, data and sample language
    /// portal, with a device folder of the stand-in; the device's dialogs are answered as a user does.
    /// </summary>
    [Collection("AppFolders")]
    public class DeviceFamilyTests : IDisposable
    {
        private static readonly string Bin = Path.GetDirectoryName(typeof(DeviceFamilyTests).Assembly.Location);
        private readonly string _device = Path.Combine(Path.GetTempPath(), "device-" + Guid.NewGuid().ToString("N"));
        private readonly string _previousDevice = Environment.GetEnvironmentVariable(Device.FolderVariable);
        private readonly string _previousPortal = Environment.GetEnvironmentVariable(LocalizationGUILauncher.PortalVariable);
        private readonly List<string> _results = new List<string>();
        private Timer _answers;
        private readonly HashSet<Form> _localizerShown = new HashSet<Form>();

        public DeviceFamilyTests()
        {
            Environment.SetEnvironmentVariable(Device.FolderVariable, _device);
            Environment.SetEnvironmentVariable(LocalizationGUILauncher.PortalVariable, Path.Combine(Bin, "Portal"));
            if (LogManager.MyLogger == null)
                LogManager.CreateLogFile();
        }

        public void Dispose()
        {
            ResetSingletons();
            GenericUtilities.RemoveAppAttributesFile();
            Environment.SetEnvironmentVariable(Device.FolderVariable, _previousDevice);
            Environment.SetEnvironmentVariable(LocalizationGUILauncher.PortalVariable, _previousPortal);
            if (Directory.Exists(_device))
                Directory.Delete(_device, true);
        }

        [Theory]
        [InlineData("appParams.btesu.xml", "210", "configuration/conf.zip", "extras/2/western.xtz", "extras/4/script.xtz")]
        [InlineData("appParams.btesupm.xml", "210", "configuration/conf.zip", "extras/2/western.xtz", "extras/4/script.xtz")]
        [InlineData("appParams.xml", "100", "extras/project/project.xtz", "extras/loc/Western.xtz", "extras/skin/skin.essential.xtz")]
        [InlineData("appParams.md.xml", "100", "extras/project/project.xtz", "extras/loc/Western.xtz", "extras/resources/resources.xtz")]
        public void DownloadThenUpload_GivesTheProjectBack_FirmwareAndFilesShowInTheDeviceInformation(string settings, string firmware, params string[] held)
        {
            HarnessTests.OnFormThread(() =>
            {
                ProjectFileManager project = Start(settings, "it");
                ProtocolHelper helper = ProtocolHelper.GetInstance();
                string fileName;
                bool done;
                project.Open(null, ProjectFileManager.OpenProjectModes.OnInit, out fileName);
                project.GetProjectXml().SelectSingleNode("configurator/setup/device/name").InnerText = "Hall";
                File.WriteAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.TempFolder), "tiwebscript.osj"), "Good night;lights off");

                // Download as the director runs it: the language package first, then the device
                AppAttributes.DeviceLang = project.GetDeviceLanguage();
                LocalizerManager.GetInstance().LaunchLocalizer(out done, null);
                Assert.False(done);
                project.SetDeviceLanguage();
                AppAttributes.TimeZone = project.GetTimeZone();
                helper.DownloadConfiguration(project.GetProjectXml(), null, out done);
                Assert.True(done, string.Join("\n", _results));

                // a new project, then what the device holds comes back into it (the BTesu
                // families' scenarios script with it)
                project.Open(null, ProjectFileManager.OpenProjectModes.OnInit, out fileName);
                helper.UploadConfiguration(null, out done);
                Assert.True(done, string.Join("\n", _results));
                project.Open(null, ProjectFileManager.OpenProjectModes.OnUpload, out fileName);
                Assert.Equal("Hall", project.GetProjectXml().SelectSingleNode("configurator/setup/device/name").InnerText);
                Assert.Equal("it", project.GetDeviceLanguage());
                Assert.Equal("001", project.GetTimeZone());
                Assert.Equal(held.Contains("extras/4/script.xtz"), File.Exists(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DesignerFiles), "tiwebscript.osj")));

                helper.UpdateFirmware(null, out done);
                Assert.True(done, string.Join("\n", _results));
                helper.DeviceInfoRequest(null, out done);
                Assert.Contains("Firmware: " + firmware, _results.Last());
                foreach (string file in held)
                    Assert.Contains(file, _results.Last());
                _answers.Dispose();
            });
        }

        [Fact]
        public void Upload_FromAnEmptyDevice_Fails()
        {
            HarnessTests.OnFormThread(() =>
            {
                Start("appParams.xml", null);
                bool done;
                ProtocolHelper.GetInstance().UploadConfiguration(null, out done);
                Assert.False(done);
                Assert.Contains("The device holds none of the files asked for", _results.Single());
                _answers.Dispose();
            });
        }

        [Fact]
        public void Download_WithABrokenLanguagePackage_FailsWithTheLocalizerShownOnce()
        {
            // a package of the portal whose file for the Pelsario device is no zip
            string portal = Path.Combine(Path.GetTempPath(), "portal-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(portal);
            using (ZipArchive lpz = ZipFile.Open(Path.Combine(portal, "broken.lpz"), ZipArchiveMode.Create))
            {
                using (StreamWriter manifest = new StreamWriter(lpz.CreateEntry("package.xml").Open()))
                    manifest.Write("<package name=\"Broken\"><language id=\"it\"/><device code=\"PLS01\"><file>broken.zip</file></device></package>");
                using (StreamWriter file = new StreamWriter(lpz.CreateEntry("broken.zip").Open()))
                    file.Write("not a zip");
            }
            Environment.SetEnvironmentVariable(LocalizationGUILauncher.PortalVariable, portal);
            try
            {
                HarnessTests.OnFormThread(() =>
                {
                    Start("appParams.xml", "it");
                    bool cancel;
                    AppAttributes.DeviceLang = "it";
                    Assert.ThrowsAny<Exception>(() => LocalizerManager.GetInstance().LaunchLocalizer(out cancel, null));
                    Assert.Single(_localizerShown);
                    _answers.Dispose();
                });
            }
            finally
            {
                Directory.Delete(portal, true);
            }
        }

        /// <summary>
        /// The director's start on a settings file of AppParams: settings, folders and shipped data,
        /// texts, the protocol and the project; the device's dialogs get answered from now on (the
        /// localizer's with the language).
        /// </summary>
        private ProjectFileManager Start(string settings, string language)
        {
            File.Copy(Path.Combine(Bin, "AppParams", settings), Path.Combine(Path.GetTempPath(), "appParams.xml"), true);
            ResetSingletons();
            AppAttributes.UseBTEsuWizard33 = true;
            GenericUtilities.GetAppAttributes();
            AppAttributes.MatricialDigitalMode = AppAttributes.AppContext == "MatricialDigital";
            AppFolderManager.InitAppFolders();
            BTUtil.CopyFolder(Path.Combine(Bin, Director.APP_DATA_FOLDER), AppFolderManager.AppDataFolder);
            Localize.InitLanguage("en");
            ProtocolHelper.GetInstance();

            // Mono's WinForms context posts through a control of the first thread that made one;
            // the localizer's wait dialog ends by such a post, so the control is made on this thread
            new WindowsFormsSynchronizationContext().Dispose();
            Control poster = new Control();
            poster.CreateControl();
            typeof(WindowsFormsSynchronizationContext).GetField("invoke_control", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, poster);
            _answers = new Timer { Interval = 50 };
            _answers.Tick += (sender, e) => Answer(language);
            _answers.Start();
            return ProjectFileManager.GetInstance(AppAttributes.DeviceLangPath, AppAttributes.TimeZonePath, AppAttributes.ProjectNamePath);
        }

        /// <summary>
        /// Picks the language in the localizer's dialog (a second showing of it is cancelled); closes
        /// the device's dialog with OK once its operations are over, keeping what it showed.
        /// </summary>
        private void Answer(string language)
        {
            foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.Modal && f.AcceptButton != null).ToList())
            {
                Button ok = (Button)dialog.AcceptButton;
                if (dialog is OperationsDialog && ok.Enabled)
                {
                    _results.Add(dialog.Controls.OfType<TextBox>().Single().Text);
                    ok.PerformClick();
                }
                else if (dialog.Text == Localize.GetString("app.LocalizerForm.title") && _localizerShown.Add(dialog) && _localizerShown.Count > 1)
                {
                    ((Button)dialog.CancelButton).PerformClick();
                }
                else if (dialog.Text == Localize.GetString("app.LocalizerForm.title"))
                {
                    ComboBox languages = GalviVexTests.Find<ComboBox>(dialog, box => true);
                    languages.SelectedItem = languages.Items.Cast<SupportedLanguage>().Single(l => l.Id == language);
                    ok.PerformClick();
                }
            }
        }

        /// <summary>
        /// The settings, the protocol facade and the project are the process's; each test starts its own.
        /// </summary>
        private static void ResetSingletons()
        {
            typeof(GenericUtilities).GetField("_appAttributesHT", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            typeof(ProtocolHelper).GetField("_instance", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            ProjectFileManager.ReleaseInstance();
            ExtraFilesManager.ResetTxFileList();
            ExtraFilesManager.ResetRxFileList();
        }
    }
}
