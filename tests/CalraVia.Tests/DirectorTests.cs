/*
 * Runs the whole program as Main joins it and drives it as a user would. DirectorFixture copies
 * the settings out of AppParams.dll and writes app.ini. It then starts the director on its own STA
 * thread and waits for the main window to show. Every test of the class shares that one window and
 * project in turn. Each step that touches them goes through OnWindow, and dialogs are answered by
 * handlers registered before the command that opens them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTValidityManager;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIMasterCommon;
using calravia.GUIMaster.Managers;
using Xunit;
using AppAttributes = CalraVia.GUIDirector.AppAttributes;
using MainWindow = calravia.GUIMaster.AppHelper;

namespace CalraVia.Tests
{
    /// <summary>
    /// The main program as Main joins it: the director started on the shipped settings and data,
    /// its window running on a thread of its own (the director is a process-wide one).
    /// </summary>
    public class DirectorFixture : IDisposable
    {
        /// <summary>
        /// Filled from the director's ErrorCollected on the window's thread and read from the test
        /// thread. Tests that expect refusals clear it before and after.
        /// </summary>
        internal readonly List<Exception> Errors = new List<Exception>();
        internal string StartProjectName;
        private readonly Thread _ui;

        public DirectorFixture()
        {
            // the settings file, where InitAppAttributes leaves it from AppParams.dll
            using (Stream settings = Assembly.LoadFile(Path.Combine(Path.GetDirectoryName(typeof(DirectorFixture).Assembly.Location), "AppParams.dll")).GetManifestResourceStream("appParams.xml"))
            using (FileStream temp = File.Create(Path.Combine(Path.GetTempPath(), "appParams.xml")))
                settings.CopyTo(temp);
            // the folders stay under the tests' own brand (AppFoldersFixture); logging as app.ini says
            Directory.CreateDirectory(AppFolderManager.GetFolder(FolderTypes.Files));
            // Level 2 is written before the director starts; the start test reads it back from
            // LogManager.
            IniFileManager.CreateIni(Path.Combine(AppFolderManager.GetFolder(FolderTypes.Files), "app.ini"));
            IniFileManager.SetValue("Log", "level", "2");

            // An exception on the window thread is kept here and rethrown on the test thread,
            // where xUnit sees it.
            Exception failure = null;
            ManualResetEvent shown = new ManualResetEvent(false);
            _ui = new Thread(() =>
            {
                try
                {
                    Director director = new Director();
                    director.ErrorCollected += (sender, ex, exit) => Errors.Add(ex);
                    director.Init();
                    // Read right after Init and before Run, so it holds the name of the project
                    // the program starts with.
                    StartProjectName = ProjectFileManager.GetInstance(null, null, null).GetProjectName();
                    // Subscribed before Run, which shows the window and stays in its message loop
                    // until ExitThread. Shown releases the constructor's wait.
                    Window.Shown += (sender, e) => shown.Set();
                    director.Run();
                }
                catch (Exception ex)
                {
                    failure = ex;
                    // Set on failure too, so the constructor stops waiting at once and rethrows
                    // instead of timing out.
                    shown.Set();
                }
            });
            _ui.SetApartmentState(ApartmentState.STA);
            _ui.Start();
            Assert.True(shown.WaitOne(60000), "the window did not show");
            if (failure != null)
                throw new Exception("start", failure);
        }

        internal Form Window
        {
            get { return MainWindow.AppMainForm; }
        }

        /// <summary>
        /// Runs on the window's thread, as the user's commands do.
        /// </summary>
        internal T OnWindow<T>(Func<T> action)
        {
            // Control.Invoke runs the delegate on the window's thread, blocks until it ends and
            // rethrows its exception here, so assertions inside fail the test.
            return (T)Window.Invoke(action);
        }

        internal void OnWindow(Action action)
        {
            Window.Invoke(action);
        }

        public void Dispose()
        {
            // ExitThread ends the message loop that Run is in, letting the thread finish. Join
            // waits at most 10 seconds.
            OnWindow(() => Application.ExitThread());
            _ui.Join(10000);
        }
    }

    [Collection("AppFolders")]
    public class DirectorTests : IClassFixture<DirectorFixture>
    {
        private readonly DirectorFixture _program;

        public DirectorTests(DirectorFixture program)
        {
            _program = program;
        }

        private static AppController Commands
        {
            get { return AppController.GetInstance(null, null, null, null); }
        }

        private static ProjectFileManager Project
        {
            get { return ProjectFileManager.GetInstance(null, null, null); }
        }

        /// <summary>
        /// The user types a value in the parameter grid shown now.
        /// </summary>
        private void Edit(string parameterId, string text)
        {
            _program.OnWindow(() =>
            {
                PGParametersManager grid = GalviVexTests.Find<PGParametersManager>(_program.Window, g => g.Visible && g.GetPropertyEnum(parameterId) != null);
                grid.CommitEdit(grid.GetPropertyEnum(parameterId), text);
            });
        }

        private string At(string leaf)
        {
            return _program.OnWindow(() => Project.GetProjectXml().SelectSingleNode(leaf).InnerText);
        }

        /// <summary>
        /// Runs a command that shows a file dialog, answering it with the file.
        /// </summary>
        private void WithFile(string fileName, Action command)
        {
            _program.OnWindow(() =>
            {
                // Registered before the command runs, since the file dialog is modal and the
                // command would not return until it closes.
                GalviVexTests.Answer<Form>(dialog =>
                {
                    // the file name box: not the folder box, not the file type box
                    GalviVexTests.Find<ComboBox>(dialog, box => box.GetType() == typeof(ComboBox) && !box.Text.Contains("*.")).Text = fileName;
                    ((Button)dialog.AcceptButton).PerformClick();
                });
                command();
            });
        }

        /// <summary>
        /// File > Import MHZ with the file, the confirmation answered OK.
        /// </summary>
        private void Import(string fileName)
        {
            // A dialog picked by the argument "Import" is answered with its OK button, and the
            // file dialog is answered through WithFile.
            _program.OnWindow(() => GalviVexTests.Answer<Form>(box => ((Button)box.AcceptButton).PerformClick(), "Import"));
            WithFile(fileName, () => Commands.Import());
        }

        private static string MakeProject(string creator, string version)
        {
            string folder = Path.Combine(Path.GetTempPath(), "prj-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "project.xml"), string.Format(
                "<configurator><creator_sw><name>{0}</name><ver_sw>{1}</ver_sw></creator_sw><setup><projectName>Other</projectName></setup></configurator>", creator, version));
            string file = Path.Combine(folder, "other.prj");
            // The zip holds only project.xml with the given creator name and version; the refusal
            // tests vary these two values.
            CalraVia.Core.Utils.BTUtil.Zip(file, "calravia", folder, "*.xml");
            return file;
        }

        private static void WaitFor(Func<bool> condition)
        {
            // Polls up to 200 times, 50 ms apart (about ten seconds), then asserts once more, so a
            // timeout fails with the condition false.
            for (int i = 0; i < 200 && !condition(); i++)
                Thread.Sleep(50);
            Assert.True(condition());
        }

        [Fact]
        public void Start_BuildsTheWindowFromTheShippedData()
        {
            Assert.Empty(_program.Errors);
            _program.OnWindow(() =>
            {
                MenuStrip menus = (MenuStrip)_program.Window.MainMenuStrip;
                Assert.Equal(new[] { "File", "Device", "Language", "Info" }, menus.Items.Cast<ToolStripItem>().Where(m => m.Visible).Select(m => m.Text));
                // the steps, the tree and the grid of the shipped module, on the default project
                Assert.NotNull(GalviVexTests.Find<TabControl>(_program.Window, t => t.TabPages.Cast<TabPage>().Select(p => p.Text).SequenceEqual(new[] { "Device", "Network" })));
                Assert.NotNull(GalviVexTests.Find<TreeView>(_program.Window, t => t.Nodes[0].Text == "Device"));
            });
            // Captured when the program started. Later tests change the project, so only this
            // value still shows the start state.
            Assert.Equal("New plant", _program.StartProjectName);
            Assert.Equal(2, LogManager.GetLogLevel());
        }

        [Fact]
        public void Project_SavedAndOpenedAgain_KeepsTheEditedValue_OthersRefused()
        {
            string file = Path.Combine(Path.GetTempPath(), "director-" + Guid.NewGuid().ToString("N") + ".prj");
            Janus.Windows.UI.StatusBar.UIStatusBar bar = GalviVexTests.Find<Janus.Windows.UI.StatusBar.UIStatusBar>(_program.Window, b => true);

            // the scenarios script, where the scenario editor writes it, goes with the project
            string script = Path.Combine(AppFolderManager.GetFolder(FolderTypes.ExchangeFolder), "tiwebscript.osj");
            // Written where the scenario editor writes it. After NewProject the file is gone, and
            // opening the saved project brings it back.
            File.WriteAllText(script, "Good night;lights off");
            Edit("projectName", "Villa Test");
            Assert.True(Project.IsModified());
            // SaveProject(true) asks for a file name, answered through WithFile.
            // SaveProject(false) below runs with no dialog answered, and reopening shows it wrote
            // Villa Test 2 to the same file.
            WithFile(file, () => Commands.SaveProject(true));
            Assert.True(File.Exists(file));
            Assert.True(Project.IsSaved() && !Project.IsModified());
            Assert.Equal(file, bar.Panels["FileName"].Text);
            Edit("projectName", "Villa Test 2");
            // After the second edit, the FileStatus panel shows the saved-but-modified image.
            Assert.Same(calravia.GUIMaster.Resources.GenericRes.savedModified, bar.Panels["FileStatus"].Image);
            _program.OnWindow(() => Commands.SaveProject(false));

            _program.OnWindow(() => Commands.NewProject());
            Assert.Equal("New plant", At("configurator/setup/projectName"));
            Assert.False(File.Exists(script));
            WithFile(file, () => Commands.OpenProject());
            Assert.Equal("Villa Test 2", At("configurator/setup/projectName"));
            Assert.Equal("Good night;lights off", File.ReadAllText(script));
            // the grid shows the project opened
            Assert.Equal("Villa Test 2", _program.OnWindow(() => GalviVexTests.Find<PGParametersManager>(_program.Window, g => g.Visible).GetPropertyEnum("projectName").Property.Value.DisplayString));

            _program.Errors.Clear();
            // Two projects are refused, each with its own message: one whose creator is another
            // program and one made by a newer version. The open project stays as it was.
            WithFile(MakeProject("Another_Program", "1.0.0"), () => Commands.OpenProject());
            WithFile(MakeProject("Pelsario_Configurator", "2.0.0"), () => Commands.OpenProject());
            Assert.Equal(new[] { "The project was not made with Pelsario_Configurator.", "The project was made with a newer version of Pelsario_Configurator." },
                _program.Errors.Select(e => e.Message));
            Assert.Equal("Villa Test 2", At("configurator/setup/projectName"));
            _program.Errors.Clear();
        }

        [Fact]
        public void Import_TakesTheProjectNameOfAnMhzFile_OthersRefused()
        {
            // Marking the project saved first lets IsModified below show that the import itself
            // changed it.
            _program.OnWindow(() => Project.SetSavedProjectStatus());
            Import(Path.Combine(Path.Combine(AppFolderManager.AppDataFolder, "samples"), "sample.mhz"));
            Assert.Equal("Villa Rossi", At("configurator/setup/projectName"));
            Assert.True(Project.IsModified());

            string other = Path.Combine(Path.GetTempPath(), "director-" + Guid.NewGuid().ToString("N") + ".mhz");
            // An mhz file the importer cannot use gives the localized generic error and leaves
            // Villa Rossi in place.
            File.WriteAllText(other, "<project name=\"Other\"/>");
            _program.Errors.Clear();
            Import(other);
            Assert.Equal(CalraVia.GUIDirector.Localization.Localize.GetString("err.BabelFishGenericError"), Assert.Single(_program.Errors).Message);
            Assert.Equal("Villa Rossi", At("configurator/setup/projectName"));
            _program.Errors.Clear();
        }

        [Fact]
        public void BadValue_FillsTheValidityList_DoubleClickGoesToItsNode()
        {
            // The list view is the first control of the validity GUI, and its third column holds
            // each item's leaf path.
            ListView list = (ListView)ValidityManager.GetInstance(null, null, null, 0).BTValidityGUI.Controls[0];
            TabControl steps = GalviVexTests.Find<TabControl>(_program.Window, t => t.TabPages.Count == 2);

            // The value 5 gives one item and 70 later empties the list. The list is polled rather
            // than read once.
            Edit("brightness", "5");
            WaitFor(() => _program.OnWindow(() => list.Items.Count == 1));
            Assert.Equal("configurator/setup/device/brightness", _program.OnWindow(() => list.Items[0].SubItems[2].Text));

            _program.OnWindow(() =>
            {
                // Moving to the second step first makes the jump back to step 0 visible.
                steps.SelectedIndex = 1;
                list.Items[0].Selected = true;
                // OnDoubleClick is protected, so it is called by reflection to raise DoubleClick
                // as a real double-click would.
                typeof(Control).GetMethod("OnDoubleClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(list, new object[] { EventArgs.Empty });
                Assert.Equal(0, steps.SelectedIndex);
                PGParametersManager grid = GalviVexTests.Find<PGParametersManager>(_program.Window, g => g.Visible);
                // The grid's selected property maps back to brightness, the parameter the item
                // names.
                Assert.Equal("brightness", grid.GetIdParameter(grid.SelectedProperty.Property.Id.ToString()));
            });

            Edit("brightness", "70");
            WaitFor(() => _program.OnWindow(() => list.Items.Count == 0));
        }

        [Fact]
        public void Start_WithAnIniLanguageTheSettingsDoNotList_TakesTheirFirstLanguage()
        {
            // The ini asks for fr, which the settings do not list. InitApplication runs on the
            // test thread, so the culture checked is this thread's.
            IniFileManager.SetLanguage("fr");
            try
            {
                CalraVia.GUIDirector.Utilities.GenericUtilities.InitApplication();
                Assert.Equal("en", Thread.CurrentThread.CurrentUICulture.Name);
                Assert.Equal("en", AppAttributes.Language);
                Assert.Equal("en", IniFileManager.GetLanguage());
            }
            finally
            {
                IniFileManager.SetLanguage("en");
                AppAttributes.Language = "en";
            }
        }

        [Fact]
        public void LanguageChange_RelabelsAndIsWrittenToTheIniFile()
        {
            // Clicks the item keyed by the language code under the menu keyed "language", on the
            // window's thread.
            Action<string> choose = code => _program.OnWindow(() => ((ToolStripMenuItem)_program.Window.MainMenuStrip.Items["language"]).DropDownItems[code].PerformClick());
            choose("it");
            try
            {
                Assert.Equal("it", IniFileManager.GetLanguage());
                _program.OnWindow(() =>
                {
                    Assert.Equal("Dispositivo", _program.Window.MainMenuStrip.Items[1].Text);
                    Assert.NotNull(GalviVexTests.Find<TreeView>(_program.Window, t => t.Nodes[0].Text == "Dispositivo"));
                    Assert.Equal("Gravità", ((ListView)ValidityManager.GetInstance(null, null, null, 0).BTValidityGUI.Controls[0]).Columns[0].Text);
                });
            }
            finally
            {
                // Switches back to English for the other tests sharing the window.
                choose("en");
            }
        }
    }
}
