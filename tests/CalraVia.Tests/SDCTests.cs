/*
 * Tests SDCManager, the step panel, by building it from a module XML in a temporary folder and
 * hosting it on a Form on a UI thread of its own. Each test passes its body to OnForm. Start
 * constructs the manager with the English text table, ties TrySavingRequired to _saveAccepted and
 * ProjectModified to _modified, shows the form and enters the first step. The helpers walk the
 * control tree to find controls, describe the step's layout as a comma-joined list of control type
 * names, and list tree nodes in preorder. Each test instance gets its own temporary folder, which
 * Dispose deletes. The "AppFolders" collection runs these tests one at a time together with the
 * others in that collection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Model;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using Calravia.ModBusCurve;
using Xunit;
using GraphPane = ZedGraph.GraphPane;
using ZedGraphControl = ZedGraph.ZedGraphControl;

namespace CalraVia.Tests
{
    /// <summary>
    /// The step panel built as the program's SDCFactory builds it, on Data/SDC/sdc.xml (step 1: a tree
    /// linked to a parameter grid; step 2: the project editor and the chart), shown on a form.
    /// </summary>
    [Collection("AppFolders")]
    public class SDCTests : IDisposable
    {
        /// <summary>
        /// Key=value lines, one text per line, read by TxtResourceManager; the step tabs and tree
        /// labels the tests expect come from these keys.
        /// </summary>
        private const string English = "step.config=Configuration\nstep.project=Project\ntree.network=Network\ntree.devices=Devices";
        private const string Italian = "step.config=Configurazione\nstep.project=Progetto\ntree.network=Rete\ntree.devices=Dispositivi";
        /// <summary>
        /// The {0} is filled with the project name. The literal ip and the empty item name are what
        /// the validation test expects to see reported.
        /// </summary>
        private const string ProjectText = "<plant><name>{0}</name><ip>x</ip><devices><item id='1'><name/></item></devices></plant>";

        /// <summary>
        /// The Data/SDC folder lies next to the test assembly.
        /// </summary>
        private static readonly string Bin = Path.GetDirectoryName(typeof(SDCTests).Assembly.Location);
        private static readonly string Data = Path.Combine(Bin, "Data", "SDC");
        /// <summary>
        /// Loaded once and shared by every test in the class.
        /// </summary>
        private static readonly BTThemeParser Theme = BTThemeParser.CreateInstance("tests", null, "theme.zip", Bin, null, 0, LogComponentLevels.None);

        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets a folder of its own.
        /// </summary>
        private readonly string _temp = Path.Combine(Path.GetTempPath(), "sdc-" + Guid.NewGuid().ToString("N"));
        private Form _form;
        private readonly List<string> _modified = new List<string>();
        private SDCManager _sdc;
        /// <summary>
        /// This is the answer given to TrySavingRequired; setting it to false makes the panel
        /// refuse to leave the current step.
        /// </summary>
        private bool _saveAccepted = true;

        public SDCTests()
        {
            Directory.CreateDirectory(_temp);
            LogManager.MyLogger = new Logger();
        }

        public void Dispose()
        {
            Directory.Delete(_temp, true);
        }

        /// <summary>
        /// Runs the test on a form thread of its own, then releases the panel and its form there.
        /// </summary>
        private void OnForm(Action body)
        {
            // The panel and form are disposed in finally on the same thread because WinForms
            // controls belong to the thread that created them.
            HarnessTests.OnFormThread(() =>
            {
                try
                {
                    body();
                }
                finally
                {
                    if (_sdc != null)
                        _sdc.Dispose();
                    if (_form != null)
                        _form.Dispose();
                }
            });
        }

        private static TxtResourceManager Table(string texts)
        {
            return new TxtResourceManager(new StringReader(texts));
        }

        /// <summary>
        /// Data/SDC/sdc.xml in the given mode, or the given module text, written to the temporary folder.
        /// </summary>
        private string Module(string mode, string text = null)
        {
            string path = Path.Combine(_temp, "sdc.xml");
            // Without text, the shipped sdc.xml is copied with mode="tab" replaced, so
            // Module("wizard") gives mode="wizard". With text, mode is not used, and callers pass
            // null.
            File.WriteAllText(path, text ?? File.ReadAllText(Path.Combine(Data, "sdc.xml")).Replace("mode=\"tab\"", "mode=\"" + mode + "\""));
            return path;
        }

        /// <summary>
        /// As SDCFactory.GetModule builds it, then as the program starts it: components, form, first step.
        /// </summary>
        private SDCManager Start(string modulePath)
        {
            _sdc = new SDCManager(Theme, "brand", "app", Data, _temp, "a.mhz", "b.mhz", Table(English), modulePath, "en", false, 0, new Logger());
            _sdc.TrySavingRequired += () => _saveAccepted;
            // OuterXml is taken when the event fires, so later edits to the same document do not
            // change the recorded strings.
            _sdc.ProjectModified += (sender, id, doc) => _modified.Add(id + ":" + doc.OuterXml);
            // InitComponent comes before the Sdc control is added to the form, and GoToStep comes
            // after Show; DoEvents then lets the pending window messages run.
            _sdc.InitComponent();
            _form = new Form();
            _form.Size = new System.Drawing.Size(1000, 700);
            _form.Controls.Add(_sdc.Sdc);
            _form.Show();
            _sdc.GoToStep(0);
            Application.DoEvents();
            return _sdc;
        }

        private TableLayoutPanel Area
        {
            // The panel's first child holds a TableLayoutPanel named controlArea.
            get { return (TableLayoutPanel)_sdc.Sdc.Controls[0].Controls["controlArea"]; }
        }

        /// <summary>
        /// The controls of the area by column, a splitter standing for the controls of its panels.
        /// </summary>
        private List<Control> Columns()
        {
            // Controls are ordered by column. A SplitContainer is replaced by the controls of
            // Panel1 and then Panel2, so one splitter adds two entries; the splitter test gets
            // three this way.
            return Area.Controls.Cast<Control>().OrderBy(c => Area.GetColumn(c))
                .SelectMany(c => c is SplitContainer ? ((SplitContainer)c).Panel1.Controls.Cast<Control>().Concat(((SplitContainer)c).Panel2.Controls.Cast<Control>()) : new[] { c }).ToList();
        }

        private string Shown()
        {
            // For example "BTTree,GalviVex" for step 1.
            return string.Join(",", Columns().Select(c => c.GetType().Name));
        }

        private T Find<T>(Control parent, string name = null) where T : Control
        {
            // The search is preorder over all descendants. First throws when no control matches,
            // which fails the test.
            return All(parent).OfType<T>().First(c => name == null || c.Name == name);
        }

        private static IEnumerable<Control> All(Control parent)
        {
            // Each control is listed before its children.
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        private static XmlDocument Project(string name)
        {
            XmlDocument project = new XmlDocument();
            project.LoadXml(string.Format(ProjectText, name));
            return project;
        }

        private static List<BTTreeTreeNode> Nodes(TreeNodeCollection nodes)
        {
            // Preorder again, so the root label comes first: "Villa,Network,Devices (1)".
            return nodes.Cast<BTTreeTreeNode>().SelectMany(n => new[] { n }.Concat(Nodes(n.Nodes))).ToList();
        }

        private BTTreeTreeNode Node(string id)
        {
            return Nodes(Find<TreeView>(_sdc.Sdc).Nodes).Single(n => n.Id == id);
        }

        private string Labels()
        {
            return string.Join(",", Nodes(Find<TreeView>(_sdc.Sdc).Nodes).Select(n => n.Text));
        }

        private void Click(string button)
        {
            // DoEvents runs the messages the click queued before the test looks at the result.
            Find<Button>(_sdc.Sdc, button).PerformClick();
            Application.DoEvents();
        }

        [Fact]
        public void Tabs_ShowEachStepsComponents_AHostRefusingToSaveKeepsTheStep()
        {
            OnForm(() =>
            {
                // In tab mode each step is a tab, and step 1's components are shown first.
                Start(Module("tab"));
                Assert.Equal("BTTree,GalviVex", Shown());
                TabControl tabs = Find<TabControl>(Find<CalraVia.SDC.Gui.Navigation.TabManager>(_sdc.Sdc));
                Assert.Equal(new[] { "Configuration", "Project" }, tabs.TabPages.Cast<TabPage>().Select(p => p.Text));

                tabs.SelectedIndex = 1;
                Assert.Equal("BTGUI,BTCurveRendering", Shown());

                // Going back to tab 0 needs a save the host now refuses, so tab 1 and its
                // components stay.
                _saveAccepted = false;
                tabs.SelectedIndex = 0;
                Assert.Equal("BTGUI,BTCurveRendering", Shown());
                Assert.Equal(1, tabs.SelectedIndex);
            });
        }

        [Fact]
        public void TreeAndGrid_TheTreeChoosesTheGridsNode_GridEditsRestyleAndRelabelTheTree_Filter()
        {
            OnForm(() =>
            {
                Start(Module("tab"));
                XmlDocument project = Project("Villa");
                // With null, no component is excluded from the project.
                _sdc.SetProjectXml(project, null, SetProjectXmlAction.First);
                // the linked parameter names its node and the node its grid category; the grid node's rows are counted
                PGParametersManager grid = Find<PGParametersManager>(_sdc.Sdc);
                // "(1)" counts the one device item under the Devices node.
                Assert.Equal("Villa,Network,Devices (1)", Labels());
                Assert.Contains("Villa", All(grid).OfType<Label>().Select(l => l.Text));

                // Selecting a node limits the grid to that node's parameters: ip is visible and
                // name is hidden.
                Find<TreeView>(_sdc.Sdc).SelectedNode = Node("network");
                Assert.True(grid.GetPropertyEnum("ip").Property.Visible);
                Assert.False(grid.GetPropertyEnum("name").Property.Visible);
                // The edit writes into the project document, restyles the node as modified, and
                // raises one ProjectModified with the grid's owner id, 20, and the whole updated
                // document.
                grid.CommitEdit(grid.GetPropertyEnum("ip"), "10.0.0.2");
                Assert.Equal("NodeModified", Node("network").NodeClass);
                Assert.Equal(new[] { "20:" + project.OuterXml }, _modified);
                Assert.Contains("<ip>10.0.0.2</ip>", _modified[0]);

                Find<TreeView>(_sdc.Sdc).SelectedNode = Node("plant");
                // Editing the plant name relabels the root node.
                grid.CommitEdit(grid.GetPropertyEnum("name"), "Casa");
                Assert.Equal("Casa,Network,Devices (1)", Labels());

                // hiding the selected node makes the tree draw again without it
                Find<TreeView>(_sdc.Sdc).SelectedNode = Node("network");
                // A false status for "network" hides that node, even though it is selected.
                _sdc.SetGuiItemsStatus(new List<CalraVia.Core.SDCCore.GUIItemStatus> { new CalraVia.Core.SDCCore.GUIItemStatus("network", "", false) });
                Assert.Equal("Casa,Devices (1)", Labels());
            });
        }

        [Fact]
        public void ProjectReachesAllButTheNamed_ValidationReachesTheOwningStepAndComponent()
        {
            OnForm(() =>
            {
                Start(Module("tab"));
                // Villa reaches every component, Casa every component except 20, and Roma every
                // component except 30. The tree therefore shows Roma, and the step 2 editor,
                // component 30, keeps Casa.
                _sdc.SetProjectXml(Project("Villa"), null, SetProjectXmlAction.First);
                _sdc.SetProjectXml(Project("Casa"), 20, SetProjectXmlAction.First);
                _sdc.SetProjectXml(Project("Roma"), 30, SetProjectXmlAction.First);
                Assert.Equal("Roma,Network,Devices (1)", Labels());

                // the grid's formal error and the editor's empty value, each owned by its component
                Assert.Equal(new[] { "20 plant/ip", "30 /plant/devices/item/name" },
                    _sdc.GetCustomErrors().SelectMany(v => v.Items.Select(i => v.OwnerId + " " + i.Leaf)));

                // A validation result owned by SVM_OWNER_ID on plant/ip marks the network node,
                // which owns the ip parameter, as not valid.
                ValidityItem item = new ValidityItem { Leaf = "plant/ip", Severity = Severity.Error };
                ProjectValidity rules = new ProjectValidity { OwnerId = ProjectValidityUtility.SVM_OWNER_ID };
                rules.Add(item);
                ProjectValidityGroup group = new ProjectValidityGroup();
                group.SetProjectValidity(rules);
                _sdc.ProjectValidated(group);
                Assert.Equal("NodeNotValid", Node("network").NodeClass);

                TabControl tabs = Find<TabControl>(Find<CalraVia.SDC.Gui.Navigation.TabManager>(_sdc.Sdc));
                tabs.SelectedIndex = 1;
                Assert.Contains("name = Casa", All(_sdc.Sdc).OfType<TreeView>().Single().Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text));
                // Double-clicking the item goes back to step 0, selects the owning node, and shows
                // ip in the grid.
                _sdc.ValidityItemDoubleClick(item);
                Assert.Equal(0, tabs.SelectedIndex);
                Assert.Equal("network", ((BTTreeTreeNode)Find<TreeView>(_sdc.Sdc).SelectedNode).Id);
                Assert.True(Find<PGParametersManager>(_sdc.Sdc).GetPropertyEnum("ip").Property.Visible);
            });
        }

        [Fact]
        public void Wizard_StepsWithNextBackHome_InnerToolbarDrivesTheProjectEditor_LanguageChange()
        {
            OnForm(() =>
            {
                // In wizard mode lblStep counts the steps. Back is off on the first step, and the
                // inner toolbar stays hidden until the editor step.
                Start(Module("wizard"));
                Label step = Find<Label>(_sdc.Sdc, "lblStep");
                Assert.Equal("1 of 2", step.Text);
                Assert.False(Find<Button>(_sdc.Sdc, "btnBack").Enabled);
                Assert.False(Find<Button>(_sdc.Sdc, "btnInnerCopy").Visible);

                Click("btnNext");
                Assert.Equal("BTGUI,BTCurveRendering", Shown());
                Assert.Equal("2 of 2", step.Text);
                Assert.False(Find<Button>(_sdc.Sdc, "btnNext").Enabled);
                Assert.True(Find<Button>(_sdc.Sdc, "btnInnerCopy").Visible);

                // the project reaches the editor only, the grid is named as not involved
                XmlDocument project = Project("Villa");
                // Component 20 is excluded, so only the editor, component 30, receives this
                // project.
                _sdc.SetProjectXml(project, 20, SetProjectXmlAction.First);
                Button down = Find<Button>(_sdc.Sdc, "btnInnerMoveDown");
                // Inner Next moves the editor's selection to where it cannot move down, and Inner
                // Back moves it back.
                Click("btnInnerNext");
                Assert.False(down.Enabled);
                Click("btnInnerBack");
                Assert.True(down.Enabled);
                // Of these five clicks, only paste and cut are expected to raise ProjectModified:
                // paste adds a copied name element at the end of plant, and cut removes it again.
                Click("btnInnerMoveDown");
                Click("btnInnerCopy");
                Click("btnInnerMoveUp");
                Click("btnInnerPaste");
                Click("btnInnerCut");
                // OuterXml writes double quotes and "<name />", so the expected text is rewritten
                // to match it.
                string original = string.Format(ProjectText, "Villa").Replace("'", "\"").Replace("<name/>", "<name />");
                Assert.Equal(new[] { "30:" + original.Replace("</plant>", "<name>Villa</name></plant>"), "30:" + original }, _modified);

                // With the save refused, Home leaves the wizard on step 2.
                _saveAccepted = false;
                Click("btnHome");
                Assert.Equal("2 of 2", step.Text);
                Assert.Equal("BTGUI,BTCurveRendering", Shown());

                _saveAccepted = true;
                // The new table and language apply to the step label and the tree labels once Back
                // is clicked.
                _sdc.ChangeLanguage("it", Table(Italian));
                Click("btnBack");
                Assert.Equal("1 di 2", step.Text);
                Assert.Equal("BTTree,GalviVex", Shown());
                Assert.Equal("Rete", Find<TreeView>(_sdc.Sdc).Nodes[0].Nodes[0].Text);
            });
        }

        [Fact]
        public void StartComponents_TheChartAsksTheHostForItsSamplesAndDrawsThem()
        {
            OnForm(() =>
            {
                Start(Module("tab"));
                List<object> asked = new List<object>();
                DataTable samples = new DataTable();
                samples.Columns.Add("t", typeof(double));
                samples.Columns.Add("I", typeof(double));
                // The handler returns the sample table and 16.0. The lock lets it be called from
                // any thread.
                _sdc.GetDataForControlEvent += mode =>
                {
                    lock (asked)
                        asked.Add(mode);
                    return new object[] { samples, 16.0 };
                };

                _sdc.GoToStep(1);
                // Entering step 2 asks exactly once, in the impedance-and-time mode.
                Assert.Equal(new object[] { CurveRenderingMode.IimpedenzaETime }, asked);
                GraphPane pane = Find<ZedGraphControl>(_sdc.Sdc).GraphPane;
                Assert.Equal(0, pane.CurveList[0].Points.Count);

                // The rows are added after the chart already holds the table, so the loop pumps
                // messages for up to five seconds until the chart reads them again.
                samples.Rows.Add(0.0, 1.0);
                samples.Rows.Add(1.0, 3.0);
                DateTime until = DateTime.Now.AddSeconds(5);
                while (pane.CurveList[0].Points.Count < 2 && DateTime.Now < until)
                    Application.DoEvents();
                Assert.Equal(2, pane.CurveList[0].Points.Count);
                Assert.Equal(16.0, pane.CurveList["I nominale"].Points[0].Y);

                // After StopComponents, 2.5 seconds pass with no new requests, which shows the
                // chart has stopped asking.
                _sdc.StopComponents();
                int count = asked.Count;
                System.Threading.Thread.Sleep(2500);
                Assert.Equal(count, asked.Count);
            });
        }

        [Fact]
        public void ModuleXml_MissingModeOrUnknownType_FailsWithTheTablesText()
        {
            OnForm(() =>
            {
                string module = File.ReadAllText(Path.Combine(Data, "sdc.xml"));
                // The constructor itself reads the module, so a module without the steps mode
                // attribute fails there with a BTException.
                BTException error = Assert.Throws<BTException>(() => new SDCManager(Theme, "brand", "app", Data, _temp, "a.mhz", "b.mhz", Table(English), Module(null, module.Replace(" mode=\"tab\"", "")), "en", false, 0, new Logger()));
                Assert.Equal("The attribute mode of the element steps is mandatory.", error.Message);

                // Renaming the item type to editor leaves a type the constructor does not know.
                error = Assert.Throws<BTException>(() => new SDCManager(Theme, "brand", "app", Data, _temp, "a.mhz", "b.mhz", Table(English), Module(null, module.Replace("type=\"btgui\"", "type=\"editor\"")), "en", false, 0, new Logger()));
                Assert.Equal("The type of the item is not known.", error.Message);
            });
        }

        [Fact]
        public void SplitterLayout_NextToAColumnOfIdZero_PlacesThePanelsComponents()
        {
            OnForm(() =>
            {
                // The ringtone component lists the files of this folder; a single empty file is
                // enough.
                Directory.CreateDirectory(Path.Combine(_temp, "tones"));
                File.WriteAllText(Path.Combine(_temp, "tones", "ring1.wav"), "");
                // Column 0 is 300 px wide and a splitter holds panels 5 and 6. Items 50, 51 and 52
                // are placed in column 0 and the two panels by their column attribute.
                Start(Module(null,
                    "<sdc><steps mode='single'><step id='1'><layout>" +
                    "<column id='0' width='300px'/>" +
                    "<splitter width='100%'><panel1 id='5' startWidth='200px' minSize='50px'/><panel2 id='6' startWidth='50%' minSize='50px'/></splitter>" +
                    "</layout>" +
                    "<item id='50' type='mytestcomponent' column='0'/><item id='51' type='addressbook' column='5'/><item id='52' type='ringtone' column='6'/>" +
                    "</step></steps><items>" +
                    "<mytestcomponents><mytestcomponent id='50' path='tree.xml'/></mytestcomponents>" +
                    "<addressbooks><addressbook id='51' file='tree.xml'/></addressbooks>" +
                    "<ringtones><ringtone id='52' folder='tones'/></ringtones></items></sdc>"));

                // Columns yields column 0's control, then panel 1's, then panel 2's, and each of
                // them contains a ListBox.
                List<ListBox> lists = Columns().Select(c => Find<ListBox>(c)).ToList();
                Assert.Equal(3, lists.Count);
                // The address book's list starts with the bttree element of tree.xml.
                Assert.Equal("<bttree class=\"Default\" applyCounting=\"true\" applyStyle=\"true\" filterable=\"true\">", lists[1].Items[0]);
                Assert.Equal(new object[] { "ring1.wav" }, lists[2].Items.Cast<object>());
                // Panel 1's startWidth of 200px becomes the SplitterDistance.
                Assert.Equal(200, Find<SplitContainer>(_sdc.Sdc).SplitterDistance);
            });
        }

        [Fact]
        public void TwoItemsWithoutColumn_BothInColumnZero_TheStepShowsTheFirst()
        {
            OnForm(() =>
            {
                // Both items have no column, so both fall into column 0, and the step is expected
                // to show only one of them.
                Start(Module(null,
                    "<sdc><steps mode='single'><step id='1'><layout><column id='0' width='100%'/></layout>" +
                    "<item id='50' type='mytestcomponent'/><item id='51' type='mytestcomponent'/>" +
                    "</step></steps><items><mytestcomponents>" +
                    "<mytestcomponent id='50' path='tree.xml'/><mytestcomponent id='51' path='params.xml'/>" +
                    "</mytestcomponents></items></sdc>"));

                ListBox list = Columns().Select(c => Find<ListBox>(c)).Single();
                // The list shows the first line of tree.xml, which means the first item, 50, is
                // the one shown and not params.xml.
                Assert.Equal(File.ReadLines(Path.Combine(Data, "tree.xml")).First(), list.Items[0]);
            });
        }
    }
}
