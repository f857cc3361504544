/*
 * Exercises the tree component that its factory builds from a tree file in a fresh temporary base
 * folder and from the theme.zip beside the test assembly, driving it with the step panel's calls.
 * Create builds the manager from a module element that names the tree file. Drawn adds Init, a
 * window handle, a NodeSelected recorder and a first Draw. View, Flat, Node and Shown read the
 * WinForms tree view back in depth-first order, so assertions compare node texts, ids and classes
 * as single lists.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Factory;
using CalraVia.BTTree.Manager;
using CalraVia.BTTree.Model;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The tree component, built as its factory builds it on Data/tree.xml and the shipped theme.zip,
    /// driven through the calls the step panel makes.
    /// </summary>
    public class BTTreeTests
    {
        /// <summary>
        /// The Id given to every tree built here. NodeSelected and LinkedNodeTextChanged report it,
        /// and validation results whose OwnerId equals it count as the tree's own.
        /// </summary>
        private const int TreeId = 10;
        /// <summary>
        /// Key=value lines read by TxtResourceManager. The Italian table uses the same keys, for
        /// ChangeLanguage.
        /// </summary>
        private const string English = "tree.general=General\ntree.network=Network\ntree.users=Users\ntree.devices=Devices\ntree.spare=Spare";
        private const string Italian = "tree.general=Generale\ntree.network=Rete\ntree.users=Utenti\ntree.devices=Dispositivi\ntree.spare=Riserva";

        private static readonly string Bin = Path.GetDirectoryName(typeof(BTTreeTests).Assembly.Location);
        private static readonly BTThemeParser Theme = BTThemeParser.CreateInstance("tests", null, "theme.zip", Bin, null, 0, LogComponentLevels.None);

        /// <summary>
        /// Filled in call order by the handler in Drawn. xUnit builds a new instance for each test,
        /// so every test starts with an empty list.
        /// </summary>
        private readonly List<string> _selected = new List<string>();

        private static TxtResourceManager Table(string texts)
        {
            return new TxtResourceManager(new StringReader(texts));
        }

        /// <summary>
        /// A base folder holding the tree file (or the given text in its place) and the image it names.
        /// </summary>
        private static string BaseFolder(string treeText = null)
        {
            // A GUID in the name gives each call its own folder, so trees from different tests
            // never read each other's files.
            string folder = Path.Combine(Path.GetTempPath(), "bttree-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(folder, "images"));
            File.WriteAllText(Path.Combine(folder, "tree.xml"), treeText ?? File.ReadAllText(Path.Combine(Bin, "Data", "tree.xml")));
            // A blank 16x16 PNG is enough for the image list; the first test checks nodes' image
            // keys against the view's image list.
            using (Bitmap image = new Bitmap(16, 16))
                image.Save(Path.Combine(folder, "images", "general.png"), ImageFormat.Png);
            return folder;
        }

        private static BTTreeManager Create(string folder, string fileName = "tree.xml")
        {
            XmlDocument module = new XmlDocument();
            // The xmlfilename attribute names the file Init reads from the base folder, so a name
            // with no file behind it, such as missing.xml, makes Init fail.
            module.LoadXml("<bttree id='10' xmlfilename='" + fileName + "'/>");
            BTTreeManager tree = (BTTreeManager)new BTTreeFactory().GetSDCComponent(Theme, "brand", folder, Table(English), new BTTreeConfiguration(module.DocumentElement), "en", false);
            tree.Id = TreeId;
            return tree;
        }

        private BTTreeManager Drawn()
        {
            BTTreeManager tree = Create(BaseFolder());
            // Init reads the tree file and throws BTException when it is missing or not XML.
            tree.Init();
            // the tree view reports selections once it has its window, as on the program's form
            tree.TheControl.CreateControl();
            // Subscribed before the first Draw. The later assertion of a single entry after one
            // selection shows that this first Draw records nothing.
            tree.NodeSelected += (id, e) => _selected.Add(id + ":" + ((BTTreeTreeNode)e.Node).Id);
            tree.Draw();
            return tree;
        }

        private static TreeView View(BTTreeManager tree)
        {
            return ((CalraVia.BTTree.Gui.BTTree)tree.TheControl).treeView;
        }

        private static BTTreeTreeNode Node(BTTreeManager tree, string id)
        {
            return Flat(View(tree).Nodes).Single(n => n.Id == id);
        }

        private static List<BTTreeTreeNode> Flat(TreeNodeCollection nodes)
        {
            // Pre-order flattening: each node comes before its children, and siblings keep their
            // order. For example, general, network, users, plant, devices is the order of a tree
            // whose roots are general and devices.
            return nodes.Cast<BTTreeTreeNode>().SelectMany(n => new[] { n }.Concat(Flat(n.Nodes))).ToList();
        }

        private static string Shown(BTTreeManager tree)
        {
            // A node with no text still gives an entry, which is why plant shows as an empty item
            // between two commas.
            return string.Join(",", Flat(View(tree).Nodes).Select(n => n.Text));
        }

        [Fact]
        public void InitDraw_ShowsVisibleNodesWithTableTexts_SelectionAndLanguage()
        {
            BTTreeManager tree = Drawn();
            Assert.Equal("General,Network,Users,,Devices", Shown(tree));
            Assert.Equal(new[] { "general", "devices" }, View(tree).Nodes.Cast<BTTreeTreeNode>().Select(n => n.Id));
            Assert.True(View(tree).ImageList.Images.ContainsKey(Node(tree, "general").ImageKey));
            Assert.True(View(tree).ImageList.Images.ContainsKey(Node(tree, "network").ImageKey));

            // Setting SelectedNode directly raises NodeSelected. SetSelectedNode with false moves
            // the selection without an event, so the list keeps one entry.
            View(tree).SelectedNode = Node(tree, "network");
            Assert.Equal(new[] { TreeId + ":network" }, _selected);
            tree.SetSelectedNode("devices", false);
            Assert.Same(Node(tree, "devices"), View(tree).SelectedNode);
            Assert.Single(_selected);

            // a redraw selects the node the user chose again, raising the event
            tree.Draw();
            Assert.Equal("General,Network,Users,,Devices", Shown(tree));
            Assert.Equal(new[] { TreeId + ":network", TreeId + ":network" }, _selected);

            // The text set for plant survives the language change, while the table-driven texts
            // switch to the Italian table.
            tree.SetTextNode("plant", "Rome");
            tree.ChangeLanguage("it", Table(Italian));
            Assert.Equal("Generale,Rete,Utenti,Rome,Dispositivi", Shown(tree));
            tree.Dispose();
        }

        [Fact]
        public void GridChanges_RestyleRelabelAndCount_ValidationColoursNodes()
        {
            BTTreeManager tree = Drawn();
            List<string> linked = new List<string>();
            tree.LinkedNodeTextChanged += (id, category, text) => linked.Add(id + ":" + category + "=" + text);

            // This grid change relabels plant with the value, gives it the NodeModified class and
            // colour, and reports the linked text as "10:cat.plant=Rome".
            tree.ParametersManager_PropertyModified("plant", "plant", "Rome");
            Assert.Equal("Rome", Node(tree, "plant").Text);
            Assert.Equal("NodeModified", Node(tree, "plant").NodeClass);
            Assert.Equal(ColorTranslator.FromHtml("#1565C0").ToArgb(), Node(tree, "plant").ForeColor.ToArgb());
            Assert.Equal(new[] { TreeId + ":cat.plant=Rome" }, linked);
            tree.ParametersManager_PropertyModified("network", null, "x");
            Assert.Equal("Network", Node(tree, "network").Text);

            tree.DynamicNodeCountChanged_EventHandler("devices", 3, false);
            Assert.Equal("Devices (3)", Node(tree, "devices").Text);
            Assert.Equal("Default", Node(tree, "devices").NodeClass);

            // Leaf paths map to node ids. plant/users maps to two nodes, so one item marks both
            // users and general.
            tree.SetLeafNodeIdsMapping(new Hashtable { { "plant/ip", new List<string> { "network" } }, { "plant/users", new List<string> { "users", "general" } } });
            ProjectValidityGroup group = new ProjectValidityGroup();
            ProjectValidity own = new ProjectValidity { OwnerId = TreeId };
            own.Add(new ValidityItem { Leaf = "plant/users", Severity = Severity.Warning });
            ProjectValidity rules = new ProjectValidity { OwnerId = ProjectValidityUtility.SVM_OWNER_ID };
            rules.Add(new ValidityItem { Leaf = "plant/ip", Severity = Severity.Error });
            ProjectValidity other = new ProjectValidity { OwnerId = 99 };
            other.Add(new ValidityItem { Leaf = "plant/users", Severity = Severity.Blocking });
            group.SetProjectValidity(own);
            group.SetProjectValidity(rules);
            group.SetProjectValidity(other);

            // Tracing the assertion: the tree's own warning on plant/users marks users and general
            // NodeWarning, and the rules owner's error on plant/ip marks network NodeNotValid. The
            // blocking item of owner 99 changes nothing, so plant and devices stay NodeValid.
            tree.ValidationPerformed(group, true);
            Assert.Equal(new[] { "NodeWarning", "NodeNotValid", "NodeWarning", "NodeValid", "NodeValid" }, Flat(View(tree).Nodes).Select(n => n.NodeClass));
            Assert.Equal(ColorTranslator.FromHtml("#C62828").ToArgb(), Node(tree, "network").ForeColor.ToArgb());
            Assert.Equal(ColorTranslator.FromHtml("#C77700").ToArgb(), Node(tree, "users").ForeColor.ToArgb());
            tree.Dispose();
        }

        [Fact]
        public void Filter_HidesNodesAndMovesSelectionToFirstVisibleRoot()
        {
            BTTreeManager tree = Drawn();
            View(tree).SelectedNode = Node(tree, "users");
            Assert.False(tree.Filter(new List<GUIItemStatus> { new GUIItemStatus("network", "", false), new GUIItemStatus("spare", "", true) }));

            // the program's filter names every node, a hidden branch with its children
            Assert.True(tree.Filter(new[] { "general", "network", "users", "plant" }.Select(id => new GUIItemStatus(id, "", false)).ToList()));
            // The filter hides general, the root of the selected users node. After the redraw only
            // Devices and Spare remain, so the selection moves to devices and NodeSelected records
            // that last.
            tree.Draw();
            Assert.Equal("Devices,Spare", Shown(tree));
            Assert.Equal(TreeId + ":devices", _selected.Last());
            tree.Dispose();
        }

        [Fact]
        public void Init_FailsOnMissingOrNotXmlFile()
        {
            // One folder serves both cases: missing.xml has no file there, and tree.xml holds text
            // that is not XML. Both give the same message with the full path.
            string folder = BaseFolder("this is not XML");
            foreach (string file in new[] { "missing.xml", "tree.xml" })
            {
                BTException error = Assert.Throws<BTException>(() => Create(folder, file).Init());
                Assert.Equal("The tree file " + Path.Combine(folder, file) + " is missing or is not valid XML.", error.Message);
            }
        }
    }
}
