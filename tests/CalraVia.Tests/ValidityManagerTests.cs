/*
 * Checks the validity list the main window hosts. One test runs the whole flow on an STA thread of
 * its own: it builds a ValidityManager from a rules folder, puts its control in a shown form and
 * hooks an SVM's ValidationPerformed to ProjectValidated. The SVM carries a component's custom
 * warning. The thread then pumps window messages until the list fills, and checks the rows, the
 * double-click hand-off and the translated texts.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTValidityManager;
using CalraVia.Core.Validation.ProjectsValidity;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The validity list as the main window holds it: the rules validator's result, with a
    /// component's custom errors, reaches the list from the validator's thread.
    /// </summary>
    public class ValidityManagerTests
    {
        [Fact]
        public void ValidationResult_FillsTheList_AndDoubleClickHandsOnTheItem()
        {
            // An exception thrown on this thread would not reach xUnit, so it is kept and rethrown
            // on the test thread.
            Exception failure = null;
            Thread thread = new Thread(() =>
            {
                try { Run(); }
                catch (Exception ex) { failure = ex; }
            });
            // Windows Forms controls need a single-threaded apartment.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            Assert.True(thread.Join(30000), "the list thread did not end");
            if (failure != null)
                throw new Exception("list thread", failure);
        }

        private static void Run()
        {
            string folder = Path.Combine(Path.GetTempPath(), "vm-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "rules.xml"),
                "<rules><rule name='inclusion' severity='error'><leaf leaf='project/port'/><lower>1</lower><upper>9</upper></rule></rules>");

            // Before any validation, the manager reports the project valid.
            ValidityManager vm = ValidityManager.GetInstance(null, "en", folder, 0);
            Form form = new Form();
            form.Controls.Add(vm.BTValidityGUI);
            form.Show();
            ListView list = vm.BTValidityGUI.Controls.OfType<ListView>().Single();
            Assert.True(vm.IsProjectValid());

            // as the director joins them: the components' custom errors go to the validator,
            // whose result (raised on its own thread) goes to the list
            SVM.SVM svm = new SVM.SVM(folder, "rules.xml", "en", null);
            ProjectValidity custom = new ProjectValidity { OwnerId = 3 };
            custom.Add(new ValidityItem { Severity = Severity.Warning, ItemValidityDescription = "Name missing", Leaf = "project/name" });
            svm.SetCustomErrors(custom);
            // Subscribed before Validate, so the result from the validator's thread is not missed.
            svm.ValidationPerformed += vm.ProjectValidated;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<project><port>80</port></project>");
            svm.Validate(doc);
            // Pumps pending window messages for up to 200 × 50 ms, which is 10 seconds, until the
            // first row appears.
            for (int i = 0; i < 200 && list.Items.Count == 0; i++)
            {
                Application.DoEvents();
                Thread.Sleep(50);
            }

            // There are two rows: the rule error for port 80, outside 1..9, and the custom
            // warning.
            Assert.Equal(2, list.Items.Count);
            // Row order is not asserted, so the rule's row is found by its leaf column,
            // SubItems[2].
            ListViewItem svmRow = list.Items.Cast<ListViewItem>().Single(r => r.SubItems[2].Text == "project/port");
            Assert.Equal("Error", svmRow.Text);
            Assert.Equal(new[] { "Warning", "Name missing", "project/name" }, list.Items.Cast<ListViewItem>().Single(r => r != svmRow).SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text));
            Assert.False(vm.IsProjectValid());

            ValidityItem clicked = null;
            vm.ValidityItemDoubleClick += item => clicked = item;
            svmRow.Selected = true;
            // OnDoubleClick is protected, so it is called by reflection on the selected row. The
            // item handed on must be the row's Tag.
            typeof(Control).GetMethod("OnDoubleClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(list, new object[] { EventArgs.Empty });
            Assert.Same(svmRow.Tag, clicked);
            Assert.Equal("project/port", clicked.Leaf);

            // Changing the language retitles the columns and the severity texts. The texts are
            // sorted because row order is not fixed.
            vm.ChangeLanguage("it", null);
            Assert.Equal("Gravità", list.Columns[0].Text);
            Assert.Equal(new[] { "Avviso", "Errore" }, list.Items.Cast<ListViewItem>().Select(r => r.Text).OrderBy(t => t));
            form.Close();
        }
    }
}
