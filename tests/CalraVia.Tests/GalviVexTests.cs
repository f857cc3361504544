/*
 * Drives the parameter grid component end to end in a window. Each test writes a parameters file
 * into a fresh temporary folder, builds the manager through its factory, shows its control in a
 * form and loads the project document. It then edits through the grids and checks the document
 * leaves, the displayed values and the host events. Create wires every event into Component's
 * lists before Init, so errors raised by Init are caught as well. Dialogs are answered by Answer,
 * which must be armed before the click that opens them, because that click returns only once the
 * modal dialog closes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.SDCCore;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex;
using CalraVia.GalviVex.Factory;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GUI.Plugins.Common;
using OEditor40;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The parameter grid (CalraVia.GalviVex) as the step panel builds it (GalviVexFactory, Init, the
    /// project, Draw), shown in a form: a parameters file and a project document on disk, edits
    /// made through its grids.
    /// </summary>
    public class GalviVexTests
    {
        /// <summary>
        /// Node n1 shows a property grid whose category adv nests under net. Node n2 shows a grid
        /// of user rows, at most 3. The events, chained for up to 3 cycles, tie mode to port and
        /// level, level to ip, and a user's kind to its name. The label parameter has no leaf: it
        /// is computed from name and port.
        /// </summary>
        private const string Parameters = @"<galvivex localize='false' showHelp='true' filterable='true' selectedNode='n1'>
  <nodes>
    <node id='n1'>
      <style><view mode='prp'/></style>
      <categories>
        <category id='net' tag='Network'/>
        <category id='adv' idCatFather='net' tag='Advanced'/>
      </categories>
      <parameters>
        <parameter id='name' idCat='net' leaf='plant/name' tag='Plant name' mandatory='true' regExp='^[A-Za-z ]+$' linkedToNode='n1'><default>Home</default></parameter>
        <parameter id='mode' idCat='net' type='list' leaf='plant/mode' tag='Mode'>
          <list><list-item text='Automatic' value='0'/><list-item text='Manual' value='1'/></list><default>0</default>
        </parameter>
        <parameter id='port' idCat='adv' type='numericrange' leaf='plant/port' tag='Port'><range min='1' max='100'/><default>80</default></parameter>
        <parameter id='level' idCat='adv' type='int' leaf='plant/level' tag='Level'><default>1</default></parameter>
        <parameter id='label' idCat='net' tag='Label' computedOperator='concat' computedValues='name;port' prefix='[' suffix=']' concatenationString=':'/>
        <parameter id='ip' idCat='adv' type='plugin' leaf='plant/ip' tag='IP'><ipaddress ipType='0' defaultValue='0.0.0.0'/><default>0.0.0.0</default></parameter>
        <parameter id='scen' idCat='adv' type='editorscenari' projectName='Villa' tag='Scenarios'/>
      </parameters>
    </node>
    <node id='n2'>
      <style><view mode='grd'/><editing allowAddOrRemoveItem='true' maxItems='3'/></style>
      <parameters>
        <entity id='user' dataSource='plant/users'>
          <col key='uname' leaf='name' type='string' colName='Name' widthType='auto'><default>New</default></col>
          <col key='ukind' leaf='kind' type='list' colName='Kind' widthType='px' width='80'>
            <list><list-item text='Guest' value='G'/><list-item text='Owner' value='O'/></list><default>G</default>
          </col>
        </entity>
      </parameters>
    </node>
  </nodes>
  <event-declarations maxCycle='3'>
    <event id='disable-property' priority='1' origin='mode' target='port' conditionOp='=' conditionValue='0'/>
    <event id='set-property-value' priority='2' origin='mode' target='level' conditionOp='=' conditionValue='0' targetValue='5' startMode='Runtime'/>
    <event id='hide-property' priority='3' origin='level' target='ip' conditionOp='&gt;' conditionValue='3'/>
    <event id='set-property-value' priority='4' origin='ukind' target='uname' conditionOp='=' conditionValue='O' targetValue='Boss' entityId='user'/>
  </event-declarations>
</galvivex>";

        /// <summary>
        /// Mode 1 (Manual) leaves every mode = 0 event unmet at load. The two users leave room for
        /// exactly one more row before maxItems.
        /// </summary>
        private const string Project = @"<plant><name>Villa Rosa</name><mode>1</mode><port>80</port><level>1</level><ip>10.0.0.1</ip>
  <users><item id='1'><name>anna</name><kind>O</kind></item><item id='2'><name>bob</name><kind>G</kind></item></users></plant>";

        /// <summary>
        /// The component as the step panel makes it, initialised, in a shown form, with its
        /// events recorded.
        /// </summary>
        private class Component
        {
            internal GalviVexManager Manager;
            internal XmlDocument Project = new XmlDocument();
            internal string Folder;
            /// <summary>
            /// Each host event is stored as one formatted line, so tests compare whole sequences,
            /// order included.
            /// </summary>
            internal List<string> Events = new List<string>();
            /// <summary>
            /// Exceptions reported through ErrorCollected, including those raised while Init reads
            /// the parameters.
            /// </summary>
            internal List<Exception> Errors = new List<Exception>();
            internal Form Form = new Form();

            internal PGParametersManager Grid
            {
                // Single throws unless exactly one PGParametersManager sits directly in the
                // control. It stays there, hidden, while node n2 is shown.
                get { return Manager.TheControl.Controls.OfType<PGParametersManager>().Single(); }
            }

            internal string Shown(string parameterId)
            {
                // Returns the text the grid displays, e.g. Manual for the stored value 1.
                return Grid.GetPropertyEnum(parameterId).Property.Value.DisplayString;
            }

            internal string At(string leaf)
            {
                // Throws NullReferenceException when no node matches the leaf path, since
                // SelectSingleNode then returns null.
                return Project.SelectSingleNode(leaf).InnerXml;
            }
        }

        private static Component Create(string parameters = Parameters, bool load = true)
        {
            // A GUID-named folder per component, so repeated runs do not share params.xml or
            // scenario files.
            Component c = new Component { Folder = Path.Combine(Path.GetTempPath(), "galvivex-" + Guid.NewGuid().ToString("N")) };
            Directory.CreateDirectory(c.Folder);
            File.WriteAllText(Path.Combine(c.Folder, "params.xml"), parameters);
            XmlDocument item = new XmlDocument();
            // The configuration item names params.xml, the file just written into the folder
            // handed to the factory.
            item.LoadXml("<galvivex id='20' xmlfilename='params.xml'/>");
            c.Manager = (GalviVexManager)new GalviVexFactory().GetSDCComponent(null, "CalraVia", "App", c.Folder, c.Folder, "none.mhz", "none.tmp.mhz", null,
                new GalviVexConfiguration(item.DocumentElement), "en", false, 0, null);
            // Id 20 is the value that later appears in the event lines and as the owner of
            // GetCustomErrors.
            c.Manager.Id = 20;
            // Handlers are attached before Init so that failures while reading the parameters are
            // recorded.
            c.Manager.ErrorCollected += (sender, ex) => c.Errors.Add(ex);
            c.Manager.DynamicNodeCountChanged += (id, node, count, modified) => c.Events.Add(string.Format("count {0} {1} {2} {3}", id, node, count, modified));
            c.Manager.LinkedPropertyChanged += (id, node, value) => c.Events.Add(string.Format("linked {0} {1} {2}", id, node, value));
            c.Manager.PropertyModified += (id, node, linked, value) => c.Events.Add(string.Format("modified {0} {1} {2} {3}", id, node, linked, value));
            c.Manager.ProjectModified += (sender, id, prj) => c.Events.Add("project " + id);
            c.Manager.Init();
            // Without load the control is neither shown nor given a project, which is enough for
            // checks on Init alone.
            if (!load)
                return c;
            c.Form.Controls.Add(c.Manager.TheControl);
            c.Form.Show();
            c.Project.LoadXml(Project);
            c.Manager.SetProjectXml(c.Project, SetProjectXmlAction.First);
            c.Manager.Draw();
            return c;
        }

        /// <summary>
        /// Answers the next dialog of that type (and caption) the thread shows, as a user would.
        /// </summary>
        internal static void Answer<T>(Action<T> answer, string caption = null) where T : Form
        {
            // A WinForms timer ticks on this thread. The modal dialog's message loop keeps
            // dispatching it, so the tick runs while the click that opened the dialog is still
            // waiting. If no dialog ever matches, it keeps polling every 50 ms.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (sender, e) =>
            {
                // Only a visible modal form matches, so the non-modal test form is skipped. The
                // caption tells apart dialogs of the same type.
                T dialog = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible && f.Modal && (caption == null || f.Text == caption));
                if (dialog == null)
                    return;
                // The timer is disposed before answering so it fires once, and so answer can arm a
                // further Answer for a dialog that follows.
                timer.Dispose();
                answer(dialog);
            };
            timer.Start();
        }

        internal static T Find<T>(Control root, Func<T, bool> match) where T : Control
        {
            // Searches depth first: a child is tested before its own children, and the first match
            // wins, so the order of Controls decides between equal matches.
            foreach (Control child in root.Controls)
            {
                T found = child as T;
                if (found != null && match(found))
                    return found;
                found = Find(child, match);
                if (found != null)
                    return found;
            }
            return null;
        }

        /// <summary>
        /// The button of the row labelled text.
        /// </summary>
        private static Button RowButton(Control root, string text)
        {
            // Takes the parent of the label with that text, then the first button under that
            // parent. A missing label throws NullReferenceException.
            return Find<Button>(Find<Label>(root, l => l.Text == text).Parent, b => true);
        }

        [Fact]
        public void SetProjectXml_ReadsTheValuesAndTellsTheTreeAndTheHost()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                Assert.Empty(c.Errors);
                Assert.Equal("Villa Rosa", c.Shown("name"));
                Assert.Equal("Manual", c.Shown("mode"));
                Assert.Equal("80", c.Shown("port"));
                Assert.Equal("10.0.0.1", c.Shown("ip"));
                // The label joins name and port with ':' inside the '[' and ']' affixes, giving
                // [Villa Rosa:80].
                Assert.Equal("[Villa Rosa:80]", c.Shown("label"));
                Assert.Equal("Not configured", c.Shown("scen"));
                // Port is enabled because mode is 1, while disable-property waits for 0.
                Assert.True(c.Grid.GetPropertyEnum("port").Property.Enabled);
                // n2 reports its 2 rows as unmodified, then n1 reports the value of name, which is
                // linked to it.
                Assert.Equal(new[] { "count 20 n2 2 False", "linked 20 n1 Villa Rosa" }, c.Events);
                // the grid node is written back in its own form at once
                Assert.Equal("<item id=\"1\"><name>anna</name><kind>O</kind></item><item id=\"2\"><name>bob</name><kind>G</kind></item>", c.At("plant/users"));
            });
        }

        [Fact]
        public void Edit_RunsItsEventsWritesTheLeafAndNotifies()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                c.Events.Clear();
                // Committing the display text Automatic stores its list value 0.
                c.Grid.CommitEdit(c.Grid.GetPropertyEnum("mode"), "Automatic");

                Assert.Equal("0", c.At("plant/mode"));
                // disable-property, set-property-value, and hide-property run by the value it set
                Assert.False(c.Grid.GetPropertyEnum("port").Property.Enabled);
                Assert.Equal("5", c.At("plant/level"));
                Assert.Equal("5", c.Shown("level"));
                Assert.False(c.Grid.GetPropertyEnum("ip").Property.Visible);
                // Mode has no linkedToNode, so the linked field is empty, which leaves two spaces;
                // no linked event is raised.
                Assert.Equal(new[] { "modified 20 n1  0", "project 20" }, c.Events);

                c.Events.Clear();
                c.Grid.CommitEdit(c.Grid.GetPropertyEnum("name"), "Casa");
                Assert.Equal("Casa", c.At("plant/name"));
                // The computed label follows the new name at once.
                Assert.Equal("[Casa:80]", c.Shown("label"));
                Assert.Equal(new[] { "modified 20 n1 n1 Casa", "project 20" }, c.Events);
            });
        }

        [Fact]
        public void FormalErrors_OutOfRangeAndAgainstTheRegularExpression()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                Assert.Empty(c.Manager.GetCustomErrors().Items);

                // 150 is above the range maximum 100. The digit in Casa 1 does not match ^[A-Za-z
                // ]+$.
                c.Grid.CommitEdit(c.Grid.GetPropertyEnum("port"), "150");
                c.Grid.CommitEdit(c.Grid.GetPropertyEnum("name"), "Casa 1");
                ProjectValidity errors = c.Manager.GetCustomErrors();
                Assert.Equal(20, errors.OwnerId);
                // The errors are sorted, so the check does not depend on the order they come back
                // in.
                Assert.Equal(new[] { "plant/name The value is not in the expected format.", "plant/port Port: 150 is outside the range 1 to 100." },
                    errors.GetErrors().Select(i => i.Leaf + " " + i.ItemValidityDescription).OrderBy(s => s));
                // the value is kept, so the user sees what is wrong
                Assert.Equal("150", c.At("plant/port"));

                // Back in range, so only the name error is left.
                c.Grid.CommitEdit(c.Grid.GetPropertyEnum("port"), "99");
                Assert.Equal(new[] { "plant/name" }, c.Manager.GetCustomErrors().Items.Select(i => i.Leaf));
            });
        }

        [Fact]
        public void GridNode_RowAddedAndCellChangedAreWrittenBack()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                c.Events.Clear();
                // Selecting n2 replaces the property grid with the row grid and hides the former.
                c.Manager.TreeNodeSelected("n2", null);
                Assert.False(c.Grid.Visible);

                // The third row takes id 3 and the column default New. The count rises to 3,
                // marked as modified, and reaching maxItems 3 disables the button.
                Find<Button>(c.Form, b => b.Text == "Add row").PerformClick();
                Assert.Equal(3, c.Project.SelectNodes("plant/users/item").Count);
                Assert.Equal("New", c.At("plant/users/item[@id='3']/name"));
                Assert.Contains("count 20 n2 3 True", c.Events);
                Assert.False(Find<Button>(c.Form, b => b.Text == "Add row").Enabled);

                DataGridView grid = Find<DataGridView>(c.Form, g => true);
                // The cell takes the display text Owner, and the leaf receives the list value O.
                grid.Rows[1].Cells["Kind"].Value = "Owner";
                Assert.Equal("O", c.At("plant/users/item[@id='2']/kind"));
                // the event of the column set the name of the same row
                Assert.Equal("Boss", c.At("plant/users/item[@id='2']/name"));
                Assert.Equal("Boss", grid.Rows[1].Cells["Name"].Value);
                // The entity event acts only on the edited row: the first row's name is untouched,
                // although its kind is also O.
                Assert.Equal("anna", c.At("plant/users/item[@id='1']/name"));
                Assert.Contains("project 20", c.Events);

                // the node redrawn, as a validation does, while a name is being edited: the grid stays
                grid.CurrentCell = grid.Rows[0].Cells["Name"];
                grid.BeginEdit(true);
                c.Manager.Draw();
                // The same instance is kept, so the edit in progress is not lost to a rebuilt
                // grid.
                Assert.Same(grid, Find<DataGridView>(c.Form, g => true));
            });
        }

        [Fact]
        public void FilterValidationAndLanguage()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                Assert.True(c.Manager.IsFilterable());
                // A status with false for port filters it out, and Draw applies the filter.
                Assert.True(c.Manager.Filter(new List<GUIItemStatus> { new GUIItemStatus("port", "Port", false) }));
                c.Manager.Draw();
                Assert.False(c.Grid.GetPropertyEnum("port").Property.Visible);

                // an empty result changes nothing
                c.Manager.ValidationPerformed(new ProjectValidityGroup(), true);
                // Leaf plant/users/kind with ItemId 2 points to the kind cell of the user with id
                // 2, the second row.
                ValidityItem item = new ValidityItem { Leaf = "plant/users/kind", ItemId = "2", Severity = Severity.Error };
                // The result is reported under SVM_OWNER_ID, not under the component's own id 20.
                ProjectValidity result = new ProjectValidity { OwnerId = ProjectValidityUtility.SVM_OWNER_ID };
                result.Add(item);
                ProjectValidityGroup group = new ProjectValidityGroup();
                group.SetProjectValidity(result);
                c.Manager.ValidationPerformed(group, true);
                object nodeId;
                // The item is recognised as belonging to n2, and a double-click shows that node
                // with its row grid.
                Assert.True(c.Manager.DoesManageValidityItem(item, out nodeId));
                Assert.Equal("n2", nodeId);
                Assert.Equal("n2", c.Manager.ValidityItemDoubleClicked(item));
                DataGridView grid = Find<DataGridView>(c.Form, g => true);
                Assert.True(grid.Visible);
                // Only the reported cell is tinted; row 0 keeps the default colour.
                Assert.Equal(System.Drawing.Color.MistyRose, grid.Rows[1].Cells["Kind"].Style.BackColor);
                Assert.Equal(System.Drawing.Color.Empty, grid.Rows[0].Cells["Kind"].Style.BackColor);

                // Switching to Italian relabels both the row button and the not-configured text.
                c.Manager.ChangeLanguage("it", null);
                Assert.NotNull(Find<Button>(c.Form, b => b.Text == "Aggiungi riga"));
                Assert.Equal("Non configurato", c.Shown("scen"));

                c.Manager.Dispose();
                // Dispose removes the control from the form and clears TheControl.
                Assert.True(c.Manager.TheControl == null && c.Form.Controls.Count == 0);
            });
        }

        [Fact]
        public void Update_ShowsValuesById_AProjectReadKeepsThoseWithNoLeaf()
        {
            HarnessTests.OnFormThread(() =>
            {
                // The updatable attribute enables Update. rpm is a parameter with no leaf,
                // inserted before scen.
                Component c = Create(Parameters.Replace("filterable='true'", "filterable='true' updatable='true'")
                    .Replace("<parameter id='scen'", "<parameter id='rpm' idCat='net' tag='Revolutions'/><parameter id='scen'"));
                Assert.True(c.Manager.IsUpdatable());
                // Update sets values by parameter id, and the grid shows them at once.
                c.Manager.Update(new System.Collections.Hashtable { { "rpm", "1450" }, { "name", "Villa Blu" } }, true);
                Assert.Equal("1450", c.Shown("rpm"));
                Assert.Equal("Villa Blu", c.Shown("name"));

                // Reading the project again restores name from its leaf, so Update did not write
                // the leaf. rpm, bound to no leaf, keeps 1450.
                c.Manager.SetProjectXml(c.Project, SetProjectXmlAction.First);
                c.Manager.Draw();
                Assert.Equal("1450", c.Shown("rpm"));
                Assert.Equal("Villa Rosa", c.Shown("name"));
            });
        }

        [Fact]
        public void PluginAndScenarioEditors()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                // Armed before the click, which blocks until the dialog closes. The dialog opens
                // with the current leaf value.
                Answer<PluginEditorForm>(dialog =>
                {
                    Assert.Equal("10.0.0.1", dialog.ValueBox.Text);
                    dialog.ValueBox.Text = "10.0.0.9";
                    ((Button)dialog.AcceptButton).PerformClick();
                });
                RowButton(c.Form, "IP").PerformClick();
                Assert.Equal("10.0.0.9", c.At("plant/ip"));
                Assert.Equal("10.0.0.9", c.Shown("ip"));

                // Accepting writes tiwebscript.osj into the component folder, and the row then
                // shows Configured.
                Answer<ScenarioForm>(dialog =>
                {
                    dialog.ScenarioBox.Text = "Good night;lights off";
                    ((Button)dialog.AcceptButton).PerformClick();
                });
                RowButton(c.Form, "Scenarios").PerformClick();
                Assert.Empty(c.Errors);
                Assert.Equal("Configured", c.Shown("scen"));
                Assert.True(File.Exists(Path.Combine(c.Folder, "tiwebscript.osj")));

                // the scenarios as CSV, where the user saves them
                string csv = Path.Combine(c.Folder, "scenarios.csv");
                // The save dialog is the form captioned Save As. Its combo box with empty text is
                // taken as the file name box.
                Answer<Form>(save =>
                {
                    Find<ComboBox>(save, box => box.Text == string.Empty).Text = csv;
                    // Armed before saving, to close the Export scenarios message that follows. A
                    // message without an AcceptButton is closed by its first button.
                    Answer<Form>(message => ((Button)message.AcceptButton ?? Find<Button>(message, b => true)).PerformClick(), "Export scenarios");
                    ((Button)save.AcceptButton).PerformClick();
                }, "Save As");
                c.Manager.ExportCSV(c.Folder);
                // Each scenario line is written with its fields quoted, the ';' becoming ','.
                Assert.Equal("\"Good night\",\"lights off\"" + Environment.NewLine, File.ReadAllText(csv));

                // with no scenario parameter there is nothing to export
                Component plain = Create(Parameters.Replace("<parameter id='scen' idCat='adv' type='editorscenari' projectName='Villa' tag='Scenarios'/>", ""));
                plain.Manager.ExportCSV(plain.Folder);
                Assert.Empty(plain.Errors);
            });
        }

        [Fact]
        public void ScenarioEditor_OpensAgainAfterAShowThatFailed()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                string script = Path.Combine(c.Folder, "tiwebscript.osj");
                File.WriteAllText(script, "Morning;shutters up");
                // another program holds the scenario file: the editor cannot read it
                using (new FileStream(script, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    // No Answer is armed here. The editor cannot read the locked file and records
                    // one error rather than opening.
                    RowButton(c.Form, "Scenarios").PerformClick();
                }
                Assert.Single(c.Errors);

                bool shown = false;
                Answer<ScenarioForm>(dialog =>
                {
                    shown = true;
                    ((Button)dialog.CancelButton).PerformClick();
                });
                // Once the lock is released, the same button must open the dialog again; it is
                // then cancelled.
                RowButton(c.Form, "Scenarios").PerformClick();
                Assert.True(shown);
            });
        }

        [Fact]
        public void Validation_OnAWorkerThreadEndsWhenTheGridIsClosed()
        {
            HarnessTests.OnFormThread(() =>
            {
                Component c = Create();
                // Disposing the form also disposes the grid it contains.
                c.Form.Dispose();
                // ValidationPerformed is called from another thread. The thread is a background
                // one so a hang cannot keep the process alive, and the 5-second Join turns a hang
                // into a failure.
                Thread worker = new Thread(() => c.Manager.ValidationPerformed(new ProjectValidityGroup(), true)) { IsBackground = true };
                worker.Start();
                Assert.True(worker.Join(5000), "the validation waits for a grid that is gone");
            });
        }

        [Fact]
        public void Init_FailsWithTheMessageOfAMissingAttribute()
        {
            HarnessTests.OnFormThread(() =>
            {
                // Without load only Init runs. Dropping idCat from level makes it report one error
                // naming the parameter and the attribute.
                Component c = Create(Parameters.Replace("<parameter id='level' idCat='adv'", "<parameter id='level'"), false);
                Assert.Equal("The parameter level has no attribute idCat.", Assert.Single(c.Errors).Message);

                // a grid node that does not read keeps the reason in its message
                c = Create(Parameters.Replace("maxItems='3'", "maxItems='many'"), false);
                // The value many is not a number. The message joins its two parts with a line
                // feed, not Environment.NewLine.
                Assert.Matches("^Unable to read the grid node\\.\nError: .+", Assert.Single(c.Errors).Message);
            });
        }
    }
}
